using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows;
using System.Windows.Threading;
using System.Xml.Linq;
using GalaSoft.MvvmLight.Messaging;
using Microsoft.Win32;
using Ninject;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;
using Xunit;

namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Method)]
    internal sealed class ModuleInitializerAttribute : Attribute
    {
    }
}

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// The desktop program started once for all the job tests, as its Main does: App built and
    /// started with no arguments on a thread of its own whose dispatcher runs, then its main window
    /// shown, whose loading page leads on. The views get the view models their markup names. It starts on an
    /// empty home, new for each run (the test project's run settings): its settings folder, its projects
    /// folder (~/Aspect) and the rest are made by its start; this machine has the handheld sync software
    /// (its registry key).
    /// </summary>
    public sealed class DesktopProgram
    {
        public static readonly string Root = Path.Combine(Path.GetTempPath(), "aspect-desktop-" + Guid.NewGuid().ToString("N"));
        private static readonly Lazy<DesktopProgram> Started = new Lazy<DesktopProgram>(() => new DesktopProgram());
        private readonly List<NavigationRequest> _navigations = new List<NavigationRequest>();
        private Dispatcher _dispatcher;

        /// <summary>Runs before any of the program's classes read where the settings lie.</summary>
        [ModuleInitializer]
        internal static void PlaceSettings()
        {
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"));
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
        }

        private DesktopProgram()
        {
            Projects = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Aspect");
            using (var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Windows CE Services"))
            {
                key.SetValue("MajorVersion", 6);
                key.SetValue("MinorVersion", 1);
                key.SetValue("BuildNumber", 6965);
            }

            // The handheld helper the installed program ships beside itself (its version file and
            // its package).
            Directory.CreateDirectory(Path.GetDirectoryName(Locations.JSRapiCab));
            SELVEREN.MobileBridge.DeployableApplication.Serialize(new SELVEREN.MobileBridge.DeployableApplication
            {
                Name = "JSRapi",
                Version = "1.0.0.0",
                Cab = new SELVEREN.MobileBridge.SmartDeviceCab(null, "Device helper", "JSRapi.cab", true)
            }, Locations.JSRapiCab);
            File.WriteAllText(Path.Combine(Path.GetDirectoryName(Locations.JSRapiCab), "JSRapi.cab"), "helper package");

            // The online basemaps are asked of the map server's stand-in on this machine.
            var settings = (System.Configuration.SettingsBase)typeof(App).Assembly.GetType("SELVEREN.Aspect.Desktop.Properties.Settings").GetProperty("Default").GetValue(null);
            settings["ArcGISOnlineServicesUrl"] = ArcGISServer.LocalArcGISServer.ConfiguredAddress + "arcgis/rest/services";

            var started = new ManualResetEvent(false);
            Exception failure = null;
            var thread = new Thread(() =>
            {
                try
                {
                    _dispatcher = Dispatcher.CurrentDispatcher;
                    SynchronizationContext.SetSynchronizationContext(new UiContext(_dispatcher));
                    // As on .NET, a WinForms control made on this thread (a report's grid) keeps this context.
                    System.Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = false;
                    typeof(Application).GetField("MarkupLoaded", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, new Action<object, Uri>(SetMarkupDataContext));
                    App = new App();
                    App.InitializeComponent();
                    Locator = new ViewModelLocator();
                    var startup = (StartupEventArgs)Activator.CreateInstance(typeof(StartupEventArgs), BindingFlags.Instance | BindingFlags.NonPublic, null, new object[] { new string[0] }, null);
                    typeof(App).GetMethod("OnApplicationStartup", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(App, new object[] { App, startup });
                    Messenger.Default.Register<NavigationRequest>(this, NavigationRequest.TOKEN, request => { lock (_navigations) _navigations.Add(request); });
                }
                catch (Exception ex)
                {
                    failure = ex;
                }
                started.Set();
                if (failure == null)
                {
                    Dispatcher.Run();
                }
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.IsBackground = true;
            thread.Start();
            started.WaitOne();
            if (failure != null)
            {
                throw new InvalidOperationException("The program did not start.", failure);
            }

            // The window the start names, as its markup builds it: its view model and its loading
            // page's (from the locator in App.xaml); shown, it runs the loading checks, which end
            // on the next page.
            Ui(() =>
            {
                MainWindow = new MainWindow();
                App.MainWindow = MainWindow;
                MainWindow.Show();
            });
            WaitFor(() => _navigations.Count > 0, "the page after the loading page");
            StartPages = TakeNavigations();
            Ui(Locator.Loading.Cleanup);
        }

        /// <summary>The locator App.xaml holds, which the views' markup takes their view models from.</summary>
        public ViewModelLocator Locator { get; private set; }

        /// <summary>
        /// What a view's markup sets that the test run's stand-in of WPF does not read: the view
        /// model its root takes from the locator ("{Binding X, Source={StaticResource Locator}}").
        /// </summary>
        private void SetMarkupDataContext(object component, Uri markup)
        {
            var element = component as FrameworkElement;
            var path = markup.OriginalString.Split(new[] { ";component/" }, StringSplitOptions.None);
            if (element == null || path.Length != 2)
                return;
            var file = Directory.GetFiles(SourceFolder, "*.xaml", SearchOption.AllDirectories)
                .FirstOrDefault(f => f.Substring(SourceFolder.Length + 1).Replace('\\', '/').Equals(path[1], StringComparison.OrdinalIgnoreCase));
            if (file == null)
                return;
            var dataContext = XDocument.Load(file).Root.Attribute("DataContext");
            var binding = dataContext == null ? null : System.Text.RegularExpressions.Regex.Match(dataContext.Value, @"^\{Binding (\w+), Source=\{StaticResource Locator\}\}$");
            if (binding != null && binding.Success)
                element.DataContext = typeof(ViewModelLocator).GetProperty(binding.Groups[1].Value).GetValue(Locator);
        }

        /// <summary>The desktop program's source folder (its markup).</summary>
        public static string SourceFolder
        {
            get
            {
                for (var folder = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); folder != null; folder = folder.Parent)
                {
                    var source = Path.Combine(folder.FullName, "013_SELVERENAspectDesktop", "src");
                    if (Directory.Exists(source))
                        return source;
                }
                throw new DirectoryNotFoundException("013_SELVERENAspectDesktop/src");
            }
        }

        /// <summary>The pages the loading page led to at the start.</summary>
        public NavigationRequest[] StartPages { get; private set; }

        public MainWindow MainWindow { get; private set; }

        public static DesktopProgram Instance
        {
            get { return Started.Value; }
        }

        public App App { get; private set; }

        /// <summary>The project data folder of the program's preferences (its default, in the home).</summary>
        public string Projects { get; private set; }

        /// <summary>Runs on the program's UI thread, as its handlers do.</summary>
        public void Ui(Action action)
        {
            Exception failure = null;
            _dispatcher.Invoke(DispatcherPriority.Normal, new Action(() =>
            {
                try
                {
                    action();
                }
                catch (Exception ex)
                {
                    failure = ex;
                }
            }));
            if (failure != null)
            {
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw();
            }
        }

        public T Ui<T>(Func<T> function)
        {
            var result = default(T);
            Ui(() => { result = function(); });
            return result;
        }

        /// <summary>Waits (the UI thread running meanwhile) until the condition, read on the UI thread, holds.</summary>
        public void WaitFor(Func<bool> condition, string what)
        {
            var until = DateTime.Now.AddSeconds(30);
            while (!Ui(condition))
            {
                Assert.True(DateTime.Now < until, "Timed out waiting for " + what);
                Thread.Sleep(20);
            }
        }

        /// <summary>What the project list page does each time it is shown: its items reloaded, their states read.</summary>
        public void ReloadProjects(ProjectListViewModel list)
        {
            Ui(() => Messenger.Default.Send<NotificationMessage, ProjectListViewModel>(new NotificationMessage(Notifications.Reload)));
            WaitFor(() => list.SynchableItemListState == SynchableItemListState.ItemsLoaded || list.SynchableItemListState == SynchableItemListState.NoItemsFound, "the project list");
            WaitFor(() => list.Items.All(item => item.LoadState != SynchableItemLoadState.Loading), "the projects' states");
        }

        /// <summary>A new project, named by the prefix and a few letters, created from the list as a user does.</summary>
        public ProjectViewModel NewProject(ProjectListViewModel list, string prefix)
        {
            var name = prefix + Guid.NewGuid().ToString("N").Substring(0, 6);
            Ui(() =>
            {
                list.PageCommands.Single(command => command.CommandLabel == "Create New Project").Command.Execute(null);
                var info = list.EditingItemInfoViewModel;
                info.ItemName = name;
                info.Location = "North field";
                info.CreatedBy = "J. Doe";
                list.CommitItemInfoEditCommand.Execute(null);
            });
            return list.Items.Single(item => item.ItemName == name);
        }

        private static readonly Dictionary<Type, Queue<string>> Answers = new Dictionary<Type, Queue<string>>();

        /// <summary>
        /// The next dialog of the given kind shown is answered by clicking its named button (no one
        /// sits at the machine: a dialog not answered so closes at once, unconfirmed).
        /// </summary>
        public void Answer<TWindow>(string buttonName) where TWindow : Window
        {
            lock (Answers)
            {
                if (!Answers.ContainsKey(typeof(TWindow)))
                {
                    Answers[typeof(TWindow)] = new Queue<string>();
                    EventManager.RegisterClassHandler(typeof(TWindow), FrameworkElement.LoadedEvent, new RoutedEventHandler((sender, e) =>
                    {
                        string button = null;
                        lock (Answers)
                        {
                            var pending = Answers[sender.GetType()];
                            if (pending.Count > 0)
                                button = pending.Dequeue();
                        }
                        if (button != null)
                            ((System.Windows.Controls.Button)((FrameworkElement)sender).FindName(button)).RaiseEvent(new RoutedEventArgs(System.Windows.Controls.Primitives.ButtonBase.ClickEvent));
                    }));
                }
                Answers[typeof(TWindow)].Enqueue(buttonName);
            }
        }

        /// <summary>Forgets the licence and the demo's start, as on a machine the program never ran on.</summary>
        public void Unlicensed()
        {
            File.Delete(Locations.ActivationFile);
            File.Delete(Locations.DemoSettingsFile);
            TakeNavigations();
        }

        /// <summary>Skips activation, as a user who goes on with the free version does.</summary>
        public void FreeVersion()
        {
            var activation = Ui(() => new ViewModelLocator().Activation);
            Ui(() => activation.SkipCommand.Execute(null));
            TakeNavigations();
        }

        /// <summary>The licence the program keeps (the "Volume" provider's).</summary>
        public AspectLicense StoredLicense()
        {
            return App.Kernel.Get<SELVEREN.Common.Licensing.LicenseProvider<AspectLicense>>("Volume").GetStoredLicense();
        }

        /// <summary>The pages the program was asked to show since the last call.</summary>
        public NavigationRequest[] TakeNavigations()
        {
            lock (_navigations)
            {
                var requests = _navigations.ToArray();
                _navigations.Clear();
                return requests;
            }
        }

        /// <summary>Posts to the dispatcher, as WPF's own context for its UI thread does (Mono's is not implemented).</summary>
        private sealed class UiContext : SynchronizationContext
        {
            private readonly Dispatcher _dispatcher;

            public UiContext(Dispatcher dispatcher)
            {
                _dispatcher = dispatcher;
            }

            public override void Post(SendOrPostCallback d, object state)
            {
                _dispatcher.BeginInvoke(DispatcherPriority.Normal, d, state);
            }

            public override void Send(SendOrPostCallback d, object state)
            {
                _dispatcher.Invoke(DispatcherPriority.Normal, d, state);
            }

            public override SynchronizationContext CreateCopy()
            {
                return new UiContext(_dispatcher);
            }
        }
    }

    [CollectionDefinition("Desktop program")]
    public class DesktopProgramCollection
    {
    }
}
