using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using DevExpress.Xpf.Ribbon;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Client.Symbols;
using ESRI.ArcGIS.Mobile.Geometries;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Desktop.Properties;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.GdbExporterApp;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using log4net;
using Microsoft.Win32;
using Ninject;
using Envelope = ESRI.ArcGIS.Client.Geometry.Envelope;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	/// <summary>
	/// A background IO lightbox that handles importing KML/KMZ files.
	/// </summary>
	public class ImportFileViewModel : BackgroundIoLightboxViewModel
	{
		private const string LAYER_MANAGER_KEY = "LayerManager";
		private const string MAP_KEY = "Map";
		private string _filepath;
		private MultiLayerManager _layerManager;
		private Map _map;

		/// <summary>
		/// Initializes a new instance of the <see cref="ImportFileViewModel" /> class.
		/// </summary>
		public ImportFileViewModel()
			: base(IoType.Import) { }

		#region Properties

		/// <summary>
		/// A method used to create a input bundle for this specific lightbox.
		/// </summary>
		/// <param name="layerManager">The layer manager.</param>
		/// <param name="map">The ESRI map control.</param>
		/// <returns>
		/// An input dictionary collection that is used to shared certain values with all lightbox view model instances.
		/// </returns>
		public static Dictionary<string, object> CreateLightboxBundle(MultiLayerManager layerManager, Map map)
		{
			// The keys must match those read back in OnReset.
			var input = new Dictionary<string, object> { { LAYER_MANAGER_KEY, layerManager }, { MAP_KEY, map } };
			return input;
		}

		/// <summary>
		/// Called after the reset call. Use it to intialize the lightbox after each "show" is requested.
		/// </summary>
		/// <param name="bundle">Each lightbox can be passed specific information; this is called the input argument.</param>
		protected override void OnReset(Dictionary<string, object> bundle)
		{
			object layerManager;
			bundle.TryGetValue(LAYER_MANAGER_KEY, out layerManager);

			object map;
			bundle.TryGetValue(MAP_KEY, out map);

			_layerManager = layerManager as MultiLayerManager;
			_map = map as Map;

			// A bundle without both a layer manager and a map hides the lightbox instead of
			// throwing later.
			if (_layerManager == null || _map == null)
			{
				NotifyHide();
			}
		}

		/// <summary>
		/// Gets or sets the path to the selected file.
		/// </summary>
		public string Filepath
		{
			get
			{
				return _filepath;
			}

			set
			{
				_filepath = value;
				RaisePropertyChanged("Filepath");
			}
		}

		#endregion

		#region Implementation of BackgroundIoLightboxViewModel

		/// <summary>
		/// Called when the browse button is clicked.
		/// </summary>
		protected override void OnBrowseClick()
		{
			var dialog = new OpenFileDialog
							  {
								  InitialDirectory = Settings.Default.LastImportDirectory,
								  Filter = "KML/KMZ files (.kml, .kmz)|*.kml;*.kmz",
								  DefaultExt = ".kml",
								  CheckFileExists = true,
								  CheckPathExists = true
							  };

			bool? result = dialog.ShowDialog();
			// Cancel or close leaves the earlier path, folder and file name as they were.
			if (result != true || dialog.FileName == null)
			{
				return;
			}

			FolderPath = Path.GetDirectoryName(dialog.FileName);
			FileName = Path.GetFileName(dialog.FileName);
			Filepath = dialog.FileName;
		}
		protected override IBackgroundIo GetBackgroundWorker()
		{
			// The importer gets the folder and file name separately; both come from the last
			// browse.
			var worker = new KmlImporter(App.Kernel.Get<ProjectManager>()
				.CurrentProject.Storage);

			worker.Filename = FileName;
			worker.DirectoryName = FolderPath;
			worker.PartImported += OnPartImported;
			return worker;
		}
		protected override void OnWorkComplete(RunWorkerCompletedEventArgs e)
		{
			var result = e.Result as Dictionary<string, object>;

			// Every object layer is removed and then rebuilt from the stored feature layers, so
			// layers added outside the import disappear as well.
			_layerManager.ObjectLayers.RemoveAll(n => true);
			var p = App.Kernel.Get<ProjectManager>()
				.CurrentProject.Storage;
			foreach (var partType in p.GetFeatureLayerList())
			{
				AddPartLayer(partType, partType.GeometryType);
			}

			// The map only zooms when the worker returned an envelope under "Bounds"; otherwise
			// the view stays where it was.
			if (result != null && result.ContainsKey("Bounds"))
			{
				var env = result["Bounds"] as Envelope;
				if (env != null)
				{
					_map.ZoomTo(env);
				}
			}
		}
		private void AddPartLayer(SpatialFeatureType partType, GeometryType geometryType)
		{
			var layer = LayerFactory.GetFeaturesLayer(partType.LayerKey, geometryType, false);
			// Attached geometry layers are added before their parent layer, so the parent is added
			// last.
			foreach (var attachedLayer in ((SpatialFeatureLayer)layer.FeaturesLayer).AttachedGeometryLayers)
			{
				var memberOf = new MultiLayer(attachedLayer);
				_layerManager.AddMultiLayer(memberOf);
			}
			_layerManager.AddMultiLayer(layer);
		}
		#endregion

		/// <summary>
		/// Called upon complete of a single part iteration.
		/// </summary>
		/// <param name="sender">Caller type.</param>
		/// <param name="e">Event argument.</param>
		private void OnPartImported(object sender, ImportedProjectPartArgs e)
		{
		}
	}
}
