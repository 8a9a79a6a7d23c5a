// Stand-in for the desktop GIS host SDK's framework (ArcGIS.Desktop.Framework): add-in module and
// extension contracts, gallery and button plug-ins, application state and theme, the host's message
// box, the queued worker thread, progressors and drop handlers. Plain: it lets an add-in's code run.
// The host's own part (reading an add-in's Config.daml, creating its module and controls, clicking them)
// is FrameworkApplication.LoadAddIn, CreatePlugIn, OpenGallery and Click.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using Assembly = System.Reflection.Assembly;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Xml.Linq;
using ArcGIS.Desktop.Framework.Contracts;

namespace ArcGIS.Desktop.Framework
{
    public enum ApplicationTheme { Default, Dark, HighContrast }

    /// <summary>The host's set of active state ids (conditions in Config.daml are made of them).</summary>
    public class StateCollection
    {
        private readonly HashSet<string> _active = new HashSet<string>();
        public void Activate(string id) { lock (_active) _active.Add(id); }
        public void Deactivate(string id) { lock (_active) _active.Remove(id); }
        public bool Contains(string id) { lock (_active) return _active.Contains(id); }
    }

    public static class FrameworkApplication
    {
        private static readonly Dictionary<string, Module> Modules = new Dictionary<string, Module>();
        private static readonly Dictionary<string, string> PlugIns = new Dictionary<string, string>();
        private static Assembly _addIn;

        public static StateCollection State { get; } = new StateCollection();
        public static ApplicationTheme ApplicationTheme { get; set; } = ApplicationTheme.Default;

        public static Module FindModule(string id) { lock (Modules) return Modules.TryGetValue(id, out var m) ? m : null; }

        /// <summary>
        /// Host's part: reads the add-in's Config.daml (module, galleries, buttons), creates the module and
        /// calls its Initialize. Returns the module.
        /// </summary>
        public static Module LoadAddIn(Assembly addIn, string configDamlPath)
        {
            _addIn = addIn;
            var daml = XDocument.Load(configDamlPath);
            XNamespace ns = daml.Root.Name.Namespace;
            var defaultAssembly = daml.Root.Attribute("defaultAssembly")?.Value;
            var defaultNamespace = daml.Root.Attribute("defaultNamespace")?.Value;
            string FullName(string className) => className.Contains('.') || string.IsNullOrEmpty(defaultNamespace) ? className : defaultNamespace + "." + className;
            Module module = null;
            foreach (var m in daml.Descendants(ns + "insertModule"))
            {
                var type = addIn.GetType(FullName(m.Attribute("className").Value), true);
                module = (Module)Activator.CreateInstance(type, true);
                module.ID = m.Attribute("id").Value;
                lock (Modules) Modules[module.ID] = module;
                // Controls are declared with an id; the group entries only refer to them.
                foreach (var c in m.Descendants().Where(e => (e.Name == ns + "gallery" || e.Name == ns + "button") && e.Attribute("id") != null))
                    PlugIns[c.Attribute("id").Value] = FullName(c.Attribute("className").Value);
                if (!module.Initialize()) throw new InvalidOperationException("Module " + module.ID + " did not initialize.");
            }
            // The add-in's project item types (by file extension) and drop handlers.
            foreach (var c in daml.Descendants(ns + "updateCategory").Where(u => u.Attribute("refID")?.Value == "esri_customItems").Elements(ns + "insertComponent"))
                CustomItems["." + c.Element(ns + "content").Attribute("fileExtension").Value.ToLowerInvariant()] = Tuple.Create(c.Attribute("id").Value, addIn.GetType(FullName(c.Attribute("className").Value), true));
            foreach (var c in daml.Descendants(ns + "updateCategory").Where(u => u.Attribute("refID")?.Value == "esri_dropHandlers").Elements(ns + "insertComponent"))
                DropHandlers.Add(addIn.GetType(FullName(c.Attribute("className").Value), true));
            return module;
        }

        private static readonly Dictionary<string, Tuple<string, Type>> CustomItems = new Dictionary<string, Tuple<string, Type>>();
        private static readonly List<Type> DropHandlers = new List<Type>();

        /// <summary>Host's part: the id and class of the add-in's project item declared for a file's extension (null when none is).</summary>
        public static Tuple<string, Type> FindCustomItem(string path)
            => CustomItems.TryGetValue(System.IO.Path.GetExtension(path ?? "").ToLowerInvariant(), out var item) ? item : null;

