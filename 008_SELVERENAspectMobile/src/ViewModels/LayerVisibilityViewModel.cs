/*
 * Backs the map layer visibility screen with editable rows for object layers and basemaps. The
 * constructor wraps every layer of the map layer manager in a row view model, records each row's
 * starting visible and label states, and then freezes the manager's layers. Cleanup unfreezes
 * them, so the two must pair up. The all-layers and all-labels toggles write through to the
 * manager and then make each object-layer row reread its state. Apply saves object-layer states to
 * project storage; Cancel restores the recorded states before closing.
 */
using System.Collections.Generic;
using System.ComponentModel;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Mobile.ArcGIS;
using System;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.Projects;
using SELVEREN.MvvmLight.CF.Extra;
using SELVEREN.MvvmLight.CF.Extra.Binding;

namespace SELVEREN.Aspect.Mobile.ViewModels
{
	/// <summary>   View model for the layer visibility view.  </summary>
	public class LayerVisibilityViewModel : BindingFormViewModel
	{
		#region Private member variables.

		private readonly BindingList<MapLayerViewModel> _basemapLayers;
		private readonly Dictionary<MapLayerViewModel, bool> _initialBasemapVisibility;
		private readonly Dictionary<MapLayerExViewModel, bool> _initialLabelVisibility;
		private readonly Dictionary<MapLayerExViewModel, bool> _initialLayerVisibility;
		private readonly MapLayerManager _mapLayerManager;
		private readonly IProjectStorage _storage;
		private readonly BindingList<MapLayerExViewModel> _objectLayers;
		private ICommand _resetLayerVisibilityCommand;
		private ICommand _saveLayerVisibilityCommand;

		#endregion Private member variables.

		#region Constructors.

		public LayerVisibilityViewModel(MapLayerManager mapLayerManager, IProjectStorage storage)
		{
			if (mapLayerManager == null)
			{
				throw new ArgumentNullException("mapLayerManager");
			}

			_mapLayerManager = mapLayerManager;
			_storage = storage;

			_objectLayers = new BindingList<MapLayerExViewModel>();
			_initialLayerVisibility = new Dictionary<MapLayerExViewModel, bool>();
			_initialLabelVisibility = new Dictionary<MapLayerExViewModel, bool>();
			foreach (MapLayerEx layerEx in _mapLayerManager.Layers)
			{
				var layerExViewModel = new MapLayerExViewModel(layerEx);
				// Row changes are forwarded so the matching all-layers or all-labels toggle
				// re-reads its value; Cleanup removes this handler.
				layerExViewModel.PropertyChanged += OnPropertyChanged;

				ObjectLayers.Add(layerExViewModel);
				// These snapshots are what Cancel restores; they are not updated when the user
				// changes a row.
				_initialLayerVisibility.Add(layerExViewModel, layerExViewModel.Visible);
				_initialLabelVisibility.Add(layerExViewModel, layerExViewModel.ShowLabels);
			}

			_basemapLayers = new BindingList<MapLayerViewModel>();
			_initialBasemapVisibility = new Dictionary<MapLayerViewModel, bool>();
			foreach (TileMapLayer layer in _mapLayerManager.BasemapLayers)
			{
				var viewModel = new MapLayerViewModel(layer);
				_basemapLayers.Add(viewModel);
				_initialBasemapVisibility.Add( viewModel, viewModel.Visible );
			}

			_mapLayerManager.FreezeLayers();
		}
		#endregion Constructors.

		#region Public properties.

		public bool? AllLabelsVisible
		{
			get { return _mapLayerManager.AllLabelsVisible; }
			set
			{
				_mapLayerManager.AllLabelsVisible = value;
				// The row view models are invalidated after the manager changes, so their check
				// boxes reflect the new per-layer values.
				InvalidateLayerViewModels();
				RaisePropertyChanged("AllLabelsVisible");
			}
		}

		public bool? AllLayersVisible
		{
			get { return _mapLayerManager.AllLayersVisible; }
			set
			{
				_mapLayerManager.AllLayersVisible = value;
				InvalidateLayerViewModels();
				RaisePropertyChanged("AllLayersVisible");
			}
		}

		public BindingList<MapLayerViewModel> BasemapLayers
		{
			get
			{
				return _basemapLayers;
			}
		}

		public ICommand ResetLayerVisibilityCommand
		{
			get
			{
				// Created on first use and then reused, so bindings always get the same command
				// instance.
				return _resetLayerVisibilityCommand ?? (_resetLayerVisibilityCommand = new RelayCommand(ResetLayerVisibility));
			}
		}

		public BindingList<MapLayerExViewModel> ObjectLayers
		{
			get
			{
				return _objectLayers;
			}
		}

		public ICommand SaveLayerVisiblityCommand
		{
			get
			{
				return _saveLayerVisibilityCommand ?? (_saveLayerVisibilityCommand = new RelayCommand(SaveLayerVisibility));
			}
		}

		#endregion Public properties.

		#region Public methods.

		public override void Cleanup()
		{
			// The wait cursor stays on while handlers are detached and the layers are unfrozen,
			// and is released before base cleanup runs.
			using (WaitCursor waitCursor = GetWaitCursor())
			{
				waitCursor.Enable();
				foreach (MapLayerExViewModel layer in ObjectLayers)
				{
					layer.PropertyChanged -= OnPropertyChanged;
				}

				_mapLayerManager.UnfreezeLayers();
			}
			
			base.Cleanup();
		}
		#endregion Public methods.

		#region Private methods.

		private void InvalidateLayerViewModels()
		{
			foreach (MapLayerExViewModel mapLayerEx in ObjectLayers)
			{
				mapLayerEx.Invalidate();
			}
		}

		private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// A Visible change returns early, so it never also raises AllLabelsVisible.
			if ("Visible".Equals(e.PropertyName))
			{
				RaisePropertyChanged("AllLayersVisible");
				return;
			}

			if ("ShowLabels".Equals(e.PropertyName))
			{
				RaisePropertyChanged("AllLabelsVisible");
			}
		}

		private void ResetLayerVisibility()
		{
			foreach (KeyValuePair<MapLayerExViewModel, bool> kvp in _initialLayerVisibility)
			{
				kvp.Key.Visible = kvp.Value;
			}

			foreach (KeyValuePair<MapLayerExViewModel, bool> kvp in _initialLabelVisibility)
			{
				kvp.Key.ShowLabels = kvp.Value;
			}

			// Basemap rows are restored here too, though saving writes only object-layer settings.
			foreach (KeyValuePair<MapLayerViewModel, bool> kvp in _initialBasemapVisibility)
			{
				kvp.Key.Visible = kvp.Value;
			}

			CancelForm();
		}

		private void SaveLayerVisibility()
		{
			foreach (MapLayerExViewModel layer in ObjectLayers)
			{
				// The stored settings keep their other values and take the current check box states.
				LayerSettings settings = LayerSettings.GetSettings( _storage, layer.LayerId ) ?? new LayerSettings();
				settings.FeaturesVisible = layer.Visible;
				settings.LabelsVisible = layer.ShowLabels;

				// Settings are stored per layer id, so each object layer keeps its own entry.
				settings.Save( _storage, layer.LayerId );
			}

			CloseForm();
		}

		#endregion Private methods.
	}
}
