using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Interop;
using System.Xml;
using System.Xml.Serialization;

namespace HM.Galtenix
{
    #region Interop structures
    [Serializable]
    public struct RECT
    {
        public int Left;
        public int Top;
        public int Right;
        public int Bottom;

        public RECT(int left, int top, int right, int bottom)
        {
            Left = left;
            Top = top;
            Right = right;
            Bottom = bottom;
        }
    }

    [Serializable]
    public struct POINT
    {
      public int X;
      public int Y;

      public POINT(int x, int y)
      {
        X = x;
        Y = y;
      }
    }
    #endregion

    /// <summary>
    /// Retrieves & sets window placement; Uses Win32 functions via P/Invoke and XML serialization
    /// </summary>
    public static class WindowPlacement
    {
        private static readonly UTF8Encoding encoding = new UTF8Encoding();

        private static readonly XmlSerializer serializer = new XmlSerializer(typeof(WINDOWPLACEMENT));

        /// <summary>
        /// Retrieves window's placement via XML string serialized from WINDOWPLACEMENT
        /// </summary>
        /// <returns>Window placement XML string</returns>
        /// <remarks>Window placement XML contains normal position and maximized/minimized status as well</remarks>
        public static string GetPlacement(IntPtr windowHandle)
        {
            WINDOWPLACEMENT placement = new WINDOWPLACEMENT();
            // The returned bool is ignored; on failure the zero-initialised structure is
            // serialized.
            GetWindowPlacement(windowHandle, out placement);

            using (MemoryStream memoryStream = new MemoryStream())
            using (XmlTextWriter xmlTextWriter = new XmlTextWriter(memoryStream, Encoding.UTF8))
            {
                serializer.Serialize(xmlTextWriter, placement);
                byte[] xmlBytes = memoryStream.ToArray();
                return encoding.GetString(xmlBytes);
            }
        }

        /// <summary>
        /// Retrieves window's placement via XML string serialized from WINDOWPLACEMENT
        /// </summary>
        /// <returns>Window placement XML string</returns>
        /// <remarks>Window placement XML contains normal position and maximized/minimized status as well</remarks>
        public static string GetPlacement(this Window window)
        {
            return GetPlacement(new WindowInteropHelper(window).Handle);
        }

        /// <summary>
        /// Sets window's normal/maximized/minimized/position using a XML string serialized from WINDOWPLACEMENT
        /// </summary>
        /// <param name="placementXml">Window placement XML from GetPlacement()</param>
        /// <remarks>Current display size is taken into account when setting window's position</remarks>
        /// <returns>true - success; false - failure (invalid XML)</returns>
        public static bool SetPlacement(IntPtr windowHandle, string placementXml)
        {
            if (string.IsNullOrEmpty(placementXml))
            {
                return false;
            }

            WINDOWPLACEMENT placement;
            byte[] xmlBytes = encoding.GetBytes(placementXml);

            try
            {
                using (MemoryStream memoryStream = new MemoryStream(xmlBytes))
                using (XmlReader xmlReader = XmlReader.Create(memoryStream, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
                {
                    placement = (WINDOWPLACEMENT)serializer.Deserialize(xmlReader);
                }

                // The API requires length to equal the native structure size; a value read from
                // XML cannot be relied on to match it.
                placement.length = Marshal.SizeOf(typeof(WINDOWPLACEMENT));
                // Flags are cleared so that no saved flag changes how the restored placement is
                // applied.
                placement.flags = 0;
                // A window saved while minimized is restored as normal; restoring it minimized
                // would leave it hidden on the taskbar.
                placement.showCmd = (placement.showCmd == SW_SHOWMINIMIZED ? SW_SHOWNORMAL : placement.showCmd);
                SetWindowPlacement(windowHandle, ref placement);

                return true;
            }
            catch (InvalidOperationException)
            {
                return false;
            }
        }

        /// <summary>
        /// Parses WINDOWPLACEMENT out of a string containing XML
        /// and sets window's normal/maximized/minimized/position
        /// </summary>
        /// <param name="placementXml">An XML string in WINDOWPLACEMENT structure</param>
        /// <remarks>Current display size is taken into account when setting window's position</remarks>
        /// <returns>true - success; false - failure (invalid XML)</returns>
        public static bool SetPlacement(this Window window, string placementXml)
        {
            // The handle is zero until the window has been shown or given a source, so this must
            // run from SourceInitialized or later.
            return SetPlacement(new WindowInteropHelper(window).Handle, placementXml);
        }

        // P/Invoke declarations below
        [DllImport("user32.dll")]
        private static extern bool GetWindowPlacement(IntPtr hWnd, out WINDOWPLACEMENT lpwndpl);

        [DllImport("user32.dll")]
        private static extern bool SetWindowPlacement(IntPtr hWnd, [In] ref WINDOWPLACEMENT lpwndpl);

        private const int SW_SHOWMINIMIZED = 2;
        private const int SW_SHOWNORMAL = 1;
    }
}
