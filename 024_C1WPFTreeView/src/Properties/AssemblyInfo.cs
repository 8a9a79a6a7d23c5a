using System.Runtime.CompilerServices;
using System.Windows;

// The default styles are in Themes/Generic.xaml of this assembly.
[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]

// The tests reach the internal height table of the panels.
[assembly: InternalsVisibleTo("C1.WPF.TreeView.Tests")]
