Imports System.IO

Module Program
    <STAThread>
    Sub Main(args As String())
        Directory.GetCurrentDirectory()
        ' Runs first so runtime assemblies resolve when the environment initializes.
        Resolver.Install("ArcGISPro")
        Environment.AssemblyInitialize()

        Run.Execute(args.ToList)    'convert the array to List of strings
    End Sub

End Module
