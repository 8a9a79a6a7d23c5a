/*
 * Declares the managed bindings to the native mobile core library: P/Invoke entry points for the
 * cache, map, layers, features, attributes, renderers, images, canvases and drawing objects, all
 * bound to c_mobileCoreDllName. Small wrappers turn raw returned pointers into managed values.
 * Native objects travel as IntPtr handles: a create or get call returns one, and callers pass it
 * to the family of functions named after that object. Wide strings come back as pointers and are
 * copied with Marshal.PtrToStringUni. Attribute values are unpacked by ConvertAttributeToObject,
 * and native feature-id lists are copied into int arrays by FIDList_GetFids before their handles
 * are closed. The static constructor hands the library name to WindowsApi before the class is
 * first used.
 */
namespace ESRI.ArcGIS.Mobile {
	using System;
	using System.Runtime.InteropServices;
	using System.Drawing;
	using System.Drawing.Imaging;
	using System.IO;

	using ESRI.ArcGIS.Mobile.Geometries;
	using ESRI.ArcGIS.Mobile.MobileServices;
	using ESRI.ArcGIS.Mobile.SpatialReferences;
	using ESRI.ArcGIS.Mobile.Native;
	using ESRI.ArcGIS.Mobile.CoreApi;

	using Point = System.Drawing.Point;

	internal static partial class NativeMethods {

		/// <summary>
		/// The one library name used by every DllImport in this class and passed to the loader in
		/// the static constructor. Renaming the native DLL means changing only this constant.
		/// </summary>
		internal const string c_mobileCoreDllName = "ESRIMobileCore.dll";

		/// <summary>
		/// An explicit static constructor runs before the first access to any static member of the
		/// class, extern methods included. WindowsApi.LoadCore therefore receives the library name
		/// before any call reaches the native side.
		/// </summary>
		static NativeMethods() {
			WindowsApi.LoadCore(c_mobileCoreDllName);
		}

		/// <summary>
		/// Managed mirror of the native color record. Sequential layout fixes the marshaled order
		/// as red, green, blue, alpha, then chroma, so reordering or adding fields changes what
		/// native code reads. Because it is a class, it is passed by reference. The Query functions
		/// mark it [In, Out] so values written by native code are copied back into the caller's
		/// object.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		internal class CoreColor {

			private byte m_red;
			private byte m_green;
			private byte m_blue;
			private byte m_alpha;
			/// <summary>
			/// Marshaled as a single byte. Without U1 a bool would marshal as a four-byte BOOL,
			/// which would change the size of the record the native side expects.
			/// </summary>
			[MarshalAs(UnmanagedType.U1)]
			private bool m_chroma;

			public CoreColor() {
			}
			/// <summary>
			/// Copies all four channels, alpha included, from the Color. The byte-only overload, by
			/// contrast, forces alpha to 255.
			/// </summary>
			public CoreColor(Color color) {
				// The Chroma property is used to flag the difference of the
				// Empty color and the black color. All non-empty colors are
				// good to be drawn.
				this.m_red = color.R;
				this.m_green = color.G;
				this.m_blue = color.B;
				this.m_alpha = color.A;
				// Example: Color.Empty has all channels zero and gives chroma false. An opaque
				// black from Color.FromArgb(255, 0, 0, 0) has the same RGB with alpha 255 and
				// gives chroma true.
				this.m_chroma = (color != Color.Empty);
			}
			/// <summary>
			/// Takes only RGB from the Color and ignores its alpha and emptiness; the caller
			/// supplies both alpha and chroma. Passing Color.Empty with chroma true yields drawable
			/// black with whatever alpha is given.
			/// </summary>
			public CoreColor(Color color, byte alpha, bool chroma) {
				this.m_red = color.R;
				this.m_green = color.G;
				this.m_blue = color.B;
				this.m_alpha = alpha;
				this.m_chroma = chroma;
			}
			/// <summary>
			/// Opaque color: alpha is fixed at 255 and chroma at true, so the result is always
			/// treated as drawable.
			/// </summary>
			public CoreColor(byte red, byte green, byte blue) {
				this.m_red = red;
				this.m_green = green;
				this.m_blue = blue;
				this.m_alpha = 255;
				this.m_chroma = true;
			}
			/// <summary>
			/// Stores every argument as given. Passing chroma false marks the color as empty
			/// whatever its channel values are.
			/// </summary>
			public CoreColor(byte red, byte green, byte blue, byte alpha, bool chroma) {
				this.m_red = red;
				this.m_green = green;
				this.m_blue = blue;
				this.m_alpha = alpha;
				this.m_chroma = chroma;
			}
			public byte Red {
				get {
					return this.m_red;
				}
				set {
					this.m_red = value;
				}
			}
			public byte Green {
				get {
					return this.m_green;
				}
				set {
					this.m_green = value;
				}
			}
			public byte Blue {
				get {
					return this.m_blue;
				}
				set {
					this.m_blue = value;
				}
			}
			public byte Alpha {
				get {
					return this.m_alpha;
				}
				set {
					this.m_alpha = value;
				}
			}
			public bool Chroma {
				get {
					return this.m_chroma;
				}
				set {
					this.m_chroma = value;
				}
			}
			/// <summary>
			/// Packs the channels into one ARGB int: alpha in the top byte, then red, green and
			/// blue. Example: alpha 255, red 16, green 32, blue 48 gives 0xFF102030, which is
			/// negative as an int but accepted by Color.FromArgb. Chroma is not consulted, so a
			/// color flagged empty comes back as an ordinary color built from its stored channels,
			/// not as Color.Empty.
			/// </summary>
			public Color ToColor() {
				int rgba = (this.Alpha << 24) | (this.Red << 16) | (this.Green << 8) | (this.Blue << 0);
				return Color.FromArgb (rgba);
			}
		}

		#region GDI Helper Functions

		/// <summary>
		/// Takes no device context or handle; the DPI value comes entirely from the native side.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern int GetDPI();

		#endregion

		#region Rotation helper functions

		/// <summary>
		/// The angle is written through the ref parameter and the one-byte result reports success.
		/// The release flag is forwarded unchanged with the GDI font handle, and native code
		/// decides what it means.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool QueryFontRotationAngle(ref float angle, IntPtr gdiFontHandle, [MarshalAs(UnmanagedType.U1)] bool release);

		#endregion

		#region Bitmap Helper Functions

		/// <summary>
		/// CoreEnvelope is the rectangle type used for screen-space areas in the drawing and
		/// map-conversion calls. Envelope, passed elsewhere, carries map extents.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void OutputImageToDevice(IntPtr hdc, IntPtr imageHandle, CoreEnvelope rect);

		#endregion


		#region MobileCache

        /// <summary>
        /// Callback signature for MobileCache_Create. The native side receives only a function
        /// pointer, which does not keep the delegate alive. The caller must therefore keep a
        /// reference to the delegate for as long as the cache may call it.
        /// </summary>
        internal delegate void AttachmentDeleteHandler(IntPtr attachmentHandle);

		/// <summary>
		/// Returned by value as CacheVersion. Together with GetMaximumImplementedVersion, it gives
		/// the range of cache versions the native library reports it supports.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern CacheVersion GetMinimumImplementedVersion();

		[DllImport(c_mobileCoreDllName)]
		internal static extern CacheVersion GetMaximumImplementedVersion();

		/// <summary>
		/// Named integer schema versions. Nothing in this class compares them with
		/// MobileCache_GetSchemaVersion; that comparison is left to callers.
		/// </summary>
		internal static class SchemaVersion
		{
			internal const int Version930  = 7;
			internal const int Version100Beta1 = 12;
			internal const int Version100Beta2 = 13;
			internal const int Version100      = 14;
		}

		/// <summary>
		/// Converts the optional handler to a native function pointer. A null handler becomes
		/// IntPtr.Zero, so the cache is created with no attachment-delete callback. The nested call
		/// resolves to the private IntPtr overload because its argument is already an IntPtr.
		/// </summary>
		internal static IntPtr MobileCache_Create(AttachmentDeleteHandler attachmentDeleteHandler) {
			if (attachmentDeleteHandler != null)
				return MobileCache_Create(Marshal.GetFunctionPointerForDelegate(attachmentDeleteHandler));
			else 
				return MobileCache_Create(IntPtr.Zero);
		}

		/// <summary>
		/// Private so that every caller goes through the delegate overload above, which keeps the
		/// null check and the pointer conversion in one place.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		private static extern IntPtr MobileCache_Create(IntPtr attachmentDeleteDelegateHandle);

