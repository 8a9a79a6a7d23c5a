// Stand-in of WPF (PresentationFramework, namespace System.Windows) for test runs under Mono: the arguments of an
// application's Startup and Exit events, made by the application when it starts and ends.
namespace System.Windows
{
    public delegate void StartupEventHandler(object sender, StartupEventArgs e);

    public delegate void ExitEventHandler(object sender, ExitEventArgs e);

    public class StartupEventArgs : EventArgs
    {
        internal StartupEventArgs(string[] args) => Args = args;

        /// <summary>The command line's arguments, the program's name left out.</summary>
        public string[] Args { get; }
    }

    public class ExitEventArgs : EventArgs
    {
        internal ExitEventArgs(int exitCode) => ApplicationExitCode = exitCode;

        public int ApplicationExitCode { get; set; }
    }
}
