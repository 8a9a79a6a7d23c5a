using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Reflection;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.MapActions;

namespace ESRI.ArcGIS.Mobile.Designer.Tests
{
    /// <summary>
    /// The designer host's part: a form design surface with the type resolution the host offers,
    /// and the design-time metadata joining 001's components to 011's designers and converter by
    /// type name.
    /// </summary>
    sealed class DesignHost : IDisposable
    {
        private const string Designers = "ESRI.ArcGIS.Mobile.Designer.{0}, ESRI.ArcGIS.Mobile.Designer";
        private static bool s_registered;

        public readonly DesignSurface Surface;
        public readonly IDesignerHost Host;

        public DesignHost()
        {
            Register();
            Surface = new DesignSurface(typeof(Form));
            Host = (IDesignerHost)Surface.GetService(typeof(IDesignerHost));
            IServiceContainer services = (IServiceContainer)Surface.GetService(typeof(IServiceContainer));
            services.AddService(typeof(ITypeResolutionService), new TypeResolution());
        }

        /// <summary>
        /// Adds a component to the form. Its description is read again once its designer is in
        /// place (Mono keeps the one read while the designer was looked up).
        /// </summary>
        public T Create<T>() where T : IComponent
        {
            T component = (T)Host.CreateComponent(typeof(T));
            TypeDescriptor.Refresh(component);
            return component;
        }

        public void Dispose()
        {
            Surface.Dispose();
        }

        /// <summary>
        /// 001 names its designers in its Constants class and 027 (the design-time metadata) names
        /// the unit labels' converter; the other designers are named after their components.
        /// </summary>
        private static void Register()
        {
            if (s_registered)
            {
                return;
            }
            s_registered = true;

            Type constants = typeof(Map).Assembly.GetType("ESRI.ArcGIS.Mobile.Constants", true);
            Func<string, string> constant = name => (string)constants.GetField(name, BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic).GetValue(null);

            TypeDescriptor.AddAttributes(typeof(MapAction), new DesignerAttribute(constant("MapActionDesigner")));
            TypeDescriptor.AddAttributes(typeof(MapGraphicLayer), new DesignerAttribute(constant("MapGraphicLayerDesigner")));
            TypeDescriptor.AddAttributes(typeof(ScaleBarUnitLabels), new TypeConverterAttribute("ESRI.ArcGIS.Mobile.Designer.ScaleBarUnitLabelsConverter, ESRI.ArcGIS.Mobile.Designer"));

            TypeDescriptor.AddAttributes(typeof(Map), new DesignerAttribute(string.Format(Designers, "MapDesigner")));
            TypeDescriptor.AddAttributes(typeof(ScaleBar), new DesignerAttribute(string.Format(Designers, "ScaleBarDesigner")));
            TypeDescriptor.AddAttributes(typeof(MobileServices.MobileService), new DesignerAttribute(string.Format(Designers, "MobileServiceDesigner")));
            TypeDescriptor.AddAttributes(typeof(MobileServices.MobileCache), new DesignerAttribute(string.Format(Designers, "MobileCacheDesigner")));
        }

        private sealed class TypeResolution : ITypeResolutionService
        {
            public Assembly GetAssembly(AssemblyName name) { return Assembly.Load(name); }
            public Assembly GetAssembly(AssemblyName name, bool throwOnError) { return Assembly.Load(name); }
            public string GetPathOfAssembly(AssemblyName name) { return Assembly.Load(name).Location; }
            public Type GetType(string name) { return Type.GetType(name); }
            public Type GetType(string name, bool throwOnError) { return Type.GetType(name, throwOnError); }
            public Type GetType(string name, bool throwOnError, bool ignoreCase) { return Type.GetType(name, throwOnError, ignoreCase); }
            public void ReferenceAssembly(AssemblyName name) { }
        }
    }
}
