// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// compiled into ESRI.ArcGIS.Mobile in place of its NativeMethods binding class (NativeMethods.cs is
// left out of the build). The entry points keep the names and forms the classes call; this file
// holds the types the bindings declared, the map and the drawing entry points.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Native;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile
{
    internal static partial class NativeMethods
    {
        /// <summary>
        /// Serves the binding entry points with managed objects: each handle is an IntPtr that
        /// CoreHandles.New issues for a CoreMap, CoreMapLayer, CoreCanvas, CoreImage, CorePen,
        /// BrushColor, CoreFont or CoreSuperPolygon, which later calls look up with CoreHandles.Of,
        /// or with Get where the code allows a null result, and free with Release. Map entry points
        /// forward to the CoreMap of the handle, and each change to its layer lists calls
        /// Invalidate so the map is drawn again. Canvas entry points draw through the canvas's
        /// System.Drawing Graphics, handing each drawing step to its Fill or Stroke, which use the
        /// pen, brush, font and colors set earlier through the Canvas_Set calls. Point arrays are
        /// cut to the given count by Take before they are drawn or added as a polygon part, and
        /// CoreColor carries colors across with Chroma set false for Color.Empty.
        /// </summary>
        internal const string c_mobileCoreDllName = "ESRIMobileCore.dll";

        #region Types of the bindings

        /// <summary>
        /// A color with a flag that tells the empty color (not drawn) from black.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        internal class CoreColor
        {
            public byte Red;
            public byte Green;
            public byte Blue;
            public byte Alpha;
            public bool Chroma;

            public CoreColor()
            {
            }

            public CoreColor(Color color)
                : this(color.R, color.G, color.B, color.A, color != Color.Empty)
            {
            }

            public CoreColor(byte red, byte green, byte blue)
                : this(red, green, blue, 255, true)
            {
            }

            public CoreColor(byte red, byte green, byte blue, byte alpha, bool chroma)
            {
                Red = red;
                Green = green;
                Blue = blue;
                Alpha = alpha;
                Chroma = chroma;
            }

            public Color ToColor()
            {
                return Chroma ? Color.FromArgb(Alpha, Red, Green, Blue) : Color.Empty;
            }
        }

        internal delegate void AttachmentDeleteHandler(IntPtr attachmentHandle);

        internal delegate bool ExternalMapLayerDrawHandler(IntPtr canvasHandle);

        internal delegate void MapRenderProgressHandler(int layerIndex, CoreEnvelope updateRect);

        internal delegate bool DrawCallback(IntPtr contextHandle);

        internal delegate void MapRenderProgressCallback(IntPtr contextHandle, RenderProgress renderProgress, CoreRectangle updateRect);

        internal delegate bool MapRenderingGraphicLayersCallback(IntPtr contextHandle);

        internal delegate void FromBase64DecoderCallback(IntPtr featureSourceSyncHandle, string base64Data, ref long attributeKey);

        internal delegate void UtcToDateTimeCallback(long utcValue, ref double convertedValue);

        internal delegate void BitmapDecoderCallback(IntPtr paintOpSchemaHandle, string base64Data);

        internal delegate void AttachmentAddedCallback(string attachmentUrl, string attachmentGlobalId, int attachmentId, string featureSourceName, int featureId, string name);

        internal delegate void ReplicaInfoChangedCallback(string replicaData);

        internal delegate void ImportProgressCallback(int featureSourceId, int featureId, int operationType, int syncDirection, int errorCode, string error, bool isAttachment);

        internal static Type FromNativeType(NativeFieldType fieldType)
        {
            switch (fieldType)
            {
                case NativeFieldType.Int16:
                    return typeof(short);
                case NativeFieldType.Int32:
                case NativeFieldType.Oid:
                    return typeof(int);
                case NativeFieldType.Single:
                    return typeof(float);
                case NativeFieldType.Double:
                    return typeof(double);
                case NativeFieldType.Date:
                    return typeof(DateTime);
                case NativeFieldType.String:
                    return typeof(string);
                case NativeFieldType.Guid:
                    return typeof(Guid);
                case NativeFieldType.GlobalID:
                    return typeof(GlobalId);
                case NativeFieldType.Geometry:
                    return typeof(Geometry);
                case NativeFieldType.Blob:
                    return typeof(byte[]);
                case NativeFieldType.Raster:
                    return typeof(Bitmap);
                default:
                    return null;
            }
        }

        internal static NativeFieldType ToNativeType(Type type)
        {
            for (NativeFieldType nativeType = NativeFieldType.Int16; nativeType <= NativeFieldType.GlobalID; nativeType++)
            {
                if (nativeType != NativeFieldType.Oid && FromNativeType(nativeType) == type)
                {
                    return nativeType;
                }
            }
            return NativeFieldType.Invalid;
        }

        #endregion

        #region Device

        private static int _dpi;

        /// <summary>
        /// The screen's resolution; 96 where no screen can tell.
        /// </summary>
        internal static int GetDPI()
        {
            if (_dpi == 0)
            {
                try
                {
                    using (Bitmap bitmap = new Bitmap(1, 1))
                    using (Graphics graphics = Graphics.FromImage(bitmap))
                    {
                        _dpi = (int)Math.Round(graphics.DpiX);
                    }
                }
                catch (Exception)
                {
                    _dpi = 96;
                }
                if (_dpi <= 0)
                {
                    _dpi = 96;
                }
            }
            return _dpi;
        }

        /// <summary>
        /// A font made from the framework's Font has no rotation of its own.
        /// </summary>
        internal static bool QueryFontRotationAngle(ref float angle, IntPtr gdiFontHandle, bool release)
        {
            angle = 0;
            return gdiFontHandle != IntPtr.Zero;
        }

        /// <summary>
        /// Free space on the drive of the path.
        /// </summary>
        internal static ulong GetDriveFreeBytes(string path)
        {
            try
            {
                return (ulong)new System.IO.DriveInfo(System.IO.Path.GetPathRoot(System.IO.Path.GetFullPath(path))).AvailableFreeSpace;
            }
            catch (Exception)
            {
                return ulong.MaxValue;
            }
        }

        #endregion

        #region Map

        internal static IntPtr Map_Create(MapRenderProgressHandler renderProgress)
        {
            return CoreHandles.New(new CoreMap(renderProgress));
        }

        internal static IntPtr Map_Create(MapRenderProgressCallback renderProgress, MapRenderingGraphicLayersCallback renderingGraphicLayers)
        {
            return CoreHandles.New(new CoreMap(renderProgress, renderingGraphicLayers));
        }

        private static CoreMap MapOf(IntPtr mapHandle)
        {
            return CoreHandles.Of<CoreMap>(mapHandle);
        }

        internal static void Map_Release(IntPtr mapHandle)
        {
            CoreHandles.Release(mapHandle);
        }

        internal static void Map_Reset(IntPtr mapHandle)
        {
            MapOf(mapHandle).Reset();
        }

        internal static void Map_SetInchUnitFactor(IntPtr mapHandle, ref double inchUnitFactor)
        {
            MapOf(mapHandle).InchUnitFactor = inchUnitFactor;
        }

        internal static void Map_SetFullExtent(IntPtr mapHandle, Envelope extent)
        {
            MapOf(mapHandle).FullExtent = extent;
        }

        internal static bool Map_SetSize(IntPtr mapHandle, ref Size size)
        {
            return MapOf(mapHandle).SetSize(size);
        }

        internal static void Map_QuerySize(IntPtr mapHandle, ref Size size)
        {
            size = MapOf(mapHandle).Size;
        }

        internal static Rectangle Map_GetRectangle(IntPtr mapHandle)
        {
            CoreMap map = CoreHandles.Get<CoreMap>(mapHandle);
            return map == null ? Rectangle.Empty : map.Rectangle;
        }

        internal static void Map_SetBackgroundColor(IntPtr mapHandle, CoreColor color)
        {
            Map_SetBackgroundColor(mapHandle, color, true);
        }

        internal static void Map_SetBackgroundColor(IntPtr mapHandle, CoreColor color, bool redraw)
        {
            CoreMap map = MapOf(mapHandle);
            map.BackgroundColor = color == null ? Color.White : color.ToColor();
            if (redraw)
            {
                map.Invalidate();
            }
        }

        internal static bool Map_SetCurrentExtent(IntPtr mapHandle, Envelope extent)
        {
            return MapOf(mapHandle).SetExtent(extent);
        }

        internal static Envelope Map_GetCurrentExtent(IntPtr mapHandle)
        {
            return MapOf(mapHandle).Extent;
        }

        internal static Envelope Map_GetRotatedExtent(IntPtr mapHandle)
        {
            return MapOf(mapHandle).RotatedExtent;
        }

        internal static void Map_QueryRotatedExtent(IntPtr mapHandle, Envelope extent)
        {
            extent.Initialize(MapOf(mapHandle).RotatedExtent);
        }

        internal static void Map_SetScale(IntPtr mapHandle, ref double scale)
        {
            CoreMap map = MapOf(mapHandle);
            map.Scale = scale;
            scale = map.Scale;
        }

        internal static double Map_GetScale(IntPtr nativeMapHandle)
        {
            return MapOf(nativeMapHandle).Scale;
        }

        internal static void Map_QueryScale(IntPtr mapHandle, ref double scale)
        {
            scale = MapOf(mapHandle).Scale;
        }

        internal static void Map_SetRotationAngle(IntPtr mapHandle, ref double angle)
        {
            CoreMap map = MapOf(mapHandle);
            map.Rotation = angle;
            angle = map.Rotation;
        }

        internal static void Map_SetAntialiasedDrawing(IntPtr mapHandle, bool antialiased)
        {
            MapOf(mapHandle).Antialiased = antialiased;
        }

        internal static void Map_SetAntialiasingFactor(IntPtr nativeMapHandle, AntiAliasingOption option)
        {
            MapOf(nativeMapHandle).Antialiased = option != AntiAliasingOption.None;
        }

        /// <summary>
        /// Every layer is drawn whole here, so there is no partial redraw to turn on.
        /// </summary>
        internal static void Map_SetOptimizedRedraw(IntPtr mapHandle, bool optimized)
        {
        }

        internal static void Map_SetUseThreadedDrawing(IntPtr mapHandle, bool useThreadedDrawing)
        {
        }

        internal static bool Map_Pan(IntPtr mapHandle, int dx, int dy)
        {
            return MapOf(mapHandle).Pan(dx, dy);
        }

        internal static void Map_SetPanMode(IntPtr nativeMapHandle, bool panning)
        {
            CoreMap map = MapOf(nativeMapHandle);
            map.PanMode = panning;
            if (!panning)
            {
                map.Invalidate();
            }
        }

        internal static void Map_SetRefreshEnabled(IntPtr mapHandle, bool enabled)
        {
            MapOf(mapHandle).RefreshEnabled = enabled;
        }

        internal static void Map_SetDrawingEnabled(IntPtr mapHandle, bool enableDrawing)
        {
            CoreMap map = MapOf(mapHandle);
            map.DrawingEnabled = enableDrawing;
            if (enableDrawing)
            {
                map.Invalidate();
            }
        }

        internal static bool Map_Redraw(IntPtr mapHandle, RenderStatus status, IntPtr mapLayerHandle, CoreEnvelope updateRect)
        {
            CoreMap map = MapOf(mapHandle);
            if (status == RenderStatus.Layers && updateRect != null)
            {
                map.InvalidateGraphicLayers(updateRect.ToRectangle());
            }
            else
            {
                map.Invalidate();
            }
            return true;
        }

        internal static void Map_FullRedraw(IntPtr nativeMapHandle)
        {
            MapOf(nativeMapHandle).Invalidate();
        }

        internal static void Map_RedrawForMapLayerChanged(IntPtr nativeMapHandle, int changedLayer)
        {
            MapOf(nativeMapHandle).Invalidate();
        }

        internal static void Map_RedrawMapGraphicLayers(IntPtr nativeMapHandle, Rectangle extent)
        {
            MapOf(nativeMapHandle).InvalidateGraphicLayers(extent);
        }

        internal static void Map_CancelDrawing(IntPtr mapHandle)
        {
            MapOf(mapHandle).Cancel();
        }

        /// <summary>
        /// Layers are drawn in one pass, so drawing stops whichever layer asks.
        /// </summary>
        internal static bool Map_CancelDrawingConditional(IntPtr mapHandle, int layerIndex)
        {
            MapOf(mapHandle).Cancel();
            return true;
        }

        internal static bool Map_GetDrawingCanceled(IntPtr mapHandle)
        {
            CoreMap map = CoreHandles.Get<CoreMap>(mapHandle);
            return map != null && map.Canceled;
        }

        internal static IntPtr Map_GetDrawingCanceledRef(IntPtr mapHandle)
        {
            return MapOf(mapHandle).CanceledReference;
        }

        internal static bool Map_GetRepaint(IntPtr mapHandle)
        {
            return MapOf(mapHandle).Repaint;
        }

        /// <summary>
        /// The area last drawn (the whole map, as every pass draws it all); none before a pass.
        /// </summary>
        internal static CoreRectangle[] Map_GetRedrawRectangles(IntPtr mapHandle)
        {
            Rectangle rectangle = MapOf(mapHandle).Rectangle;
            return new[] { new CoreRectangle { Width = rectangle.Width, Height = rectangle.Height } };
        }

        #region Layers of the map

        private static void Insert(System.Collections.Generic.List<CoreMapLayer> layers, CoreMap map, IntPtr mapLayerHandle, int index)
        {
            CoreMapLayer layer = CoreHandles.Of<CoreMapLayer>(mapLayerHandle);
            layers.Insert(Math.Max(0, Math.Min(index, layers.Count)), layer);
            map.Invalidate();
        }

        internal static bool Map_InsertMapLayer(IntPtr mapHandle, IntPtr mapLayerHandle, int index)
        {
            CoreMap map = MapOf(mapHandle);
            Insert(map.Layers, map, mapLayerHandle, index);
            return true;
        }

        internal static bool Map_InsertGraphicLayer(IntPtr mapHandle, IntPtr mapLayerHandle, int index)
        {
            CoreMap map = MapOf(mapHandle);
            Insert(map.GraphicLayers, map, mapLayerHandle, index);
            return true;
        }

        internal static bool Map_ReplaceMapLayer(IntPtr mapHandle, IntPtr mapLayerHandle, int index)
        {
            CoreMap map = MapOf(mapHandle);
            map.Layers[index] = CoreHandles.Of<CoreMapLayer>(mapLayerHandle);
            map.Invalidate();
            return true;
        }

        internal static bool Map_ReplaceGraphicLayer(IntPtr mapHandle, IntPtr mapLayerHandle, int index)
        {
            CoreMap map = MapOf(mapHandle);
            map.GraphicLayers[index] = CoreHandles.Of<CoreMapLayer>(mapLayerHandle);
            map.Invalidate();
            return true;
        }

        internal static void Map_RemoveMapLayer(IntPtr mapHandle, int index)
        {
            CoreMap map = MapOf(mapHandle);
            map.Layers.RemoveAt(index);
            map.Invalidate();
        }

        internal static void Map_RemoveGraphicLayer(IntPtr mapHandle, int index)
        {
            CoreMap map = MapOf(mapHandle);
            map.GraphicLayers.RemoveAt(index);
            map.Invalidate();
        }

        internal static void Map_ClearMapLayers(IntPtr mapHandle)
        {
            CoreMap map = MapOf(mapHandle);
            map.Layers.Clear();
            map.Invalidate();
        }

        internal static void Map_ClearGraphicLayers(IntPtr mapHandle)
        {
            CoreMap map = MapOf(mapHandle);
            map.GraphicLayers.Clear();
            map.Invalidate();
        }

        #endregion

        #region Conversions

        internal static Point Map_ConvertPointToScreen(IntPtr mapHandle, double x, double y)
        {
            return MapOf(mapHandle).ToScreen(x, y, true);
        }

        internal static void Map_ConvertPointToScreen(IntPtr mapHandle, ref Point point, ref double x, ref double y)
        {
            point = MapOf(mapHandle).ToScreen(x, y, true);
        }

        internal static Coordinate Map_ConvertPointToMap(IntPtr mapHandle, Point screenPoint)
        {
            return MapOf(mapHandle).ToMap(screenPoint.X, screenPoint.Y, true);
        }

        internal static Rectangle Map_ConvertRectToScreen(IntPtr mapHandle, Envelope extent)
        {
            return MapOf(mapHandle).ToScreen(extent, true);
        }

        internal static void Map_ConvertRectToScreen(IntPtr mapHandle, CoreEnvelope rect, Envelope extent, bool useRotation)
        {
            Rectangle rectangle = MapOf(mapHandle).ToScreen(extent, useRotation);
            rect.MinX = rectangle.Left;
            rect.MinY = rectangle.Top;
            rect.MaxX = rectangle.Right;
            rect.MaxY = rectangle.Bottom;
        }

        internal static Envelope Map_ConvertRectToMap(IntPtr mapHandle, Rectangle screenExtent)
        {
            return MapOf(mapHandle).ToMap(screenExtent, true);
        }

        internal static void Map_ConvertRectToMap(IntPtr mapHandle, Envelope extent, CoreEnvelope rect, bool useRotation)
        {
            extent.Initialize(MapOf(mapHandle).ToMap(rect.ToRectangle(), useRotation));
        }

        internal static double Map_ConvertDistanceToMap(IntPtr mapHandle, int screenDistance)
        {
            return MapOf(mapHandle).ToMap(screenDistance);
        }

        internal static void Map_ConvertDistanceToMap(IntPtr mapHandle, ref double distance, int screenDistance)
        {
            distance = MapOf(mapHandle).ToMap(screenDistance);
        }

        internal static int Map_ConvertDistanceToScreen(IntPtr mapHandle, double mapDistance)
        {
            return MapOf(mapHandle).ToScreen(mapDistance);
        }

        internal static int Map_ConvertDistanceToScreen(IntPtr mapHandle, ref double distance)
        {
            return MapOf(mapHandle).ToScreen(distance);
        }

        #endregion

        #region The map's image

        internal static bool Map_FetchOffscreenImage(IntPtr nativeMap, IntPtr scan0, int stride, int width, int height, bool includeGraphicLayers)
        {
            return MapOf(nativeMap).CopyTo(scan0, stride, width, height, PixelFormat.Format32bppArgb, false);
        }

        internal static void Map_ReplaceOffscreenImage(IntPtr nativeMap, IntPtr scan0, int stride, int width, int height, int transparency)
        {
            MapOf(nativeMap).ReplaceFrom(scan0, stride, width, height, transparency);
        }

        internal static Bitmap Map_CopyOffscreenImage(IntPtr mapHandle)
        {
            Bitmap image = MapOf(mapHandle).Image;
            return image == null ? null : (Bitmap)image.Clone();
        }

        /// <summary>
        /// The WPF map's form: the image goes into its back buffer, of the map's size in 24-bit
        /// blue-green-red pixels.
        /// </summary>
        internal static void Map_CopyOffscreenImage(IntPtr mapHandle, IntPtr buffer, int stride, int backgroundArgb, CoreEnvelope rect, bool useRotation)
        {
            CoreMap map = MapOf(mapHandle);
            map.CopyTo(buffer, stride, map.Size.Width, map.Size.Height, PixelFormat.Format24bppRgb);
        }

        /// <summary>
        /// Draws the image on a device context (one that a System.Drawing Graphics gave out).
        /// </summary>
        internal static void Map_DrawOffscreenImage(IntPtr mapHandle, IntPtr hdc, ref Point offset, CoreEnvelope rect)
        {
            Bitmap image = MapOf(mapHandle).Image;
            if (image == null || hdc == IntPtr.Zero)
            {
                return;
            }
            Rectangle area = rect == null ? new Rectangle(Point.Empty, image.Size) : rect.ToRectangle();
            WindowsApi.DrawImage(hdc, image, new Rectangle(area.X + offset.X, area.Y + offset.Y, area.Width, area.Height), area);
        }

        internal static IntPtr Map_CreateCanvas(IntPtr mapHandle, bool useExtended)
        {
            Bitmap image = MapOf(mapHandle).Image;
            return image == null ? IntPtr.Zero : CoreHandles.New(new CoreCanvas((Bitmap)image.Clone(), true));
        }

        internal static IntPtr Map_CreateImageCopy(IntPtr mapHandle, CoreEnvelope rect, bool useExtended)
        {
            Bitmap image = MapOf(mapHandle).Image;
            if (image == null)
            {
                return IntPtr.Zero;
            }
            Rectangle area = rect == null ? new Rectangle(Point.Empty, image.Size) : Rectangle.Intersect(rect.ToRectangle(), new Rectangle(Point.Empty, image.Size));
            return area.Width <= 0 || area.Height <= 0 ? IntPtr.Zero : CoreHandles.New(new CoreImage(image.Clone(area, PixelFormat.Format32bppArgb)));
        }

        #endregion

        #endregion

        #region Map layers

        private static MapLayerHandle NewMapLayer(CoreMapLayer layer)
        {
            return CoreHandles.New(layer);
        }

        internal static MapLayerHandle ExternalMapLayer_Create(DrawCallback drawHandler)
        {
            return NewMapLayer(new CoreMapLayer { Draw = drawHandler });
        }

        internal static MapLayerHandle ExternalMapLayer_Create(IntPtr mapHandle, ExternalMapLayerDrawHandler drawHandler)
        {
            return NewMapLayer(new CoreMapLayer { DrawOnCanvas = drawHandler });
        }

        internal static MapLayerHandle ColorizingMapLayer_Create(CoreColor color)
        {
            return NewMapLayer(new CoreMapLayer { Color = color.ToColor() });
        }

        /// <summary>
        /// A map layer showing a layer of a 9.3 cache; the native renderer drew its features, so
        /// it draws nothing here.
        /// </summary>
        internal static MapLayerHandle MapLayer_Create(IntPtr layerHandle, IntPtr mapHandle)
        {
            CoreLayer layer = CoreHandles.Of<CoreLayer>(layerHandle);
            return NewMapLayer(new CoreMapLayer { Source = layer, Visible = layer.Schema.Visible, Transparency = layer.Schema.Transparency, MinScale = layer.Schema.MinScale, MaxScale = layer.Schema.MaxScale });
        }

        /// <summary>
        /// The map layer of a 10.x cache: one map layer for each of its layers.
        /// </summary>
        internal static IntPtr GroupMapLayer_CreateFromMobileCache(IntPtr nativeHandle)
        {
            CoreCache cache = CoreHandles.Of<CoreCache>(nativeHandle);
            CoreMapLayer group = new CoreMapLayer { Children = new System.Collections.Generic.List<CoreMapLayer>() };
            foreach (CoreLayer layer in cache.Layers)
            {
                group.Children.Add(new CoreMapLayer { Source = layer, Visible = layer.Schema.Visible, Transparency = layer.Schema.Transparency, MinScale = layer.Schema.MinScale, MaxScale = layer.Schema.MaxScale });
            }
            return CoreHandles.New(group);
        }

        internal static int GroupMapLayer_GetMapLayerCount(IntPtr nativeHandle)
        {
            CoreMapLayer group = CoreHandles.Of<CoreMapLayer>(nativeHandle);
            return group.Children == null ? 0 : group.Children.Count;
        }

        internal static IntPtr GroupMapLayer_GetMapLayer(IntPtr nativeHandle, int layerIndex)
        {
            return CoreHandles.New(CoreHandles.Of<CoreMapLayer>(nativeHandle).Children[layerIndex]);
        }

        private static CoreMapLayer MapLayerOf(IntPtr mapLayerHandle)
        {
            return CoreHandles.Of<CoreMapLayer>(mapLayerHandle);
        }

        internal static void MapLayer_Release(IntPtr mapLayerHandle)
        {
            CoreHandles.Release(mapLayerHandle);
        }

        internal static void SupportPartialRedraw(IntPtr mapLayerHandle, bool supportPartialRedraw)
        {
            MapLayerOf(mapLayerHandle).PartialRedraw = supportPartialRedraw;
        }

        internal static void MapLayer_SetVisibility(IntPtr mapLayerHandle, bool visible)
        {
            MapLayerOf(mapLayerHandle).Visible = visible;
        }

        internal static bool MapLayer_GetVisibility(IntPtr mapLayerHandle)
        {
            return MapLayerOf(mapLayerHandle).Visible;
        }

        internal static void MapLayer_SetTransparency(IntPtr mapLayerHandle, short transparency)
        {
            MapLayerOf(mapLayerHandle).Transparency = transparency;
        }

        internal static short MapLayer_GetTransparency(IntPtr mapLayerHandle)
        {
            return MapLayerOf(mapLayerHandle).Transparency;
        }

        internal static void MapLayer_SetMinScale(IntPtr mapLayerHandle, ref double minScale)
        {
            MapLayerOf(mapLayerHandle).MinScale = minScale;
        }

        internal static double MapLayer_GetMinScale(IntPtr nativeHandle)
        {
            return MapLayerOf(nativeHandle).MinScale;
        }

        internal static void MapLayer_SetMaxScale(IntPtr mapLayerHandle, ref double maxScale)
        {
            MapLayerOf(mapLayerHandle).MaxScale = maxScale;
        }

        internal static double MapLayer_GetMaxScale(IntPtr nativeHandle)
        {
            return MapLayerOf(nativeHandle).MaxScale;
        }

        internal static bool MapLayer_InScaleRange(IntPtr mapLayerHandle, ref double scale)
        {
            return MapLayerOf(mapLayerHandle).InScaleRange(scale);
        }

        internal static void MapLayer_SetDisplayExpression(IntPtr mapLayerHandle, string expression)
        {
            MapLayerOf(mapLayerHandle).DisplayExpression = expression ?? string.Empty;
        }

        internal static string MapLayer_GetDisplayExpression(IntPtr nativeHandle)
        {
            return MapLayerOf(nativeHandle).DisplayExpression;
        }

        /// <summary>
        /// Whether a layer made from a cache has features in the extent.
        /// </summary>
        internal static bool MapLayer_Intersects(IntPtr mapLayerHandle, Envelope extent)
        {
            CoreMapLayer layer = MapLayerOf(mapLayerHandle);
            if (layer.Children != null)
            {
                return layer.Children.Exists(child => child.Source != null && child.Source.Select(EditState.Current, extent, null, null).Count > 0);
            }
            return layer.Source == null || layer.Source.Select(EditState.Current, extent, null, null).Count > 0;
        }

        #endregion

        #region Canvas

        private static CoreCanvas CanvasOf(IntPtr canvasHandle)
        {
            return CoreHandles.Of<CoreCanvas>(canvasHandle);
        }

        internal static void Canvas_AddRef(IntPtr canvasHandle)
        {
            CoreHandles.AddRef(canvasHandle);
        }

        internal static void Canvas_Release(IntPtr canvasHandle)
        {
            CoreHandles.Release(canvasHandle);
        }

        internal static int Canvas_GetWidth(IntPtr canvasHandle)
        {
            return CanvasOf(canvasHandle).Bitmap.Width;
        }

        internal static int Canvas_GetHeight(IntPtr canvasHandle)
        {
            return CanvasOf(canvasHandle).Bitmap.Height;
        }

        internal static IntPtr Canvas_GetGDIHandle(IntPtr canvasHandle)
        {
            CoreCanvas canvas = CoreHandles.Get<CoreCanvas>(canvasHandle);
            return canvas == null ? IntPtr.Zero : canvas.DeviceContext;
        }

        internal static IntPtr Canvas_GetImage(IntPtr canvasHandle)
        {
            return CoreHandles.New(new CoreImage((Bitmap)CanvasOf(canvasHandle).Bitmap.Clone()));
        }

        internal static void Canvas_SetPen(IntPtr canvasHandle, IntPtr penHandle)
        {
            CorePen pen = CoreHandles.Get<CorePen>(penHandle);
            CanvasOf(canvasHandle).Pen = pen == null ? null : new CorePen { Color = pen.Color, Width = pen.Width };
        }

        internal static void Canvas_SetBrush(IntPtr canvasHandle, IntPtr brushHandle)
        {
            BrushColor brush = CoreHandles.Get<BrushColor>(brushHandle);
            CanvasOf(canvasHandle).Brush = brush == null ? (Color?)null : brush.Color;
        }

        internal static void Canvas_SetFont(IntPtr canvasHandle, IntPtr fontHandle)
        {
            CanvasOf(canvasHandle).Font = CoreHandles.Get<CoreFont>(fontHandle);
        }

        internal static void Canvas_SetTextColor(IntPtr canvasHandle, CoreColor textColor)
        {
            CanvasOf(canvasHandle).TextColor = textColor.ToColor();
        }

        internal static void Canvas_SetEdgeColor(IntPtr canvasHandle, CoreColor edgeColor)
        {
            CanvasOf(canvasHandle).EdgeColor = edgeColor.ToColor();
        }

        internal static bool Canvas_MeasureText(IntPtr canvasHandle, string text, ref Size size)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            using (System.Drawing.Font font = canvas.CreateFont())
            {
                size = Size.Ceiling(canvas.Graphics.MeasureString(text ?? string.Empty, font));
            }
            return true;
        }

        internal static bool Canvas_DrawText(IntPtr canvasHandle, string text, ref Point point)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            using (System.Drawing.Font font = canvas.CreateFont())
            using (SolidBrush brush = new SolidBrush(canvas.TextColor))
            {
                GraphicsState state = canvas.Graphics.Save();
                canvas.Graphics.TranslateTransform(point.X, point.Y);
                if (canvas.Font != null && canvas.Font.Angle != 0)
                {
                    canvas.Graphics.RotateTransform(-canvas.Font.Angle);
                }
                if (canvas.EdgeColor.A != 0)
                {
                    using (SolidBrush edge = new SolidBrush(canvas.EdgeColor))
                    {
                        foreach (Point shift in new[] { new Point(-1, 0), new Point(1, 0), new Point(0, -1), new Point(0, 1) })
                        {
                            canvas.Graphics.DrawString(text, font, edge, shift.X, shift.Y);
                        }
                    }
                }
                canvas.Graphics.DrawString(text, font, brush, 0, 0);
                canvas.Graphics.Restore(state);
            }
            return true;
        }

        internal static bool Canvas_FillRectangle(IntPtr canvasHandle, CoreEnvelope rect)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            return canvas.Fill(brush => canvas.Graphics.FillRectangle(brush, rect.ToRectangle()));
        }

        internal static bool Canvas_DrawRectangle(IntPtr canvasHandle, CoreEnvelope rect)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            return canvas.Stroke(pen => canvas.Graphics.DrawRectangle(pen, rect.ToRectangle()));
        }

        internal static bool Canvas_FillEllipse(IntPtr canvasHandle, CoreEnvelope rect)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            return canvas.Fill(brush => canvas.Graphics.FillEllipse(brush, rect.ToRectangle()));
        }

        internal static bool Canvas_DrawEllipse(IntPtr canvasHandle, CoreEnvelope rect)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            return canvas.Stroke(pen => canvas.Graphics.DrawEllipse(pen, rect.ToRectangle()));
        }

        internal static bool Canvas_DrawLine(IntPtr canvasHandle, ref Point start, ref Point end)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            Point from = start, to = end;
            return canvas.Stroke(pen => canvas.Graphics.DrawLine(pen, from, to));
        }

        private static Point[] Take(Point[] points, int count)
        {
            Point[] taken = new Point[Math.Max(0, Math.Min(count, points.Length))];
            Array.Copy(points, taken, taken.Length);
            return taken;
        }

        internal static bool Canvas_DrawPolyline(IntPtr canvasHandle, Point[] points, int count)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            Point[] line = Take(points, count);
            return line.Length > 1 && canvas.Stroke(pen => canvas.Graphics.DrawLines(pen, line));
        }

        internal static bool Canvas_FillPolygon(IntPtr canvasHandle, Point[] points, int count)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            Point[] polygon = Take(points, count);
            return polygon.Length > 2 && canvas.Fill(brush => canvas.Graphics.FillPolygon(brush, polygon));
        }

        internal static bool Canvas_DrawPolygon(IntPtr canvasHandle, Point[] points, int count)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            Point[] polygon = Take(points, count);
            return polygon.Length > 1 && canvas.Stroke(pen => canvas.Graphics.DrawPolygon(pen, polygon));
        }

        internal static bool Canvas_FillSuperPolygon(IntPtr canvasHandle, IntPtr superPolygonHandle)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            using (GraphicsPath path = CoreHandles.Of<CoreSuperPolygon>(superPolygonHandle).ToPath())
            {
                return canvas.Fill(brush => canvas.Graphics.FillPath(brush, path));
            }
        }

        internal static bool Canvas_DrawSuperPolygon(IntPtr canvasHandle, IntPtr superPolygonHandle)
        {
            CoreCanvas canvas = CanvasOf(canvasHandle);
            using (GraphicsPath path = CoreHandles.Of<CoreSuperPolygon>(superPolygonHandle).ToPath())
            {
                return canvas.Stroke(pen => canvas.Graphics.DrawPath(pen, path));
            }
        }

        internal static bool Canvas_DrawOpaqueImage(IntPtr canvasHandle, IntPtr rgbImageHandle, CoreEnvelope srcRect, ref Point dstOffset)
        {
            Bitmap image = CoreHandles.Of<CoreImage>(rgbImageHandle).Bitmap;
            Rectangle source = srcRect == null ? new Rectangle(Point.Empty, image.Size) : srcRect.ToRectangle();
            CanvasOf(canvasHandle).Graphics.DrawImage(image, new Rectangle(dstOffset, source.Size), source, GraphicsUnit.Pixel);
            return true;
        }

        /// <summary>
        /// Draws the image leaving out the pixels of the key color.
        /// </summary>
        internal static bool Canvas_DrawKeyedImage(IntPtr canvasHandle, IntPtr rgbImageHandle, CoreEnvelope srcRect, CoreColor keyColor, ref Point dstOffset)
        {
            Bitmap image = CoreHandles.Of<CoreImage>(rgbImageHandle).Bitmap;
            Rectangle source = srcRect == null ? new Rectangle(Point.Empty, image.Size) : srcRect.ToRectangle();
            using (ImageAttributes attributes = new ImageAttributes())
            {
                Color key = keyColor.ToColor();
                attributes.SetColorKey(key, key);
                CanvasOf(canvasHandle).Graphics.DrawImage(image, new Rectangle(dstOffset, source.Size), source.X, source.Y, source.Width, source.Height, GraphicsUnit.Pixel, attributes);
            }
            return true;
        }

        #endregion

        #region Pens, brushes, fonts, polygons

        /// <summary>
        /// The color a brush handle stands for.
        /// </summary>
        private sealed class BrushColor
        {
            internal Color Color;
        }

        internal static PenHandle Pen_Create(CoreColor color, ref float width, IntPtr segmentorHandle)
        {
            return new PenHandle(CoreHandles.New(new CorePen { Color = color.ToColor(), Width = width }));
        }

        internal static void Pen_Release(IntPtr penHandle)
        {
            CoreHandles.Release(penHandle);
        }

        internal static BrushHandle Brush_Create(CoreColor color)
        {
            return new BrushHandle(CoreHandles.New(new BrushColor { Color = color.ToColor() }));
        }

        internal static void Brush_Release(IntPtr brushHandle)
        {
            CoreHandles.Release(brushHandle);
        }

        internal static FontHandle Font_Create(string face, ref float height, bool bold, bool italic, bool underline, bool strikeout, ref float angle)
        {
            FontStyle style = (bold ? FontStyle.Bold : 0) | (italic ? FontStyle.Italic : 0) | (underline ? FontStyle.Underline : 0) | (strikeout ? FontStyle.Strikeout : 0);
            return new FontHandle(CoreHandles.New(new CoreFont { Face = face, Height = height, Style = style, Angle = angle }));
        }

        internal static void Font_Release(IntPtr fontHandle)
        {
            CoreHandles.Release(fontHandle);
        }

        internal static SuperPolygonHandle SuperPolygon_Create()
        {
            return new SuperPolygonHandle(CoreHandles.New(new CoreSuperPolygon()));
        }

        internal static bool SuperPolygon_AddPart(IntPtr polygonHandle, Point[] points, int count)
        {
            CoreHandles.Of<CoreSuperPolygon>(polygonHandle).Parts.Add(Take(points, count));
            return true;
        }

        internal static void SuperPolygon_Release(IntPtr polygonHandle)
        {
            CoreHandles.Release(polygonHandle);
        }

        #endregion

        #region Images

        internal static IntPtr ColorImage_Create(ref Size size)
        {
            return CoreHandles.New(new CoreImage(new Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height), PixelFormat.Format32bppArgb)));
        }

        internal static IntPtr ColorImage_CreateFromHBitmap(IntPtr bitmapHandle)
        {
            return CoreHandles.New(new CoreImage(System.Drawing.Image.FromHbitmap(bitmapHandle)));
        }

        internal static IntPtr ColorImage_Clone(IntPtr rgbImageHandle)
        {
            return CoreHandles.New(new CoreImage((Bitmap)CoreHandles.Of<CoreImage>(rgbImageHandle).Bitmap.Clone()));
        }

        internal static IntPtr ColorImage_Scale(IntPtr rgbImageHandle, CoreEnvelope srcRect, ref Size dstSize)
        {
            Bitmap image = CoreHandles.Of<CoreImage>(rgbImageHandle).Bitmap;
            Rectangle source = srcRect == null ? new Rectangle(Point.Empty, image.Size) : srcRect.ToRectangle();
            if (dstSize.Width <= 0 || dstSize.Height <= 0 || source.Width <= 0 || source.Height <= 0)
            {
                return IntPtr.Zero;
            }
            Bitmap scaled = new Bitmap(dstSize.Width, dstSize.Height, PixelFormat.Format32bppArgb);
            using (Graphics graphics = Graphics.FromImage(scaled))
            {
                graphics.DrawImage(image, new Rectangle(Point.Empty, dstSize), source, GraphicsUnit.Pixel);
            }
            return CoreHandles.New(new CoreImage(scaled));
        }

        internal static bool ColorImage_FillColor(IntPtr rgbImageHandle, CoreColor color, CoreEnvelope rect)
        {
            Bitmap image = CoreHandles.Of<CoreImage>(rgbImageHandle).Bitmap;
            using (Graphics graphics = Graphics.FromImage(image))
            using (SolidBrush brush = new SolidBrush(color.ToColor()))
            {
                graphics.CompositingMode = CompositingMode.SourceCopy;
                graphics.FillRectangle(brush, rect == null ? new Rectangle(Point.Empty, image.Size) : rect.ToRectangle());
            }
            return true;
        }

        internal static void Image_AddRef(IntPtr imageHandle)
        {
            CoreHandles.AddRef(imageHandle);
        }

        internal static void Image_Release(IntPtr imageHandle)
        {
            CoreHandles.Release(imageHandle);
        }

        internal static int Image_GetWidth(IntPtr imageHandle)
        {
            return CoreHandles.Of<CoreImage>(imageHandle).Bitmap.Width;
        }

        internal static int Image_GetHeight(IntPtr imageHandle)
        {
            return CoreHandles.Of<CoreImage>(imageHandle).Bitmap.Height;
        }

        /// <summary>
        /// A bitmap handle of the image, for Image.FromHbitmap.
        /// </summary>
        internal static IntPtr Image_GetGDIHandle(IntPtr imageHandle)
        {
            return CoreHandles.Of<CoreImage>(imageHandle).Bitmap.GetHbitmap();
        }

        #endregion
    }
}
