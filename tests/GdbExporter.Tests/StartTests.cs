/*
 * Calls the application's private start and exit handlers directly. It checks that a project named
 * on the command line is copied to the temp folder, opened as App.ProjectStorage, and removed
 * again on exit.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows;
using SELVEREN.Aspect.Projects;
using Xunit;

namespace SELVEREN.Aspect.GdbExporterApp.Tests
{
    /// <summary>
    /// The program's start as its application raises it (Startup with the command line's arguments, Exit at the end),
    /// on the test-run stand-in of WPF.
    /// </summary>
    public class StartTests
    {
        private static void Raise(App app, string handler, EventArgs e)
        {
            // The handlers are private, so they are found by name and invoked with the app as the
            // sender.
            MethodInfo method = typeof(App).GetMethod(handler, BindingFlags.Instance | BindingFlags.NonPublic);
            method.Invoke(app, new object[] { app, e });
        }

        /// <summary>
        /// The event argument types are built through their non-public constructor that takes the
        /// one argument.
        /// </summary>
        private static T Args<T>(object argument) =>
            (T)Activator.CreateInstance(typeof(T), BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { argument }, null);

        [Fact]
        public void Start_WithoutProjectArguments_StopsAndWithThem_OpensACopyOfTheProjectUntilExit()
        {
            var app = new App();

            Raise(app, "OnApplicationStartup", Args<StartupEventArgs>(new string[0]));
            Assert.Null(App.ProjectStorage);

            using (var test = new TestProject(withContent: true))
            {
                ProjectInfo info = test.Storage.GetProjectInfo();
                // The arguments are the project's name, its id, and the folder holding it.
                Raise(app, "OnApplicationStartup", Args<StartupEventArgs>(new[] { info.Name, info.Id.ToString(), test.ProjectFolder }));

                string copy = Path.Combine(Path.GetTempPath(), info.Id.ToString());
                Assert.True(File.Exists(Path.Combine(copy, "Site." + FileExtensions.Project)));
                Assert.Equal(info.Id, App.ProjectStorage.GetProjectInfo().Id);
                // Four features: two poles, the fence and the field.
                Assert.Equal(4, App.ProjectStorage.GetFeatureList().Count);

                // Exit code 0, after which the copy must be gone.
                Raise(app, "OnAppExit", Args<ExitEventArgs>(0));
                Assert.False(Directory.Exists(copy));
            }
        }
    }
}
