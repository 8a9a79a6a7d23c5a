/*
 * Drives the catalog list and catalog editor through their view models on the program's UI thread,
 * then checks the results in the current catalog's storage and on disk. The constructor switches
 * to the free version, builds the list model, asks it to reload and waits until it is loaded.
 * Create adds a catalog through the list's page command and records its id in _made, and Dispose
 * deletes every recorded catalog still listed, so a test leaves behind only the catalogs it found.
 * Open loads a catalog as the current one before it builds the editor's model, so the storage
 * checks read _catalogs.CurrentCatalog. Browse fills in a file dialog from a UI timer, using
 * reflection.
 */
using System;
using System.IO;
using System.Linq;
using GalaSoft.MvvmLight.Messaging;
using Ninject;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Features.Catalog.Csv;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Licensing;
using Xunit;
using GeometryType = ESRI.ArcGIS.Mobile.Geometries.GeometryType;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D6: the catalog list and the catalog editor (part types, parts, attributes, symbology), and
    /// a catalog's CSV export and import. The free version keeps at most one catalog beside the
    /// default one, so each test deletes what it made.
    /// </summary>
    [Collection("Desktop program")]
    public class CatalogTests : IDisposable
    {
        /// <summary>
        /// The shared program instance: the Collection attribute keeps the test classes that use it
        /// from running in parallel.
        /// </summary>
        private readonly DesktopProgram _program = DesktopProgram.Instance;
        private readonly CatalogListViewModel _list;
        /// <summary>
        /// Resolved from App.Kernel: Open loads catalogs through this manager and Delete unloads
        /// them through it.
        /// </summary>
        private readonly CatalogManager _catalogs = App.Kernel.Get<CatalogManager>();

        public CatalogTests()
        {
            _program.FreeVersion();
            _list = _program.Ui(() => new ViewModelLocator().CatalogList);
            // The Reload notification goes to CatalogListViewModel recipients, and the next line
            // waits for the load it asks for.
            _program.Ui(() => Messenger.Default.Send<NotificationMessage, CatalogListViewModel>(new NotificationMessage(Notifications.Reload)));
            _program.WaitFor(() => _list.SynchableItemListState == SynchableItemListState.ItemsLoaded, "the catalog list");
        }

        public void Dispose()
        {
            // ToList takes a copy of the matches first, because Delete removes the catalog from
            // _list.Items while the loop would still be going over it.
            foreach (var catalog in _list.Items.Where(item => _made.Contains(item.ItemId)).ToList())
                Delete(catalog);
            _program.Ui(_list.Cleanup);
        }

        /// <summary>
        /// Ids added by Create, so Dispose deletes only catalogs made here; a catalog a test
        /// already deleted is no longer in _list.Items and is skipped.
        /// </summary>
        private readonly System.Collections.Generic.List<Guid> _made = new System.Collections.Generic.List<Guid>();

        /// <summary>Deletes the catalog from the desktop, the question answered.</summary>
        private void Delete(CatalogViewModel catalog)
        {
            // The current catalog is unloaded first, and the confirmation's answer is set up
            // before the delete command runs, because that command asks the question.
            _program.Ui(_catalogs.UnloadCurrentCatalog);
            _program.Answer<ProjectDeletionConfirmation>("buttonDesktop");
            _program.Ui(() => _list.DeleteItemCommand.Execute(catalog));
        }

        private CatalogViewModel Create(string name, string csvFolder = null)
        {
            _program.Ui(() =>
            {
                // Single fails unless the list has exactly one page command, the one that opens
                // the info editor for a new catalog.
                _list.PageCommands.Single().Command.Execute(null);
                var info = _list.EditingItemInfoViewModel;
                Assert.NotNull(info);
                info.ItemName = name;
                info.CreatedBy = "J. Doe";
                // When an import folder is set, the catalog is made from that folder's CSV files;
                // a null folder gives an empty catalog.
                info.ImportFolder = csvFolder;
                _list.CommitItemInfoEditCommand.Execute(null);
            });
            // The list leaves the ItemInfoView state once the commit has made the catalog.
            _program.WaitFor(() => _list.SynchableItemListState != SynchableItemListState.ItemInfoView, "the catalog to be made");
            // The match is on the name, and the random suffix that callers add keeps it unique
            // among catalogs left from other runs.
            var made = _list.Items.Single(item => item.ItemName == name);
            _made.Add(made.ItemId);
            return made;
        }

        /// <summary>The catalog editor's model over the opened catalog, as its window builds it.</summary>
        private PartsEditViewModel Open(CatalogViewModel catalog)
        {
            return _program.Ui(() =>
            {
                // Refreshing first lets the manager find a catalog made since its last refresh;
                // LoadPartCatalog then makes that catalog CurrentCatalog.
                _catalogs.RefreshCatalogs();
                _catalogs.LoadPartCatalog(CatalogFactory.GetCatalog(catalog.ItemInfo, StorageEngine.SqlServerCompact));
                // The editor model gets a no-op first argument and the licence provider registered
                // under "Volume".
                return new PartsEditViewModel(() => { }, null, null, App.Kernel.Get<LicenseProvider<AspectLicense>>("Volume"));
            });
        }

        [Fact]
        public void A_catalog_is_made_edited_exported_to_csv_and_imported_into_a_new_one()
        {
            // Six hex digits of a new Guid keep this run's names and folders apart from those of
            // other runs.
            var suffix = Guid.NewGuid().ToString("N").Substring(0, 6);
            var catalog = Create("Pipes " + suffix);
            var editor = Open(catalog);
            var types = editor.PartTypesViewModel;

            _program.Ui(() =>
            {
                // A part type with two catalog attributes, a part, an in-field and a selectable
                // attribute, and a simple symbol.
                types.ShowNewPartTypeLightboxCommand.Execute(null);
                types.NewPartTypeName = "Valve";
                types.NewPartTypeGeometryType = GeometryType.Point;
                types.NewCatalogAttributeName = "Size";
                types.AddCatalogAttributeCommand.Execute(null);
                types.NewCatalogAttributeName = "Brand";
                // Brand is typed but never passed to AddCatalogAttributeCommand, yet the storage
                // check below finds both Size and Brand, so adding the part type also takes the
                // name still in the box.
                Assert.True(types.AddPartTypeCommand.CanExecute(null));
                types.AddPartTypeCommand.Execute(null);
                Assert.Equal("Valve", types.SelectedPartType.Name);

                types.AddPartCommand.Execute(null);
                var valve = types.SelectedPartType;
                valve.NewInFieldAttributeName = "State";
                valve.AddInFieldAttributeCommand.Execute(null);
                valve.NewSelectableAttributeName = "Condition";
                valve.AddSelectableAttributeCommand.Execute(null);
                valve.NewSelectableAttributeValue = "Good";
                valve.AddSelectableAttributeValueCommand.Execute("Good");
                types.SelectedPartTypeSymbolSettings.SymbolType = SymbolType.Simple;
            });

            var storage = _catalogs.CurrentCatalog.Storage;
            // Categories come back in the order they were added, first Size and then Brand.
            Assert.Equal(new[] { "Size", "Brand" }, storage.GetCategories("Valve").Select(a => a.CatalogAttributeKey.CategoryName));
            Assert.Single(storage.GetListOfParts("Valve"));
            Assert.Contains(storage.GetAdditionalInfoFields("Valve"), field => field.FieldName == "State");
            Assert.Equal(new[] { "Good" }, storage.GetSelectableValues("Valve", "Condition"));
            // One row in the parts view, for the single part added above.
            Assert.Equal(1, types.PartsViewModel.PartsView.Count);
            _program.Ui(() =>
            {
                // The part's size, typed into its row (a category without a value is not exported).
                types.PartsViewModel.CurrentPartsViewRow = types.PartsViewModel.PartsView[0];
                types.PartsViewModel.SelectedPartAttributes.Attributes.Single(a => a.Name == "Size").Value = "DN100";
            });

            // Exported to CSV, then a new catalog made from that folder.
            var folder = Path.Combine(DesktopProgram.Root, "csv-" + suffix);
            Directory.CreateDirectory(folder);
            var export = _program.Ui(() => _program.Locator.ExportCatalogViewModel);
            _program.Ui(() =>
            {
                // The lightbox is loaded before the folder is set and the work begins, as happens
                // when the export form opens.
                export.OnLightboxLoad(null);
                export.FolderPath = folder;
                export.BeginWorkCommand.Execute(null);
            });
            // The export runs without blocking, and it counts as finished when the cancel button's
            // label turns to "Close".
            _program.WaitFor(() => export.CancelCloseLabel == "Close", "the export");
            // The exporter writes into a subfolder named after the catalog, and that subfolder
            // then serves as the import folder for the copy.
            var exported = Path.Combine(folder, catalog.ItemName);
            // If the file is missing, the export log becomes the failure message.
            Assert.True(File.Exists(Path.Combine(exported, CatalogCsvExporter.ObjectTypeFilename)), export.ExportLog);

            // The original is deleted before the copy is made, so the free version's limit of one
            // extra catalog holds.
            Delete(catalog);
            var copy = Create("Pipes copy " + suffix, exported);
            _program.Ui(() => _catalogs.RefreshCatalogs());
            editor = Open(copy);
            Assert.Contains(editor.PartTypesViewModel.PartTypes, type => type.Name == "Valve");
            var copied = _catalogs.CurrentCatalog.Storage;
            // Only Size comes across, because Brand was left without a value.
            Assert.Equal(new[] { "Size" }, copied.GetCategories("Valve").Select(a => a.CatalogAttributeKey.CategoryName));
            // The copied part's single category value is the DN100 typed into the original.
            Assert.Equal("DN100", copied.GetCategoryValues(copied.GetListOfParts("Valve").Single()).Single().Value);
        }

        [Fact]
        public void A_new_part_type_is_not_added_under_the_name_boxs_placeholder()
        {
            var types = Open(Create("Mains " + Guid.NewGuid().ToString("N").Substring(0, 6))).PartTypesViewModel;

            _program.Ui(() =>
            {
                // The form opened, an attribute added, no name typed.
                types.ShowNewPartTypeLightboxCommand.Execute(null);
                types.NewCatalogAttributeName = "Size";
                types.AddCatalogAttributeCommand.Execute(null);
                // With no name typed, the box still holds EmptyPartTypeName, and the add command
                // refuses it even though an attribute has been added.
                Assert.Equal(CatalogPartTypesViewModel.EmptyPartTypeName, types.NewPartTypeName);
                Assert.False(types.AddPartTypeCommand.CanExecute(null));
            });
        }

        [Fact]
        public void An_import_needs_a_folder_with_the_catalog_files_and_a_delete_asks_first()
        {
            var catalog = Create("Wells " + Guid.NewGuid().ToString("N").Substring(0, 6));
            // Opening the catalog makes it current, so the unload in Delete has a catalog to
            // unload.
            Open(catalog);
            var import = _program.Ui(() => _program.Locator.ImportCatalogViewModel);
            var empty = Path.Combine(DesktopProgram.Root, "no-csv");
            Directory.CreateDirectory(empty);

            _program.Ui(() =>
            {
                import.OnLightboxLoad(null);
                import.FolderPath = empty;
            });
            // Setting FolderPath validates it at once: a folder that exists but holds no CSV gives
            // this message.
            Assert.Equal("Directory does not contain a CSV file", import.FilepathErrorMessage);
            _program.Ui(() => import.FolderPath = Path.Combine(empty, "missing"));
            // A path that does not exist gives a different message from an empty folder.
            Assert.Equal("Directory does not exist", import.FilepathErrorMessage);

            Delete(catalog);
            Assert.DoesNotContain(catalog, _list.Items);
            // The delete also removes the catalog's folder, which is named by its ItemId under
            // Locations.DesktopCatalogs.
            Assert.False(Directory.Exists(Path.Combine(Locations.DesktopCatalogs, catalog.ItemId.ToString())));
        }

        /// <summary>Runs the browse command, its file dialog (Mono's) answered with the file: name typed, Open clicked.</summary>
        private void Browse(System.Windows.Input.ICommand browse, string file)
        {
            _program.Ui(() =>
            {
                // The timer is started before the command runs, so its ticks arrive while the
                // dialog is up; each tick does nothing until the dialog form appears.
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                timer.Tick += (sender, e) =>
                {
                    // The form is matched by its type name alone, because that type is not public.
                    var form = System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().FirstOrDefault(f => f.GetType().Name == "DialogForm");
                    if (form == null)
                        return;
                    // The timer is stopped before the dialog is filled in, so the file is typed
                    // and Open is clicked only once.
                    timer.Stop();
                    var flags = System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic;
                    // The form's private owner field holds the FileDialog, whose private name box
                    // and Open button are then reached through reflection.
                    var dialog = form.GetType().GetField("owner", flags).GetValue(form);
                    ((System.Windows.Forms.Control)typeof(System.Windows.Forms.FileDialog).GetField("fileNameComboBox", flags).GetValue(dialog)).Text = file;
                    ((System.Windows.Forms.Button)typeof(System.Windows.Forms.FileDialog).GetField("openSaveButton", flags).GetValue(dialog)).PerformClick();
                };
                timer.Start();
                browse.Execute(null);
            });
        }

        [Fact]
        public void Files_browsed_to_in_another_folder_are_the_ones_imported()
        {
            var import = _program.Ui(() => _program.Locator.ImportCatalogViewModel);
            var first = Path.Combine(DesktopProgram.Root, "import-" + Guid.NewGuid().ToString("N").Substring(0, 6));
            var other = first + "-other";
            Directory.CreateDirectory(first);
            Directory.CreateDirectory(other);
            // The first folder holds the object types file and one other CSV; the other folder
            // holds both types.csv and two object files.
            foreach (var name in new[] { CatalogCsvExporter.ObjectTypeFilename, "pipes.csv" })
                File.WriteAllText(Path.Combine(first, name), "");
            foreach (var name in new[] { CatalogCsvExporter.ObjectTypeFilename, "types.csv", "a.csv", "b.csv" })
                File.WriteAllText(Path.Combine(other, name), "");
            _program.Ui(() =>
            {
                import.OnLightboxLoad(null);
                import.FolderPath = first;
            });

            // An objects file other than the one the folder's own choice takes (its first CSV
            // that is not the object types file).
            var taken = Directory.GetFiles(other, "*.csv").Select(Path.GetFileName).First(name => name != CatalogCsvExporter.ObjectTypeFilename);
            // The file list's order is not fixed, so the file that the other folder would choose
            // by itself is worked out in the same way, and the other one of a.csv and b.csv is
            // browsed to, which lets the asserts tell a browsed choice apart from the folder's
            // own.
            var objects = new[] { "a.csv", "b.csv" }.First(name => name != taken);
            Browse(import.BrowseCsvFile, Path.Combine(other, objects));
            // Browsing to a file in another folder moves FolderPath to that folder.
            Assert.Equal(other, import.FolderPath);
            Assert.Equal(objects, import.FileName);

            // FolderPath is set back to the first folder, so the second browse has to move it
            // again.
            _program.Ui(() => import.FolderPath = first);
            Browse(import.BrowseObjectTypeFileCmd, Path.Combine(other, "types.csv"));
            Assert.Equal(other, import.FolderPath);
            Assert.Equal("types.csv", import.ObjectTypeFileName);
        }
    }
}
