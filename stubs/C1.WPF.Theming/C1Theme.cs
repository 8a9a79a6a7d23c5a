// Stand-in for the control vendor's theming base class (C1.WPF.Theming.C1Theme): a resource
// dictionary that merges a theme's XAML dictionaries from the theme's assembly, then a caller's
// overrides from the caller's assembly.
using System;
using System.Reflection;
using System.Windows;

namespace C1.WPF.Theming
{
    /// <summary>
    /// A theme: the base theme's dictionary, then the named theme's, then the caller's overrides,
    /// each later one winning over the earlier ones.
    /// </summary>
    public class C1Theme : ResourceDictionary
    {
        /// <param name="themeAssembly">Assembly holding the theme's dictionaries.</param>
        /// <param name="name">Theme name, e.g. a colour variant.</param>
        /// <param name="baseName">Name of the theme the variant is built on.</param>
        /// <param name="assembly">Assembly holding the overrides, or null.</param>
        /// <param name="overrides">Path of the overriding dictionary in that assembly, or empty.</param>
        protected C1Theme(Assembly themeAssembly, string name, string baseName, Assembly assembly, string overrides)
        {
            foreach (var themeName in new[] { baseName, name })
            {
                MergedDictionaries.Add(Load(themeAssembly, "Themes/" + themeName + ".xaml"));
            }
            if (assembly != null && !string.IsNullOrEmpty(overrides))
            {
                MergedDictionaries.Add(Load(assembly, overrides));
            }
        }

        private static ResourceDictionary Load(Assembly assembly, string path)
        {
            var uri = new Uri("/" + assembly.GetName().Name + ";component/" + path.TrimStart('/'), UriKind.Relative);
            return new ResourceDictionary { Source = uri };
        }
    }
}
