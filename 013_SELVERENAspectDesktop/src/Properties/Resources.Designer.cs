namespace SELVEREN.Aspect.Desktop.Properties {
    using System;


    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }

        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("SELVEREN.Aspect.Desktop.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        /// <summary>
        ///   Overrides the current thread's CurrentUICulture property for all
        ///   resource lookups using this strongly typed resource class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        /// <summary>
        ///   Looks up the product name.
        /// </summary>
        internal static string ProductName {
            get {
                return ResourceManager.GetString("ProductName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up the log4net configuration written to the error log folder.
        /// </summary>
        internal static string ReleaseLogConfig {
            get {
                return ResourceManager.GetString("ReleaseLogConfig", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up the tile cache configuration of a Bing basemap download.
        /// </summary>
        internal static string conf_bing {
            get {
                return ResourceManager.GetString("conf_bing", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up the tile cache extent template of a basemap download.
        /// </summary>
        internal static string conf_cdi {
            get {
                return ResourceManager.GetString("conf_cdi", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up the tile cache configuration of a DigitalGlobe basemap download.
        /// </summary>
        internal static string conf_dg {
            get {
                return ResourceManager.GetString("conf_dg", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up the tile cache configuration of an ArcGIS Online basemap download.
        /// </summary>
        internal static string conf_xml {
            get {
                return ResourceManager.GetString("conf_xml", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Part.
        /// </summary>
        internal static string MapObjectIdentifier {
            get {
                return ResourceManager.GetString("MapObjectIdentifier", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to parts.
        /// </summary>
        internal static string MapObjectIdentifierPluralLower {
            get {
                return ResourceManager.GetString("MapObjectIdentifierPluralLower", resourceCulture);
            }
        }
    }
}
