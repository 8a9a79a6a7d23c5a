namespace SELVEREN.Aspect.Mobile.Properties
{
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources
    {
        private static System.Resources.ResourceManager resourceMan;

        private static System.Globalization.CultureInfo resourceCulture;

        [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources()
        {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    System.Resources.ResourceManager temp = new System.Resources.ResourceManager("SELVEREN.Aspect.Mobile.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Aspect.
        /// </summary>
        internal static string Aspect
        {
            get
            {
                return ResourceManager.GetString("Aspect", resourceCulture);
            }
        }
        
        internal static string DebugLogConfig {
            get {
                return ResourceManager.GetString("DebugLogConfig", resourceCulture);
            }
        }

        internal static string ImagResolutionTooBigError
        {
            get
            {
                return ResourceManager.GetString("ImagResolutionTooBigError", resourceCulture);
            }
        }

        internal static string Invalid_Geometry
        {
            get
            {
                return ResourceManager.GetString("Invalid_Geometry", resourceCulture);
            }
        }

        internal static System.Drawing.Bitmap MainBackgroundQVGA
        {
            get
            {
                object obj = ResourceManager.GetObject("MainBackgroundQVGA", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap MainBackgroundVGA
        {
            get
            {
                object obj = ResourceManager.GetObject("MainBackgroundVGA", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }

        internal static string MapObjectIdentifier
        {
            get
            {
                return ResourceManager.GetString("MapObjectIdentifier", resourceCulture);
            }
        }

        internal static string Not_a_valid_geometry
        {
            get
            {
                return ResourceManager.GetString("Not_a_valid_geometry", resourceCulture);
            }
        }

        internal static string Not_enough_memory_to_complete_the_save_operation
        {
            get
            {
                return ResourceManager.GetString("Not_enough_memory_to_complete_the_save_operation", resourceCulture);
            }
        }

        internal static string Out_of_Memory
        {
            get
            {
                return ResourceManager.GetString("Out_of_Memory", resourceCulture);
            }
        }
        
        internal static string ProductName
        {
            get
            {
                return ResourceManager.GetString("ProductName", resourceCulture);
            }
        }

        internal static string ReleaseLogConfig {
            get {
                return ResourceManager.GetString("ReleaseLogConfig", resourceCulture);
            }
        }
        
        internal static System.Drawing.Bitmap SplashPortraitQVGA
        {
            get
            {
                object obj = ResourceManager.GetObject("SplashPortraitQVGA", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap SplashPortraitVGA
        {
            get
            {
                object obj = ResourceManager.GetObject("SplashPortraitVGA", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static string Unable_to_save__please_capture_images_using_a_low_resolution_setting {
            get {
                return ResourceManager.GetString("Unable_to_save__please_capture_images_using_a_low_resolution_setting", resourceCulture);
            }
        }
    }
}
