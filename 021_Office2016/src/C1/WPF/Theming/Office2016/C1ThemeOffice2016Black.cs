using System.Reflection;

namespace C1.WPF.Theming.Office2016
{
    /// <summary>
    /// Theme resources always load from this class's own assembly under the names "Office2016Black"
    /// and "Office2016"; a caller's assembly and overrides only replace parts of them.
    /// </summary>
    public class C1ThemeOffice2016Black : C1.WPF.Theming.C1Theme
  {
        /// <summary>
        /// Initializes a new instance of the C1ThemeOffice2016Black class.
        /// </summary>
    public C1ThemeOffice2016Black() : this(null, string.Empty) { }
        /// <summary>
        /// Initializes a new instance of the C1ThemeOffice2016Black class.
        /// </summary>
        public C1ThemeOffice2016Black(Assembly assembly, string overrides)
      : base(typeof(C1ThemeOffice2016Black).Assembly, "Office2016Black", "Office2016", assembly, overrides)
    {
    }
  }
}
