/*
 * Tests the installer helper's data move and icon cleanup against temporary folders. The Machine
 * fixture points Mono's file-based registry at a temporary folder and sets the shared documents
 * folder beneath it, so the old project data lives there. Each test takes a new home folder from
 * NewHome, which also deletes the shared folder an earlier test filled. The Commit tests seed old
 * and new locations, run installutil in a child process whose user and config folders point into
 * that home, and check which files moved. The Uninstall test calls the installer directly.
 */
using System;
using System.Collections;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using SELVEREN.Aspect.Installer.Helper;
using Xunit;

namespace SELVEREN.Aspect.Installer.Helper.Tests
{
    /// <summary>
    /// The custom action on prepared folders: Commit runs under Mono's installutil in a child process whose home
    /// folder is a fresh one (Mono's installutil runs Install then Commit); Uninstall runs through the Installer API,
    /// with the InstallDirectory parameter a setup hands it.
    /// </summary>
    public class AspectInstallerTests : IClassFixture<AspectInstallerTests.Machine>
    {
        /// <summary>
        /// This is the old product's folder name, used both under shared documents and under the
        /// old settings folder.
        /// </summary>
        private const string OldProduct = "IntuiTrace Irrigation Mapping Software";
        private readonly Machine _machine;

        public AspectInstallerTests(Machine machine) => _machine = machine;

        /// <summary>A machine registry whose shared documents folder is a test folder (Mono keeps the registry in files).</summary>
        public class Machine
        {
            public Machine()
            {
                // A GUID-named root keeps the registry and folders of separate runs apart.
                Root = Path.Combine(Path.GetTempPath(), "installer-tests-" + Guid.NewGuid().ToString("N"));
                Registry = Path.Combine(Root, "registry");
                SharedDocuments = Path.Combine(Root, "public");
                // The variable is set before the registry is opened in this process, and the child
                // gets the same value, so both read this Common Documents entry.
                Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Registry);
                using (RegistryKey key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders"))
                    key.SetValue("Common Documents", SharedDocuments);
            }

            public string Root { get; }

            public string Registry { get; }

            public string SharedDocuments { get; }
        }

        private static void Write(string path, string text = "x")
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
        }

        /// <summary>Runs installutil on the helper with a new home folder; returns that home.</summary>
        private string CommitWithInstallUtil(string home)
        {
            // installutil.exe is taken from the runtime folder that holds the core library.
            string installUtil = Path.Combine(Path.GetDirectoryName(typeof(object).Assembly.Location), "installutil.exe");
            // Mono's installutil reads an argument starting with '/' as an option: the helper is named from its own folder
            // (the build output, where its references are; the test runner may load a shadow copy).
            string helper = new Uri(typeof(AspectInstaller).Assembly.CodeBase).LocalPath;
            // The paths are quoted so that spaces stay inside one argument each.
            var start = new ProcessStartInfo("mono", $"\"{installUtil}\" \"{Path.GetFileName(helper)}\"")
            {
                WorkingDirectory = Path.GetDirectoryName(helper),
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            // HOME and XDG_CONFIG_HOME move the child's user and config folders into the test
            // home, so the old settings and the new locations are both resolved under it.
            start.EnvironmentVariables["HOME"] = home;
            start.EnvironmentVariables["XDG_CONFIG_HOME"] = Path.Combine(home, ".config");
            start.EnvironmentVariables["MONO_REGISTRY_PATH"] = _machine.Registry;
            // MONO_IOMAP=all makes Mono ignore case and separator differences in file paths.
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process process = Process.Start(start))
            {
                // The combined output becomes the message of both assertions. The wait allows 60
                // seconds, and a non-zero exit code fails the test.
                string output = process.StandardOutput.ReadToEnd() + process.StandardError.ReadToEnd();
                Assert.True(process.WaitForExit(60000), output);
                Assert.True(process.ExitCode == 0, output);
            }
            return home;
        }

        // The new locations in a home folder, as the desktop build of SELVEREN.Aspect places them under this process's own.
        private static string Projects(string home) => Path.Combine(home, Path.GetFileName(Locations.ActiveProjectDirectory));

        /// <summary>
        /// Takes a path under this process's ApplicationData and returns the same relative path
        /// under the home's .config, so ApplicationData/A/B becomes home/.config/A/B.
        /// </summary>
        private static string InConfig(string home, string path) =>
            Path.Combine(home, ".config", path.Substring(Locations.ApplicationData.Length).TrimStart(Path.DirectorySeparatorChar));

        private string OldData => Path.Combine(_machine.SharedDocuments, OldProduct);

