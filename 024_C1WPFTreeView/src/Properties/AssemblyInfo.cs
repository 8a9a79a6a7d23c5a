using System.Runtime.CompilerServices;

// The tests reach the internal height table of the panels.
[assembly: InternalsVisibleTo("C1.WPF.TreeView.Tests")]
