using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Mobile.Native
{
  /// <summary>
  /// The few Win32 calls the map controls and native bindings make.
  /// </summary>
  internal static class WindowsApi
  {
    private const string User32 = "user32.dll";
    private const string Gdi32 = "gdi32.dll";
    private const string Kernel32 = "kernel32.dll";

    internal enum TernaryRasterOperations : uint
    {
      SRCCOPY = 0x00CC0020,
      SRCPAINT = 0x00EE0086,
      SRCAND = 0x008800C6,
      SRCINVERT = 0x00660046,
    }

    [StructLayout(LayoutKind.Sequential)]
    internal class POINT
    {
      public int x;
      public int y;
    }

    [DllImport(User32, EntryPoint = "GetDC")]
    private static extern IntPtr GetWindowDC(IntPtr hWnd);

    [DllImport(User32, EntryPoint = "ReleaseDC")]
    private static extern int ReleaseWindowDC(IntPtr hWnd, IntPtr hdc);

    [DllImport(Gdi32, EntryPoint = "BitBlt")]
    [return: MarshalAs(UnmanagedType.Bool)]
    private static extern bool GdiBitBlt(IntPtr hdc, int nXDest, int nYDest, int nWidth, int nHeight, IntPtr hdcSrc, int nXSrc, int nYSrc, uint dwRop);

    private static bool IsWindows
    {
      get { return Environment.OSVersion.Platform == PlatformID.Win32NT; }
    }

    /// <summary>
    /// A device context of the window; elsewhere than on Windows there is none to draw on outside
    /// a paint, and zero is returned.
    /// </summary>
    internal static IntPtr GetDC(IntPtr hWnd)
    {
      return IsWindows ? GetWindowDC(hWnd) : IntPtr.Zero;
    }

    internal static int ReleaseDC(IntPtr hWnd, IntPtr hdc)
    {
      return IsWindows ? ReleaseWindowDC(hWnd, hdc) : 1;
    }

    /// <summary>
    /// Copies from a canvas of the map core to a device context. Elsewhere than on Windows the
    /// device contexts are those System.Drawing gives out, and the copy goes through it.
    /// </summary>
    internal static bool BitBlt(IntPtr hdc, int nXDest, int nYDest, int nWidth, int nHeight, IntPtr hdcSrc, int nXSrc, int nYSrc, uint dwRop)
    {
      if (IsWindows)
      {
        return GdiBitBlt(hdc, nXDest, nYDest, nWidth, nHeight, hdcSrc, nXSrc, nYSrc, dwRop);
      }
      CoreCanvas source = CoreCanvas.FromDeviceContext(hdcSrc);
      if (source == null || hdc == IntPtr.Zero)
      {
        return false;
      }
      DrawImage(hdc, source.Bitmap, new Rectangle(nXDest, nYDest, nWidth, nHeight), new Rectangle(nXSrc, nYSrc, nWidth, nHeight));
      return true;
    }

    /// <summary>
    /// Draws the part of the image on the device context.
    /// </summary>
    internal static void DrawImage(IntPtr hdc, Image image, Rectangle destination, Rectangle source)
    {
      try
      {
        using (Graphics graphics = Graphics.FromHdc(hdc))
        {
          graphics.DrawImage(image, destination, source, GraphicsUnit.Pixel);
        }
      }
      catch (Exception)
      {
        // A device context System.Drawing cannot draw on: nothing is drawn.
      }
    }

    [DllImport(User32)]
    [return: MarshalAs(UnmanagedType.Bool)]
    internal static extern bool ClientToScreen(IntPtr hWnd, [In, Out] POINT lpPoint);

    [DllImport(Kernel32, CharSet = CharSet.Unicode, SetLastError = true)]
    private static extern IntPtr LoadLibrary(string fileName);

    /// <summary>
    /// Loads a native library from the folder of this assembly, so that the P/Invoke calls that
    /// follow find it there. Elsewhere than on Windows the runtime's own library mapping finds it.
    /// </summary>
    internal static void LoadCore(string dllName)
    {
      if (Environment.OSVersion.Platform != PlatformID.Win32NT)
      {
        return;
      }
      string folder = Path.GetDirectoryName(typeof(WindowsApi).Assembly.Location);
      string path = Path.Combine(folder ?? string.Empty, dllName);
      if (File.Exists(path))
      {
        LoadLibrary(path);
      }
    }

    /// <summary>
    /// A name that stays the same for this machine; replicas registered from it are told apart by it.
    /// </summary>
    internal static string GetDeviceID()
    {
      return Environment.MachineName;
    }

    /// <summary>
    /// Removable storage cards of a handheld. A desktop machine has none.
    /// </summary>
    internal static IList<string> GetStorageCardNames()
    {
      return new List<string>();
    }
  }

  internal static class WindowsExceptionHelper
  {
    internal static void ThrowWin32ErrorCode(int errorCode)
    {
      throw new Win32Exception(errorCode);
    }
  }

  /// <summary>
  /// Marks a handle class whose native functions return zero for "no object".
  /// </summary>
  [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct, Inherited = false)]
  internal sealed class NullZeroStylePInvokeAttribute : Attribute
  {
  }
}
