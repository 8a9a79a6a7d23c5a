// Stand-in for the control vendor's core library (C1.WPF.Core): the control assemblies built
// on it override its protected internal members.
using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("C1.WPF.TreeView")]
