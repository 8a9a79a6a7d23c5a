/*
 * Drives a lightbox that lets the user pick a DWG file, choose one of its layers and import that
 * layer into the current project. Setting a file path, whether by browsing or directly, queues a
 * thread-pool job that opens the drawing and fills LayersList. Choosing an item enables import and
 * copies it into SelectedLayerName, whose optional "^number" suffix sets the entity limit. The
 * import command runs DoImport on the thread pool, which reports through bound progress properties
 * and sends layer-manager updates back to the UI dispatcher. OnLightboxLoad supplies the layer
 * manager and license provider, and must run before an import reaches AddLayersToLayerManager.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
using System;
  using System.Collections.Generic;
  using System.IO;
  using System.Threading;
  using System.Windows.Input;
  using System.Windows.Threading;

  using ESRI.ArcGIS.Mobile.Geometries;

  using GalaSoft.MvvmLight;
  using GalaSoft.MvvmLight.Command;

  using SELVEREN.Aspect.CAD;
  using SELVEREN.Aspect.CAD.Exceptions;
  using SELVEREN.Aspect.Desktop.ArcGIS;
  using SELVEREN.Aspect.Features;
  using SELVEREN.Aspect.Projects;
  using SELVEREN.Common.Logging;
  using SELVEREN.Common.Licensing;
  using System.Windows.Forms;

  using Ninject;

  public class CadImportViewModel : ViewModelBase, ILightbox
  {
    /// <summary>
    /// defaultAllowableImportEntities has a default value of 2000
    /// </summary>
    private const int DefaultAllowableImportEntities = 2000;

    /// <summary>
    /// GetLightboxBundle and OnLightboxLoad must use these same keys for the values to round-trip.
    /// </summary>
    private const string LICENSE_PROVIDER_KEY = "LicenseProvider";
    private const string LAYERMANAGER_KEY = "LayerManager";
    
    /// <summary>
    /// Written only by the SelectedLayerName setter and the DoImport fallback. CancelImport does
    /// not reset it, so a parsed limit carries over to later imports.
    /// </summary>
    private int _allowableImportEntities;
    private ICommand _browseCadFileCommand;
    private int _cadProgressMax;
    private string _cadProgressText;
    private int _cadProgressValue;
    private bool _cadProgressVisible;
    private ICommand _cancelCadImportCommand;
    private ICommand _importCadCommand;
    private string _importFilePath;
    private bool _isImportEnabled;
    private bool _disableRibbon;
    private IList<string> _layersList;
    private string _selectedItem;
    private string _selectedLayerName;
    private bool _isCadImportLightBoxVisible;
    private LicenseProvider<AspectLicense> _licenseProvider;

    #region ILightbox
    public event EventHandler<LightboxHideEventArgs> HideRequested;

    /// <summary>
    /// A missing key or a value of the wrong type leaves LayerManager or _licenseProvider null,
    /// because TryGetValue yields null and the "as" casts yield null.
    /// </summary>
    public void OnLightboxLoad(Dictionary<string, object> bundle)
    {
      object layermanager;
      bundle.TryGetValue(LAYERMANAGER_KEY, out layermanager);
      object licenseProvider;
      bundle.TryGetValue(LICENSE_PROVIDER_KEY, out licenseProvider);
      LayerManager = layermanager as MultiLayerManager;
      _licenseProvider = licenseProvider as LicenseProvider<AspectLicense>;
    }

    protected MultiLayerManager LayerManager { get; set; }

    /// <summary>
    /// Builds the dictionary that OnLightboxLoad expects, keyed by the constants above.
    /// </summary>
    public static Dictionary<string, object> GetLightboxBundle(MultiLayerManager layerManager, LicenseProvider<AspectLicense> licenseProvider)
    {
      return new Dictionary<string, object>
      {
        {LAYERMANAGER_KEY, layerManager},
        {LICENSE_PROVIDER_KEY, licenseProvider}
      };
    }
    #endregion ILightbox

    #region Import Cad File Properties
    public ICommand BrowseCadFileCommand
    {
      get
      {
        // Each command is created on first access and cached, so bindings always get the same
        // instance.
        return _browseCadFileCommand ?? (_browseCadFileCommand = new RelayCommand(BrowseCadFile));
      }
    }

    public int CadProgressMax
    {
      get { return _cadProgressMax; }
      set
      {
        _cadProgressMax = value;
        RaisePropertyChanged("CadProgressMax");
      }
    }

    public string CadProgressText
    {
      get { return _cadProgressText; }
      set
      {
        _cadProgressText = value;
        RaisePropertyChanged("CadProgressText");
      }
    }

    public int CadProgressValue
    {
      get { return _cadProgressValue; }
      set
      {
        _cadProgressValue = value;
        RaisePropertyChanged("CadProgressValue");
      }
    }

    public bool CadProgressVisible
    {
      get { return _cadProgressVisible; }
      set
      {
        _cadProgressVisible = value;
        RaisePropertyChanged("CadProgressVisible");
      }
    }

    public ICommand CancelCadImportCommand
    {
      get
      {
        return _cancelCadImportCommand ?? (_cancelCadImportCommand = new RelayCommand(CancelImport));
      }
    }

    public bool IsCadImportLightBoxVisible
    {
      get { return _isCadImportLightBoxVisible; }
      set
      {
        _isCadImportLightBoxVisible = value;
        RaisePropertyChanged("IsCadImportLightBoxVisible");
      }
    }

    public ICommand ImportCadCommand
    {
      get
      {
        return _importCadCommand ?? (_importCadCommand = new RelayCommand(ImportCad));
      }
    }

   
    /// <summary>
    /// The setter only starts layer loading. LayersList is filled later on a worker thread, after
    /// the setter has returned.
    /// </summary>
    public string ImportFilePath
    {
      get
      {
        return _importFilePath;
      }

      set
      {
        _importFilePath = value;

        //don't really want to bother users with not being able to open layers in the file
        //it we already know that the file exists.  this should reduce support cases that stem from not
        //able to select layers.  ie. if the file is locked or something and we can't read
        //the dwg layers because of that then we won't notify the user.
        try
        {
          if (!string.IsNullOrEmpty(_importFilePath))
          {
            FileInfo file = new FileInfo(_importFilePath);
            if (file.Exists)
            {
              // GetDwgLayers only queues the work, and failures inside the worker are handled
              // there. The surrounding catch therefore covers errors from building the FileInfo,
              // such as a malformed path.
              GetDwgLayers();
            }
          }
        }
        catch (Exception) { }
        RaisePropertyChanged("ImportFilePath");
      }
    }

    public bool IsImportEnabled
    {
      get { return _isImportEnabled; }
      set
      {
        _isImportEnabled = value;
        RaisePropertyChanged("IsImportEnabled");
      }
    }

    public IList<string> LayersList
    {
      get { return _layersList; }
      set
      {
        _layersList = value;
        RaisePropertyChanged("LayersList");
      }
    }

    /// <summary>
    /// A non-null selection enables import and routes the item through SelectedLayerName, so its
    /// suffix is parsed. Null disables import and leaves SelectedLayerName as it was.
    /// </summary>
    public string SelectedItem
    {
      get { return _selectedItem; }
      set
      {
        _selectedItem = value;

        if (_selectedItem != null)
        {
          IsImportEnabled = true;
          SelectedLayerName = _selectedItem;
        }
        else
        {
          IsImportEnabled = false;
        }

        RaisePropertyChanged("SelectedItem");
      }
    }

    public string SelectedLayerName
    {
      get { return _selectedLayerName; }
      set
      {
        _selectedLayerName = value;

        //process layername and allowableimportvalue
        if (_selectedLayerName.Contains("^"))
        {
          //get the number of points to support out of 2k
          string[] layerSplit = _selectedLayerName.Split('^');

          // Example: "Walls^500" splits into "Walls" and "500", so the limit becomes 500. With
          // "Walls^" the limit is unchanged, and in "A^1^2" only "1" is used. The name part is
          // trimmed off later in DoImport.
          if (!string.IsNullOrEmpty(layerSplit[1]))
          {
            _allowableImportEntities = Convert.ToInt32(layerSplit[1]);
          }
        }

        RaisePropertyChanged("SelectedLayerName");
      }
    }

    public bool DisableRibbon
    {
      get { return _disableRibbon; }
      set
      {
        _disableRibbon = value;
        RaisePropertyChanged("DisableRibbon");
      }
    }
    #endregion Import Cad File Properties

    /// <summary>
    /// Looks up the project feature layer keyed by partTypeName with an empty Guid and builds a
    /// MultiLayer for the given geometry type. It removes any layer already registered under that
    /// key before adding the new one, so the layer is not listed twice. DoImport calls it through
    /// the UI dispatcher.
    /// </summary>
    private void AddLayersToLayerManager(string partTypeName, GeometryType point)
    {
      ProjectManager prjManager = App.Kernel.Get<ProjectManager>();

      var configurationLayer = prjManager.CurrentProject.Storage.GetFeatureLayer(new LayerKey(partTypeName, Guid.Empty));
      MultiLayer configurationMultiLayer = null;

      switch (point)
      {
        case GeometryType.Point:

          configurationMultiLayer = LayerFactory.GetFeaturesLayer(configurationLayer.LayerKey, GeometryType.Point, false);
          break;
        case GeometryType.Polygon:

          configurationMultiLayer = LayerFactory.GetFeaturesLayer(configurationLayer.LayerKey, GeometryType.Polygon, false);
          break;
        case GeometryType.Polyline:

          configurationMultiLayer = LayerFactory.GetFeaturesLayer(configurationLayer.LayerKey, GeometryType.Polyline, false);
          break;
      }

      MultiLayer multiLayer = LayerManager.GetLayer(configurationLayer.LayerKey);
      if (multiLayer != null)
      {
        LayerManager.RemoveMultiLayer(multiLayer);
      }

      LayerManager.AddMultiLayer(configurationMultiLayer);
    }

    /// <summary>
    /// A cancelled dialog leaves all state untouched. Otherwise the new path starts layer loading,
    /// and the progress display and selected name are cleared.
    /// </summary>
    private void BrowseCadFile()
    {
      OpenFileDialog importDwgFileDialog = new OpenFileDialog { Filter = "RealDwg (*.dwg)|*.dwg" };
      if (importDwgFileDialog.ShowDialog() != DialogResult.OK)
        return;

      ImportFilePath = importDwgFileDialog.FileName;
      CadProgressText = string.Empty;
      CadProgressVisible = false;
      SelectedLayerName = string.Empty;
    }

    /// <summary>
    /// Copies each progress report from the CadImporter straight into the bound progress
    /// properties.
    /// </summary>
    private void CadImporterProgressChanged(object sender, CadProgressChangedEventArgs e)
    {
      CadProgressMax = e.MaximumValue;
      CadProgressValue = e.CurrentValue;
      CadProgressText = e.Text;
    }

    /// <summary>
    /// Returns true only when a license provider is present and its stored provision both succeeded
    /// and carries the Premium product level. Every other case returns false.
    /// </summary>
    private bool CanShowImportLightBox()
    {
      if (_licenseProvider != null)
      {
        var provision = _licenseProvider.GetStoredLicenseProvision(false);
        if (provision.LicenseState == LicenseState.Success)
        {
          if (provision.License.ProductLevel == AspectProductLevel.Premium)
            return true;
        }
      }

      return false;
    }
    /// <summary>
    /// Hides the lightbox first, then clears selection, layers, path and progress. Setting an empty
    /// path skips the layer reload.
    /// </summary>
    private void CancelImport()
    {
      Hide();
      IsImportEnabled = false;
      LayersList = null;
      ImportFilePath = string.Empty;
      DisableRibbon = false;
      CadProgressText = string.Empty;
      CadProgressVisible = false;
      SelectedLayerName = string.Empty;
    }

    /// <summary>
    /// Raises HideRequested only when something has subscribed.
    /// </summary>
    private void Hide()
    {
      if (HideRequested != null)
        HideRequested(this, LightboxHideEventArgs.Empty);
    }

    /// <summary>
    /// Runs on a thread-pool thread. A type-initialization error is logged and shown in the
    /// progress text; any other failure is swallowed, so a drawing that cannot be read just leaves
    /// LayersList unchanged.
    /// </summary>
    private void DoGetLayers(object context)
    {
      // Does nothing if the queued context is null or not a string.
      string cadImportFile = context as string;

      if (cadImportFile == null)
        return;

      try
      {
        CadProgressText = "Retrieving Layers from Cad file.";

        using (var dwgProcessor = new DwgProcessor())
        {
          dwgProcessor.OpenDrawing(new FileInfo(ImportFilePath));

          LayersList = dwgProcessor.GetAllLayerNames();
        }

        CadProgressText = string.Empty;
      }
      catch (TypeInitializationException ex)
      {
        // The wrapped message is both written to the error log and shown as progress text.
        var configEx = new System.Configuration.ConfigurationException("useLegacyV2RuntimeActivationPolicy in app.config not set. Must equal true.", ex);
        ErrorLogger.Error(configEx.Message, configEx);
        CadProgressText = configEx.Message;
      }
      catch (Exception)
      {
      }
    }

    /// <summary>
    /// Runs on a thread-pool thread. Checking IsImportEnabled and clearing it at once makes a
    /// repeated command return early while an import is underway. Nothing here sets it back to
    /// true, so another import needs a new item selection.
    /// </summary>
    private void DoImport(object context)
    {
      if (!IsImportEnabled)
        return;

      IsImportEnabled = false;

      // Example: a layer name without a "^" suffix leaves the limit at 0, so the importer gets
      // 2000.
      if (_allowableImportEntities <= 0)
      {
        _allowableImportEntities = DefaultAllowableImportEntities;
      }

      var cadImporter = new CadImporter(_allowableImportEntities);

      try
      {
        // "Walls^500" becomes "Walls", and assigning it re-runs the setter, which finds no "^" and
        // keeps the limit. "^500" has an empty name, so the method stops with "Invalid Layer Name"
        // and import stays disabled.
        if (SelectedLayerName.Contains("^"))
        {
          string[] layerSplit = SelectedLayerName.Split('^');

          //without a layername this is pointless
          if (string.IsNullOrEmpty(layerSplit[0]))
          {
            CadProgressText = "Invalid Layer Name";
            return;
          }

          SelectedLayerName = layerSplit[0];
        }


        CadProgressVisible = true;
        cadImporter.ProgressChanged += CadImporterProgressChanged;

        List<string> pointLayers = new List<string>();
        List<string> lineLayers = new List<string>();

        // SelectedItem goes in as the point layer and the stripped SelectedLayerName as the line
        // layer, so the two differ when a suffix was present. With no item selected, the import
        // call is skipped but the layer-adding step still runs.
        if (SelectedItem != null)
        {
          pointLayers.Add(SelectedItem);
          lineLayers.Add(SelectedLayerName);

          try
          {
            // Each known import failure shows its message and returns early, which leaves
            // CadProgressVisible true and the progress handler attached.
            cadImporter.CadImport(App.Kernel.Get<ProjectManager>().CurrentProject, new FileInfo(ImportFilePath), pointLayers, lineLayers);
          }
          catch (NotSupportedException ex)
          {
            CadProgressText = ex.Message;
            return;
          }
          catch (NotSupportedCadFileFormatException nscffe)
          {
            CadProgressText = nscffe.Message;
            return;
          }
          catch (MaxImportableEntitiesExceededException ex)
          {
            CadProgressText = ex.Message;
            return;
          }
          catch (Exception ex)
          {
            //hopefully this will never happend.
            //its definitely a catch all thats going to hit customers at some point
            //so lets really make sure this works.
            ErrorLogger.Error(ex.Message, ex);
            CadProgressText = "We don't know what just happend. sorry.";
            MessageBox.Show(
              "Something strange just happened with the import and we didn't know that it would. " +
              "Would it be possible to send us the error log and we'll get to the bottom of what just happend. " +
              "In the mean time try a different cad file. " +
              "Sorry for the inconvience.", "Opps! Something crazy just happend", MessageBoxButtons.OK,
              MessageBoxIcon.Hand);
            return;
          }
        }

        // Dispatcher.Invoke blocks this worker until the layer manager update finishes on the UI
        // thread. Only the first flag that is set, checked in the order point, polygon, polyline,
        // adds a layer.
        if (System.Windows.Application.Current != null)
        {
          Dispatcher dispatcher = System.Windows.Application.Current.Dispatcher;

          if (cadImporter.DidAddCadPointLayer)
          {
            dispatcher.Invoke(new Action(() => AddLayersToLayerManager(SelectedLayerName, GeometryType.Point)));
          }
          else if (cadImporter.DidAddCadPolygonLayer)
          {
            dispatcher.Invoke(new Action(() => AddLayersToLayerManager(SelectedLayerName, GeometryType.Polygon)));
          }
          else if (cadImporter.DidAddCadPolylineLayer)
          {
            dispatcher.Invoke(new Action(() => AddLayersToLayerManager(SelectedLayerName, GeometryType.Polyline)));
          }
        }

        CadProgressVisible = false;
      }
      catch (Exception ex)
      {
        // Exceptions outside the inner handlers end up here as progress text, including those that
        // Dispatcher.Invoke rethrows from the layer update.
        CadProgressText = ex.Message;
      }
    }

    private void GetDwgLayers()
    {
      // The current path is passed as state, so DoGetLayers receives it as its context.
      ThreadPool.QueueUserWorkItem(DoGetLayers, ImportFilePath);
    }

    private void ImportCad()
    {
      // Queuing the import returns at once, so the command does not block the UI thread.
      ThreadPool.QueueUserWorkItem(DoImport, null);
    }
  }
}
