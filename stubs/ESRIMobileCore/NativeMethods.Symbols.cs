// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// renderers, symbols and paint operations as the cache schema holds them, legend swatches (a
// symbol drawn plainly with System.Drawing), and the tiles of the raster layers of a 9.3 cache.
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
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
        #region Renderers (10.x schema)

        private static RendererData RendererOf(IntPtr handle)
        {
            return CoreHandles.Of<RendererData>(handle);
        }

        /// <summary>
        /// A layer without a renderer has a type that no renderer class takes.
        /// </summary>
        internal static RendererType RendererSchema_GetType(IntPtr hndRendererSchema)
        {
            RendererData renderer = CoreHandles.Get<RendererData>(hndRendererSchema);
            return renderer == null ? (RendererType)(-1) : (RendererType)renderer.Type;
        }

        internal static int RendererSchema_GetSymbolSchemaCount(IntPtr nativeHandle)
        {
            return RendererOf(nativeHandle).Symbols.Count;
        }

        internal static IntPtr RendererSchema_GetSymbolSchema(IntPtr nativeHandle, int iRendererSymbol)
        {
            return CoreHandles.New(RendererOf(nativeHandle).Symbols[iRendererSymbol]);
        }

        internal static string RendererSchema_GetSymbolLabel(IntPtr nativeHandle, int iRendererSymbol)
        {
            return RendererOf(nativeHandle).Symbols[iRendererSymbol].Label;
        }

        internal static void RendererSchema_Release(IntPtr rendererSchemaHandle)
        {
            CoreHandles.Release(rendererSchemaHandle);
        }

        internal static int UniqueValueRendererSchema_GetFieldCount(IntPtr nativeHandle)
        {
            return RendererOf(nativeHandle).Fields.Count;
        }

        internal static string UniqueValueRendererSchema_GetFieldName(IntPtr nativeHandle, int x)
        {
            return RendererOf(nativeHandle).Fields[x];
        }

        internal static string UniqueValueRendererSchema_GetFieldDelimiter(IntPtr rendererSchemaHandle)
        {
            return RendererOf(rendererSchemaHandle).FieldDelimiter;
        }

        internal static int UniqueValueRendererSchema_GetDefaultSymbolSchemaIndex(IntPtr rendererSchemaHandle)
        {
            return RendererOf(rendererSchemaHandle).DefaultSymbol;
        }

        internal static int UniqueValueRendererSchema_GetSymbolKeySymbolIndexPairCount(IntPtr nativeHandle)
        {
            return RendererOf(nativeHandle).Keys.Count;
        }

        internal static string UniqueValueRendererSchema_GetSymbolKey(IntPtr nativeHandle, int i)
        {
            return RendererOf(nativeHandle).Keys[i].Key;
        }

        internal static int UniqueValueRendererSchema_GetSymbolIndex(IntPtr nativeHandle, int i)
        {
            return RendererOf(nativeHandle).Keys[i].Value;
        }

        internal static int ClassBreaksRendererSchema_GetBreakCount(IntPtr nativeHandle)
        {
            return RendererOf(nativeHandle).Breaks.Count;
        }

        internal static void ClassBreaksRendererSchema_QueryBreakValues(IntPtr nativeHandle, double[] breaks)
        {
            List<double> values = RendererOf(nativeHandle).Breaks;
            for (int i = 0; i < breaks.Length && i < values.Count; i++)
            {
                breaks[i] = values[i];
            }
        }

        internal static void ClassBreaksRendererSchema_GetMinBreakValue(IntPtr rendererSchemaHandle, ref double minBreakValue)
        {
            minBreakValue = RendererOf(rendererSchemaHandle).MinValue;
        }

        /// <summary>
        /// The position of the classified field among the layer's fields.
        /// </summary>
        internal static int ClassBreaksRendererSchema_GetFieldID(IntPtr rendererSchemaHandle)
        {
            RendererData renderer = RendererOf(rendererSchemaHandle);
            return renderer.Fields.Count == 0 ? -1 : FieldPosition(renderer, renderer.Fields[0]);
        }

        private static int FieldPosition(RendererData renderer, string field)
        {
            return renderer.Layer == null ? -1 : renderer.Layer.IndexOf(field);
        }

        #endregion

        #region Renderers (9.3 feature layer)

        internal static RendererHandle FeatureLayer_GetRenderer(IntPtr featureLayerHandle)
        {
            return CoreHandles.New(LayerOf(featureLayerHandle).Schema.Renderer);
        }

        internal static RendererType Renderer_GetType(IntPtr rendererHandle)
        {
            return RendererSchema_GetType(rendererHandle);
        }

        internal static int Renderer_GetSymbolCount(IntPtr rendererHandle)
        {
            return RendererOf(rendererHandle).Symbols.Count;
        }

        internal static void Renderer_Release(IntPtr rendererHandle)
        {
            CoreHandles.Release(rendererHandle);
        }

        internal static int UniqueValueRenderer_GetFieldCount(IntPtr rendererHandle)
        {
            return RendererOf(rendererHandle).Fields.Count;
        }

        internal static void UniqueValueRenderer_QueryFields(IntPtr rendererHandle, int[] fieldIndexes)
        {
            RendererData renderer = RendererOf(rendererHandle);
            for (int i = 0; i < fieldIndexes.Length && i < renderer.Fields.Count; i++)
            {
                fieldIndexes[i] = FieldPosition(renderer, renderer.Fields[i]);
            }
        }

        internal static string UniqueValueRenderer_GetFieldDelimiter(IntPtr rendererHandle)
        {
            return RendererOf(rendererHandle).FieldDelimiter;
        }

        private sealed class SymbolMapIterator
        {
            internal RendererData Renderer;
            internal int Position = -1;
        }

        internal static SymbolMapIteratorHandle UniqueValueRenderer_CreateSymbolMapIterator(IntPtr rendererHandle)
        {
            return CoreHandles.New(new SymbolMapIterator { Renderer = RendererOf(rendererHandle) });
        }

        /// <summary>
        /// The next value and its symbol's index; an index below zero at the end.
        /// </summary>
        internal static string SymbolMapIterator_GetNext(IntPtr iteratorHandle, ref int index)
        {
            SymbolMapIterator iterator = CoreHandles.Of<SymbolMapIterator>(iteratorHandle);
            iterator.Position++;
            if (iterator.Position >= iterator.Renderer.Keys.Count)
            {
                index = -1;
                return null;
            }
            index = iterator.Renderer.Keys[iterator.Position].Value;
            return iterator.Renderer.Keys[iterator.Position].Key;
        }

        internal static void SymbolMapIterator_Delete(IntPtr iteratorHandle)
        {
            CoreHandles.Release(iteratorHandle);
        }

        internal static int ClassBreaksRenderer_GetBreakCount(IntPtr rendererHandle)
        {
            return ClassBreaksRendererSchema_GetBreakCount(rendererHandle);
        }

        internal static void ClassBreaksRenderer_QueryBreaks(IntPtr rendererHandle, double[] breaks)
        {
            ClassBreaksRendererSchema_QueryBreakValues(rendererHandle, breaks);
        }

        internal static void ClassBreaksRenderer_GetMinBreak(IntPtr rendererHandle, ref double initialBreak)
        {
            ClassBreaksRendererSchema_GetMinBreakValue(rendererHandle, ref initialBreak);
        }

        internal static int ClassBreaksRenderer_GetFieldIndex(IntPtr rendererHandle)
        {
            return ClassBreaksRendererSchema_GetFieldID(rendererHandle);
        }

        #endregion

        #region Symbols and paint operations

        internal static int SymbolSchema_GetPaintOpCount(IntPtr symbolHandle)
        {
            return CoreHandles.Of<SymbolData>(symbolHandle).PaintOps.Count;
        }

        internal static IntPtr SymbolSchema_GetPaintOpSchema(IntPtr symbolHandle, int i)
        {
            List<PaintOpData> paintOps = CoreHandles.Of<SymbolData>(symbolHandle).PaintOps;
            return i < paintOps.Count ? CoreHandles.New(paintOps[i]) : IntPtr.Zero;
        }

        private static PaintOpData PaintOpOf(IntPtr handle)
        {
            return CoreHandles.Of<PaintOpData>(handle);
        }

        internal static PaintOpType PaintOpSchema_GetType(IntPtr paintOpHandle)
        {
            PaintOpData paintOp = CoreHandles.Get<PaintOpData>(paintOpHandle);
            return paintOp == null ? 0 : (PaintOpType)paintOp.Type;
        }

        internal static Color PolygonPaintOpSchema_GetFillColor(IntPtr paintOpHandle)
        {
            return Color.FromArgb(PaintOpOf(paintOpHandle).Color);
        }

        internal static Color PolylinePaintOpSchema_GetLineColor(IntPtr paintOpHandle)
        {
            return Color.FromArgb(PaintOpOf(paintOpHandle).Color);
        }

        internal static float PolylinePaintOpSchema_GetPenSize(IntPtr paintOpHandle)
        {
            return PaintOpOf(paintOpHandle).Size;
        }

        internal static string AnnotationTextPaintOpSchema_GetFaceName(IntPtr paintOpHandle)
        {
            return PaintOpOf(paintOpHandle).FaceName;
        }

        internal static float AnnotationTextPaintOpSchema_GetFontSize(IntPtr paintOpHandle)
        {
            return PaintOpOf(paintOpHandle).Size;
        }

        internal static Color AnnotationTextPaintOpSchema_GetTextColor(IntPtr paintOpHandle)
        {
            return Color.FromArgb(PaintOpOf(paintOpHandle).Color);
        }

        internal static void AnnotationTextPaintOpSchema_QueryFontFlags(IntPtr paintOpHandle, ref bool bold, ref bool italic, ref bool underline, ref bool strikeout)
        {
            PaintOpData paintOp = PaintOpOf(paintOpHandle);
            bold = paintOp.Bold;
            italic = paintOp.Italic;
            underline = paintOp.Underline;
            strikeout = paintOp.Strikeout;
        }

        internal static Point ImageMarkerPaintOpSchema_GetAnchorPoint(IntPtr paintOpHandle)
        {
            PaintOpData paintOp = PaintOpOf(paintOpHandle);
            return new Point(paintOp.AnchorX, paintOp.AnchorY);
        }

        internal static Bitmap ImageMarkerPaintOpSchema_GetImageData(IntPtr paintOpHandle)
        {
            byte[] image = PaintOpOf(paintOpHandle).Image;
            return image == null ? null : new Bitmap(new MemoryStream(image));
        }

        #endregion

        #region Swatches

        internal static void FeatureSource_QueryRecommendedSwatchSize(IntPtr nativeHandle, ref Size result)
        {
            result = RecommendedSwatchSize(LayerOf(nativeHandle).Schema);
        }

        internal static void FeatureLayer_QueryRecommendedSwatchSize(IntPtr featureLayerHandle, ref Size size)
        {
            size = RecommendedSwatchSize(LayerOf(featureLayerHandle).Schema);
        }

        /// <summary>
        /// Large enough for the biggest picture marker, and at least 16 by 16.
        /// </summary>
        private static Size RecommendedSwatchSize(LayerSchema schema)
        {
            Size size = new Size(16, 16);
            if (schema.Renderer == null)
            {
                return size;
            }
            foreach (PaintOpData paintOp in schema.Renderer.Symbols.SelectMany(s => s.PaintOps))
            {
                int extent = (int)Math.Ceiling(paintOp.Size);
                if (paintOp.Type == (int)PaintOpType.ImageMarker && paintOp.Image != null)
                {
                    using (Bitmap image = new Bitmap(new MemoryStream(paintOp.Image)))
                    {
                        size = new Size(Math.Max(size.Width, image.Width), Math.Max(size.Height, image.Height));
                    }
                }
                else if (paintOp.Type != (int)PaintOpType.Stroke && paintOp.Type != (int)PaintOpType.Fill)
                {
                    size = new Size(Math.Max(size.Width, extent), Math.Max(size.Height, extent));
                }
            }
            return size;
        }

        internal static int FeatureLayer_GetSymbolCount(IntPtr featureLayerHandle)
        {
            RendererData renderer = LayerOf(featureLayerHandle).Schema.Renderer;
            return renderer == null ? 0 : renderer.Symbols.Count;
        }

        internal static string FeatureLayer_GetSymbolLabel(IntPtr featureLayerHandle, int index)
        {
            return LayerOf(featureLayerHandle).Schema.Renderer.Symbols[index].Label;
        }

        internal static IntPtr FeatureLayer_GetSwatch(IntPtr featureLayerHandle, int index, CoreColor bkColor, ref Size size, bool antialias)
        {
            return CoreHandles.New(new CoreImage(DrawSwatch(LayerOf(featureLayerHandle).Schema, index, size, bkColor.ToColor(), antialias)));
        }

        internal static Bitmap FeatureSource_GetSwatch(IntPtr featureSourceHandle, int index, Size size, Color backgroundColor, bool useAntialiasing)
        {
            return DrawSwatch(LayerOf(featureSourceHandle).Schema, index, size, backgroundColor, useAntialiasing);
        }

        /// <summary>
        /// The symbol drawn on the background: a fill over the area, a stroke along it (a line for
        /// a line layer), markers and text in the middle.
        /// </summary>
        private static Bitmap DrawSwatch(LayerSchema schema, int index, Size size, Color background, bool antialias)
        {
            Bitmap bitmap = new Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height), PixelFormat.Format32bppArgb);
            using (Graphics graphics = Graphics.FromImage(bitmap))
            {
                graphics.Clear(background);
                graphics.SmoothingMode = antialias ? System.Drawing.Drawing2D.SmoothingMode.AntiAlias : System.Drawing.Drawing2D.SmoothingMode.None;
                if (schema.Renderer == null || index < 0 || index >= schema.Renderer.Symbols.Count)
                {
                    return bitmap;
                }
                Rectangle area = new Rectangle(1, 1, bitmap.Width - 3, bitmap.Height - 3);
                Point center = new Point(bitmap.Width / 2, bitmap.Height / 2);
                foreach (PaintOpData paintOp in schema.Renderer.Symbols[index].PaintOps)
                {
                    Color color = Color.FromArgb(paintOp.Color);
                    int radius = Math.Max(1, (int)(paintOp.Size / 2));
                    Rectangle marker = new Rectangle(center.X - radius, center.Y - radius, radius * 2, radius * 2);
                    using (SolidBrush brush = new SolidBrush(color))
                    using (Pen pen = new Pen(color, Math.Max(1f, paintOp.Size)))
                    {
                        switch ((PaintOpType)paintOp.Type)
                        {
                            case PaintOpType.Fill:
                                graphics.FillRectangle(brush, area);
                                break;
                            case PaintOpType.Stroke:
                            case PaintOpType.LineMarker:
                                if (schema.GeometryType == (int)GeometryType.Polyline)
                                {
                                    graphics.DrawLine(pen, area.Left, area.Bottom, area.Right, area.Top);
                                }
                                else
                                {
                                    graphics.DrawRectangle(pen, area);
                                }
                                break;
                            case PaintOpType.RectangleMarker:
                            case PaintOpType.AreaMarker:
                                graphics.FillRectangle(brush, marker);
                                break;
                            case PaintOpType.EllipseMarker:
                                graphics.FillEllipse(brush, marker);
                                break;
                            case PaintOpType.ImageMarker:
                                if (paintOp.Image != null)
                                {
                                    using (Bitmap image = new Bitmap(new MemoryStream(paintOp.Image)))
                                    {
                                        graphics.DrawImage(image, center.X - image.Width / 2, center.Y - image.Height / 2, image.Width, image.Height);
                                    }
                                }
                                break;
                            case PaintOpType.Text:
                                using (Font font = new Font(paintOp.FaceName ?? "Arial", Math.Max(1f, paintOp.Size), GraphicsUnit.Pixel))
                                {
                                    graphics.DrawString("Abc", font, brush, area);
                                }
                                break;
                        }
                    }
                }
            }
            return bitmap;
        }

        #endregion

        #region Raster layers of a 9.3 cache

        /// <summary>
        /// The tiles of a raster layer at one level that cover an area: level 0 is the raster's
        /// own resolution, each level above halves it. Tiles are square, TilePixelSize wide.
        /// </summary>
        private sealed class RasterTiles
        {
            internal int Level;
            internal int FirstColumn;
            internal int FirstRow;
            internal int Columns;
            internal int Rows;
            internal double TileSize;
            internal Envelope Extent;
        }

        private const int TilePixelSize = 256;

        internal static int RasterTileInfo_GetTilePixelSize()
        {
            return TilePixelSize;
        }

        internal static void RasterLayer_QueryNativeSize(IntPtr rasterLayerHandle, ref Size size)
        {
            LayerSchema schema = LayerOf(rasterLayerHandle).Schema;
            size = new Size(schema.RasterWidth, schema.RasterHeight);
        }

        private static RasterTiles TilesOf(LayerSchema schema, int level, Envelope area)
        {
            Envelope extent = CacheSchema.ToEnvelope(schema.Extent);
            if (extent.IsEmpty || schema.RasterWidth <= 0)
            {
                return null;
            }
            double tileSize = extent.Width / schema.RasterWidth * TilePixelSize * Math.Pow(2, level);
            Envelope covered = area == null ? extent : new Envelope(area).Clip(extent);
            if (covered == null || covered.IsEmpty)
            {
                return null;
            }
            int firstColumn = (int)Math.Floor((covered.XMin - extent.XMin) / tileSize);
            int firstRow = (int)Math.Floor((extent.YMax - covered.YMax) / tileSize);
            int lastColumn = (int)Math.Ceiling((covered.XMax - extent.XMin) / tileSize) - 1;
            int lastRow = (int)Math.Ceiling((extent.YMax - covered.YMin) / tileSize) - 1;
            return new RasterTiles
            {
                Level = level,
                FirstColumn = firstColumn,
                FirstRow = firstRow,
                Columns = Math.Max(1, lastColumn - firstColumn + 1),
                Rows = Math.Max(1, lastRow - firstRow + 1),
                TileSize = tileSize,
                Extent = extent
            };
        }

        /// <summary>
        /// The tiles for showing the area at the size given: the level whose resolution is the
        /// finest not finer than the size asks for.
        /// </summary>
        internal static IntPtr RasterLayer_CreateRasterTileInfo(IntPtr rasterLayerHandle, Envelope extent, ref Size size)
        {
            LayerSchema schema = LayerOf(rasterLayerHandle).Schema;
            Envelope full = CacheSchema.ToEnvelope(schema.Extent);
            if (full.IsEmpty || schema.RasterWidth <= 0 || size.Width <= 0 || extent == null || extent.IsEmpty)
            {
                return IntPtr.Zero;
            }
            double wanted = extent.Width / size.Width;
            double native = full.Width / schema.RasterWidth;
            int level = wanted <= native ? 0 : (int)Math.Floor(Math.Log(wanted / native, 2));
            return CoreHandles.New(TilesOf(schema, level, extent));
        }

        internal static IntPtr RasterLayer_CreateFullsizeUpdateInfo(IntPtr rasterLayerHandle, int level)
        {
            return CoreHandles.New(TilesOf(LayerOf(rasterLayerHandle).Schema, level, null));
        }

        private static RasterTiles RasterTilesOf(IntPtr handle)
        {
            return CoreHandles.Of<RasterTiles>(handle);
        }

        internal static int RasterTileInfo_GetLevel(IntPtr rasterTileInfoHandle)
        {
            return RasterTilesOf(rasterTileInfoHandle).Level;
        }

        internal static int RasterTileInfo_GetTileXCount(IntPtr rasterTileInfoHandle)
        {
            return RasterTilesOf(rasterTileInfoHandle).Columns;
        }

        internal static int RasterTileInfo_GetTileYCount(IntPtr rasterTileInfoHandle)
        {
            return RasterTilesOf(rasterTileInfoHandle).Rows;
        }

        internal static int RasterTileInfo_TranslateXCoordinate(IntPtr rasterTileInfoHandle, int x)
        {
            return RasterTilesOf(rasterTileInfoHandle).FirstColumn + x;
        }

        internal static int RasterTileInfo_TranslateYCoordinate(IntPtr rasterTileInfoHandle, int y)
        {
            return RasterTilesOf(rasterTileInfoHandle).FirstRow + y;
        }

        /// <summary>
        /// The map extent and pixel size of the tile at the column and row given.
        /// </summary>
        internal static bool RasterTileInfo_QueryTileExtent(IntPtr rasterTileInfoHandle, Envelope extent, ref Size size, ref Point point)
        {
            RasterTiles tiles = RasterTilesOf(rasterTileInfoHandle);
            double xMin = tiles.Extent.XMin + point.X * tiles.TileSize;
            double yMax = tiles.Extent.YMax - point.Y * tiles.TileSize;
            extent.Initialize(new Envelope(xMin, yMax - tiles.TileSize, xMin + tiles.TileSize, yMax));
            size = new Size(TilePixelSize, TilePixelSize);
            return true;
        }

        internal static void RasterTileInfo_Delete(IntPtr rasterTileInfoHandle)
        {
            CoreHandles.Release(rasterTileInfoHandle);
        }

        private static string TileTable(CoreLayer layer)
        {
            string table = "T" + layer.Schema.Id.ToString(CultureInfo.InvariantCulture);
            layer.Cache.Execute("CREATE TABLE IF NOT EXISTS " + table + " (Level INTEGER, Col INTEGER, Row INTEGER, Data BLOB, PRIMARY KEY (Level, Col, Row))");
            return table;
        }

        internal static bool RasterLayer_IsTileCached(IntPtr rasterLayerHandle, IntPtr rasterTileInfo, ref Point point)
        {
            CoreLayer layer = LayerOf(rasterLayerHandle);
            RasterTiles tiles = RasterTilesOf(rasterTileInfo);
            return layer.Cache.Scalar("SELECT 1 FROM " + TileTable(layer) + " WHERE Level = @p0 AND Col = @p1 AND Row = @p2", tiles.Level, point.X, point.Y) != null;
        }

        internal static bool RasterLayer_AddServerRasterTile(IntPtr rasterLayerHandle, IntPtr rasterTileInfo, byte[] data, int startIndex, int size, ref Point point, bool forceRefreshData)
        {
            CoreLayer layer = LayerOf(rasterLayerHandle);
            RasterTiles tiles = RasterTilesOf(rasterTileInfo);
            byte[] tile = new byte[size];
            Array.Copy(data, startIndex, tile, 0, size);
            string verb = forceRefreshData ? "INSERT OR REPLACE" : "INSERT OR IGNORE";
            layer.Cache.Execute(verb + " INTO " + TileTable(layer) + " (Level, Col, Row, Data) VALUES (@p0, @p1, @p2, @p3)", tiles.Level, point.X, point.Y, tile);
            return true;
        }

        internal static bool RasterLayer_RemoveRasterTiles(IntPtr rasterLayerHandle, IntPtr rasterTileInfo)
        {
            CoreLayer layer = LayerOf(rasterLayerHandle);
            RasterTiles tiles = RasterTilesOf(rasterTileInfo);
            layer.Cache.Execute("DELETE FROM " + TileTable(layer) + " WHERE Level = @p0 AND Col BETWEEN @p1 AND @p2 AND Row BETWEEN @p3 AND @p4",
                tiles.Level, tiles.FirstColumn, tiles.FirstColumn + tiles.Columns - 1, tiles.FirstRow, tiles.FirstRow + tiles.Rows - 1);
            return true;
        }

        #endregion
    }
}
