using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using SELVEREN.Aspect.Mobile.Loader;
using SELVEREN.Aspect.Symbology;
using Xunit;

namespace SELVEREN.Aspect.Mobile.Tests
{
    /// <summary>
    /// M1 and M2: the handheld program started by its loader, and the loader's maintenance
    /// switches, run through the loader's Main as the command line gives them.
    /// </summary>
    [Collection("Settings folder")]
    public class LoaderTests
    {
        // The 1.x data folder is a fixed path of the device; on this machine it is at the root.
        private const string OldDataPath = "/My Documents/IntuiTrace Irrigation Mapping Software";
        private static readonly string OldSettingsPath = Path.Combine(Locations.ApplicationData, "Velviza Systems", "IntuiTrace Irrigation Mapping Software");

        private static void RunLoader(params string[] args)
        {
            typeof(Program).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { args });
        }

        /// <summary>The loader started as the README starts it, with a home, temp folder and display of its own.</summary>
        private static Process StartProgram(string home)
        {
            var start = new ProcessStartInfo("mono", "SELVEREN.Aspect.Mobile.Loader.exe")
            {
                WorkingDirectory = Path.GetDirectoryName(typeof(Program).Assembly.Location),
                UseShellExecute = false
            };
            start.EnvironmentVariables["HOME"] = home;
            start.EnvironmentVariables["XDG_CONFIG_HOME"] = Path.Combine(home, ".config");
            start.EnvironmentVariables["TMPDIR"] = home;
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            return Process.Start(start);
        }

        [Fact]
        public void StartOnAFreshDeviceMakesTheCustomCatalogAndShowsTheMainMenuOnce()
        {
            var home = Path.Combine(Path.GetTempPath(), "SELVEREN.Aspect.Mobile.Tests", "start");
            if (Directory.Exists(home))
                Directory.Delete(home, true);
            Directory.CreateDirectory(home);
            var settings = Path.Combine(home, ".config", Locations.Settings.Substring(Locations.ApplicationData.Length + 1));
            var log = Path.Combine(settings, "Logs", "Aspect_log.txt");

            using (var program = StartProgram(home))
            {
                try
                {
                    // The main menu runs once the log tells of the start.
                    Assert.True(Ui.PumpUntil(() => File.Exists(log) && ReadShared(log).Contains("Application Starting..."), 60000));
                    Assert.True(File.Exists(Path.Combine(settings, "Catalog", ReservedGuids.HandheldPartsCatalog.ToString(), "Custom Catalog.jac")));
                    Assert.False(program.HasExited);

                    // A second start while the first runs ends at once without a second main menu.
                    using (var second = StartProgram(home))
                    {
                        Assert.True(second.WaitForExit(30000));
                        Assert.Equal(0, second.ExitCode);
                    }
                    Assert.Equal(1, CountOf(ReadShared(log), "Application Starting..."));
                    Assert.False(program.HasExited);
                }
                finally
                {
                    if (!program.HasExited)
                        program.Kill();
                }
            }
        }

        private static string ReadShared(string path)
        {
            using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var reader = new StreamReader(stream))
                return reader.ReadToEnd();
        }

        private static int CountOf(string text, string part)
        {
            return text.Split(new[] { part }, StringSplitOptions.None).Length - 1;
        }

        [Fact]
        public void IconPackRemoveSwitchDeletesTheExtractedIconsAndKeepsThePack()
        {
            foreach (var folder in new[] { "MapIcons", "PartBrowserIcons", "PartUsageIcons" })
                Directory.CreateDirectory(Path.Combine(Locations.IconPack, folder, "QVGA"));

            RunLoader("ipremove");

            Assert.False(IconPackExtractor.IconPackExists(Locations.IconPack));
            Assert.False(Directory.Exists(Path.Combine(Locations.IconPack, "MapIcons")));
            Assert.True(File.Exists(Locations.IconPackZipFile));
        }

        [Fact]
        public void MigrateSwitchMovesOldDataAndSettingsAndDropsStaleInfoFiles()
        {
            try
            {
                CleanUp();
                // Old projects: one whose name is free and one that already exists in the new folder.
                Directory.CreateDirectory(Path.Combine(OldDataPath, "Field A"));
                File.WriteAllText(Path.Combine(OldDataPath, "Field A", "Field A.info"), "info");
                File.WriteAllText(Path.Combine(OldDataPath, "Field A", "Field A.version"), "1");
                File.WriteAllText(Path.Combine(OldDataPath, "Field A", "Field A.jsp"), "data");
                Directory.CreateDirectory(Path.Combine(OldDataPath, "Field B"));
                Directory.CreateDirectory(Path.Combine(Locations.ActiveProjectDirectory, "Field B"));
                // Old settings with no settings folder yet: the whole folder moves and the licence file is renamed.
                Directory.CreateDirectory(Path.Combine(OldSettingsPath, "Catalog", "Pipes"));
                File.WriteAllText(Path.Combine(OldSettingsPath, "immobile.act"), "licence");
                File.WriteAllText(Path.Combine(OldSettingsPath, "Catalog", "Pipes", "Pipes.version"), "1");

                RunLoader("migrate");

                var movedProject = Path.Combine(Locations.ActiveProjectDirectory, "Field A");
                Assert.True(File.Exists(Path.Combine(movedProject, "Field A.jsp")));
                Assert.False(File.Exists(Path.Combine(movedProject, "Field A.info")));
                Assert.False(File.Exists(Path.Combine(movedProject, "Field A.version")));
                Assert.True(Directory.Exists(Path.Combine(OldDataPath, "Field B")));
                Assert.False(Directory.Exists(OldSettingsPath));
                Assert.True(File.Exists(Path.Combine(Locations.Settings, "aspect.act")));
                Assert.True(Directory.Exists(Path.Combine(Locations.ActiveCatalogsDirectory, "Pipes")));
                Assert.False(File.Exists(Path.Combine(Locations.ActiveCatalogsDirectory, "Pipes", "Pipes.version")));
            }
            finally
            {
                CleanUp();
            }
        }

        private static void CleanUp()
        {
            // The settings' company folder goes too: a fresh device has none.
            foreach (var folder in new[] { "/My Documents", OldSettingsPath, Locations.ActiveProjectDirectory, Path.GetDirectoryName(Locations.Settings) })
            {
                if (Directory.Exists(folder))
                    Directory.Delete(folder, true);
            }
        }
    }
}
