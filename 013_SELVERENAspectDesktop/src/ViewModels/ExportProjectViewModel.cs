/*
 * Drives the project export dialog. It holds the chosen export format, the file and folder names,
 * the layer filters and the KML options, and builds the matching exporter when the background work
 * starts. OnReset fills defaults from the current project and the saved settings. It then reads an
 * optional bundle, made by GetLightboxBundle, that sets the format and the visible part types and
 * coverages. OnPreviewBeginWork fixes the file extension before GetBackgroundWorker creates the
 * exporter from the current fields. CurrentExportMode and ExportType read and write the same
 * field, but only CurrentExportMode also updates the displayed format name.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq.Expressions;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.GdbExporterApp;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Projects.Csv;
using SELVEREN.Common;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class ExportProjectViewModel : BackgroundIoLightboxViewModel
    {
        /// <summary>
        /// These keys are shared by GetLightboxBundle and OnReset; EXPORT_TYPE_KEY is also the
        /// property name raised when ExportType changes.
        /// </summary>
        public const string EXPORT_TYPE_KEY = "ExportType";
        public const string VISIBLE_COVERAGES_KEY = "VisibleCoverages";
        public const string VISIBLE_PART_TYPES_KEY = "VisiblePartTypes";
        private IProjectStorage _projectStorage;
        private bool _exportKmz;
        private bool _exportVisibleLayersChecked;
        private string _visibleLayersToolTip;
        private bool _exportAllLayersChecked;
        private string _fileTypeName;
        private ExportFileType _currentExportMode;
        private bool _includeIconsInExport;
        private bool _showOnlyFileTypeName;

        public ExportProjectViewModel()
            : base(IoType.Export)
        {
            Reset();
        }

        /// <summary>
        /// ShowOnlyFileTypeName is cleared first, so that after a switch between formats only the
        /// Images case leaves it set.
        /// </summary>
        public void SetExportFileType(ExportFileType exportFileType)
        {
            ShowOnlyFileTypeName = false;
            _currentExportMode = exportFileType;
            switch (exportFileType)
            {
                case ExportFileType.Shape:
                    FileTypeName = "Shape";
                    break;
                case ExportFileType.Gdb:
                    FileTypeName = "GDB";
                    break;
                case ExportFileType.Csv:
                    FileTypeName = "CSV";
                    break;
                case ExportFileType.Kml:
                    FileTypeName = "KML";
                    break;
                case ExportFileType.Images:
                    FileTypeName = "Export Images";
                    ShowOnlyFileTypeName = true;
                    break;
                default:
                    throw new ArgumentOutOfRangeException("exportFileType");
            }
        }

        public string FileTypeName
        {
            get { return _fileTypeName; }
            set
            {
                _fileTypeName = value;
                RaisePropertyChanged("FileTypeName");
            }
        }

        /// <summary>
        /// Setting this runs SetExportFileType, so FileTypeName and ShowOnlyFileTypeName follow the
        /// new mode.
        /// </summary>
        public ExportFileType CurrentExportMode
        {
            get { return _currentExportMode; }
            set
            {
                SetExportFileType(value);
                RaisePropertyChanged("CurrentExportMode");
            }
        }

        public bool ExportVisibleLayersChecked
        {
            get { return _exportVisibleLayersChecked; }
            set
            {
                _exportVisibleLayersChecked = value;
                RaisePropertyChanged("ExportVisibleLayersChecked");
            }
        }

        public string VisibleLayersToolTip
        {
            get { return _visibleLayersToolTip; }
            set
            {
                _visibleLayersToolTip = value;
                RaisePropertyChanged("VisibleLayersToolTip");
            }
        }

        public bool ExportAllLayersChecked
        {
            get { return _exportAllLayersChecked; }
            set
            {
                _exportAllLayersChecked = value;
                RaisePropertyChanged("ExportAllLayersChecked");
            }
        }

        /// <summary>
        /// Adds or replaces the extension before the work begins, so "Roads" in Csv mode becomes
        /// "Roads.csv". Shape and Images have no extension, so their names are left as typed.
        /// </summary>
        protected override void OnPreviewBeginWork(PreviewBeginWorkArgs args)
        {
            var ext = GetExtension(_currentExportMode);
            if (!string.IsNullOrWhiteSpace(ext))
            {
                FileName = Path.ChangeExtension(FileName, ext);
            }
        }

        /// <summary>
        /// Each format gets its own exporter, which writes FileName into FolderPath; only the KML
        /// exporter also takes the icon and KMZ options.
        /// </summary>
        protected override IBackgroundIo GetBackgroundWorker()
        {
            ProjectExporter exporter;
            switch (_currentExportMode)
            {
                case ExportFileType.Shape:
                    exporter = new ShapeFileExporter(_projectStorage) { Filename = FileName, DirectoryName = FolderPath };
                    break;
                case ExportFileType.Gdb:
                    exporter = new GdbExporter(_projectStorage) { Filename = FileName, DirectoryName = FolderPath };
                    break;
                case ExportFileType.Csv:
                    exporter = new ProjectCsvExporter(_projectStorage) { Filename = FileName, DirectoryName = FolderPath };
                    break;
                case ExportFileType.Kml:
                    exporter = new KmlExporter(_projectStorage) { Filename = FileName, DirectoryName = FolderPath, IncludeIcons = IncludeIconsInExport, ExportAsKmz = ExportKmz};
                    break;
                case ExportFileType.Images:
                    exporter = new ImageExporter(_projectStorage) { Filename = FileName, DirectoryName = FolderPath };
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
            // Layer filters are handed over only when visible layers are being exported; otherwise
            // the exporter keeps whatever lists it starts with.
            if (ExportVisibleLayersChecked)
            {
                exporter.ExportCoverageList = ExportCoverageList;
                exporter.ExportPartTypeList = ExportPartTypeList;
            }
            return exporter;
        }

        protected override void OnReset(Dictionary<string, object> bundle)
        {
            // Storage is looked up again on every reset, so each reset picks up the project that
            // is current at that moment.
            _projectStorage = App.Kernel.Get<ProjectManager>().CurrentProject.Storage;
            Overwrite = false;
            ProgressValue = 0;
            ShowProgressBar = false;
            CancelCloseLabel = "Cancel";
            // Falls back to an empty folder path when no export directory has been saved.
            FolderPath = Desktop.Properties.Settings.Default.LastExportDirectory ?? string.Empty;
            FileName = _projectStorage.GetProjectInfo().Name;
            ExportVisibleLayersChecked = true;
            ExportAllLayersChecked = false;
            VisibleLayersToolTip = string.Empty;
            // Without a bundle, the format and the filter lists keep whatever values they already
            // had.
            if (bundle == null)
            {
                return;
            }
            object partTypes, exportType;
            bundle.TryGetValue(EXPORT_TYPE_KEY, out exportType);
            // A missing or wrongly typed entry leaves the current format in place.
            if (exportType is ExportFileType)
            {
                SetExportFileType((ExportFileType)exportType);
            }
            // Adds " - 2", " - 3" and so on until no such directory exists, giving up after " -
            // 11". The extension is appended to the file name, so it checks a folder such as
            // "Name.gdb".
            var loop = 1;
            // For Shape and Images the extension is empty, so the plain name itself is tested as a
            // directory.
            while (Directory.Exists(Path.Combine(FolderPath, FileName + GetExtension(CurrentExportMode))))
            {
                loop++;
                FileName = _projectStorage.GetProjectInfo().Name + " - " + loop;
                if (loop > 10)
                {
                    break;
                }
            }
            // Filters apply only when a part type list is present. Coverages are then taken if
            // they are a string sequence and cleared otherwise.
            bundle.TryGetValue(VISIBLE_PART_TYPES_KEY, out partTypes);
            if (partTypes is IEnumerable<string>)
            {
                object coverages;
                bundle.TryGetValue(VISIBLE_COVERAGES_KEY, out coverages);
                if (coverages is IEnumerable<string>)
                {
                    ExportCoverageList = (IEnumerable<string>) coverages;
                }
                else
                {
                    ExportCoverageList = null;
                }
                ExportPartTypeList = partTypes as IEnumerable<string>;
                // The tooltip lists the part types first, one per line and skipping null entries,
                // and then the coverages.
                foreach (var o in (IEnumerable)partTypes)
                {
                    var s = o as string;
                    if (s != null)
                    {
                        if (string.IsNullOrWhiteSpace(VisibleLayersToolTip))
                        {
                            VisibleLayersToolTip = s;
                        }
                        else
                        {
                            VisibleLayersToolTip += Environment.NewLine + s;
                        }
                    }
                }
                if (coverages != null)
                {
                    foreach (var o in (IEnumerable)coverages)
                    {
                        var s = o.ToString();
                        // The check ignores case through ToLower, so "Wetland" becomes "Wetland
                        // Coverage" while "Tree coverage" stays unchanged.
                        if (!s.ToLower().Contains("coverage"))
                        {
                            s += " Coverage";
                        }
                        if (string.IsNullOrWhiteSpace(VisibleLayersToolTip))
                        {
                            VisibleLayersToolTip = s;
                        }
                        else
                        {
                            VisibleLayersToolTip += Environment.NewLine + s;
                        }
                    }
                }
            }
            else
            {
                // Without part types no part filter is set, and ExportCoverageList keeps its
                // earlier value on this path.
                ExportPartTypeList = null;
            }
            // Kml names get their extension now, and Images names get a suffix, so "Roads" becomes
            // "Roads - Images". An undefined mode throws.
            switch (ExportType)
            {
                case ExportFileType.Kml:
                    UpdateFilename();
                    break;
                case ExportFileType.Images:
                    FileName += " - Images";
                    break;
                case ExportFileType.Shape:
                case ExportFileType.Gdb:
                case ExportFileType.Csv:
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// ChangeExtension replaces any existing extension rather than appending one, so
        /// "Roads.kml" becomes "Roads.kmz" once KMZ is chosen.
        /// </summary>
        private void UpdateFilename()
        {
            FileName = Path.ChangeExtension(FileName, GetExtension(ExportType));
        }

        /// <summary>
        /// Null means that no filter is passed on to the exporter.
        /// </summary>
        protected IEnumerable<string> ExportPartTypeList { get; set; }
        protected IEnumerable<string> ExportCoverageList { get; set; }

        /// <summary>
        /// The field is set before the rename because GetExtension reads ExportKmz, so the dialog
        /// at once shows the matching .kml or .kmz name.
        /// </summary>
        public bool ExportKmz
        {
            get { return _exportKmz; }
            set
            {
                _exportKmz = value;
                FileName = Path.ChangeExtension(FileName, GetExtension(ExportType));
                RaisePropertyChanged("ExportKmz");
            }
        }

        /// <summary>
        /// Writes the field without running SetExportFileType, so FileTypeName and
        /// ShowOnlyFileTypeName are not refreshed.
        /// </summary>
        public ExportFileType ExportType
        {
            get { return _currentExportMode; }
            set
            {
                _currentExportMode = value;
                RaisePropertyChanged(EXPORT_TYPE_KEY);
            }
        }

        public bool IncludeIconsInExport
        {
            get { return _includeIconsInExport; }
            set
            {
                _includeIconsInExport = value;
                RaisePropertyChanged("IncludeIconsInExport");
            }
        }

        /// <summary>
        /// The raised property name is taken from a lambda rather than written as a string literal.
        /// </summary>
        public bool ShowOnlyFileTypeName
        {
            get { return _showOnlyFileTypeName; }
            set 
            {
                _showOnlyFileTypeName = value; 
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ShowOnlyFileTypeName));
            }
        }

        /// <summary>
        /// Shape, Images and any other value give an empty string, which callers treat as no
        /// extension. Kml depends on ExportKmz at the time of the call.
        /// </summary>
        private string GetExtension(ExportFileType currentExportMode)
        {
            switch (currentExportMode)
            {
                case ExportFileType.Shape:
                    return string.Empty;
                case ExportFileType.Gdb:
                    return ".gdb";
                case ExportFileType.Csv:
                    return ".csv";
                case ExportFileType.Kml:
                    return ExportKmz ? ".kmz" : ".kml";
            }
            return string.Empty;
        }

        /// <summary>
        /// Builds the bundle that OnReset reads; a null list fails the type test there and is
        /// treated as absent.
        /// </summary>
        public static Dictionary<string, object> GetLightboxBundle(ExportFileType type, List<string> visiblePartTypes, List<string> visibleCoverages)
        {
            return new Dictionary<string, object> { { VISIBLE_PART_TYPES_KEY, visiblePartTypes }, { VISIBLE_COVERAGES_KEY, visibleCoverages }, { EXPORT_TYPE_KEY, type} };
        }
    }
}
