// Stand-in for Microsoft.WindowsCE.Forms.SystemSettings and ScreenOrientation: the handheld's
// screen rotation, kept as a setting of this process (the desktop screen is not rotated).
namespace Microsoft.WindowsCE.Forms
{
    public enum ScreenOrientation
    {
        Angle0 = 0,
        Angle90 = 1,
        Angle180 = 2,
        Angle270 = 3
    }

    public static class SystemSettings
    {
        public static ScreenOrientation ScreenOrientation { get; set; }
    }
}
