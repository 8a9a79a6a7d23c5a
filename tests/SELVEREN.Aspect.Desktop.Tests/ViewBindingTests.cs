/*
 * Reads every .xaml file under the desktop source folder as plain XML and walks each element tree,
 * carrying along the view model type in effect. ContextOf works out the type an element sets: a
 * design-time context, a bound DataContext, a DataTemplate's DataType, or the item type of the
 * enclosing ItemsSource. Walk hands that type down to the children and checks each binding through
 * BindingType, which follows the path property by property and records every segment name. After
 * the views are read, command names run from .cs files are added to those names. Every public
 * ICommand of a desktop view model whose name was never seen becomes an error.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows.Input;
using System.Xml.Linq;
using SELVEREN.Aspect.Desktop.ViewModels;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// The views' markup read as text (no WPF runs here): each view's view model is one that exists
    /// (from the locator, a design-time instance, a template's data type or a bound property), each
    /// binding path names a property of it, and each command a bound view model offers is bound
    /// (or run by the view's code).
    /// </summary>
    public class ViewBindingTests
    {
        /// <summary>
        /// These are the XAML and Blend design namespaces, used to find x:Name and d:DataContext
        /// attributes.
        /// </summary>
        private const string Xaml = "http://schemas.microsoft.com/winfx/2006/xaml";
        private const string Design = "http://schemas.microsoft.com/expression/blend/2008";

        /// <summary>
        /// Type names whose clr-namespace gives no assembly are looked up in this assembly.
        /// </summary>
        private static readonly Assembly Desktop = typeof(ViewModelLocator).Assembly;

        /// <summary>
        /// Errors are collected rather than asserted one at a time, so a single run lists every
        /// broken binding.
        /// </summary>
        private readonly List<string> _errors = new List<string>();
        /// <summary>
        /// Commands are matched by name alone, so a property of that name bound in any view counts
        /// for every view model.
        /// </summary>
        private readonly HashSet<string> _boundNames = new HashSet<string>();
        /// <summary>
        /// These are the view model types found as contexts; only those in the desktop assembly are
        /// checked for unbound commands.
        /// </summary>
        private readonly HashSet<Type> _viewModels = new HashSet<Type>();

        private static string SourceFolder()
        {
            // Climbs from the test output folder through its ancestors to the first one holding
            // 013_SELVERENAspectDesktop/src, so the markup that is read is the source markup.
            for (var folder = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); folder != null; folder = folder.Parent)
            {
                var source = Path.Combine(folder.FullName, "013_SELVERENAspectDesktop", "src");
                if (Directory.Exists(source))
                    return source;
            }

            // Reaching the drive root without a match fails the test here.
            throw new DirectoryNotFoundException("013_SELVERENAspectDesktop/src");
        }

        [Fact]
        public void Every_view_binds_to_members_of_an_existing_view_model_and_binds_its_commands()
        {
            var source = SourceFolder();
            var views = Directory.GetFiles(source, "*.xaml", SearchOption.AllDirectories);
            // If 50 or fewer views are found the test fails, so a wrong folder can't pass with
            // almost nothing checked.
            Assert.True(views.Length > 50);

            foreach (var view in views)
            {
                var document = XDocument.Load(view);
                var name = Path.GetFileName(view);
                // Each view starts with an empty table of names. A root that sets no context is
                // Unknown, so any binding with a path made there is reported.
                Walk(name, document.Root, RootContext(name, document.Root), new Dictionary<string, Type>());
            }

            // Commands a view's code runs itself (e.g. the map's start), or another view model runs
            // (the project list copies a project's basemap to the handheld), count as joined.
            foreach (var code in Directory.GetFiles(source, "*.cs", SearchOption.AllDirectories))
                foreach (Match match in Regex.Matches(File.ReadAllText(code), code.EndsWith(".xaml.cs") ? @"\.(\w+(Command|Cmd))\b" : @"\.(\w+Command)\.Execute\("))
                    _boundNames.Add(match.Groups[1].Value);

            // Only public instance properties declared exactly as ICommand are checked; a property
            // typed as a concrete command class is not.
            foreach (var viewModel in _viewModels.Where(t => t.Assembly == Desktop))
                foreach (var command in viewModel.GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(p => p.PropertyType == typeof(ICommand)))
                    if (!_boundNames.Contains(command.Name))
                        _errors.Add(string.Format("{0}.{1} is bound in no view", viewModel.Name, command.Name));

            // The assertion message holds all collected errors, one per line.
            Assert.True(_errors.Count == 0, string.Join(Environment.NewLine, _errors));
            // The start page, the menu and the map are among the views joined to their models.
            Assert.Contains(typeof(LoadingViewModel), _viewModels);
            Assert.Contains(typeof(MenuViewModel), _viewModels);
            Assert.Contains(typeof(ManageProjectViewModel), _viewModels);
        }

        /// <summary>
        /// A root that sets no context gets Unknown rather than null, so Walk still has a value to
        /// pass down.
        /// </summary>
        private Type RootContext(string view, XElement root)
        {
            return ContextOf(view, root, null) ?? Unknown;
        }

        /// <summary>The context an element sets for itself and its children; null when it sets none.</summary>
        private Type ContextOf(string view, XElement element, Type parentContext)
        {
            var design = element.Attribute(XName.Get("DataContext", Design));
            if (design != null)
            {
                // The design context is read from its Type= argument, else from its first
                // positional one, so {d:DesignInstance Type=vm:MenuViewModel} and
                // {d:DesignInstance vm:MenuViewModel} give the same name.
                var type = ResolveTypeName(element, Argument(design.Value, "Type") ?? Positional(design.Value));
                if (type == null)
                    _errors.Add(view + ": design data context " + design.Value + " names no type");
                // A design context wins over a real DataContext on the same element. If it can't
                // be resolved, null comes back and the parent's context stays in force.
                return Note(type);
            }

            var dataContext = element.Attribute("DataContext");
            // Only a DataContext given as a binding is read. One set from a resource or a literal
            // falls through, and the element keeps its parent's context.
            if (dataContext != null && dataContext.Value.StartsWith("{Binding"))
                return Note(BindingType(view, dataContext.Value, parentContext, null));

            var dataType = element.Attribute("DataType");
            // DataType counts only on elements whose name ends in DataTemplate. If the name can't
            // be resolved, null comes back and the template inherits the parent's context.
            if (dataType != null && element.Name.LocalName.EndsWith("DataTemplate"))
                return Note(ResolveTypeName(element, Positional(dataType.Value)));

            // A template inside an ItemTemplate property element takes the item type of its items
            // control's ItemsSource. For a List<Point> binding, IEnumerable<Point> is found among
            // its interfaces, so the context is Point.
            if (element.Name.LocalName.EndsWith("DataTemplate") && element.Parent != null && element.Parent.Name.LocalName.EndsWith(".ItemTemplate"))
            {
                // Parent.Parent is the items control itself, for example the ListBox around
                // <ListBox.ItemTemplate>.
                var itemsSource = element.Parent.Parent.Attribute("ItemsSource");
                var collection = itemsSource == null ? null : BindingType(view, itemsSource.Value, parentContext, null);
                var item = collection == null ? null : collection.GetInterfaces().Concat(new[] { collection })
                    .Where(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(IEnumerable<>))
                    .Select(i => i.GetGenericArguments()[0]).FirstOrDefault();
                // If the item type can't be found, the template is Unknown, so path bindings
                // inside it are reported.
                return Note(item ?? Unknown);
            }

            // Any other DataTemplate is Unknown instead of inheriting the outer context.
            return element.Name.LocalName.EndsWith("DataTemplate") ? Unknown : null;
        }

        /// <summary>
        /// typeof(void) marks a context that exists but can't be named; null means the element sets
        /// none.
        /// </summary>
        private static readonly Type Unknown = typeof(void);

        /// <summary>
        /// Adds real types to the found view models and returns the value unchanged, so callers can
        /// wrap a return in it.
        /// </summary>
        private Type Note(Type type)
        {
            if (type != null && type != Unknown)
                _viewModels.Add(type);
            return type;
        }

        private void Walk(string view, XElement element, Type context, Dictionary<string, Type> named)
        {
            // An element's own context replaces the inherited one, for itself and for its
            // children.
            var own = ContextOf(view, element, context);
            if (own != null)
                context = own;

            // The table is shared across the whole view and filled in document order. An
            // ElementName pointing to an element that appears later is not found yet, and a
            // repeated name keeps the last context.
            var name = element.Attribute(XName.Get("Name", Xaml)) ?? element.Attribute("Name");
            if (name != null)
                named[name.Value] = context;

            // DataContext is skipped here because ContextOf has already checked it.
            foreach (var attribute in element.Attributes().Where(a => a.Value.StartsWith("{Binding")))
                if (attribute.Name.LocalName != "DataContext")
                    BindingType(view, attribute.Value, context, named);

            // A <Binding Path="..."> element, such as one inside a MultiBinding, is rewritten as
            // markup text and checked like an attribute.
            if (element.Name.LocalName == "Binding" && element.Attribute("Path") != null)
                BindingType(view, "{Binding " + element.Attribute("Path").Value + "}", context, named);

            foreach (var child in element.Elements())
                Walk(view, child, context, named);
        }

        /// <summary>The type a binding gives, checked against the context it is read in; null when it can't be known.</summary>
        private Type BindingType(string view, string binding, Type context, Dictionary<string, Type> named)
        {
            // {Binding Items.Count} and {Binding Path=Items.Count} both give the path Items.Count.
            var path = Argument(binding, "Path") ?? Positional(binding);
            var elementName = Argument(binding, "ElementName");
            var source = Argument(binding, "Source");

            // A Source that mentions the locator checks the path from ViewModelLocator.
            if (source != null && source.Contains("Locator"))
                context = typeof(ViewModelLocator);
            else if (source != null || Argument(binding, "RelativeSource") != null || elementName != null)
            {
                // Another element's data context ("DataContext.X"): checked when that element's is known.
                if (path == null || !path.StartsWith("DataContext."))
                    return null;
                // For ElementName=Root with Path=DataContext.SaveCommand, the prefix is stripped,
                // and SaveCommand is then checked against the context noted for Root.
                path = path.Substring("DataContext.".Length);
                Type elementContext = null;
                // With no element name, no table, or a name not yet seen, only the last segment is
                // recorded as bound. A command reached this way counts as bound, but nothing is
                // checked.
                if (elementName == null || named == null || !named.TryGetValue(elementName, out elementContext))
                {
                    _boundNames.Add(path.Split('.').Last());
                    return null;
                }
                context = elementContext;
            }

            // An empty path or "." binds the context itself, so that type is returned.
            if (string.IsNullOrEmpty(path) || path == ".")
                return context;

            // Names are recorded before the context is checked, so even a binding that is reported
            // still marks its names as bound.
            foreach (var segment in path.Split('.'))
                _boundNames.Add(segment);

            if (context == null || context == Unknown)
            {
                _errors.Add(string.Format("{0}: {1} has no known view model", view, binding));
                return null;
            }

            var type = context;
            foreach (var segment in path.Split('.'))
            {
                // Indexer and attached-property segments such as Items[0] or (Grid.Row) end the
                // check without an error.
                if (segment.Contains("[") || segment.Contains("("))
                    return null;
                var property = FindProperty(type, segment);
                if (property == null)
                {
                    _errors.Add(string.Format("{0}: {1} names no property of {2}", view, binding, type.Name));
                    return null;
                }
                // Each segment is looked up on the declared type of the previous property, not on
                // the runtime type.
                type = property.PropertyType;
            }

            return type;
        }

        private static PropertyInfo FindProperty(Type type, string name)
        {
            // Interfaces are searched after the type itself, so members inherited from base
            // interfaces are found, which GetProperties on an interface type does not return.
            return new[] { type }.Concat(type.GetInterfaces())
                .Select(t => t.GetProperties(BindingFlags.Public | BindingFlags.Instance).FirstOrDefault(p => p.Name == name))
                .FirstOrDefault(p => p != null);
        }

        private static Type ResolveTypeName(XElement element, string qualifiedName)
        {
            if (string.IsNullOrEmpty(qualifiedName))
                return null;
            // {x:Type vm:Foo} is unwrapped to vm:Foo.
            var inner = Regex.Match(qualifiedName, @"^\{x:Type\s+(.+)\}$");
            if (inner.Success)
                qualifiedName = inner.Groups[1].Value.Trim();

            // With xmlns:vm="clr-namespace:SELVEREN.Aspect.Desktop.ViewModels", the name
            // vm:MenuViewModel becomes SELVEREN.Aspect.Desktop.ViewModels.MenuViewModel.
            var parts = qualifiedName.Split(':');
            var uri = element.GetNamespaceOfPrefix(parts[0]).NamespaceName;
            var clr = Regex.Match(uri, @"^clr-namespace:([^;]+)(;assembly=(.+))?$");
            if (!clr.Success)
                return null;
            // An ;assembly= part loads that assembly by name; otherwise the desktop assembly is
            // searched.
            var assembly = clr.Groups[3].Success ? Assembly.Load(clr.Groups[3].Value) : Desktop;
            return assembly.GetType(clr.Groups[1].Value + "." + parts[1]);
        }

        /// <summary>The named argument of a markup extension ("{Binding A, Path=B}"), nested braces kept whole.</summary>
        private static string Argument(string extension, string name)
        {
            // Only the first argument that starts with name= counts. For {Binding A, Path=B},
            // asking for Path gives B.
            return Arguments(extension).Where(a => a.StartsWith(name + "=")).Select(a => a.Substring(name.Length + 1).Trim()).FirstOrDefault();
        }

        private static string Positional(string extension)
        {
            // The positional argument is the first one without "="; a plain {Binding} gives null.
            return Arguments(extension).FirstOrDefault(a => !a.Contains("="));
        }

        private static IEnumerable<string> Arguments(string extension)
        {
            // The leading brace and the last character are dropped, so {Binding A, Path=B} becomes
            // Binding A, Path=B.
            var body = extension.Trim().TrimStart('{').Substring(0, extension.Trim().Length - 2);
            var space = body.IndexOf(' ');
            // Everything up to the first space is the extension's name; with no space, there are
            // no arguments.
            body = space < 0 ? string.Empty : body.Substring(space + 1);
            int depth = 0, start = 0;
            // Splits on commas outside nested braces, so RelativeSource={RelativeSource
            // FindAncestor, AncestorType=Grid} stays one argument. The pass at i equal to the
            // length flushes the last argument, and empty pieces are dropped.
            for (var i = 0; i <= body.Length; i++)
            {
                if (i == body.Length || (body[i] == ',' && depth == 0))
                {
                    var argument = body.Substring(start, i - start).Trim();
                    if (argument.Length > 0)
                        yield return argument;
                    start = i + 1;
                }
                else if (body[i] == '{')
                    depth++;
                else if (body[i] == '}')
                    depth--;
            }
        }
    }
}