        /// <summary>Host's part: the user drops files on an element; each drop handler the add-ins declare gets them (each path an item) while none has handled them.</summary>
        public static DragDrop.DropInfo Drop(UIElement target, params string[] paths)
        {
            var info = new DragDrop.DropInfo { VisualTarget = target, Data = paths };
            foreach (var p in paths) info.Items.Add(new DragDrop.DropDataItem { Data = p });
            foreach (var type in DropHandlers)
            {
                var handler = (DragDrop.DropHandlerBase)Activator.CreateInstance(type, true);
                handler.OnDragOver(info);
                if (info.Effects != DragDropEffects.None) handler.OnDrop(info);
                if (info.Handled) break;
            }
            return info;
        }

        /// <summary>Host's part: creates the gallery or button declared under this id.</summary>
        public static PlugIn CreatePlugIn(string id)
        {
            var name = PlugIns[id];
            var type = _addIn.GetType(name, false);
            PlugIn plugIn;
            if (type != null) plugIn = (PlugIn)Activator.CreateInstance(type, true);
            else
            {
                // A button may name a static method of the add-in ("Namespace.Class.Method") instead of a class.
                var owner = _addIn.GetType(name.Substring(0, name.LastIndexOf('.')), true);
                var method = owner.GetMethod(name.Substring(name.LastIndexOf('.') + 1), System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static, null, Type.EmptyTypes, null)
                             ?? throw new MissingMethodException(name);
                plugIn = new MethodButton(method);
            }
            plugIn.ID = id;
            return plugIn;
        }

        private sealed class MethodButton : Button
        {
            private readonly System.Reflection.MethodInfo _method;
            public MethodButton(System.Reflection.MethodInfo method) { _method = method; }
            protected internal override void OnClick()
            {
                try { _method.Invoke(null, null); }
                catch (System.Reflection.TargetInvocationException ex) { System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw(); }
            }
        }

        /// <summary>Host's part: opens a gallery's drop-down (it fills its items) and returns its items.</summary>
        public static IReadOnlyList<GalleryItem> OpenGallery(Gallery gallery) { gallery.OnDropDownOpened(); return gallery.ItemCollection.OfType<GalleryItem>().ToList(); }

        /// <summary>Host's part: the user clicks a gallery item.</summary>
        public static void Click(Gallery gallery, GalleryItem item) => gallery.OnClick(item);

        /// <summary>Host's part: the user clicks a button.</summary>
        public static void Click(Button button) => button.OnClick();

        /// <summary>Host's part: the application closes; modules may refuse.</summary>
        public static bool Close() { lock (Modules) return Modules.Values.All(m => m.CanUnload()); }
    }
}

namespace ArcGIS.Desktop.Framework.Contracts
{
    public enum ExtensionState { Disabled, Enabled, Unavailable, Licensed, Unlicensed }

    public interface IExtensionConfig
    {
        string Message { get; set; }
        string ProductName { get; set; }
        ExtensionState State { get; set; }
    }

    public abstract class PropertyChangedBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void NotifyPropertyChanged(string name = "") => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        protected bool SetProperty<T>(ref T field, T value, string name = "")
        {
            if (Equals(field, value)) return false;
            field = value; NotifyPropertyChanged(name); return true;
        }
    }

    public abstract class Module : PropertyChangedBase
    {
        public string ID { get; internal set; }
        protected internal virtual bool Initialize() => true;
        protected internal virtual bool CanUnload() => true;
        protected internal virtual void Uninitialize() { }
    }

    public abstract class PlugIn : PropertyChangedBase
    {
        public string ID { get; internal set; }
        public string Caption { get; set; }
        public string Tooltip { get; set; }
        public bool Enabled { get; set; } = true;
        public bool IsChecked { get; set; }
    }

    public abstract class Button : PlugIn
    {
        protected internal virtual void OnClick() { }
        protected internal virtual void OnUpdate() { }
    }

    public class GalleryItem
    {
        public GalleryItem(string text, object icon = null, string tooltip = null, string group = null)
        { Text = text; Icon = icon; Tooltip = tooltip; Group = group; }
        public GalleryItem(object item, object icon, string text, string tooltip = null, string group = null)
        { Item = item; Icon = icon; Text = text; Tooltip = tooltip; Group = group; }
        public object Item { get; }
        public object Icon { get; }
        public string Text { get; }
        public string Tooltip { get; }
        public string Group { get; }
        public override string ToString() => Text;
    }

    public abstract class Gallery : PlugIn
    {
        private readonly ObservableCollection<object> _items = new ObservableCollection<object>();
        public bool AlwaysFireOnClick { get; set; }
        public object SelectedItem { get; set; }
        public ReadOnlyObservableCollection<object> ItemCollection => new ReadOnlyObservableCollection<object>(_items);
        public void Add(object item) => _items.Add(item);
        public void Remove(object item) => _items.Remove(item);
        public void Clear() => _items.Clear();
        protected internal virtual void OnDropDownOpened() { }
        protected internal virtual void OnClick(GalleryItem item) { }
    }
}
