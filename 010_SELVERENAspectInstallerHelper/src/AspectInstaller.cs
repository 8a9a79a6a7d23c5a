/*
 * Moves project data, catalogs and settings from older per-user and shared-document folders into
 * the current locations when installation commits, and removes the extracted icon pack on
 * uninstall. Commit and Uninstall each do their own work after the base call and swallow any
 * exception, so a failed migration or removal never fails the installer. Where a destination
 * folder already exists, items are moved one at a time, and any whose name is already taken stays
 * in the old location.
 */
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Installer.Helper {
    [RunInstaller(true)]
    public partial class AspectInstaller : System.Configuration.Install.Installer {
        private const string IconPackDirectoryName = "IconPack";
        private const string IconPackZipFileName = "IconPack.zip";
        /// <summary>
        /// Key of the install-context parameter that holds the install root; Uninstall depends on
        /// the setup passing it.
        /// </summary>
        private const string InstallDirectoryPropertyName = "InstallDirectory";
        /// <summary>
        /// Legacy settings and data folders; if they do not exist, the migration methods do
        /// nothing.
        /// </summary>
        private static readonly string OldSettingsPath =
            Path.Combine(Locations.ApplicationData, "Fabrikam Devices\\IntuiTrace Irrigation Mapping Software");
        private static readonly string OldDataPath =
            Path.Combine(Locations.SharedDocuments, "IntuiTrace Irrigation Mapping Software");

        public AspectInstaller() {
            InitializeComponent();
        }

        public override void Commit(System.Collections.IDictionary savedState) {
            base.Commit(savedState);
            // Data migration runs first, and both steps share one try, so an exception in
            // MigrateData also skips MigrateSettings.
            try {
                MigrateData();
                MigrateSettings();
            } catch {}
        }

        public override void Install(System.Collections.IDictionary stateSaver) {
            base.Install(stateSaver);
        }

        public override void Rollback(System.Collections.IDictionary savedState) {
            base.Rollback(savedState);
        }

        public override void Uninstall(System.Collections.IDictionary savedState) {
            base.Uninstall(savedState);
            try {
                string iconPackDirectory = GetIconPackDirectory();
                IconPackExtractor.RemoveIconPack(iconPackDirectory);
            } catch {}
        }

        /// <summary>
        /// With no InstallDirectory parameter, Path.Combine receives null and throws; Uninstall
        /// swallows that, and the icon pack is left in place.
        /// </summary>
        private string GetIconPackDirectory() {
            return System.IO.Path.Combine(Context.Parameters[InstallDirectoryPropertyName], IconPackDirectoryName);
        }

        private void MigrateData() {
            var directoryEx = new DirectoryEx();
            var fileEx = new FileEx();
            var migratedData = false;
            if (directoryEx.Exists(OldDataPath)) {
                // If the new project folder exists, old subfolders are merged into it one by one;
                // otherwise the whole old folder is moved and becomes the project directory.
                if (directoryEx.Exists(Locations.ActiveProjectDirectory)) {
                    string[] projectDirectories = directoryEx.GetDirectories(OldDataPath);
                    foreach (string projectDirectory in projectDirectories) {
                        string directoryName = Path.GetFileName(projectDirectory);
                        // The Catalog subfolder holds catalogs, moved in the catalog step below.
                        if (directoryName == "Catalog") continue;
                        string projectNewLocationPath = Path.Combine(Locations.ActiveProjectDirectory, directoryName);
                        // An existing project of the same name wins: the old copy stays where it
                        // is and does not set migratedData.
                        if (!directoryEx.Exists(projectNewLocationPath)) {
                            directoryEx.Move(projectDirectory, projectNewLocationPath);
                            migratedData = true;
                        }
                    }
                    string catalogDirectory = Path.Combine(OldDataPath, "Catalog");
                    // The catalogs folder is created first so the per-catalog moves below have a
                    // target.
                    if (!directoryEx.Exists(Locations.ActiveCatalogsDirectory)) {
                        directoryEx.CreateDirectory(Locations.ActiveCatalogsDirectory);
                    }
                    string[] catalogDirectories = directoryEx.GetDirectories(catalogDirectory);
                    foreach (string catalog in catalogDirectories) {
                        string directoryName = Path.GetFileName(catalog);
                        string newLocationPath = Path.Combine(Locations.ActiveCatalogsDirectory, directoryName);
                        if (!directoryEx.Exists(newLocationPath)) {
                            directoryEx.Move(catalog, newLocationPath);
                            migratedData = true;
                        }
                    }
                } else {
                    directoryEx.Move(OldDataPath, Locations.ActiveProjectDirectory);
                    migratedData = true;
                }
            }
            if (migratedData) {
                //The locations changed, so we need to delete the .info files so the new locations are used.
                var fileInfoPaths = directoryEx.GetFiles(Locations.ActiveProjectDirectory, "*.info", true);
                foreach (var infoPath in fileInfoPaths) {
                    fileEx.Delete(infoPath);
                }
                // Version files are deleted for the same reason as the .info files, and only when
                // at least one move happened.
                var fileVersionPaths = directoryEx.GetFiles(Locations.ActiveProjectDirectory, "*.version", true);
                foreach (var versionPath in fileVersionPaths) {
                    fileEx.Delete(versionPath);
                }
            }
        }

        private void MigrateSettings() {
            var directoryEx = new DirectoryEx();
            var fileEx = new FileEx();
            if (directoryEx.Exists(OldSettingsPath)) {
                if (directoryEx.Exists(Locations.Settings)) {
                    string[] oldSettingsFiles = directoryEx.GetFiles(OldSettingsPath);
                    foreach (string oldFile in oldSettingsFiles) {
                        string fileName = Path.GetFileName(oldFile);
                        // This comparison is case-sensitive. Every file ending exactly in .act
                        // targets aspect.act, so if there are several, only the first one moved
                        // gets that name and the rest stay behind because the target then exists.
                        if (string.Compare(".act", Path.GetExtension(oldFile), false) == 0) {
                            fileName = "aspect.act";
                        }
                        string newFileLocation = Path.Combine(Locations.Settings, fileName);
                        if (!fileEx.Exists(newFileLocation)) {
                            fileEx.Move(oldFile, newFileLocation);
                        }
                    }
                } else {
                    directoryEx.Move(OldSettingsPath, Locations.Settings);
                    string[] settingsFiles = directoryEx.GetFiles(Locations.Settings, "*.act");
                    // The rename happens only when exactly one .act file arrived. Replace changes
                    // every "im" in the name, so "im.act" becomes "aspect.act".
                    if (settingsFiles.Length == 1) {
                        string newSettingsFile = Path.Combine(Path.GetDirectoryName(settingsFiles[0]),
                            Path.GetFileName(settingsFiles[0]).Replace("im", "aspect"));
                        fileEx.Move(settingsFiles[0], newSettingsFile);
                    }
                }
            }
        }
    }
}
