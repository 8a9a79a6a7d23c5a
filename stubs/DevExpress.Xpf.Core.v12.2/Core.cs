// Stand-in for DevExpress WPF controls 12.2 (DevExpress.Xpf.Core): the themed window and the theme
// registry. Plain: a DXWindow is a WPF window; a theme is a name remembered for the elements it is
// set on, with no styles of its own.
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace DevExpress.Xpf.Core
{
    public class DXWindow : Window
    {
    }

    public class Theme
    {
        private static readonly List<Theme> Registered = new List<Theme>();

        public Theme(string name, string fullName)
        {
            Name = name;
            FullName = fullName;
        }

        public string Name { get; private set; }

        public string FullName { get; private set; }

        public string AssemblyName { get; set; }

        public static IEnumerable<Theme> Themes
        {
            get { return Registered.ToList(); }
        }

        /// <summary>Adds the theme to the registry; a theme of the same name replaces the earlier one.</summary>
        public static void RegisterTheme(Theme theme)
        {
            Registered.RemoveAll(t => t.Name == theme.Name);
            Registered.Add(theme);
        }

        public static Theme FindTheme(string name)
        {
            return Registered.FirstOrDefault(t => t.Name == name);
        }
    }

    public static class ThemeManager
    {
        public static readonly DependencyProperty ThemeNameProperty =
            DependencyProperty.RegisterAttached("ThemeName", typeof(string), typeof(ThemeManager),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.Inherits));

        public static string GetThemeName(DependencyObject element)
        {
            return (string)element.GetValue(ThemeNameProperty);
        }

        public static void SetThemeName(DependencyObject element, string value)
        {
            element.SetValue(ThemeNameProperty, value);
        }

        public static void SetTheme(DependencyObject element, Theme theme)
        {
            SetThemeName(element, theme == null ? null : theme.Name);
        }
    }
}
