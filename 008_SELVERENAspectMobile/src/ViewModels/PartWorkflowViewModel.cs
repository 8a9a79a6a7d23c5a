/*
 * Drives the editing of one spatial feature (a "part") through modal dialogs bound to commands.
 * LoadPart copies the feature's attribute tags, picks out image, coverage and required tags, and
 * builds a label: a numbered default when the feature has no key yet, otherwise the stored label.
 * MapIt, CaptureCoverage, EditAttributes and CaptureImage each open a dialog or the external
 * camera and write the result into the shared fields. SaveObject writes the feature, label, symbol
 * settings and attributes to project storage, reconciles images removed in the viewer, disposes
 * the image tags and closes the form. LoadPart must run before any command that dereferences
 * _feature, and CleanUpAfterPart resets the per-part fields between parts.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.WinForms;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Mobile.ArcGIS;
using SELVEREN.Aspect.Mobile.Properties;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Mobile.Views;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Data;
using SELVEREN.Common.Logging;
using SELVEREN.MvvmLight.CF.Extra;
using SELVEREN.MvvmLight.CF.Extra.Binding;
using Microsoft.WindowsMobile.Status;
using System.Windows.Forms;
using Process = System.Diagnostics.Process;

namespace SELVEREN.Aspect.Mobile.ViewModels
{
    /// <summary>
    /// IDataErrorInfo is served by the indexer, which reports only a missing label; Error always
    /// returns null.
    /// </summary>
    public class PartWorkflowViewModel : BindingFormViewModel, IDataErrorInfo
    {
        private readonly IDataContainer<ProjectStorage> _project;
        private readonly MapLayerManager _mapLayerManager;
        private readonly IUserPrompter _prompter;

        /// <summary>
        /// Deferred Where query over the _dataTags list, so a tag added to that list later, such as
        /// the coverage tag, is included when AllAttributesHaveValue is read.
        /// </summary>
        private IEnumerable<FeatureAttribute> _additionalInfoTags;
        private ICommand _captureCoverageCommand;
        private ICommand _captureImageCommand;
        /// <summary>
        /// Tag named "Coverage"; it stays null until LoadPart finds one or CaptureCoverage creates
        /// one.
        /// </summary>
        private GeometryAttribute _coverageDataTag;
        private List<FeatureAttribute> _dataTags;
        private ICommand _editAttributesCommand;
        /// <summary>
        /// Current image tags, handed to the picture viewer; SaveObject compares this list with
        /// _previousImages to find images that were dropped.
        /// </summary>
        private List<ImageAttribute> _imageDataTags;
        private ICommand _mapItCommand;
        private SpatialFeature _feature;
        private ICommand _openFieldGuideCommand;
        private FeatureLabel _featureLabel;
        /// <summary>
        /// Snapshot of _imageDataTags taken the first time the viewer opens. Null means no viewer
        /// session since the last load or save.
        /// </summary>
        private List<ImageAttribute> _previousImages;
        private ICommand _saveCommand;
        /// <summary>
        /// Created only when CaptureCoverage makes a new coverage tag; SaveObject adds it to
        /// storage.
        /// </summary>
        private SymbolSettings _symbolSettings;
        /// <summary>
        /// True from LoadPart of a feature with an empty key until the first accepted MapIt, which
        /// then opens attribute editing.
        /// </summary>
        private bool _newPart;

        public PartWorkflowViewModel(IDataContainer<ProjectStorage> project, MapLayerManager mapLayerManager, IUserPrompter prompter)
        {
            if (project == null)
                throw new ArgumentNullException("project");
            if (mapLayerManager == null)
                throw new ArgumentNullException("mapLayerManager");
            if (prompter == null)
                throw new ArgumentNullException("prompter");

            _project = project;
            _mapLayerManager = mapLayerManager;
            _prompter = prompter;
        }

        public bool AllAttributesHaveValue
        {
            // Before LoadPart this is false. With no required tags it is true, because All on an
            // empty sequence returns true.
            get { return _additionalInfoTags != null && _additionalInfoTags.All(value => value.GetValue() != null); }
        }

        public ICommand CaptureCoverageCommand
        {
            // Each command is created on first access and cached; the second delegate is the
            // can-execute predicate.
            get { return _captureCoverageCommand ?? (_captureCoverageCommand = new RelayCommand(CaptureCoverage, CanShowCoverageForm)); }
        }

        public ICommand CaptureImageCommand
        {
            get { return _captureImageCommand ?? (_captureImageCommand = new RelayCommand(CaptureImage, CanCaptureImage)); }
        }

        public Geometry Coverage
        {
            get { return _coverageDataTag != null ? _coverageDataTag.Value : null; }
            set
            {
                // The first assignment creates a required polygon tag but does not add it to
                // _dataTags; CaptureCoverage does that.
                if (_coverageDataTag == null)
                    _coverageDataTag = new GeometryAttribute("Coverage", value) { GeometryType = GeometryType.Polygon, AttributeType = AttributeType.Required };
                else _coverageDataTag.Value = value;

                RaisePropertyChanged("Coverage");
            }
        }

        public ICommand EditAttributesCommand
        {
            get { return _editAttributesCommand ?? (_editAttributesCommand = new RelayCommand(EditAttributes, CanEditAttributes)); }
        }

        public string Error
        {
            get { return null; }
        }

        public Geometry Geometry
        {
            get { return _feature != null ? _feature.Geometry : null; }
            set
            {
                // Before a feature is loaded the assignment is ignored and no change notification
                // is raised.
                if (_feature == null)
                    return;
                _feature.Geometry = value;
                RaisePropertyChanged("Geometry");
            }
        }

        public bool HasImages
        {
            get { return _imageDataTags != null && _imageDataTags.Count > 0; }
        }

        public string Label
        {
            get { return _featureLabel == null ? null : _featureLabel.Text; }
            set
            {
                // Like Geometry, the setter does nothing until LoadPart has set a label.
                if (_featureLabel == null)
                    return;
                _featureLabel.Text = value;
                RaisePropertyChanged("Label");
            }
        }

        public ICommand MapItCommand
        {
            get { return _mapItCommand ?? (_mapItCommand = new RelayCommand(MapIt)); }
        }

        public Map Map { get; set; }

        public ICommand OpenFieldGuideCommand
        {
            get { return _openFieldGuideCommand ?? (_openFieldGuideCommand = new RelayCommand(Runner.OpenFieldGuide)); }
        }

        public ICommand SaveCommand
        {
            get { return _saveCommand ?? (_saveCommand = new RelayCommand(SaveObject, CanSaveObject)); }
        }

        /// <summary>
        /// Ignores columnName, so every bound column reports the same error while the label is null
        /// or empty.
        /// </summary>
        public string this[string columnName]
        {
            get
            {
                if (String.IsNullOrEmpty(Label))
                    return "Enter a value for the label.";

                return null;
            }
        }

        /// <summary>
        /// Clears the image, coverage and label fields and the new-part flag, then raises change
        /// notifications for all bound properties. _feature, _dataTags, _previousImages and
        /// _symbolSettings keep their values.
        /// </summary>
        public void CleanUpAfterPart()
        {
            _imageDataTags = null;

            _coverageDataTag = null;
            _featureLabel = null;
            _newPart = false;
            if (_dataTags != null)
            {
                // Disposes only the tags that implement IDisposable; the list itself is not
                // cleared.
                foreach (FeatureAttribute value in _dataTags)
                {
                    if (value is IDisposable)
                        ((IDisposable)value).Dispose();
                }
            }

            RaisePropertyChanged("Label");
            RaisePropertyChanged("AllAttributesHaveValue");
            RaisePropertyChanged("HasImages");
            RaisePropertyChanged("Coverage");
            RaisePropertyChanged("Geometry");
        }

        /// <summary>
        /// Dispose(bool) has an empty body, so this call only suppresses finalization.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Shows the part properties dialog modally. On OK it copies the values from the dialog
        /// back into the tags whose names appear as keys in the returned dictionary. Tags missing
        /// from the dictionary, and all tags on Cancel, are left unchanged.
        /// </summary>
        private void EditAttributes()
        {
            HideInputPanel();

            using (WaitCursor waitCursor = GetWaitCursor())
            {
                waitCursor.Enable();
                using (var partPropertiesForm = new PartPropertiesForm
                {
                    Owner = ParentForm
                })
                {
                    PartPropertiesController partPropertiesController;
                    partPropertiesController = new PartPropertiesController(_dataTags, _feature, _coverageDataTag);
                    partPropertiesController.View = partPropertiesForm;

                    // The busy cursor is turned off before ShowDialog so it does not stay up while
                    // the user works in the modal dialog.
                    waitCursor.Disable();
                    DialogResult dialogResult = partPropertiesForm.ShowDialog();
                    if (dialogResult == DialogResult.OK)
                    {
                        Dictionary<string, object> inputValues = partPropertiesForm.FillDictionaryFromInputControls();
                        foreach (FeatureAttribute value in _dataTags)
                        {
                            if (inputValues.ContainsKey(value.Name))
                            {
                                object dataValue = inputValues[value.Name];
                                value.SetValue(dataValue, false);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Throws on a null feature; a null dataTags is treated as an empty set.
        /// </summary>
        public void LoadPart(SpatialFeature feature, IEnumerable<FeatureAttribute> dataTags)
        {
            if (feature == null)
                throw new ArgumentNullException("feature");

            // Copies into a new list so later Add and Remove calls here never change the caller's
            // sequence.
            _dataTags = dataTags == null ? new List<FeatureAttribute>() : new List<FeatureAttribute>(dataTags);
            _feature = feature;

            _imageDataTags = new List<ImageAttribute>();
            ErrorLogger.Debug(Runner.GetMemoryStatus());
            _previousImages = null;
            foreach (ImageAttribute image in _dataTags.OfType<ImageAttribute>())
            {
                _imageDataTags.Add(image);
            }

            // Find returns null when no tag is named "Coverage". A tag with that name that is not
            // a GeometryAttribute makes the cast throw InvalidCastException.
            _coverageDataTag = (GeometryAttribute)_dataTags.Find(dt => dt.Name == "Coverage");

            _additionalInfoTags = _dataTags.Where(tag => tag.AttributeType == AttributeType.Required);
            // An empty key marks a feature not yet stored. Its default label is the type name plus
            // the stored count plus one: with 3 stored features of type "Hydrant" the label is
            // "Hydrant 4".
            if (_feature.Key == Key.Empty)
            {
                _newPart = true;
                int partCount = _project.Storage.GetFeatureCount(_feature.FeatureType.LayerKey) + 1;
                _featureLabel = new FeatureLabel { Text = _feature.FeatureType.Name + " " + partCount };
            }
            else
            {
                // A stored feature without a label gets an empty one, so CanSaveObject stays false
                // until the user types a label.
                _featureLabel = _project.Storage.GetFeatureLabel(_feature.Key) ?? new FeatureLabel();
            }

            RaisePropertyChanged("Label");
            RaisePropertyChanged("AllAttributesHaveValue");
            RaisePropertyChanged("HasImages");
            RaisePropertyChanged("Coverage");
            RaisePropertyChanged("Geometry");
            ErrorLogger.Debug(Runner.GetMemoryStatus());
        }

        /// <summary>
        /// CanSaveObject checks that Geometry is non-null before the command runs; a direct call
        /// with no geometry fails at Validate.
        /// </summary>
        public void SaveObject()
        {
            ErrorLogger.Info(Runner.GetMemoryStatus());

            try
            {
                using (WaitCursor waitCursor = GetWaitCursor())
                {
                    waitCursor.Enable();
                    var projectStorage = _project.Storage;

                    // An invalid geometry shows a message and returns with nothing saved and the
                    // form still open.
                    if (_feature.Geometry.Validate())
                    {
                        // The feature is saved before its label and attributes, which are then
                        // saved through it.
                        _feature.Save(projectStorage);
                        _feature.SaveLabel(projectStorage, _featureLabel);

                        // The symbol settings key is set on the coverage tag before the loop below
                        // saves that tag, so the saved tag carries the key.
                        if (_coverageDataTag != null && _symbolSettings != null)
                        {
                            projectStorage.Add(_symbolSettings);
                            _coverageDataTag.SymbolSettingsKey = _symbolSettings.Key;
                        }

                        // Every non-image tag is saved and marked clean, whether or not it
                        // changed.
                        foreach (FeatureAttribute tag in _dataTags.Where(tag => !(tag is ImageAttribute)))
                        {
                            _feature.SaveAttribute(projectStorage, tag);
                            tag.MakeClean();
                        }

                        // Images that were in the snapshot but are no longer current are taken out
                        // of _dataTags, deleted from storage when they have a part key, and
                        // disposed. An InvalidOperationException from the removal is ignored.
                        if (_previousImages != null && _imageDataTags != null)
                        {
                            foreach (ImageAttribute removedImageTag in _previousImages.Where(imageTag => !_imageDataTags.Contains(imageTag)))
                            {
                                _dataTags.Remove(removedImageTag);
                                if (removedImageTag.PartKey != Key.Empty)
                                {
                                    try
                                    {
                                        projectStorage.Remove(removedImageTag);
                                    }
                                    catch (InvalidOperationException)
                                    {
                                    }
                                }
                                removedImageTag.Dispose();
                            }
                            _previousImages.Clear();
                        }

                        if (_imageDataTags != null)
                        {
                            // Only dirty image tags are written. After that every image tag is
                            // disposed and the list is emptied, so HasImages reads false
                            // afterwards.
                            foreach (ImageAttribute imageTag in _imageDataTags.Where(imageTag => imageTag.IsDirty))
                            {
                                _feature.SaveAttribute(projectStorage, imageTag);
                            }

                            foreach (ImageAttribute tag in _imageDataTags)
                            {
                                tag.Dispose();
                            }
                            _imageDataTags.Clear();
                        }
                        _previousImages = null;
                    }
                    else
                    {
                        MessageBox.Show(Resources.Not_a_valid_geometry, Resources.Invalid_Geometry, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1);
                        return;
                    }
                    // Reached only after a successful save; the invalid-geometry branch returns
                    // before it.
                    CloseForm();
                }
            }
            catch (OutOfMemoryException)
            {
                // On running out of memory, whatever was written before the exception stays in
                // storage. The remaining bookkeeping is done without further saves and the form is
                // closed.
                ErrorLogger.Info(Runner.GetMemoryStatus());
                MessageBox.Show(Resources.Unable_to_save__please_capture_images_using_a_low_resolution_setting, Resources.Out_of_Memory, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1);
                CleanupAfterOutOfMemory();
                CloseForm();
            }
        }

        /// <summary>
        /// Does the same bookkeeping as SaveObject without writing anything. It marks non-image
        /// tags clean, removes images dropped from the snapshot, from _dataTags and from storage,
        /// disposes every image tag and resets the snapshot.
        /// </summary>
        private void CleanupAfterOutOfMemory()
        {
            var projectStorage = _project.Storage;
            foreach (FeatureAttribute tag in _dataTags.Where(tag => !(tag is ImageAttribute)))
            {
                tag.MakeClean();
            }

            if (_previousImages != null && _imageDataTags != null)
            {
                foreach (ImageAttribute removedImageTag in _previousImages.Where(imageTag => !_imageDataTags.Contains(imageTag)))
                {
                    _dataTags.Remove(removedImageTag);
                    if (removedImageTag.PartKey != Key.Empty)
                    {
                        try
                        {
                            projectStorage.Remove(removedImageTag);
                        }
                        catch (InvalidOperationException)
                        {
                        }
                    }
                    removedImageTag.Dispose();
                }
                _previousImages.Clear();
            }

            if (_imageDataTags != null)
            {
                foreach (ImageAttribute tag in _imageDataTags)
                {
                    tag.Dispose();
                }
                _imageDataTags.Clear();
            }
            _previousImages = null;
        }

        /// <summary>
        /// Opens the map capture dialog fixed to polygon geometry. An existing coverage is loaded
        /// for editing; otherwise the controller is activated for a new sketch.
        /// </summary>
        public void CaptureCoverage()
        {
            HideInputPanel();

            using (WaitCursor waitCursor = GetWaitCursor())
            {
                waitCursor.Enable();
                using (var geometryCaptureForm = new GeometryCaptureForm())
                {
                    geometryCaptureForm.AttachMap(Map);

                    var geometryCaptureController = new GeometryCaptureController(_mapLayerManager);
                    geometryCaptureController.View = geometryCaptureForm;
                    geometryCaptureController.SetGeometryType(GeometryType.Polygon);
                    if (_coverageDataTag != null)
                    {
                        geometryCaptureController.SetGeometry(_coverageDataTag.Value);
                    }
                    else
                    {
                        geometryCaptureController.Activate();
                    }

                    Cursor.Current = Cursors.Default;
                    geometryCaptureController.UpdateEditMenuState();
                    geometryCaptureController.ResetMapAction();

                    waitCursor.Disable();
                    DialogResult dialogResult = geometryCaptureForm.ShowDialog();
                    // On OK, the first capture creates the tag through the Coverage setter and
                    // appends it to _dataTags, so it is saved and counted as a required attribute.
                    // It also creates fresh symbol settings. Cancel leaves the coverage unchanged.
                    if (dialogResult == DialogResult.OK)
                    {
                        if (_coverageDataTag == null)
                        {
                            Coverage = geometryCaptureController.View.CurrentGeometry;
                            _dataTags.Add(_coverageDataTag);
                            _symbolSettings = SymbolSettings.New();
                        }
                        else
                        {
                            Coverage = geometryCaptureController.View.CurrentGeometry;
                        }
                    }
                    // The controller is deactivated and the map detached whatever the dialog
                    // result.
                    geometryCaptureController.Deactivate();
                    geometryCaptureForm.DetachMap();
                }
            }
        }

        /// <summary>
        /// Works in two modes. When images already exist it opens the picture viewer on them.
        /// Otherwise it runs the external camera program, waits for it to exit, and adds the
        /// snapped file as a new required image tag if its resolution is within the limit.
        /// </summary>
        public void CaptureImage()
        {
            ErrorLogger.Debug(Runner.GetMemoryStatus());
            try
            {

                if (HasImages)
                {
                    HideInputPanel();
                    try
                    {
                        using (WaitCursor waitCursor = GetWaitCursor())
                        {
                            waitCursor.Enable();

                            // The snapshot is taken only once between saves, so repeated viewer
                            // sessions are all compared against the list as it was before the
                            // first one.
                            if (_previousImages == null)
                            {
                                _previousImages = new List<ImageAttribute>(_imageDataTags);
                            }
                            using (var pvForm = new PictureViewForm
                            {
                                Owner = ParentForm
                            })
                            {
                                var pvController = new PictureViewController(_imageDataTags) { View = pvForm };
                                pvController.LoadImageIntoView();
                                waitCursor.Disable();
                                pvForm.ShowDialog();
                            }
                        }
                        return;
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Image Load Error");
                        ErrorLogger.Error(ex.Message, ex);
                        return;
                    }
                }

                // The rotate hardware key is enabled only while the camera program runs, and
                // portrait is forced afterwards when the parent form supports it.
                Runner.EnableRotateHardwareKey(true);
                string fullJsAspectCameraDestPath = Path.Combine(Locations.RunningDirectory, "SELVEREN.Aspect.Camera.exe");

                using (var newProcess = new Process())
                {
                    newProcess.StartInfo = new ProcessStartInfo(fullJsAspectCameraDestPath, string.Empty);
                    newProcess.Start();
                    // Blocks the calling thread until the camera program exits.
                    newProcess.WaitForExit();
                }

                var orientationAware = ParentForm as OrientationAwareForm;
                if (orientationAware != null)
                  orientationAware.ForcePortrait();
                
                Runner.EnableRotateHardwareKey(false);

                // If no file exists at the snap path, nothing is added.
                if (File.Exists(Locations.ImageSnapPath))
                {
                    if (!IsSnappedImageResolutionAllowed())
                    {
                        _prompter.ShowOkPrompt(Resources.ImagResolutionTooBigError, "Image Resolution Error");
                    }else
                    {
                        var currentTime = DateTime.Now;
                        // The tag is named with the local capture time to hundredths of a second,
                        // with trailing zero fraction digits dropped by the "FF" format.
                        var imageSnapTag = new JpegImageAttribute(currentTime.ToString("MM/dd/yy H:mm:ss.FF"), Locations.ImageSnapPath) { AttributeType = AttributeType.Required };

                        if (_imageDataTags == null)
                        {
                            _imageDataTags = new List<ImageAttribute>();
                        }
                        _imageDataTags.Add(imageSnapTag);
                    }
                }
            }
            finally
            {
                // Runs on every exit path, including the early returns from the viewer branch, so
                // bindings on HasImages always refresh.
                RaisePropertyChanged("HasImages");
            }
            ErrorLogger.Debug(Runner.GetMemoryStatus());
        }

        /// <summary>
        /// Reads only the image's dimensions through the OpenNETCF imaging factory and allows at
        /// most 1,920,000 pixels. For example, 1600×1200 gives exactly 1,920,000 and passes, while
        /// 2048×1536 gives 3,145,728 and fails. FileMode.Open throws if the file is missing, which
        /// is why the caller checks File.Exists first.
        /// </summary>
        public static bool IsSnappedImageResolutionAllowed()
        {
            const uint MaxPixelsAllowed = 1920000;
            using (var fileStream = new FileStream(Locations.ImageSnapPath, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                OpenNETCF.Drawing.Imaging.ImagingFactory imagingFactoryClass = new OpenNETCF.Drawing.Imaging.ImagingFactoryClass();
                using (var streamOnFile = new OpenNETCF.Drawing.Imaging.StreamOnFile(fileStream))
                {
                    OpenNETCF.Drawing.Imaging.IImage image;
                    imagingFactoryClass.CreateImageFromStream(streamOnFile, out image);

                    OpenNETCF.Drawing.Imaging.ImageInfo imageInfo;
                    image.GetImageInfo(out imageInfo);
                    uint pixelCount = imageInfo.Width * imageInfo.Height;
                    return pixelCount <= MaxPixelsAllowed;
                }
            }
        }

        protected virtual void Dispose(bool disposing)
        {
        }

        /// <summary>
        /// Returns false without geometry. Returns true when images exist, since the viewer needs
        /// no camera. Otherwise it requires a present, enabled camera, and any exception while
        /// reading the system state counts as false.
        /// </summary>
        private bool CanCaptureImage()
        {
            if (Geometry == null)
                return false;
            if (HasImages)
                return true;
            try
            {
                return SystemState.CameraPresent && SystemState.CameraEnabled;
            }
            catch (Exception)
            {
                return false;
            }
        }

        private bool CanEditAttributes()
        {
            return Geometry != null;
        }

        private bool CanSaveObject()
        {
            return Geometry != null && !String.IsNullOrEmpty(Label);
        }

        /// <summary>
        /// The name test is case-sensitive: "Gate Valve" enables coverage capture, while "Valve
        /// Box" and "gate valve" do not.
        /// </summary>
        private bool CanShowCoverageForm()
        {
            return Geometry != null && _feature != null && _feature.FeatureType.Name.Contains("Valve") && !_feature.FeatureType.Name.Contains("Box");
        }

        /// <summary>
        /// Has no can-execute predicate and dereferences _feature and _featureLabel, so it needs
        /// LoadPart first. On OK it stores the new geometry and clears the label's location. After
        /// the first successful map of a new part it goes straight on to attribute editing.
        /// </summary>
        private void MapIt()
        {
            HideInputPanel();

            using (WaitCursor waitCursor = GetWaitCursor())
            {
                waitCursor.Enable();
                using (var geometryCaptureForm = new GeometryCaptureForm())
                {
                    geometryCaptureForm.AttachMap(Map);

                    var geometryCaptureController = new GeometryCaptureController(_mapLayerManager);
                    geometryCaptureController.View = geometryCaptureForm;
                    geometryCaptureController.SetGeometryType(_feature.FeatureType.GeometryType);
                    if (Geometry != null)
                    {
                        geometryCaptureController.SetGeometry(Geometry);
                    }
                    else
                    {
                        geometryCaptureController.Activate();
                    }

                    geometryCaptureController.UpdateEditMenuState();
                    geometryCaptureController.ResetMapAction();

                    waitCursor.Disable();
                    DialogResult dialogResult = geometryCaptureForm.ShowDialog();
                    if (dialogResult == DialogResult.OK)
                    {
                        Geometry = geometryCaptureController.View.CurrentGeometry;
                        _featureLabel.Location = null;

                        if (_newPart)
                        {
                            // The flag is cleared before EditAttributes, so only the first
                            // accepted map of a new part opens the attribute dialog.
                            _newPart = false;
                            EditAttributes();
                        }
                    }
                    geometryCaptureController.Deactivate();
                    geometryCaptureForm.DetachMap();
                }
            }
        }
    }
}
