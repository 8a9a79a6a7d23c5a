using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.MapActions;

namespace ESRI.ArcGIS.Mobile.Designer.Tests
{
    /// <summary>
    /// The designer host's part: a form design surface with the services the host offers (type
    /// resolution and discovery, dialogs), and the design-time metadata joining 001's components
    /// to 011's designers, editors and converter by type name.
    /// </summary>
    sealed class DesignHost : IDisposable
    {
        private const string Designers = "ESRI.ArcGIS.Mobile.Designer.{0}, ESRI.ArcGIS.Mobile.Designer";
        private static bool s_registered;

        public readonly DesignSurface Surface;
        public readonly IDesignerHost Host;
        public Func<Form, DialogResult> ShowDialog = form => DialogResult.Cancel;

        public DesignHost()
        {
            Register();
            Surface = new DesignSurface(typeof(Form));
            Host = (IDesignerHost)Surface.GetService(typeof(IDesignerHost));
            IServiceContainer services = (IServiceContainer)Surface.GetService(typeof(IServiceContainer));
            services.AddService(typeof(ITypeResolutionService), new TypeResolution());
            services.AddService(typeof(ITypeDiscoveryService), new TypeDiscovery());
            services.AddService(typeof(IUIService), new UIService(this));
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
        /// the unit labels' converter; the other designers and editors are named after their
        /// components.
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

            TypeDescriptor.AddAttributes(typeof(DataSourceCollection), new EditorAttribute(string.Format(Designers, "DataSourceCollectionEditor"), typeof(UITypeEditor)));
            TypeDescriptor.AddAttributes(typeof(MapActionCollection), new EditorAttribute(string.Format(Designers, "MapActionCollectionEditor"), typeof(UITypeEditor)));
            TypeDescriptor.AddAttributes(typeof(MapGraphicLayerCollection), new EditorAttribute(string.Format(Designers, "MapGraphicLayerCollectionEditor"), typeof(UITypeEditor)));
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

        /// <summary>
        /// The project references 001 alone, so its types are the ones to offer.
        /// </summary>
        private sealed class TypeDiscovery : ITypeDiscoveryService
        {
            public ICollection GetTypes(Type baseType, bool excludeGlobalTypes)
            {
                return baseType.Assembly.GetTypes().Where(baseType.IsAssignableFrom).ToArray();
            }
        }

        private sealed class UIService : IUIService
        {
            private readonly DesignHost m_host;
            public UIService(DesignHost host) { m_host = host; }
            public IDictionary Styles { get { return new Hashtable(); } }
            public bool CanShowComponentEditor(object component) { return false; }
            public IWin32Window GetDialogOwnerWindow() { return null; }
            public void SetUIDirty() { }
            public bool ShowComponentEditor(object component, IWin32Window parent) { return false; }
            public DialogResult ShowDialog(Form form) { return m_host.ShowDialog(form); }
            public void ShowError(string message) { throw new InvalidOperationException(message); }
            public void ShowError(Exception ex) { throw ex; }
            public void ShowError(Exception ex, string message) { throw new InvalidOperationException(message, ex); }
            public void ShowMessage(string message) { }
            public void ShowMessage(string message, string caption) { }
            public DialogResult ShowMessage(string message, string caption, MessageBoxButtons buttons) { return DialogResult.OK; }
            public bool ShowToolWindow(Guid toolWindow) { return false; }
        }
    }
}
