/*
 * Looks up localized strings from one embedded resource set. The culture falls back lazily to the
 * thread's UI culture on first read and can be overridden.
 */
using System.Globalization;
using System.Reflection;
using System.Resources;

namespace SELVEREN.Aspect.Desktop.ViewResources
{
    public static class ResourceFetcher
    {
        private static readonly ResourceManager ResourceManager = new ResourceManager("Velviza.Aspect.Resources.Localization", Assembly.GetExecutingAssembly());
        private static CultureInfo _currentUiCulture;

        public static CultureInfo CurrentUICulture
        {
            get
            {
                // Captured once, so later changes to the thread culture are ignored until the
                // setter assigns null or another culture.
                if (_currentUiCulture == null)
                {
                    _currentUiCulture = CultureInfo.CurrentUICulture;
                }
                return _currentUiCulture;
            }
            set { _currentUiCulture = value; }
        }

        public static string GetResourceString(string resourceName)
        {
            return ResourceManager.GetString(resourceName, CurrentUICulture);
        }
    }
}