        private string NewHome()
        {
            // The fixture is shared by all tests in the class, and the old data lives outside the
            // home, so it is cleared here.
            if (Directory.Exists(_machine.SharedDocuments)) Directory.Delete(_machine.SharedDocuments, true);
            string home = Path.Combine(_machine.Root, Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(home);
            return home;
        }

        [Fact]
        public void Commit_WithNoNewFolders_MovesTheOldFoldersWhole()
        {
            string home = NewHome();
            Write(Path.Combine(OldData, "Farm", "Farm.jam"));
            Write(Path.Combine(OldData, "Farm", "Farm.info"));
            Write(Path.Combine(OldData, "Catalog", "Parts", "Parts.cat"));
            string oldSettings = Path.Combine(home, ".config", "Fabrikam Devices", OldProduct);
            // The old settings hold an activation file whose text must reach the new activation
            // file.
            Write(Path.Combine(oldSettings, "im.act"), "licence");
            // The company's settings folder is there; the product's own is not (Directory.Move makes no parents).
            Directory.CreateDirectory(Path.GetDirectoryName(InConfig(home, Locations.Settings)));

            // Commit runs last, after every old and new location has been prepared.
            CommitWithInstallUtil(home);

            string projects = Projects(home);
            // The whole old folder is gone: the .jam file and the catalog moved under projects,
            // but the .info file did not.
            Assert.False(Directory.Exists(OldData));
            Assert.True(File.Exists(Path.Combine(projects, "Farm", "Farm.jam")));
            Assert.False(File.Exists(Path.Combine(projects, "Farm", "Farm.info")));
            Assert.True(File.Exists(Path.Combine(projects, "Catalog", "Parts", "Parts.cat")));
            Assert.Equal("licence", File.ReadAllText(InConfig(home, Locations.ActivationFile)));
        }

        [Fact]
        public void Commit_WithExistingFolders_KeepsWhatIsThereAndMovesTheRest()
        {
            string home = NewHome();
            // A Farm project already exists in the new location with different text from the old
            // one.
            string projects = Projects(home);
            Write(Path.Combine(projects, "Farm", "Farm.jam"), "new");
            Write(Path.Combine(OldData, "Farm", "Farm.jam"), "old");
            Write(Path.Combine(OldData, "Orchard", "Orchard.jam"));
            Write(Path.Combine(OldData, "Orchard", "Orchard.version"));
            Write(Path.Combine(OldData, "Catalog", "Parts", "Parts.cat"));
            string settings = InConfig(home, Locations.Settings);
            // Preferences already exist in the new settings, and the old settings hold other
            // preferences plus a licence.
            Write(Path.Combine(settings, "Preferences.xml"), "new");
            string oldSettings = Path.Combine(home, ".config", "Fabrikam Devices", OldProduct);
            Write(Path.Combine(oldSettings, "Preferences.xml"), "old");
            Write(Path.Combine(oldSettings, "im.act"), "licence");

            CommitWithInstallUtil(home);

            // The existing Farm.jam is kept and the old one stays where it was. Orchard moves
            // without its .version file. The catalog lands in the active catalogs folder instead
            // of under projects. The existing preferences win, while the licence is copied as
            // aspect.act.
            Assert.Equal("new", File.ReadAllText(Path.Combine(projects, "Farm", "Farm.jam")));
            Assert.Equal("old", File.ReadAllText(Path.Combine(OldData, "Farm", "Farm.jam")));
            Assert.True(File.Exists(Path.Combine(projects, "Orchard", "Orchard.jam")));
            Assert.False(File.Exists(Path.Combine(projects, "Orchard", "Orchard.version")));
            Assert.False(Directory.Exists(Path.Combine(projects, "Catalog")));
            Assert.True(File.Exists(Path.Combine(InConfig(home, Locations.ActiveCatalogsDirectory), "Parts", "Parts.cat")));
            Assert.Equal("new", File.ReadAllText(Path.Combine(settings, "Preferences.xml")));
            Assert.Equal("licence", File.ReadAllText(Path.Combine(settings, "aspect.act")));
        }

        [Fact]
        public void Uninstall_RemovesTheExtractedIconPackFromTheInstallDirectory()
        {
            string installDirectory = Path.Combine(_machine.Root, "install");
            string iconPack = Path.Combine(installDirectory, "IconPack");
            foreach (string folder in new[] { "MapIcons", "PartBrowserIcons", "PartUsageIcons" })
                Write(Path.Combine(iconPack, folder, "1.png"));
            Write(Path.Combine(iconPack, "IconPack.zip"));

            // The context has no log file and one InstallDirectory parameter, the same form a
            // setup passes.
            var installer = new AspectInstaller { Context = new InstallContext(null, new[] { "InstallDirectory=" + installDirectory }) };
            installer.Uninstall(new Hashtable());

            // Only the zip is left; the three extracted icon folders are gone.
            Assert.Equal(new[] { Path.Combine(iconPack, "IconPack.zip") }, Directory.GetFileSystemEntries(iconPack));
        }
    }
}