		/// <summary>
		/// The storage path is marshaled as a null-terminated UTF-16 string. data and size describe
		/// a byte buffer whose length native code learns only from size, so size must not exceed
		/// data.Length. The one-byte result reports success.
		/// </summary>
		[DllImport(c_mobileCoreDllName, CharSet=CharSet.Unicode)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool MobileCache_Initialize(IntPtr handle, [MarshalAs(UnmanagedType.LPWStr)] string storagePath, byte[] data, int size);

		/// <summary>
		/// Opens a cache at storagePath. useSQLStorage is a one-byte flag, and the result is an
		/// OpenResult value rather than a bool, so callers inspect more than success or failure.
		/// </summary>
		[DllImport(c_mobileCoreDllName, CharSet=CharSet.Unicode)]
		internal static extern OpenResult MobileCache_Open(IntPtr handle, [MarshalAs(UnmanagedType.LPWStr)] string storagePath, [MarshalAs(UnmanagedType.U1)] bool useSQLStorage);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool MobileCache_IsEmpty(IntPtr handle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern uint MobileCache_GetChecksum(IntPtr handle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int MobileCache_GetSchemaVersion(IntPtr handle);

		/// <summary>
		/// Private pointer-returning entry points like this one are renamed through EntryPoint. The
		/// native name is then reused by an internal wrapper further down that copies the wide
		/// string into a managed string.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="MobileCache_GetCoordinateSystem")]
		private static extern IntPtr MobileCache_GetCoordinateSystemIntPtr(IntPtr handle);

		[DllImport(c_mobileCoreDllName, EntryPoint="MobileCache_GetMapName")]
		private static extern IntPtr MobileCache_GetMapNameIntPtr(IntPtr handle);

		/// <summary>
		/// The caller allocates the CoreColor, and native code fills it in place; [In, Out] is what
		/// copies those writes back to the managed object.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void MobileCache_QueryDefaultBkColor(IntPtr handle, [In, Out] CoreColor color);

		/// <summary>
		/// Envelope follows the same pattern as CoreColor: the caller passes an existing instance,
		/// and native code fills it. The full-extent query below works the same way.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void MobileCache_QueryInitialExtent(IntPtr handle, [In, Out] Envelope extent);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MobileCache_QueryFullExtent(IntPtr handle, [In, Out] Envelope extent);

		/// <summary>
		/// Each count function pairs with an indexed getter, such as workspaces here and geo
		/// transformations and layers below. Callers read the count first and ask only for indexes
		/// below it; what an out-of-range index returns is decided by native code.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern int MobileCache_GetWorkspaceCount(IntPtr handle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr MobileCache_GetWorkspace(IntPtr handle, int index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int MobileCache_GetGeoTransformationCount(IntPtr handle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr MobileCache_GetGeoTransformation(IntPtr handle, int index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int MobileCache_GetLayerCount(IntPtr handle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr MobileCache_GetLayer(IntPtr handle, int index);

		/// <summary>
		/// The origin and XY scale queries each write one double through a ref parameter instead of
		/// returning it, so the caller must supply an initialized local.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void MobileCache_QueryXOrigin(IntPtr handle, [In, Out] ref double xOrigin);						

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MobileCache_QueryYOrigin(IntPtr handle, [In, Out] ref double yOrigin);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MobileCache_QueryXYScaleFactor(IntPtr handle, [In, Out] ref double scale);

		/// <summary>
		/// Flush, Close and Delete are separate native calls on the same cache handle. This class
		/// imposes no order among them; the sequence is left to callers.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void MobileCache_Flush(IntPtr handle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MobileCache_Close(IntPtr handle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MobileCache_Delete(IntPtr handle);

		/// <summary>
		/// Private because Map_Create in the Map region converts a MapRenderProgressHandler into
		/// the function pointer this expects.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="Map_Create")]
		private static extern IntPtr Map_CreatePtr(IntPtr renderProgressDelegateHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_Reset(IntPtr mapHandle);

		/// <summary>
		/// Doubles are passed by ref throughout the Map setters, so native code receives the
		/// address of the caller's value rather than a copy on the stack.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_SetInchUnitFactor(IntPtr mapHandle, ref double inchUnitFactor);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_SetFullExtent(IntPtr mapHandle, Envelope extent);

		/// <summary>
		/// Size is the System.Drawing struct, passed by [In] ref. The one-byte result reports
		/// whether native code accepted the new size.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_SetSize(IntPtr mapHandle, [In] ref Size size);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_SetBackgroundColor(IntPtr mapHandle, CoreColor color);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_QueryBackgroundColor(IntPtr mapHandle, [In, Out] CoreColor color);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_QuerySize(IntPtr mapHandle, [In, Out] ref Size size);

		/// <summary>
		/// useExtended is forwarded as a one-byte flag on the canvas, image-copy and overlay calls.
		/// The returned canvas pointer is raw and is not wrapped in a handle class here.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Map_CreateCanvas(IntPtr mapHandle, [MarshalAs(UnmanagedType.U1)] bool useExtended);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Map_CreateImageCopy(IntPtr mapHandle, CoreEnvelope rect, [MarshalAs(UnmanagedType.U1)] bool useExtended);

		/// <summary>
		/// Both overlay calls take a CoreColor by reference and the target map handle. The image
		/// overlay takes an image pointer, and the canvas overlay takes a canvas pointer.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_OverlayImage(IntPtr mapHandle, IntPtr image, CoreColor color, [MarshalAs(UnmanagedType.U1)] bool useExtended);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_OverlayCanvas(IntPtr mapHandle, IntPtr canvas, CoreColor color, [MarshalAs(UnmanagedType.U1)] bool useExtended);

		/// <summary>
		/// Returns a one-byte success flag, so a rejected extent can be detected. The query
		/// functions below fill a caller-supplied Envelope instead.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_SetCurrentExtent(IntPtr mapHandle, Envelope extent);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_QueryCurrentExtent(IntPtr mapHandle, [In, Out] Envelope extent);

		/// <summary>
		/// Asks for the rotated extent rather than the current one. Both forms fill the Envelope
		/// passed in.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_QueryRotatedExtent(IntPtr mapHandle, [In, Out] Envelope extent);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_SetScale(IntPtr mapHandle, ref double scale);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_QueryScale(IntPtr mapHandle, [In, Out] ref double scale);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_SetRotationAngle(IntPtr mapHandle, ref double angle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_QueryRotationAngle(IntPtr mapHandle, [In, Out] ref double angle);

		/// <summary>
		/// This setter and the optimized-redraw setter marshal their flag as a four-byte BOOL,
		/// while their getters and most other flags here use one-byte U1. Each attribute has to
		/// match the width the native parameter expects.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_SetAntialiasedDrawing(IntPtr mapHandle, [MarshalAs(UnmanagedType.Bool)] bool antialiased);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_GetAntialiasedDrawing(IntPtr mapHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_SetOptimizedRedraw(IntPtr mapHandle, [MarshalAs(UnmanagedType.Bool)] bool optimized);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_GetOptimizedRedraw(IntPtr mapHandle);

		/// <summary>
		/// Moves the map by the integer offsets dx and dy and returns a one-byte flag from native
		/// code.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_Pan(IntPtr mapHandle, int dx, int dy);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_SetRefreshEnabled(IntPtr mapHandle, [MarshalAs(UnmanagedType.U1)] bool enabled);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_GetRefreshEnabled(IntPtr mapHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern RenderStatus Map_GetRenderStatus(IntPtr mapHandle);

		/// <summary>
		/// Takes the render status, a map layer handle and an update rectangle. The rectangle has
		/// the same CoreEnvelope type that MapRenderProgressHandler reports for updated areas.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_Redraw(IntPtr mapHandle, RenderStatus status, IntPtr mapLayerHandle, CoreEnvelope updateRect);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_SetDrawingEnabled(IntPtr mapHandle, [MarshalAs(UnmanagedType.U1)] bool enableDrawing);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_SetUseThreadedDrawing(IntPtr mapHandle, [MarshalAs(UnmanagedType.U1)] bool useThreadedDrawing);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_CancelDrawing(IntPtr mapHandle);

		/// <summary>
		/// Unlike Map_CancelDrawing, this takes a layer index and returns a one-byte result, so the
		/// caller learns whether native code acted on the request.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_CancelDrawingConditional(IntPtr mapHandle, int layerIndex);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_GetRepaint(IntPtr mapHandle);

		/// <summary>
		/// Map layers and graphic layers each have their own count, add, insert, replace, remove
		/// and clear functions. An index is therefore only meaningful for the family it was
		/// obtained from. Add returns an int, while insert and replace return success flags.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern int Map_GetMapLayerCount(IntPtr mapHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Map_GetGraphicLayerCount(IntPtr mapHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Map_AddMapLayer(IntPtr mapHandle, IntPtr mapLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Map_AddGraphicLayer(IntPtr mapHandle, IntPtr graphicLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_InsertMapLayer(IntPtr mapHandle, IntPtr mapLayerHandle, int index);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_InsertGraphicLayer(IntPtr mapHandle, IntPtr mapLayerHandle, int index);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_ReplaceMapLayer(IntPtr mapHandle, IntPtr mapLayerHandle, int index);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_ReplaceGraphicLayer(IntPtr mapHandle, IntPtr mapLayerHandle, int index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_RemoveMapLayer(IntPtr mapHandle, int index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_RemoveGraphicLayer(IntPtr mapHandle, int index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_ClearMapLayers(IntPtr mapHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_ClearGraphicLayers(IntPtr mapHandle);

		/// <summary>
		/// Private; Map_GetMapLayer and Map_GetGraphicLayer below cast these pointers to
		/// MapLayerHandle for callers.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="Map_GetMapLayer")]
		private static extern IntPtr Map_GetMapLayerIntPtr(IntPtr mapHandle, int index);

		[DllImport(c_mobileCoreDllName, EntryPoint="Map_GetGraphicLayer")]
		private static extern IntPtr Map_GetGraphicLayerIntPtr(IntPtr mapHandle, int index);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Map_GetDrawingCanceled(IntPtr mapHandle);

		/// <summary>
		/// Returns the cancel state's address as an IntPtr, unlike Map_GetDrawingCanceled, which
		/// returns the flag value itself.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Map_GetDrawingCanceledRef(IntPtr mapHandle);

		/// <summary>
		/// The screen conversions take map values by ref and return or write screen values, and the
		/// map conversions run the other way. Point is System.Drawing.Point through the alias at
		/// the top of the file, so it marshals as two ints.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern int Map_ConvertDistanceToScreen(IntPtr mapHandle, ref double distance);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_ConvertPointToScreen(IntPtr mapHandle, [In, Out] ref Point point, ref double x, ref double y);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_ConvertPointToScreenNoRotation(IntPtr mapHandle, [In, Out] ref Point point, ref double x, ref double y);

		/// <summary>
		/// Both rectangle conversions take a four-byte BOOL useRotation. The screen form fills the
		/// CoreEnvelope, and the map form fills the Envelope; each output is marked [In, Out].
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_ConvertRectToScreen(IntPtr mapHandle, [In, Out] CoreEnvelope rect, Envelope extent, [MarshalAs(UnmanagedType.Bool)] bool useRotation);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_ConvertDistanceToMap(IntPtr mapHandle, [In, Out] ref double distance, int screenDistance);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_ConvertPointToMap(IntPtr mapHandle, [In, Out] ref double x, [In, Out] ref double y, ref Point point);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_ConvertRectToMap(IntPtr mapHandle, [In, Out] Envelope extent, CoreEnvelope rect, [MarshalAs(UnmanagedType.Bool)] bool useRotation);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_DrawOffscreenImage(IntPtr mapHandle, IntPtr hdc, ref Point offset, CoreEnvelope rect);

		/// <summary>
		/// Writes pixels into a caller-owned buffer at the given stride. No buffer length is
		/// passed, so the buffer must be large enough for every row native code writes at that
		/// stride.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_CopyOffscreenImage(IntPtr mapHandle, IntPtr buffer, int stride, ref Point point, CoreEnvelope rect);

		/// <summary>
		/// AddRef and Release are the paired counting calls on a map handle; the Canvas and Image
		/// families below expose the same pair.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_AddRef(IntPtr mapHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Map_Release(IntPtr mapHandle);


		/// <summary>
		/// Creates a tracker over a screen rectangle. The functions that follow test or record
		/// further rectangles against it, each passing an int buffer value through to native code.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr LabelTracker_Create(CoreEnvelope rect);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool LabelTracker_TestBarrier(IntPtr labelTrackerHandle, CoreEnvelope rect, int buffer);
 
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool LabelTracker_TestRotatedBarrier(IntPtr labelTrackerHandle, CoreEnvelope rect, ref float angle, int buffer);

		/// <summary>
		/// The cell variants read count entries from the array, so count must not exceed
		/// list.Length. The Add variants below also carry a test flag forwarded as one byte.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool LabelTracker_TestCellBarrier(IntPtr labelTrackerHandle, CoreEnvelope[] list, int count, int buffer);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool LabelTracker_AddBarrier(IntPtr labelTrackerHandle, CoreEnvelope rect, int buffer, [MarshalAs(UnmanagedType.U1)] bool test);
 
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool LabelTracker_AddRotatedBarrier(IntPtr labelTrackerHandle, CoreEnvelope rect, ref float angle, int buffer, [MarshalAs(UnmanagedType.U1)] bool test);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool LabelTracker_AddCellBarrier(IntPtr labelTrackerHandle, CoreEnvelope[] list, int count, int buffer, [MarshalAs(UnmanagedType.U1)] bool test);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void LabelTracker_Release(IntPtr labelTrackerHandle);

		/// <summary>
		/// The workspace string getters return wide-string pointers that the internal wrappers in
		/// the Workspace region copy; property names and values are read by index up to
		/// Workspace_GetPropertyCount.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="Workspace_GetName")]
		private static extern IntPtr Workspace_GetNameIntPtr(IntPtr workspaceHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="Workspace_GetVersionName")]
		private static extern IntPtr Workspace_GetVersionNameIntPtr(IntPtr workspaceHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="Workspace_GetWorkspaceFactoryId")]
		private static extern IntPtr Workspace_GetWorkspaceFactoryIdIntPtr(IntPtr workspaceHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="Workspace_GetConnectionString")]
		private static extern IntPtr Workspace_GetConnectionStringIntPtr(IntPtr workspaceHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Workspace_GetPropertyCount(IntPtr workspaceHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="Workspace_GetPropertyName")]
		private static extern IntPtr Workspace_GetPropertyNameIntPtr(IntPtr workspaceHandle, int index);

		[DllImport(c_mobileCoreDllName, EntryPoint="Workspace_GetPropertyValue")]
		private static extern IntPtr Workspace_GetPropertyValueIntPtr(IntPtr workspaceHandle, int index);

		[DllImport(c_mobileCoreDllName, EntryPoint="GeoTransformation_GetName")]
		private static extern IntPtr GeoTransformation_GetNameIntPtr(IntPtr handle);

		/// <summary>
		/// Fills the type, direction and parameter count in one call. paramCount tells the caller
		/// how large a double array to allocate for GeoTransformation_QueryParameters, which writes
		/// into the array without receiving its length.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void GeoTransformation_QueryInfo(IntPtr handle,
														[In, Out] ref GeoTransformationType type,
														[In, Out, MarshalAs(UnmanagedType.U1)] ref bool forward,
														[In, Out] ref Int32 paramCount);
		[DllImport(c_mobileCoreDllName)]
		internal static extern void GeoTransformation_QueryParameters(IntPtr handle, [In, Out] double[] parameters);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Layer_GetID(IntPtr layerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Layer_GetWorkspaceID(IntPtr layerHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="Layer_GetName")]
		private static extern IntPtr Layer_GetNameIntPtr(IntPtr layerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Layer_QueryExtent(IntPtr layerHandle, [In, Out] Envelope extent);

		/// <summary>
		/// Both scale limits come back through ref doubles in a single call, unlike MapLayer, which
		/// queries minimum and maximum separately.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Layer_QueryScaleRange(IntPtr layerHandle, [In, Out] ref double minScale, [In, Out] ref double maxScale);

		[DllImport(c_mobileCoreDllName)]
		internal static extern short Layer_GetTransparency(IntPtr layerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern LayerType Layer_GetLayerType(IntPtr layerHandle);

		/// <summary>
		/// Flag values combine by bitwise or. Example: a layer that is editable with versioning
		/// returns Editable | VersionEditing, which is 17, and one editable in both attributes and
		/// geometry returns 3. Test bits with &amp; rather than equality.
		/// </summary>
		[Flags]
		internal enum EditingType {
			NonEditable = 0,
			Editable = 1,
			GeometryEditable = 2,
			VersionEditing = 16,
		}

		[DllImport(c_mobileCoreDllName)]
		internal static extern EditingType Layer_GetEditingType(IntPtr layerHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Layer_GetDefaultVibility(IntPtr layerHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="Layer_GetVersionName")]
		private static extern IntPtr Layer_GetVersionNameIntPtr(IntPtr layerHandle);

		/// <summary>
		/// Sends the version name as a null-terminated UTF-16 string; the matching getter returns a
		/// pointer copied by Layer_GetVersionName.
		/// </summary>
		[DllImport(c_mobileCoreDllName, CharSet=CharSet.Unicode)]
		internal static extern void Layer_SetVersionName(IntPtr layerHandle, [MarshalAs(UnmanagedType.LPWStr)] string versionName);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Layer_GetIsVersioned(IntPtr layerHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetFeatureClassName")]
		private static extern IntPtr FeatureLayer_GetFeatureClassNameIntPtr(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureLayer_SetAllowDuplicateLabels(IntPtr featureLayerHandle, [MarshalAs(UnmanagedType.U1)] bool allowDuplicateLabels);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureLayer_GetAllowDuplicateLabels(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureLayer_IsDataCached(IntPtr featureLayerHandle, Envelope extent);

		/// <summary>
		/// Writes a native pointer into missingAreasHandle and returns an Int32. That pointer is
		/// the kind FeatureLayer_FreeMissingDataAreas accepts.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_QueryMissingDataAreas(IntPtr featureLayerHandle, [In, Out] ref IntPtr missingAreasHandle, Envelope extent);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureLayer_FreeMissingDataAreas(IntPtr missingAreasHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern GeometryType FeatureLayer_GetGeometryType(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetFidColumnName")]
		private static extern IntPtr FeatureLayer_GetFidColumnNameIntPtr(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetGeometryColumnName")]
		private static extern IntPtr FeatureLayer_GetGeometryColumnNameIntPtr(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetDisplayColumnName")]
		private static extern IntPtr FeatureLayer_GetDisplayColumnNameIntPtr(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetServerDefinitionExpression")]
		private static extern IntPtr FeatureLayer_GetServerDefinitionExpressionIntPtr(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetFieldCount(IntPtr featureLayerHandle);

		/// <summary>
		/// Exposed under a different managed name so that FeatureLayer_GetFieldType can return a
		/// System.Type. The attachment field type below is split the same way.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetFieldType")]
		internal static extern NativeFieldType FeatureLayer_GetNativeFieldType(IntPtr featureLayerHandle, Int32 index);

        /// <summary>
        /// Maps the native field type through FromNativeType. A native type without a mapping,
        /// NativeFieldType.DateTime for example, yields null.
        /// </summary>
        internal static Type FeatureLayer_GetFieldType(IntPtr featureLayerHandle, Int32 index) {
            return FromNativeType(FeatureLayer_GetNativeFieldType(featureLayerHandle, index));
        }

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureLayer_GetIsFieldEditable(IntPtr featureLayerHandle, Int32 index);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureLayer_GetIsFieldNullable(IntPtr featureLayerHandle, Int32 index);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetFieldName")]
		private static extern IntPtr FeatureLayer_GetFieldNameIntPtr(IntPtr featureLayerHandle, Int32 index);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetFieldAliasName")]
		private static extern IntPtr FeatureLayer_GetFieldAliasNameIntPtr(IntPtr featureLayerHandle, Int32 index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetFieldMaxLength(IntPtr featureLayerHandle, Int32 index);

		/// <summary>
		/// The default value depends on both the field index and a subtype code. The returned
		/// attribute pointer is wrapped and converted by FeatureLayer_GetFieldDefaultValue.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetFieldDefaultValue")]
		private static extern IntPtr FeatureLayer_GetFieldDefaultValueIntPtr(IntPtr featureLayerHandle, Int32 index, Int32 subtypeCode);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetGidFieldIndex(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetSubtypeFieldIndex(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr FeatureLayer_GetSubtypes(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr FeatureLayer_GetDomain(IntPtr featureLayerHandle,Int32 fieldIndex,Int32 subtypeCode);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetAttachmentFieldCount(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetAttachmentFieldType")]
		internal static extern NativeFieldType FeatureLayer_GetNativeAttachmentFieldType(IntPtr featureLayerHandle, Int32 index);

		/// <summary>
		/// Same mapping as FeatureLayer_GetFieldType, applied to attachment fields. An unmapped
		/// native type gives null.
		/// </summary>
		internal static Type FeatureLayer_GetAttachmentFieldType(IntPtr featureLayerHandle, Int32 index) {
			return FromNativeType(FeatureLayer_GetNativeAttachmentFieldType(featureLayerHandle, index));
		}

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureLayer_GetIsAttachmentFieldEditable(IntPtr featureLayerHandle, Int32 index);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureLayer_GetIsAttachmentFieldNullable(IntPtr featureLayerHandle, Int32 index);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetAttachmentFieldName")]
		private static extern IntPtr FeatureLayer_GetAttachmentFieldNameIntPtr(IntPtr featureLayerHandle, Int32 index);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetAttachmentFieldAliasName")]
		private static extern IntPtr FeatureLayer_GetAttachmentFieldAliasNameIntPtr(IntPtr featureLayerHandle, Int32 index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetAttachmentFieldMaxLength(IntPtr featureLayerHandle, Int32 index);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetAttachmentFieldDefaultValue")]
		private static extern IntPtr FeatureLayer_GetAttachmentFieldDefaultValueIntPtr(IntPtr featureLayerHandle, Int32 index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetAttachmentIDFieldIndex(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetAttachmentFeatureIDFieldIndex(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetLabelGroupCount(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetLabelPriority(IntPtr featureLayerHandle, Int32 group);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetLabelName")]
		private static extern IntPtr FeatureLayer_GetLabelNameIntPtr(IntPtr featureLayerHandle, Int32 group);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureLayer_MarkAsCached(IntPtr featureLayerHandle, Envelope extent);

		/// <summary>
		/// Four ref pointers receive native id lists. data and startIndex pass the byte array with
		/// an offset, and no length is given. The internal wrapper of the same name converts and
		/// closes the lists.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_SynchronizeServerFeatures")]
		private static extern void FeatureLayer_SynchronizeServerFeaturesPrivate(IntPtr featureLayerHandle, [In, Out] ref IntPtr addedFids, [In, Out] ref IntPtr updatedFids, [In, Out] ref IntPtr removedFids, [In, Out] ref IntPtr receivedFids, byte[] data, Int32 startIndex);

		/// <summary>
		/// Takes an extent, a UTF-16 where clause and an id array of fidCount entries, and returns
		/// a native id list wrapped as FidListHandle by the internal method.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_RemoveOriginalFeatures", CharSet = CharSet.Unicode)]
		private static extern IntPtr FeatureLayer_RemoveOriginalFeaturesIntPtr(IntPtr featureLayerHandle, Envelope extent, [MarshalAs(UnmanagedType.LPWStr)] string whereClause, Int32[] fids, Int32 fidCount, [MarshalAs(UnmanagedType.U1)] bool intersectingFeatures);

		/// <summary>
		/// The three save calls report their outcome as TransactionErrors values rather than bools.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern TransactionErrors FeatureLayer_SaveOriginalMutableFeature(IntPtr featureLayerHandle, IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern TransactionErrors FeatureLayer_SaveNewMutableFeature(IntPtr featureLayerHandle, IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern TransactionErrors FeatureLayer_SaveModifiedMutableFeature(IntPtr featureLayerHandle, IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureLayer_DeleteFeatures(IntPtr featureLayerHandle, [In, Out] Envelope extent, Int32[] fid, Int32 cFid);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureLayer_CancelEditsAndRemoveFeatures(IntPtr featureLayerHandle, [In, Out] Envelope extent, Int32[] fids, Int32 cFid);

		/// <summary>
		/// Both id arrays are read with the same cFid count, so each must hold at least cFid
		/// entries.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureLayer_CommitFeatures(IntPtr featureLayerHandle, Int32[] oldFids, Int32[] newFids, Int32 cFid);

		/// <summary>
		/// Private; FeatureLayer_CancelFeatureUpdates wraps the returned id list pointer as a
		/// FidListHandle.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_CancelFeatureUpdates")]
		private static extern IntPtr FeatureLayer_CancelFeatureUpdatesIntPtr(IntPtr featureLayerHandle, [In, Out] Envelope extent, Int32[] fids, Int32 cFid);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetNewFeatureID(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetRenderer")]
		private static extern IntPtr FeatureLayer_GetRendererIntPtr(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetSymbolCount(IntPtr featureLayerHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetSymbolLabel")]
		private static extern IntPtr FeatureLayer_GetSymbolLabelIntPtr(IntPtr featureLayerHandle, Int32 index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureLayer_QueryRecommendedSwatchSize(IntPtr featureLayerHandle, [In, Out] ref Size size);

		/// <summary>
		/// The background color, requested size and antialias flag come from the caller.
		/// FeatureLayer_QueryRecommendedSwatchSize gives a size to pass here, and the result is a
		/// raw image pointer.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr FeatureLayer_GetSwatch(IntPtr featureLayerHandle, Int32 index, 
																CoreColor bkColor, ref Size size, [MarshalAs(UnmanagedType.U1)] bool antialias);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetCurrentFeatureAsMutable")]
		private static extern IntPtr FeatureLayer_GetCurrentFeatureAsMutableIntPtr(IntPtr featureLayerHandle, Int32 fid);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureLayer_GetOriginalFeature")]
		private static extern IntPtr FeatureLayer_GetOriginalFeatureIntPtr(IntPtr featureLayerHandle, Int32 fid);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 FeatureLayer_GetFeatureCount(IntPtr featureLayerHandle, EditState editState);

		[DllImport(c_mobileCoreDllName)]
		internal static extern EditState FeatureLayer_GetFeatureEditState(IntPtr featureLayerHandle, Int32 fid);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureLayer_HasEdits(IntPtr featureLayerHandle);

		/// <summary>
		/// statusFilter is a plain int, not EditState. The where clause is UTF-16 because of its
		/// MarshalAs attribute, though no CharSet is set, and list with count supplies ids;
		/// exclusive and ignoreCase go as single bytes.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr FeatureLayer_CreateFeatureReader(IntPtr featureLayerHandle, int statusFilter , 
																Envelope extent, [MarshalAs(UnmanagedType.LPWStr)] string whereClause, [MarshalAs(UnmanagedType.U1)] bool ignoreCase, 
																int[] list, int count, [MarshalAs(UnmanagedType.U1)] bool exclusive);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr FeatureLayer_CreateFeatureWriter(IntPtr featureLayerHandle);

		/// <summary>
		/// key is [In, Out], so native code can write the key of the stored blob back into the
		/// caller's variable.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureLayer_StoreBlob(IntPtr featureLayerHandle, [In, Out] ref Int64 key, byte[] data, Int32 size);

		/// <summary>
		/// Used by LoadBlobData to fetch the blob that an attribute refers to; the returned pointer
		/// is then read and deleted by the Blob functions.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr FeatureLayer_LoadBlob(IntPtr featureLayerHandle, IntPtr attributeHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureLayer_HasAttachments(IntPtr featureLayerHandle);

		/// <summary>
		/// The SQL attachment functions take the SQL feature layer handle; the reader filters by an
		/// int status and an id array with its count.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr SQLFeatureLayer_CreateAttachmentReader(IntPtr sqlFeatureLayerHandle, int statusFilter, int[] list, int count);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool SQLFeatureLayer_AddNewAttachment(IntPtr sqlFeatureLayerHandle, IntPtr attachmentHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool SQLFeatureLayer_DeleteAttachment(IntPtr sqlFeatureLayerHandle, int id);

		/// <summary>
		/// LoadBlobData calls these in the order GetSize, GetData, Delete. GetData writes into the
		/// caller's array without a length, so the array must hold at least GetSize bytes.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern int Blob_GetSize(IntPtr blobHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Blob_GetData(IntPtr blobHandle, [In, Out] byte[] data);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Blob_Delete(IntPtr blobHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void RasterLayer_QueryNativeSize(IntPtr rasterLayerHandle, ref Size size);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr RasterLayer_CreateRasterTileInfo(IntPtr rasterLayerHandle, Envelope extent, ref Size size);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr RasterLayer_CreateFullsizeUpdateInfo(IntPtr rasterLayerHandle, Int32 level);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool RasterLayer_IsTileCached(IntPtr rasterLayerHandle, IntPtr rasterTileInfo, ref Point point);

		/// <summary>
		/// Bound to native RasterLayer_AddRasterTile. data, startIndex and size describe a slice of
		/// the array: startIndex 16 and size 1024 cover bytes 16 through 1039.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="RasterLayer_AddRasterTile")]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool RasterLayer_AddServerRasterTile(IntPtr rasterLayerHandle, IntPtr rasterTileInfo, 
												byte[] data, Int32 startIndex, Int32 size, ref Point point, [MarshalAs(UnmanagedType.U1)] bool forceRefreshData);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool RasterLayer_RemoveRasterTiles(IntPtr rasterLayerHandle, IntPtr rasterTileInfo);

		[DllImport(c_mobileCoreDllName)]
		internal static extern RendererType Renderer_GetType(IntPtr rendererHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Renderer_GetSymbolCount(IntPtr rendererHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="Renderer_GetSymbolLabel")]
		private static extern IntPtr Renderer_GetSymbolLabelIntPtr(IntPtr rendererHandle, int index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Renderer_Release(IntPtr rendererHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="UniqueValueRenderer_CreateSymbolMapIterator")]
		private static extern IntPtr UniqueValueRenderer_CreateSymbolMapIteratorIntPtr(IntPtr rendererHandle); 

		/// <summary>
		/// Read the field count first and pass an array of that length to
		/// UniqueValueRenderer_QueryFields, which receives no length.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern int UniqueValueRenderer_GetFieldCount(IntPtr rendererHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void UniqueValueRenderer_QueryFields(IntPtr rendererHandle, [In, Out] Int32[] fieldIndexes);

		[DllImport(c_mobileCoreDllName, EntryPoint="UniqueValueRenderer_GetFieldDelimiter")]
		private static extern IntPtr UniqueValueRenderer_GetFieldDelimiterIntPtr(IntPtr rendererHandle);

		/// <summary>
		/// ClassBreaksRenderer_QueryBreaks fills a caller array sized from
		/// ClassBreaksRenderer_GetBreakCount. The minimum break comes through a separate ref query.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern int ClassBreaksRenderer_GetBreakCount(IntPtr rendererHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void ClassBreaksRenderer_QueryBreaks(IntPtr rendererHandle, [In, Out] double[] breaks);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void ClassBreaksRenderer_GetMinBreak(IntPtr rendererHandle, [In, Out] ref double initialBreak);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int ClassBreaksRenderer_GetFieldIndex(IntPtr rendererHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void SymbolMapIterator_Reset(IntPtr iteratorHandle);

		/// <summary>
		/// Bound to native SymbolMapIterator_GetNext. It returns a label pointer and writes the
		/// symbol index through ref; the internal wrapper copies the label.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="SymbolMapIterator_GetNext")]
		private static extern IntPtr SymbolMapIterator_GetSymbolLabelIntPtr(IntPtr iteratorHandle, [In, Out] ref int index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void SymbolMapIterator_Delete(IntPtr iteratorHandle);

		/// <summary>
		/// A reader is advanced with FeatureReader_MoveNext, and FeatureReader_GetCurrentFeature is
		/// read after a successful move. FeatureReader_Reset starts the sequence again.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureReader_MoveNext(IntPtr featureReaderHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureReader_Reset(IntPtr featureReaderHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureReader_GetCurrentFeature")]
		private static extern IntPtr FeatureReader_GetCurrentFeatureIntPtr(IntPtr featureReaderHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr FeatureReader_GetFeatureWriter(IntPtr featureReaderHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureReader_Release(IntPtr featureReaderHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureWriter_AddFeature(IntPtr featureWriterHandle, IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureWriter_ModifyFeature(IntPtr featureWriterHandle, IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureWriter_DeleteFeature(IntPtr featureWriterHandle, IntPtr featureHandle);

		/// <summary>
		/// Three ref pointers receive native lists of added, modified and deleted ids. The extent
		/// is [In, Out], so native code can update it. Only the one-byte result says whether the
		/// lists were produced.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="FeatureWriter_ApplyChanges")]
		[return: MarshalAs(UnmanagedType.U1)]
		private static extern bool FeatureWriter_ApplyChangesPrivate(IntPtr writerHandle, [In, Out] ref IntPtr addedFids, [In, Out] ref IntPtr modifiedFids, [In, Out] ref IntPtr deletedFids, [In, Out] Geometries.Envelope extent);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureWriter_Release(IntPtr featureWriterHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="MutableFeature_Create")]
		private static extern IntPtr MutableFeature_CreateIntPtr(IntPtr featureLayerHandle, Int32 fid);

		[DllImport(c_mobileCoreDllName, EntryPoint="MutableFeature_Copy")]
		private static extern IntPtr MutableFeature_CopyIntPtr(IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MutableFeature_SetGeometry(IntPtr memoryFeatureHandle, IntPtr geometryHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MutableFeature_SetAttribute(IntPtr memoryFeatureHandle, IntPtr attributeHandle, Int32 index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MutableFeature_DeleteBlobs(IntPtr memoryFeatureHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool MutableFeature_UpdateChecksum(IntPtr memoryFeatureHandle);

		/// <summary>
		/// Writes whether the geometry changed through ref and fills the attributes array, which
		/// gets no length.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool MutableFeature_QueryModifications(IntPtr memoryFeatureHandle, [In,Out, MarshalAs(UnmanagedType.U1)] ref bool geometry, [In,Out]Int32[] attributes);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 Feature_GetID(IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern uint Feature_GetChecksum(IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Feature_GetLayer(IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Feature_IsEmpty(IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Feature_IsGeometryReadOnly(IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Feature_QueryExtent(IntPtr featureHandle, [In, Out] Envelope extent);

		[DllImport(c_mobileCoreDllName, EntryPoint="Feature_GetGeometry")]
		private static extern IntPtr Feature_GetGeometryIntPtr(IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 Feature_GetAttributeCount(IntPtr featureHandle);

		/// <summary>
		/// Private; Feature_GetValue wraps the returned pointer in an AttributeHandle and converts
		/// it.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		private static extern IntPtr Feature_GetAttribute(IntPtr featureHandle, Int32 index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern uint Feature_ComputeChecksum(IntPtr featureHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Feature_Release(IntPtr featureHandle);

		/// <summary>
		/// Parts and coordinates go as arrays with separate counts, and each count must not exceed
		/// its array. The result is wrapped as GeometryHandle by Geometry_Create.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="Geometry_Create")]
		private static extern IntPtr Geometry_CreateIntPtr(IntPtr cacheHandle, GeometryType type, [In,Out]Int32[] parts, Int32 partCount, [In,Out]Double[] xyCoordinates, Int32 coordCount);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 Geometry_GetPartCount(IntPtr geometryHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Geometry_QueryParts(IntPtr geometryHandle, [In, Out]Int32[] parts);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 Geometry_GetPointCount(IntPtr geometryHandle);

		/// <summary>
		/// Fills a caller array with coordinates and also takes the cache handle, so the query
		/// needs both the geometry and its cache.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Geometry_QueryPoints(IntPtr geometryHandle, [In, Out]double[] coordinates, IntPtr mobileCacheHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Geometry_Release(IntPtr geometryHandle);

		/// <summary>
		/// Every Attribute_Create overload binds to the same native function with a different
		/// second parameter. The last argument is the byte size of the value, set by the internal
		/// wrappers in the Attribute region.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_Create")]
		private static extern IntPtr Attribute_CreateNull(NativeFieldType type, byte[] data, int size);

		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_Create")]
		private static extern IntPtr Attribute_CreateInt16(NativeFieldType type, [In] ref short value, int size);

		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_Create")]
		private static extern IntPtr Attribute_CreateInt32(NativeFieldType type, [In] ref int value, int size);

		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_Create")]
		private static extern IntPtr Attribute_CreateSingle(NativeFieldType type, [In] ref float value, int size);

		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_Create")]
		private static extern IntPtr Attribute_CreateDouble(NativeFieldType type, [In] ref double value, int size);

		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_Create")]
		private static extern IntPtr Attribute_CreateString(NativeFieldType type, [MarshalAs(UnmanagedType.LPWStr)] string value, int size);

		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_Create")]
		private static extern IntPtr Attribute_CreateBlob(NativeFieldType type, [In] ref Int64 value, int size);

		[DllImport(c_mobileCoreDllName)]
		private static extern NativeFieldType Attribute_GetType(IntPtr attributeHandle);

		[DllImport(c_mobileCoreDllName)]
		private static extern int Attribute_GetSize(IntPtr attributeHandle);

		[DllImport(c_mobileCoreDllName)]
		private static extern IntPtr Attribute_GetData(IntPtr attributeHandle);

		/// <summary>
		/// The Attribute_QueryData overloads share one native function and differ only in the width
		/// of the ref value. The caller must pick the overload that matches Attribute_GetType.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_QueryData")]
		[return: MarshalAs(UnmanagedType.U1)]
		private static extern bool Attribute_QueryInt16(IntPtr attributeHandle, [In, Out] ref short value);

		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_QueryData")]
		[return: MarshalAs(UnmanagedType.U1)]
		private static extern bool Attribute_QueryInt32(IntPtr attributeHandle, [In, Out] ref int value);

		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_QueryData")]
		[return: MarshalAs(UnmanagedType.U1)]
		private static extern bool Attribute_QueryInt64(IntPtr attributeHandle, [In, Out] ref long value);

		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_QueryData")]
		[return: MarshalAs(UnmanagedType.U1)]
		private static extern bool Attribute_QueryFloat(IntPtr attributeHandle, [In, Out] ref float value);

		[DllImport(c_mobileCoreDllName, EntryPoint="Attribute_QueryData")]
		[return: MarshalAs(UnmanagedType.U1)]
		private static extern bool Attribute_QueryDouble(IntPtr attributeHandle, [In, Out] ref double value);

		/// <summary>
		/// Splits a date into six ints through ref parameters. The result says whether the parts
		/// were written.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		private static extern bool Attribute_QueryDateTime(IntPtr attributeHandle, [In, Out] ref int year, [In, Out] ref int month, [In, Out] ref int day, [In, Out] ref int hour, [In, Out] ref int minute, [In, Out] ref int second);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Attribute_Release(IntPtr attributeHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr MutableAttachment_Create(IntPtr sqlFeatureLayerHandle);

		/// <summary>
		/// Sets one attribute on a mutable attachment by index and returns a one-byte success flag.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool MutableAttachment_SetAttribute(IntPtr mutableAttachmentHandle, IntPtr attributeHandle, int index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Attachment_GetAttributeCount(IntPtr attachmentHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Attachment_GetID(IntPtr attachmentHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Attachment_GetFeatureID(IntPtr attachmentHandle);

		[DllImport(c_mobileCoreDllName)]
		private static extern IntPtr Attachment_GetAttribute(IntPtr attachmentHandle, int index);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Attachment_Release(IntPtr attachmentHandle);

		/// <summary>
		/// An attachment reader is walked with AttachmentReader_MoveNext and
		/// AttachmentReader_GetCurrentAttachment, and restarted with AttachmentReader_Reset.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void AttachmentReader_Reset(IntPtr attachmentReaderHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool AttachmentReader_MoveNext(IntPtr attachmentReaderHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr AttachmentReader_GetCurrentAttachment(IntPtr attachmentReaderHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void AttachmentReader_Release(IntPtr attachmentReaderHandle);

		/// <summary>
		/// Takes no handle; the tile pixel size is one value reported by the library rather than
		/// per tile set.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 RasterTileInfo_GetTilePixelSize();

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 RasterTileInfo_GetLevel(IntPtr rasterTileInfoHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 RasterTileInfo_GetTileXCount(IntPtr rasterTileInfoHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 RasterTileInfo_GetTileYCount(IntPtr rasterTileInfoHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 RasterTileInfo_TranslateXCoordinate(IntPtr rasterTileInfoHandle, Int32 x);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 RasterTileInfo_TranslateYCoordinate(IntPtr rasterTileInfoHandle, Int32 y);

		/// <summary>
		/// Fills the extent and size of the tile at the given point, both passed [In, Out], and
		/// returns a one-byte success flag.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool RasterTileInfo_QueryTileExtent(IntPtr rasterTileInfoHandle, [In, Out] Envelope extent, [In, Out]ref Size size, ref Point point);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void RasterTileInfo_Delete(IntPtr rasterTileInfoHandle);

		/// <summary>
		/// The callback returns a one-byte bool, matching U1. Like the other delegates here, it
		/// must stay referenced while native code can invoke it.
		/// </summary>
		[return: MarshalAs(UnmanagedType.U1)]
		internal delegate bool ExternalMapLayerDrawHandler(IntPtr canvasHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="ExternalMapLayer_CreateStatic")]
		private static extern IntPtr ExternalMapLayer_CreateIntPtr(IntPtr mapHandle, IntPtr drawFunctionHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="ColorizingMapLayer_Create")]
		private static extern IntPtr ColorizingMapLayer_CreateIntPtr(IntPtr mapHandle, CoreColor color);

		/// <summary>
		/// Bound to native CacheMapLayer_Create, so the managed name MapLayer_Create refers to the
		/// cache-backed layer kind.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="CacheMapLayer_Create")]
		private static extern IntPtr MapLayer_CreateIntPtr(IntPtr layerHandle, IntPtr mapHandle);

		/// <summary>
		/// The display expression is sent as a null-terminated UTF-16 string.
		/// </summary>
		[DllImport(c_mobileCoreDllName, CharSet=CharSet.Unicode)]
		internal static extern void MapLayer_SetDisplayExpression(IntPtr mapLayerHandle, [MarshalAs(UnmanagedType.LPWStr)] string expression);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool MapLayer_Intersects(IntPtr mapLayerHandle, Envelope extent, int level);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MapLayer_SetVisibility(IntPtr mapLayerHandle, [MarshalAs(UnmanagedType.U1)] bool visible);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool MapLayer_GetVisibility(IntPtr mapLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MapLayer_SetTransparency(IntPtr mapLayerHandle, Int16 transparency);

		/// <summary>
		/// The getter returns a short, matching the Int16 the setter takes.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern short MapLayer_GetTransparency(IntPtr mapLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MapLayer_SetMinScale(IntPtr mapLayerHandle, ref double minScale);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MapLayer_QueryMinScale(IntPtr mapLayerHandle, [In, Out] ref double minScale);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MapLayer_SetMaxScale(IntPtr mapLayerHandle, ref double maxScale);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MapLayer_QueryMaxScale(IntPtr mapLayerHandle, [In, Out] ref double maxScale);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MapLayer_SetDisplayExtent(IntPtr mapLayerHandle, Envelope extent);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MapLayer_QueryDisplayExtent(IntPtr mapLayerHandle, [In, Out] Envelope extent);

		/// <summary>
		/// The scale is passed by ref as a double, and the one-byte result says whether it falls in
		/// the layer's range.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool MapLayer_InScaleRange(IntPtr mapLayerHandle, ref double scale);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void MapLayer_Release(IntPtr mapLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void FeatureMapLayer_SetAntialiasedDrawing(IntPtr mapLayerHandle, [MarshalAs(UnmanagedType.U1)] bool antialiased);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool FeatureMapLayer_GetAntialiasedDrawing(IntPtr mapLayerHandle);

		/// <summary>
		/// The unsigned four-byte return is read into an int, so a count above int.MaxValue would
		/// appear negative.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U4)]
		internal static extern int FeatureMapLayer_GetFeatureCount(IntPtr mapLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U4)]
		internal static extern int FeatureMapLayer_GetDrawingCount(IntPtr mapLayerHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool RasterMapLayer_ClearTiles(IntPtr mapRasterLayerHandle, IntPtr rasterTileInfoHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern DomainType Domain_GetType(IntPtr domainHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="Domain_GetName")]
		private static extern IntPtr Domain_GetNameIntPtr(IntPtr domainHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern Int32 CodedDomain_GetCount(IntPtr domainHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="CodedDomain_GetCode")]
		private static extern IntPtr CodedDomain_GetCodeIntPtr(IntPtr domainHandle, Int32 index);

		[DllImport(c_mobileCoreDllName, EntryPoint="CodedDomain_GetLabel")]
		private static extern IntPtr CodedDomain_GetLabelIntPtr(IntPtr domainHandle, Int32 index);

		[DllImport(c_mobileCoreDllName, EntryPoint="RangeDomain_GetMinValue")]
		private static extern IntPtr RangeDomain_GetMinValueIntPtr(IntPtr domainHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="RangeDomain_GetMaxValue")]
		private static extern IntPtr RangeDomain_GetMaxValueIntPtr(IntPtr domainHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Segmentor_GetSegmentCount(IntPtr segmentorHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Segmentor_QuerySegments(IntPtr segmentorHandle, [In, Out] int[] segments);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Segmentor_Release(IntPtr segmentorHandle);

		/// <summary>
		/// Builds a segmentor from an int array with its count. The hashed form also takes an angle
		/// and a length by ref.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr DashedSegmentor_Create(int[] segments, int count);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr HashedSegmentor_Create(ref float angle, ref float length, int[] segments, int count);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void HashedSegmentor_QueryHashAngle(IntPtr hasedSegmentorHandle, [In, Out] ref float angle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void HashedSegmentor_GetHashLength(IntPtr hasedSegmentorHandle, [In, Out] ref float length);

		/// <summary>
		/// Private; Pen_Create wraps the returned pointer as a PenHandle. Width is passed as a
		/// float by ref, while Pen_GetWidth returns an int.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="Pen_Create")]
		private static extern IntPtr Pen_CreateIntPtr(CoreColor color, ref float width, IntPtr segmentorHandle);

		/// <summary>
		/// Fills the caller's CoreColor in place and also returns an IntPtr; the Brush color query
		/// has the same shape.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Pen_QueryColor(IntPtr penHandle, [In, Out] CoreColor color);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Pen_GetWidth(IntPtr penHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Pen_GetSegmentor(IntPtr penHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Pen_GetGDIHandle(IntPtr penHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Pen_Release(IntPtr penHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="Brush_Create")]
		private static extern IntPtr Brush_CreateIntPtr(CoreColor color);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Brush_QueryColor(IntPtr brushHandle, [In, Out] CoreColor color);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Brush_GetGDIHandle(IntPtr brushHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Brush_Release(IntPtr brushHandle);

		/// <summary>
		/// The face name is UTF-16. Height and angle are floats by ref, and the four style flags
		/// are single bytes.
		/// </summary>
		[DllImport(c_mobileCoreDllName, EntryPoint="Font_Create", CharSet=CharSet.Unicode)]
		private static extern IntPtr Font_CreateIntPtr([MarshalAs(UnmanagedType.LPWStr)] string face, ref float height,
											[MarshalAs(UnmanagedType.U1)] bool bold, [MarshalAs(UnmanagedType.U1)] bool italic,
											[MarshalAs(UnmanagedType.U1)] bool underline, [MarshalAs(UnmanagedType.U1)] bool strikeout,
											ref float angle);

		[DllImport(c_mobileCoreDllName, EntryPoint="Font_GetFace")]
		private static extern IntPtr Font_GetFaceIntPtr(IntPtr fontHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Font_GetHeight(IntPtr fontHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Font_GetBold(IntPtr fontHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Font_GetItalic(IntPtr fontHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Font_GetUnderline(IntPtr fontHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Font_GetStrikeout(IntPtr fontHandle);

		/// <summary>
		/// The angle comes back as a double even though Font_Create takes it as a float.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Font_QueryAngle(IntPtr fontHandle, [In, Out] ref Double angle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Font_GetGDIHandle(IntPtr fontHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Font_Release(IntPtr fontHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Image_AddRef(IntPtr imageHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Image_GetWidth(IntPtr imageHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Image_GetHeight(IntPtr imageHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Image_GetPixelSize(IntPtr imageHandle);

		/// <summary>
		/// Together with the width, height and pixel size, the span describes the layout of the
		/// bits returned by Image_GetBits.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern int Image_GetSpan(IntPtr imageHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Image_GetBits(IntPtr imageHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Image_GetGDIHandle(IntPtr imageHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Image_Release(IntPtr imageHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr GrayImage_Create(ref Size size, int fillValue);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr GrayImage_Clone(IntPtr grayImageHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool GrayImage_ScaleTo(IntPtr grayImageHandle, IntPtr dstGrayImageHandle, CoreEnvelope srcRect, CoreEnvelope dstRect);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr GrayImage_Scale(IntPtr grayImageHandle, CoreEnvelope srcRect, ref Size dstSize);

		/// <summary>
		/// Gray images rotate by a float angle and fill uncovered pixels with an int value.
		/// ColorImage_Rotate below takes a double angle and a CoreColor instead.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr GrayImage_Rotate(IntPtr grayImageHandle, ref float angle, Int32 bkValue);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool GrayImage_FillValue(IntPtr grayImageHandle, Int32 value, CoreEnvelope rect);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool GrayImage_OpaqueOverlay(IntPtr grayImageHandle, IntPtr srcGrayImageHandle, CoreEnvelope srcRect, ref Point dstOffset);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr ColorImage_Create(ref Size size);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr ColorImage_CreateFromHBitmap(IntPtr bitmapHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr ColorImage_Clone(IntPtr rgbImageHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool ColorImage_ScaleTo(IntPtr rgbImageHandle, IntPtr dstColorImageHandle, CoreEnvelope srcRect, CoreEnvelope dstRect);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr ColorImage_Scale(IntPtr rgbImageHandle, CoreEnvelope srcRect, ref Size dstSize);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr ColorImage_Rotate(IntPtr rgbImageHandle, ref double angle, CoreColor bkColor);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool ColorImage_FillColor(IntPtr rgbImageHandle, CoreColor color, CoreEnvelope rect);

		/// <summary>
		/// Combines a key color with a gray image over a color image; the simple flag is forwarded
		/// as one byte.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool ColorImage_ColorOverlay(IntPtr rgbImageHandle, CoreColor keyColor, IntPtr srcGrayImageHandle, CoreEnvelope srcRect, ref Point dstOffset, [MarshalAs(UnmanagedType.U1)] bool simple);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool ColorImage_OpaqueOverlay(IntPtr rgbImageHandle, IntPtr srcColorImageHandle, CoreEnvelope srcRect, ref Point dstOffset);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool ColorImage_TransparentOverlay(IntPtr rgbImageHandle, IntPtr srcColorImageHandle, CoreEnvelope srcRect, CoreColor keyColor, ref Point dstOffset);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool ColorImage_AlphaOverlay(IntPtr rgbImageHandle, IntPtr srcColorImageHandle, IntPtr srcGrayImageHandle, CoreEnvelope srcRect, ref Point dstOffset);

		/// <summary>
		/// A canvas is created at a size and filled with a color, or built from an existing color
		/// image.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Canvas_Create(ref Size size, CoreColor fillColor);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Canvas_CreateFromImage(IntPtr rgbImageHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Canvas_GetWidth(IntPtr canvasHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern int Canvas_GetHeight(IntPtr canvasHandle);

		/// <summary>
		/// The origin is a System.Drawing.Point by ref. Its query counterpart writes back through
		/// [In, Out].
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Canvas_SetOrigin(IntPtr canvasHandle, ref Point origin);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Canvas_QueryOrigin(IntPtr canvasHandle, [In, Out] ref Point origin);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Canvas_GetImage(IntPtr canvasHandle);

		/// <summary>
		/// The canvas holds the current pen, brush and font set through these pairs. The getters
		/// return raw pointers, not new handle wrappers.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void Canvas_SetPen(IntPtr canvasHandle, IntPtr penHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Canvas_GetPen(IntPtr canvasHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Canvas_SetBrush(IntPtr canvasHandle, IntPtr brushHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Canvas_GetBrush(IntPtr canvasHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Canvas_SetFont(IntPtr canvasHandle, IntPtr fontHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Canvas_GetFont(IntPtr canvasHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Canvas_SetTextColor(IntPtr canvasHandle, CoreColor textColor);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Canvas_QueryTextColor(IntPtr canvasHandle, [In, Out] CoreColor textColor);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Canvas_SetEdgeColor(IntPtr canvasHandle, CoreColor edgeColor);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Canvas_QueryEdgeColor(IntPtr canvasHandle, [In, Out] CoreColor edgeColor);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_MeasureCharacter(IntPtr canvasHandle, char character, [In, Out] ref Size size);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawCharacter(IntPtr canvasHandle, char character, ref Point point);

		/// <summary>
		/// Text is sent as UTF-16. The measure call writes the size through ref, and both report
		/// success as a single byte.
		/// </summary>
		[DllImport(c_mobileCoreDllName, CharSet=CharSet.Unicode)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_MeasureText(IntPtr canvasHandle, [MarshalAs(UnmanagedType.LPWStr)] string text, [In, Out] ref Size size);

		[DllImport(c_mobileCoreDllName, CharSet=CharSet.Unicode)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawText(IntPtr canvasHandle, [MarshalAs(UnmanagedType.LPWStr)] string text, ref Point point);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_FillRectangle(IntPtr canvasHandle, CoreEnvelope rect);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawRectangle(IntPtr canvasHandle, CoreEnvelope rect);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_FillEllipse(IntPtr canvasHandle, CoreEnvelope rect);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawEllipse(IntPtr canvasHandle, CoreEnvelope rect);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawLine(IntPtr canvasHandle, ref Point start, ref Point end);

		/// <summary>
		/// The point-array calls read count entries, so count must not exceed points.Length. The
		/// Vector forms take a native point vector pointer instead.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawPolyline(IntPtr canvasHandle, Point[] points, Int32 count);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawVectorPolyline(IntPtr canvasHandle, IntPtr pointVectorHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_FillPolygon(IntPtr canvasHandle, Point[] points, Int32 count);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawPolygon(IntPtr canvasHandle, Point[] points, Int32 count);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_FillVectorPolygon(IntPtr canvasHandle, IntPtr pointVectorHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawVectorPolygon(IntPtr canvasHandle, IntPtr pointVectorHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_FillSuperPolygon(IntPtr canvasHandle, IntPtr superPolygonHandle);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawSuperPolygon(IntPtr canvasHandle, IntPtr superPolygonHandle);

		/// <summary>
		/// The overlay and image drawing calls take a source rectangle and a destination offset,
		/// mirroring the ColorImage overlay functions.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawColorOverlay(IntPtr canvasHandle, CoreColor color, IntPtr grayImageHandle, CoreEnvelope srcRect, ref Point dstOffset, [MarshalAs(UnmanagedType.U1)] bool simple);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawOpaqueImage(IntPtr canvasHandle, IntPtr rgbImageHandle, CoreEnvelope srcRect, ref Point dstOffset);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawKeyedImage(IntPtr canvasHandle, IntPtr rgbImageHandle, CoreEnvelope srcRect, CoreColor keyColor, ref Point dstOffset);

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool Canvas_DrawAlphaImage(IntPtr canvasHandle, IntPtr rgbImageHandle, IntPtr grayImageHandle, CoreEnvelope srcRect, ref Point dstOffset);

		[DllImport(c_mobileCoreDllName)]
		internal static extern IntPtr Canvas_GetGDIHandle(IntPtr canvasHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Canvas_AddRef(IntPtr canvasHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void Canvas_Release(IntPtr canvasHandle);

		[DllImport(c_mobileCoreDllName, EntryPoint="SuperPolygon_Create")]
		private static extern IntPtr SuperPolygon_CreateIntPtr();
		// returns a SuperPolygonHandle

		[DllImport(c_mobileCoreDllName)]
		[return: MarshalAs(UnmanagedType.U1)]
		internal static extern bool SuperPolygon_AddPart(IntPtr polygonHandle, Point[] points, Int32 count);

		/// <summary>
		/// SuperPolygon_Reset clears a polygon built with SuperPolygon_AddPart, and
		/// SuperPolygon_Release is the counterpart to SuperPolygon_Create.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		internal static extern void SuperPolygon_Reset(IntPtr polygonHandle);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void SuperPolygon_Release(IntPtr polygonHandle);

		/// <summary>
		/// Private; only FIDList_GetFids reads lists, using the length to size the array that
		/// FIDList_GetValues then fills.
		/// </summary>
		[DllImport(c_mobileCoreDllName)]
		private static extern int FIDList_GetLength(IntPtr vectorHandle);

		[DllImport(c_mobileCoreDllName)]
		private static extern void FIDList_GetValues(IntPtr vectorHandle, [In, Out]int[] values);

		[DllImport(c_mobileCoreDllName)]
		internal static extern void FIDList_Delete(IntPtr vectorHandle);

		#region Helpers


		/// <summary>
		/// Copies the blob an attribute refers to into a managed array. It returns null when the
		/// feature has no layer, when the layer yields no blob, or when the blob's size is zero or
		/// less. A blob that was obtained is deleted before returning, in both the empty and the
		/// filled case, so the array is the only copy left.
		/// </summary>
		private static byte[] LoadBlobData(IntPtr featureHandle, IntPtr attributeHandle) {
			IntPtr layerHandle = Feature_GetLayer(featureHandle);
			if (layerHandle == IntPtr.Zero) {
				return null;
			}
			IntPtr blobHandle = FeatureLayer_LoadBlob(layerHandle, attributeHandle);
			if (blobHandle == IntPtr.Zero) {
				return null;
			}
			Int32 size = Blob_GetSize(blobHandle);
			byte[] data = null;
			if (size > 0) {
				data = new byte[size];					
				Blob_GetData(blobHandle, data);
			}
			Blob_Delete(blobHandle);
			return data;
		}

		/// <summary>
		/// Maps native field types to the managed types that ConvertAttributeToObject returns. Oid
		/// and Int32 both map to int. Any type without a case, NativeFieldType.DateTime included,
		/// gives null.
		/// </summary>
		internal static Type FromNativeType(NativeFieldType fieldType) {
			switch (fieldType) {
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

		/// <summary>
		/// Reverse mapping that checks each managed type in turn and returns Invalid for anything
		/// else. It is not a full inverse of FromNativeType: int always maps back to Int32, never
		/// Oid.
		/// </summary>
		internal static NativeFieldType ToNativeType(Type type) {
			if (type == typeof(short)) {
				return NativeFieldType.Int16;
			} else if (type == typeof(int)) {
				return NativeFieldType.Int32;
			} else if (type == typeof(float)) {
				return NativeFieldType.Single;
			} else if (type == typeof(double)) {
				return NativeFieldType.Double;
			} else if (type == typeof(DateTime)) {
				return NativeFieldType.Date;
			} else if (type == typeof(string)) {
				return NativeFieldType.String;
			} else if (type == typeof(Guid)) {
				return NativeFieldType.Guid;
			} else if (type == typeof(GlobalId)) {
				return NativeFieldType.GlobalID;
			} else if (type == typeof(Geometry)) {
				return NativeFieldType.Geometry;
			} else if (type == typeof(byte[])) {
				return NativeFieldType.Blob;
			} else if (type == typeof(Bitmap)) {
				return NativeFieldType.Raster;
			} else {
				return NativeFieldType.Invalid;
			}
		}

		/// <summary>
		/// Reads an attribute as a managed value according to its native type. An invalid handle, a
		/// failed query, an empty GUID string or an unhandled type all produce DBNull.Value. Blob
		/// and Raster values are loaded through the owning feature, so with a zero featureHandle,
		/// as in the default-value, attachment and domain wrappers, they always come back as
		/// DBNull.
		/// </summary>
		private static object ConvertAttributeToObject(AttributeHandle attributeHandle, IntPtr featureHandle) {
			// If the handle is not valid, the attribute is considered to be NULL
			if (attributeHandle.IsInvalid) {
				return DBNull.Value;
			}
			
			switch (Attribute_GetType(attributeHandle)) {
				case NativeFieldType.Int16:
					short shortValue = 0;
					// Each numeric case starts from zero and returns the value only if the query
					// reports success; otherwise control breaks out to the DBNull return at the
					// end.
					if (Attribute_QueryInt16(attributeHandle, ref shortValue)) {
						return shortValue;
					}
					break;
				case NativeFieldType.Int32:
				case NativeFieldType.Oid:
					int intValue = 0;
					if (Attribute_QueryInt32(attributeHandle, ref intValue)) {
						return intValue;
					}
					break;
				case NativeFieldType.Blob:
					if (featureHandle != IntPtr.Zero) {
						byte[] blobData = LoadBlobData(featureHandle, attributeHandle);
						if (blobData != null) {
							return blobData;
						}
					}
					break;
				case NativeFieldType.Raster:
					if (featureHandle != IntPtr.Zero) {
						byte[] rasterData = LoadBlobData(featureHandle, attributeHandle);
						if (rasterData != null) {
							// The stream is only closed on Windows CE, after the Bitmap is built.
							// Elsewhere the returned Bitmap keeps referring to the stream.
							MemoryStream stream = new MemoryStream(rasterData);
							Bitmap rasterImage = new Bitmap(stream);
							// Workaround for CF 3.5 bug #97740
							// The image must have same lifetime as the source stream.
							// Dispose of the stream does not dispose of the image in CF
							if (Environment.OSVersion.Platform == PlatformID.WinCE) {
								stream.Close();
							}
							return rasterImage;
						}
					}
					break;
				case NativeFieldType.Single:
					float floatValue = 0.0f;
					if (Attribute_QueryFloat(attributeHandle, ref floatValue)) {
						return floatValue;
					}
					break;
				case NativeFieldType.Double:
					double doubleValue = 0.0;
					if (Attribute_QueryDouble(attributeHandle, ref doubleValue)) {
						return doubleValue;
					}
					break;
				case NativeFieldType.Date:
				case NativeFieldType.DateTime:
					int year = 0, month = 0, day = 0, hour = 0, minute = 0, second = 0;
					if (Attribute_QueryDateTime(attributeHandle, ref year, ref month, ref day, ref hour, ref minute, ref second)) {
						// The DateTime constructor throws ArgumentOutOfRangeException for parts
						// outside its ranges, such as a month of 0, so a successful query must
						// yield valid parts.
						return new DateTime(year, month, day, hour, minute, second);
					}
					break;
				case NativeFieldType.String:
					IntPtr stringDataPtr = Attribute_GetData(attributeHandle);
					if (stringDataPtr != IntPtr.Zero) {
						// The characters are copied into a managed string up to the first null
						// terminator; the native buffer is not released here.
						return Marshal.PtrToStringUni(stringDataPtr);
					}
					break;
				case NativeFieldType.Guid:
					IntPtr guidDataPtr = Attribute_GetData(attributeHandle);
					if (guidDataPtr != IntPtr.Zero) {
						string guidString = Marshal.PtrToStringUni(guidDataPtr);
						// A blank or whitespace-only string yields DBNull. Any other text goes to
						// the Guid constructor, which throws FormatException if it is not a valid
						// GUID.
						if (guidString.Trim().Length > 0) {
							return new Guid(guidString);
						}
					}
					break;
				case NativeFieldType.GlobalID:
					IntPtr globalIdDataPtr = Attribute_GetData(attributeHandle);
					if (globalIdDataPtr != IntPtr.Zero) {
						string globalIdString = Marshal.PtrToStringUni(globalIdDataPtr);
						if (globalIdString.Trim().Length > 0) {
							// Same blank check as the Guid case. The trimmed length is only a
							// test; the untrimmed string is what reaches GlobalId.
							return new GlobalId(globalIdString);
						}
					}
					break;
			}
			return DBNull.Value;
		}

		#endregion

		#region MobileCache
		/// <summary>
		/// The string wrappers in this and the following regions call a private extern and copy its
		/// wide-string result. Marshal.PtrToStringUni returns null for IntPtr.Zero, so a missing
		/// native string arrives as null, not as an empty string.
		/// </summary>
		internal static string MobileCache_GetCoordinateSystem(IntPtr handle) {
			return Marshal.PtrToStringUni(MobileCache_GetCoordinateSystemIntPtr(handle));
		}

		internal static string MobileCache_GetMapName(IntPtr handle) {
			return Marshal.PtrToStringUni(MobileCache_GetMapNameIntPtr(handle));
		}

		#endregion

		#region Map

		/// <summary>
		/// The delegate signature for the map rendering progress method.
		/// </summary>
		/// <param name="layerIndex">The map layer index.</param>
		/// <param name="updateRect">The updated area in screen coordinates.</param>
		internal delegate void MapRenderProgressHandler(int layerIndex, CoreEnvelope updateRect);


		/// <summary>
		/// Unlike MobileCache_Create, this does no null check, and
		/// Marshal.GetFunctionPointerForDelegate throws on a null delegate. The caller must keep
		/// renderProgress referenced for as long as the map can report progress.
		/// </summary>
		internal static IntPtr Map_Create(MapRenderProgressHandler renderProgress) {
			return Map_CreatePtr(Marshal.GetFunctionPointerForDelegate(renderProgress));
		}

		/// <summary>
		/// Casts the raw pointer to MapLayerHandle so callers receive the wrapper type rather than
		/// an IntPtr.
		/// </summary>
		internal static MapLayerHandle Map_GetMapLayer(IntPtr mapHandle, int index) {
			return (MapLayerHandle)Map_GetMapLayerIntPtr(mapHandle, index);
		}

		internal static MapLayerHandle Map_GetGraphicLayer(IntPtr mapHandle, int index) {
			return (MapLayerHandle)Map_GetGraphicLayerIntPtr(mapHandle, index);
		}

		#endregion

		#region Workspace
		internal static string Workspace_GetName(IntPtr workspaceHandle) {
			return Marshal.PtrToStringUni(Workspace_GetNameIntPtr(workspaceHandle));
		}

		internal static string Workspace_GetVersionName(IntPtr workspaceHandle) {
			return Marshal.PtrToStringUni(Workspace_GetVersionNameIntPtr(workspaceHandle));
		}

		internal static string Workspace_GetWorkspaceFactoryId(IntPtr workspaceHandle) {
			return Marshal.PtrToStringUni(Workspace_GetWorkspaceFactoryIdIntPtr(workspaceHandle));
		}

		internal static string Workspace_GetConnectionString(IntPtr workspaceHandle) {
			return Marshal.PtrToStringUni(Workspace_GetConnectionStringIntPtr(workspaceHandle));
		}

		internal static string Workspace_GetPropertyName(IntPtr workspaceHandle, int index) {
			return Marshal.PtrToStringUni(Workspace_GetPropertyNameIntPtr(workspaceHandle, index));
		}

		internal static string Workspace_GetPropertyValue(IntPtr workspaceHandle, int index) {
			return Marshal.PtrToStringUni(Workspace_GetPropertyValueIntPtr(workspaceHandle, index));
		}
		#endregion

		#region GeoTransformation
		internal static string GeoTransformation_GetName(IntPtr handle) {
			return Marshal.PtrToStringUni(GeoTransformation_GetNameIntPtr(handle));
		}
		#endregion

		#region Layer

		internal static string Layer_GetName(IntPtr layerHandle) {
			return Marshal.PtrToStringUni(Layer_GetNameIntPtr(layerHandle));
		}

		internal static string Layer_GetVersionName(IntPtr layerHandle) {
			return Marshal.PtrToStringUni(Layer_GetVersionNameIntPtr(layerHandle));
		}

		#endregion

		#region FeatureLayer

		internal static string FeatureLayer_GetFeatureClassName(IntPtr featureLayerHandle) {
			return Marshal.PtrToStringUni(FeatureLayer_GetFeatureClassNameIntPtr(featureLayerHandle));
		}

		internal static string FeatureLayer_GetFidColumnName(IntPtr featureLayerHandle) {
			return Marshal.PtrToStringUni(FeatureLayer_GetFidColumnNameIntPtr(featureLayerHandle));
		}

		internal static string FeatureLayer_GetGeometryColumnName(IntPtr featureLayerHandle) {
			return Marshal.PtrToStringUni(FeatureLayer_GetGeometryColumnNameIntPtr(featureLayerHandle));
		}

		internal static string FeatureLayer_GetDisplayColumnName(IntPtr featureLayerHandle) {
			return Marshal.PtrToStringUni(FeatureLayer_GetDisplayColumnNameIntPtr(featureLayerHandle));
		}

		internal static string FeatureLayer_GetServerDefinitionExpression(IntPtr featureLayerHandle) {
			return Marshal.PtrToStringUni(FeatureLayer_GetServerDefinitionExpressionIntPtr(featureLayerHandle));
		}

		internal static string FeatureLayer_GetFieldName(IntPtr featureLayerHandle, Int32 index) {
			return Marshal.PtrToStringUni(FeatureLayer_GetFieldNameIntPtr(featureLayerHandle, index));
		}

		internal static string FeatureLayer_GetFieldAliasName(IntPtr featureLayerHandle, Int32 index) {
			return Marshal.PtrToStringUni(FeatureLayer_GetFieldAliasNameIntPtr(featureLayerHandle, index));
		}

		/// <summary>
		/// The attribute handle is disposed when the using block ends, after conversion has already
		/// copied the value into a managed object. A zero feature handle is passed, so blob and
		/// raster defaults come back as DBNull.
		/// </summary>
		internal static object FeatureLayer_GetFieldDefaultValue(IntPtr featureLayerHandle, Int32 index, Int32 subtypeCode) {
			using (AttributeHandle attributeHandle = (AttributeHandle) FeatureLayer_GetFieldDefaultValueIntPtr(featureLayerHandle, index, subtypeCode)) {
				return ConvertAttributeToObject(attributeHandle,IntPtr.Zero);
			}
		}

		internal static string FeatureLayer_GetAttachmentFieldName(IntPtr featureLayerHandle, Int32 index) {
			return Marshal.PtrToStringUni(FeatureLayer_GetAttachmentFieldNameIntPtr(featureLayerHandle, index));
		}

		internal static string FeatureLayer_GetAttachmentFieldAliasName(IntPtr featureLayerHandle, Int32 index) {
			return Marshal.PtrToStringUni(FeatureLayer_GetAttachmentFieldAliasNameIntPtr(featureLayerHandle, index));
		}

		internal static object FeatureLayer_GetAttachmentFieldDefaultValue(IntPtr featureLayerHandle, Int32 index) {
			// Same pattern as the field default value, without a subtype code.
			using (AttributeHandle attributeHandle = (AttributeHandle) FeatureLayer_GetAttachmentFieldDefaultValueIntPtr(featureLayerHandle, index)) {
				return ConvertAttributeToObject(attributeHandle, IntPtr.Zero);
			}
		}

		internal static string FeatureLayer_GetLabelName(IntPtr featureLayerHandle, Int32 group) {
			return Marshal.PtrToStringUni(FeatureLayer_GetLabelNameIntPtr(featureLayerHandle, group));
		}

		/// <summary>
		/// A null data array returns at once and leaves all four ref arrays as the caller passed
		/// them. The handles start as fresh FidListHandle instances, so the finally block can call
		/// Close even if the native call throws before any list is assigned. Each returned pointer
		/// is wrapped and copied by FIDList_GetFids; a zero pointer gives a null array.
		/// </summary>
		internal static void FeatureLayer_SynchronizeServerFeatures(IntPtr featureLayerHandle, ref int[] addedFids, ref int[] updatedFids, ref int[] removedFids, ref int[] receivedFids, byte[] data, Int32 startIndex) {
			if (data == null) {
				return;
			}
			FidListHandle addedFidsHandle = new FidListHandle();
			FidListHandle updatedFidsHandle = new FidListHandle();
			FidListHandle removedFidsHandle = new FidListHandle();
			FidListHandle receivedFidsHandle = new FidListHandle();
			try {
				IntPtr addedFidsPtr = IntPtr.Zero;
				IntPtr updatedFidsPtr = IntPtr.Zero;
				IntPtr removedFidsPtr = IntPtr.Zero;
				IntPtr receivedFidsPtr = IntPtr.Zero;
				// Native code writes one list pointer into each of the four locals. They start at
				// IntPtr.Zero so an unwritten slot becomes an invalid handle.
				FeatureLayer_SynchronizeServerFeaturesPrivate(featureLayerHandle, ref addedFidsPtr, ref updatedFidsPtr, ref removedFidsPtr, ref receivedFidsPtr, data, startIndex);
				addedFidsHandle = (FidListHandle)addedFidsPtr;
				updatedFidsHandle = (FidListHandle)updatedFidsPtr;
				removedFidsHandle = (FidListHandle)removedFidsPtr;
				receivedFidsHandle = (FidListHandle)receivedFidsPtr;
				addedFids = FIDList_GetFids(addedFidsHandle);
				updatedFids = FIDList_GetFids(updatedFidsHandle);
				removedFids = FIDList_GetFids(removedFidsHandle);
				receivedFids = FIDList_GetFids(receivedFidsHandle);
			}
			finally {
				// Closing all four handles here, after their ids are copied, means the managed
				// arrays are all that outlives the call.
				addedFidsHandle.Close();
				updatedFidsHandle.Close();
				removedFidsHandle.Close();
				receivedFidsHandle.Close();
			}
		}

		/// <summary>
		/// Wraps the returned id-list pointer as a FidListHandle; the caller owns that handle and
		/// reads it with FIDList_GetFids.
		/// </summary>
		internal static FidListHandle FeatureLayer_RemoveOriginalFeatures(IntPtr featureLayerHandle, Envelope extent, 
												[MarshalAs(UnmanagedType.LPWStr)] string whereClause, Int32[] fids, Int32 fidCount, [MarshalAs(UnmanagedType.U1)] bool intersectingFeatures) {
			return (FidListHandle) FeatureLayer_RemoveOriginalFeaturesIntPtr(featureLayerHandle, extent, whereClause, fids, fidCount, intersectingFeatures);
		}

		internal static FidListHandle FeatureLayer_CancelFeatureUpdates(IntPtr featureLayerHandle, [In, Out] Envelope extent, Int32[] fids, Int32 cFid) {
			return (FidListHandle) FeatureLayer_CancelFeatureUpdatesIntPtr(featureLayerHandle, extent, fids, cFid);
		}

		internal static RendererHandle FeatureLayer_GetRenderer(IntPtr featureLayerHandle) {
			return (RendererHandle)FeatureLayer_GetRendererIntPtr(featureLayerHandle);
		}

		internal static string FeatureLayer_GetSymbolLabel(IntPtr featureLayerHandle, Int32 index) {
			return Marshal.PtrToStringUni(FeatureLayer_GetSymbolLabelIntPtr(featureLayerHandle, index));
		}

		internal static FeatureHandle FeatureLayer_GetCurrentFeatureAsMutable(IntPtr featureLayerHandle, Int32 fid) {
			return (FeatureHandle) FeatureLayer_GetCurrentFeatureAsMutableIntPtr(featureLayerHandle, fid);
		}

		internal static FeatureHandle FeatureLayer_GetOriginalFeature(IntPtr featureLayerHandle, Int32 fid) {
			return (FeatureHandle) FeatureLayer_GetOriginalFeatureIntPtr(featureLayerHandle, fid);
		}

		#endregion

		#region Renderer
		internal static string Renderer_GetSymbolLabel(IntPtr rendererHandle, int index) {
			return Marshal.PtrToStringUni(Renderer_GetSymbolLabelIntPtr(rendererHandle, index));
		}

		internal static SymbolMapIteratorHandle UniqueValueRenderer_CreateSymbolMapIterator(IntPtr rendererHandle) {
			return (SymbolMapIteratorHandle) UniqueValueRenderer_CreateSymbolMapIteratorIntPtr(rendererHandle);
		}

		internal static string UniqueValueRenderer_GetFieldDelimiter(IntPtr rendererHandle) {
			return Marshal.PtrToStringUni(UniqueValueRenderer_GetFieldDelimiterIntPtr(rendererHandle));
		}
		#endregion

		#region SymbolMapIterator

		internal static string SymbolMapIterator_GetNext(IntPtr iteratorHandle, [In, Out] ref int index) {
			return Marshal.PtrToStringUni(SymbolMapIterator_GetSymbolLabelIntPtr(iteratorHandle, ref index));
		}
		#endregion

		#region FeatureReader

		internal static FeatureHandle FeatureReader_GetCurrentFeature(IntPtr featureReaderHandle) {
			return (FeatureHandle) FeatureReader_GetCurrentFeatureIntPtr(featureReaderHandle);
		}
		#endregion

		#region FeatureWriter

		/// <summary>
		/// Returns false at once when native code rejects the changes, leaving the ref arrays
		/// untouched. The finally block still runs on that early return and closes the placeholder
		/// handles. On success each list is copied into its ref array before the handles are
		/// closed, and true is returned.
		/// </summary>
		internal static bool FeatureWriter_ApplyChanges(IntPtr writerHandle, ref int[] addedFids, ref int[] updatedFids, ref int[] removedFids, Mobile.Geometries.Envelope extent) {
			FidListHandle addedFidsHandle = new FidListHandle();
			FidListHandle updatedFidsHandle = new FidListHandle();
			FidListHandle removedFidsHandle = new FidListHandle();
			try {
				IntPtr addedFidsPtr = IntPtr.Zero;
				IntPtr updatedFidsPtr = IntPtr.Zero;
				IntPtr removedFidsPtr = IntPtr.Zero;
				if (!FeatureWriter_ApplyChangesPrivate(writerHandle, ref addedFidsPtr, ref updatedFidsPtr, ref removedFidsPtr, extent)) {
					return false;
				}
				addedFidsHandle = (FidListHandle)addedFidsPtr;
				updatedFidsHandle = (FidListHandle)updatedFidsPtr;
				removedFidsHandle = (FidListHandle)removedFidsPtr;
				addedFids = FIDList_GetFids(addedFidsHandle);
				updatedFids = FIDList_GetFids(updatedFidsHandle);
				removedFids = FIDList_GetFids(removedFidsHandle);
			}
			finally {
				addedFidsHandle.Close();
				updatedFidsHandle.Close();
				removedFidsHandle.Close();
			}
			return true;
		}

		#endregion

		#region MutableFeature

		internal static FeatureHandle MutableFeature_Create(IntPtr featureLayerHandle, Int32 fid) {
			return (FeatureHandle) MutableFeature_CreateIntPtr(featureLayerHandle, fid);
		}

		internal static FeatureHandle MutableFeature_Copy(IntPtr featureHandle) {
			return (FeatureHandle) MutableFeature_CopyIntPtr(featureHandle);
		}

		#endregion
		#region Feature

		internal static GeometryHandle Feature_GetGeometry(IntPtr featureHandle) {
			return (GeometryHandle) Feature_GetGeometryIntPtr(featureHandle);
		}

		/// <summary>
		/// Converts within the using block so the value is copied out before the attribute handle
		/// is disposed. The feature handle is passed through so blob and raster attributes can be
		/// loaded via its layer.
		/// </summary>
		internal static object Feature_GetValue(IntPtr featureHandle, int index) {
			using (AttributeHandle attributeHandle = (AttributeHandle)Feature_GetAttribute(featureHandle, index)) {
						return ConvertAttributeToObject(attributeHandle, featureHandle);
			}
		}

		#endregion

		#region Geometry

		/// <summary>
		/// Wraps the created geometry pointer as a GeometryHandle. The arrays and counts are passed
		/// to native code unchanged.
		/// </summary>
		internal static GeometryHandle Geometry_Create(IntPtr cacheHandle, GeometryType type, Int32[] parts, Int32 partCount, Double[] xyCoordinates, Int32 coordCount) {
			
			return (GeometryHandle) Geometry_CreateIntPtr(cacheHandle, type, parts, partCount, xyCoordinates, coordCount);
		}

		#endregion

		#region Attribute

		/// <summary>
		/// Passes a null buffer and size zero, so only the field type is set.
		/// </summary>
		internal static AttributeHandle Attribute_CreateNull(NativeFieldType type) {
			return (AttributeHandle) Attribute_CreateNull(type, (byte[])null, 0);
		}

		/// <summary>
		/// The size argument is the byte width of the value: 2 for Int16, 4 for Int32, Oid and
		/// Single, 8 for Double and Date.
		/// </summary>
		internal static AttributeHandle Attribute_CreateInt16(Int16 value) {
			return (AttributeHandle) Attribute_CreateInt16(NativeFieldType.Int16, ref value, 2);
		}

		internal static AttributeHandle Attribute_CreateInt32(Int32 value) {
			return (AttributeHandle) Attribute_CreateInt32(NativeFieldType.Int32, ref value, 4);
		}

		internal static AttributeHandle Attribute_CreateOid(Int32 value) {
			return (AttributeHandle) Attribute_CreateInt32(NativeFieldType.Oid, ref value, 4);
		}

		internal static AttributeHandle Attribute_CreateSingle(Single value) {
			return (AttributeHandle) Attribute_CreateSingle(NativeFieldType.Single, ref value, 4);
		}

		internal static AttributeHandle Attribute_CreateDouble(Double value) {
			return (AttributeHandle) Attribute_CreateDouble(NativeFieldType.Double, ref value, 8);
		}

		/// <summary>
		/// A date is sent as a double, tagged with the Date type, through the same overload as
		/// Double.
		/// </summary>
		internal static AttributeHandle Attribute_CreateDate(Double value) {
			return (AttributeHandle) Attribute_CreateDouble(NativeFieldType.Date, ref value, 8);
		}

		/// <summary>
		/// The size is the UTF-16 byte count without the terminator: "abc" gives 6. A null string
		/// sends size 0.
		/// </summary>
		internal static AttributeHandle Attribute_CreateString(String value) {
			return (AttributeHandle) Attribute_CreateString(NativeFieldType.String, value, (value == null) ?  0 : (value.Length * 2));
		}

		/// <summary>
		/// Reads value.Length without a null check, so unlike Attribute_CreateString this requires
		/// a non-null string; Attribute_CreateGlobalID below has the same requirement.
		/// </summary>
		internal static AttributeHandle Attribute_CreateGuid(String value) {
			return (AttributeHandle) Attribute_CreateString(NativeFieldType.Guid, value, value.Length * 2);
		}

		internal static AttributeHandle Attribute_CreateGlobalID(String value) {
			return (AttributeHandle) Attribute_CreateString(NativeFieldType.GlobalID, value, value.Length * 2);
		}

		/// <summary>
		/// A negative key is sent with size 0, and any other key with size 8. For example, -1 gives
		/// size 0 and 42 gives size 8.
		/// </summary>
		internal static AttributeHandle Attribute_CreateBlob(Int64 value) {
			if (value < 0) {
				return (AttributeHandle) Attribute_CreateBlob(NativeFieldType.Blob, ref value, 0);
			}
			return (AttributeHandle) Attribute_CreateBlob(NativeFieldType.Blob, ref value, 8);
		}

		/// <summary>
		/// Same size rule as Attribute_CreateBlob, tagged with the Raster type instead.
		/// </summary>
		internal static AttributeHandle Attribute_CreateRaster(Int64 value) {
			if (value < 0) {
				return (AttributeHandle) Attribute_CreateBlob(NativeFieldType.Raster, ref value, 0);
			}
			return (AttributeHandle) Attribute_CreateBlob(NativeFieldType.Raster, ref value, 8);
		}

		#endregion

		#region Attachment
		/// <summary>
		/// Passes a zero feature handle, so blob or raster attachment attributes come back as
		/// DBNull rather than loaded data.
		/// </summary>
		internal static object Attachment_GetValue(IntPtr attachmentHandle, Int32 index) {
			using (AttributeHandle attributeHandle = (AttributeHandle) Attachment_GetAttribute(attachmentHandle, index)) {
				return ConvertAttributeToObject(attributeHandle, IntPtr.Zero);
			}
		}
		#endregion

		#region MapLayer
		/// <summary>
		/// No null check is made, and a null handler throws. The drawHandler delegate must stay
		/// referenced while the layer can call it.
		/// </summary>
		internal static MapLayerHandle ExternalMapLayer_Create(IntPtr mapHandle, ExternalMapLayerDrawHandler drawHandler) {
			return (MapLayerHandle)ExternalMapLayer_CreateIntPtr(mapHandle, Marshal.GetFunctionPointerForDelegate(drawHandler));
		}

		internal static MapLayerHandle ColorizingMapLayer_Create(IntPtr mapHandle, CoreColor color) {
			return (MapLayerHandle)ColorizingMapLayer_CreateIntPtr(mapHandle, color);
		}

		/// <summary>
		/// Argument order follows the native call, layer handle first and then map handle, which
		/// differs from the other two creators.
		/// </summary>
		internal static MapLayerHandle MapLayer_Create(IntPtr layerHandle, IntPtr mapHandle) {
			return (MapLayerHandle)MapLayer_CreateIntPtr(layerHandle, mapHandle);
		}
		#endregion

		#region Domain
		internal static string Domain_GetName(IntPtr domainHandle) {
			return Marshal.PtrToStringUni(Domain_GetNameIntPtr(domainHandle));
		}

		/// <summary>
		/// Codes and range limits are converted like any attribute. Their types follow the field,
		/// and a blank or failed value becomes DBNull.
		/// </summary>
		internal static object CodedDomain_GetCode(IntPtr domainHandle, Int32 index) {
			using (AttributeHandle attributeHandle = (AttributeHandle) CodedDomain_GetCodeIntPtr(domainHandle, index)) {
				return ConvertAttributeToObject(attributeHandle, IntPtr.Zero);
			}
		}

		internal static string CodedDomain_GetLabel(IntPtr domainHandle, Int32 index) {
			return Marshal.PtrToStringUni(CodedDomain_GetLabelIntPtr(domainHandle, index));
		}

		internal static object RangeDomain_GetMinValue(IntPtr domainHandle) {
			using (AttributeHandle attributeHandle = (AttributeHandle) RangeDomain_GetMinValueIntPtr(domainHandle)) {
				return ConvertAttributeToObject(attributeHandle, IntPtr.Zero);
			}
		}

		internal static object RangeDomain_GetMaxValue(IntPtr domainHandle) {
			using (AttributeHandle attributeHandle = (AttributeHandle) RangeDomain_GetMaxValueIntPtr(domainHandle)) {
				return ConvertAttributeToObject(attributeHandle, IntPtr.Zero);
			}
		}
		#endregion

		#region Drawing

		/// <summary>
		/// These creators each cast a raw pointer to its handle wrapper. Width and height travel by
		/// ref because the externs take float addresses.
		/// </summary>
		internal static PenHandle Pen_Create(CoreColor color, ref float width, IntPtr segmentorHandle) {
			return (PenHandle) Pen_CreateIntPtr(color, ref width, segmentorHandle);
		}

		internal static BrushHandle Brush_Create(CoreColor color) {
			return (BrushHandle) Brush_CreateIntPtr(color);
		}

		internal static FontHandle Font_Create(string face, ref float height, bool bold, bool italic, bool underline, bool strikeout, ref float angle) {
			return (FontHandle) Font_CreateIntPtr(face, ref height, bold, italic, underline, strikeout, ref angle);
		}

		internal static string Font_GetFace(IntPtr fontHandle) {
			return Marshal.PtrToStringUni(Font_GetFaceIntPtr(fontHandle));
		}

		#endregion

		#region SuperPolygon

		/// <summary>
		/// Wraps the pointer from the private extern, whose comment above notes it yields a
		/// SuperPolygonHandle.
		/// </summary>
		internal static SuperPolygonHandle SuperPolygon_Create() {
			return (SuperPolygonHandle) SuperPolygon_CreateIntPtr();
		}

		#endregion

		#region FIDList HELPERS

		/// <summary>
		/// Returns null for an invalid handle, so callers see null rather than an empty array when
		/// no list exists. Otherwise it sizes an array from the native length and has native code
		/// fill it. Example: a list of three ids gives an int[3] holding them in native order.
		/// </summary>
		internal static int[] FIDList_GetFids(FidListHandle fidListHandle) {
			if (fidListHandle.IsInvalid) {
				return null;
			}
			int[] values = new int[FIDList_GetLength(fidListHandle)];
			FIDList_GetValues(fidListHandle, values) ;
			return values;
		}
		#endregion
		#endregion
	}
}
