// Stand-in of WPF (PresentationCore) for test runs under Mono: same name and version as the real assembly.
[assembly: System.Reflection.AssemblyVersion("4.0.0.0")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("PresentationFramework")]
