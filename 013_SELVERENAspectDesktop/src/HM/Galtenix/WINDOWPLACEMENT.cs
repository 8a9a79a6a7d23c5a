using System;
using System.Runtime.InteropServices;

namespace HM.Galtenix
{
    /// <summary>
    /// The user32 window placement record: show state, minimized and maximized positions and the
    /// restored bounds, in the native field order.
    /// </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential)]
    public struct WINDOWPLACEMENT
    {
        public int length;
        public int flags;
        public int showCmd;
        public POINT minPosition;
        public POINT maxPosition;
        public RECT normalPosition;
    }
}
