/*
 * Records map edits as undoable edit objects on an edit stack and offers undo, redo, commit and
 * cancel over that stack. The constructor subscribes to editor completion, editable-layer changes,
 * layer-manager property changes and part-browser selections. OnEditCompleted passes each
 * non-empty batch to AddEdit, which chooses an edit kind from the editor action and the map view
 * model's current mode. EditProvider builds each edit from project storage and the catalog.
 * Changes to the selected symbol settings object become symbology edits through
 * EditSymbolSettings.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using static ESRI.ArcGIS.Client.Editor;
using ESRI.ArcGIS.Client.Geometry;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Desktop.ArcGIS.Editing;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Logging;
using Microsoft.Synchronization;
using Polygon = ESRI.ArcGIS.Client.Geometry.Polygon;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing {
  public class EditsTracker {

    private readonly EditProvider _editProvider;
    private readonly EditStack _editStack;
    private readonly IEsriEditor _editor;
    private readonly IMapViewModel _mapViewModel;
    private readonly MultiLayerManager _multiLayerManager;
    /// <summary>
    /// Maps each feature layer's ID to its feature count in storage; it is filled once during
    /// construction.
    /// </summary>
    private readonly Dictionary<string, int> _partTypeAddCount;
    private readonly IProjectStorage _projectStorage;
    /// <summary>
    /// The fields are static, so the cached part selection is shared by every EditsTracker and
    /// lasts until the browser selects another part. AddEdit falls back to it when the browser has
    /// no current feature type or category values.
    /// </summary>
    struct LastPartSelected {
      public static CatalogFeatureType CatalogFeatureType;
      public static IList<InFieldAttribute> AdditionalInfoFields;
      public static IList<CatalogAttributeValue> CategoryValues;
    }
    private SymbolSettingsViewModel _selectedSymbolSettings;

    public EditsTracker( MultiLayerManager multiLayerManager, IEsriEditor editor, IMapViewModel mapViewModel,
      CatalogManager catalogManager, IProjectStorage projectStorage ) {
      if( multiLayerManager == null ) {
        throw new ArgumentNullException( "multiLayerManager" );
      }
      if( editor == null ) {
        throw new ArgumentNullException( "editor" );
      }
      if( catalogManager == null ) {
        throw new ArgumentNullException( "catalogManager" );
      }
      if( projectStorage == null ) {
        throw new ArgumentNullException( "projectStorage" );
      }

      _editStack = new EditStack();
      _editProvider = new EditProvider( projectStorage, catalogManager );
      _mapViewModel = mapViewModel;
      _projectStorage = projectStorage;
      _multiLayerManager = multiLayerManager;
      _editor = editor;

      _editor.EditCompleted += OnEditCompleted;
      _editor.NativeEditor.EditorActivated += OnEditorActivated;
      // The editor starts with the current editable layers, and the CollectionChanged handler
      // below reassigns them after every change.
      _editor.LayerIDs = _multiLayerManager.EditEnabledLayers;
      _multiLayerManager.EditEnabledLayers.CollectionChanged += OnEditEnabledLayersChanged;
      _multiLayerManager.PropertyChanged += OnLayerManagerPropertyChanged;

      _mapViewModel.PartBrowser.BrowserPartSelected += OnPartBrowserPartSelected;

      _partTypeAddCount = new Dictionary<string, int>();
      this.InitializePartTypeAddCount();
    }

    public virtual event Action EditComplete;

    public delegate void ShowAttributesEventHandler( SpatialFeature feature, FeatureLabel label );

    public event ShowAttributesEventHandler ShowAttributes;

    public bool CanRedo {
      get { return _editStack.CanRedo; }
    }

    public bool CanUndo {
      get { return _editStack.CanUndo; }
    }

    public bool HasEdits {
      get { return _editStack.HasUncommittedEdits; }
    }

    public bool IsDirty {
      get { return this.HasEdits; }
    }

    internal IProjectStorage ProjectStorage {
      get { return _projectStorage; }
    }

    private ObjectBrowser Browser {
      get { return _mapViewModel.PartBrowser.Browser; }
    }

    public void CancelEdits() {
      _editStack.CancelEdits();
    }

    public void Cleanup() {
      _editStack.Clear();
      this.RemoveUnusedLayers();
    }

    public void CommitEdits() {
      _editStack.CommitEdits();
    }

    public void EditLabelColor( System.Windows.Media.Color selectedLabelColor, LabelGraphic labelGraphic ) {
      // No edit is recorded when the colour is unchanged. The cast expects a SolidColorBrush
      // foreground and throws InvalidCastException for any other brush.
      if( ((System.Windows.Media.SolidColorBrush)labelGraphic.Symbol.Foreground).Color == selectedLabelColor ) {
        return;
      }

      LabelColorEdit labelColorEdit = _editProvider.GetLabelColorEdit( labelGraphic, selectedLabelColor );

      _editStack.AddEdit( labelColorEdit );
    }

    public void EditSymbolSettings( AttachedGeometryGraphic attachedGeometryGraphic,
      SymbolSettings oldSettings, SymbolSettings newSettings ) {
      AttachedGeometrySymbologyEdit symbologyEdit = _editProvider.GetAttachedGeometrySymbologyEdit(
        attachedGeometryGraphic, oldSettings, newSettings );

      _editStack.AddEdit( symbologyEdit );
    }

    public void Redo() {
      _editStack.RedoEdit();

      if( _editor.ClearSelection.CanExecute( null ) ) {
        _editor.ClearSelection.Execute( null );
      }
    }

    /// <summary>
    /// After an undo, the selection is cleared when possible; otherwise, if an edit is still
    /// active, the map mode is reset.
    /// </summary>
    public void Undo() {
      _editStack.UndoEdit();

      if( _editor.ClearSelection.CanExecute( null ) ) {
        _editor.ClearSelection.Execute( null );
      } else if( _editor.CancelActive.CanExecute( null ) ) {
        _mapViewModel.ResetMapMode();       // set editors back to a state from which we can finish.
      }
    }

    /// <summary>
    /// A multilayer is removed only when it has a labels layer with no graphics and its features
    /// layer is a SpatialFeatureLayer with no graphics. The matching feature type is then removed
    /// from storage as well.
    /// </summary>
    internal void RemoveUnusedLayers() {
      IList<MultiLayer> multiLayersToRemove = new List<MultiLayer>();
      foreach( MultiLayer ml in _multiLayerManager.ObjectLayers ) {
        if( (ml.LabelsLayer != null) && (ml.LabelsLayer.AllGraphics.Count == 0)
          && (ml.FeaturesLayer is SpatialFeatureLayer) ) {
          SpatialFeatureLayer featureLayer = ml.FeaturesLayer as SpatialFeatureLayer;
          if( featureLayer.AllGraphics.Count == 0 ) {
            multiLayersToRemove.Add( ml );

            SpatialFeatureType sft = this.ProjectStorage.GetFeatureLayer( featureLayer.LayerKey );
            if( sft != null ) {
               this.ProjectStorage.Remove( sft );
            }
          }
        }
      }

      // Removal happens in a second loop so that ObjectLayers is not modified while it is being
      // enumerated.
      foreach( MultiLayer mlToRemove in multiLayersToRemove ) {
        _multiLayerManager.RemoveMultiLayer( mlToRemove );
      }
    }

    /// <summary>
    /// Does nothing while editing is disabled. Any exception raised while building or pushing edits
    /// is shown in a message box and logged, and EditComplete still fires afterwards.
    /// </summary>
    private void AddEdit( EditAction action, IEnumerable<Change> changes ) {
      if( !_mapViewModel.EditingEnabled ) {
        return;
      }
      if( changes == null ) {
        throw new ArgumentNullException( "changes" );
      }

      try {
        switch( action ) {
          case EditAction.Add:
            foreach( Change change in changes ) {
              // The modes are checked in this order: valve coverage, then area add, then plain
              // drawing of a new part.
              if( _mapViewModel.InValveCoverageMode ) {
                // adding valve coverage

                SpatialFeatureGraphic graphic = _mapViewModel.SelectedGraphic as SpatialFeatureGraphic;
                if( graphic == null ) {
                  // This return leaves AddEdit entirely, so any remaining changes,
                  // ReportHasChanges and EditComplete are all skipped.
                  return;
                }

                AddAttachedGeometryEdit valveGeometryEdit = _editProvider.GetAddAttachedGeometryEdit(
                  change.Layer as AttachedGeometryLayer, change.Graphic, graphic.SpatialFeature );
                _editStack.AddEdit( valveGeometryEdit );
              } else if( _mapViewModel.InAddAreaMode ) {
                // handle adding a polygon to another
                
                // we'll just add to an existing MultiPolygon
                GeometryEdit mpGeometryEdit = _editProvider.GetGeometryEditForMultiPolygonAreaAdd(
                  change.Layer as LabeledLayer,
                  _mapViewModel.SelectedGraphic as FeatureOwnedGraphic,
                  change.Graphic
                  );
                _editStack.AddEdit( mpGeometryEdit );
              } else {
                // just adding by drawing, get the part to add from the parts browser

                AddFeatureEdit featureEdit = null;
                // The browser's live selection takes priority. The cached LastPartSelected is used
                // only when the browser lacks a feature type or category values, and when neither
                // is available the EditException below reports the failure.
                if( this.Browser.CurrentFeatureType != null && this.Browser.SelectedPartCategoryValues != null ) {
                  featureEdit = _editProvider.GetNewFeatureEdit( change.Layer as SpatialFeatureLayer, change.Graphic,
                    this.Browser.CurrentFeatureType, this.Browser.CurrentPartTypeAdditionalInfoFields, this.Browser.SelectedPartCategoryValues );
                } else if( LastPartSelected.CatalogFeatureType != null ) {
                  featureEdit = _editProvider.GetNewFeatureEdit( change.Layer as SpatialFeatureLayer, change.Graphic,
                    LastPartSelected.CatalogFeatureType, LastPartSelected.AdditionalInfoFields, LastPartSelected.CategoryValues );
                }

                if( featureEdit == null ) {
                  throw new EditException( "An error occurred while creating the new feature." );
                }

                _editStack.AddEdit( featureEdit );

                // Subscribers receive the new feature and its label, once for each added change.
                if( this.ShowAttributes != null ) {
                  this.ShowAttributes( featureEdit.Feature, featureEdit.Label );
                }
              }
            }

            _mapViewModel.ReportHasChanges = true;
            break;

          case EditAction.DeleteSelected:
            Dictionary<Key, RemoveFeatureEdit> featureRemovals = new Dictionary<Key, RemoveFeatureEdit>();    // keep a list of feature removals because attached feature removals may also be in changes
            List<RemoveAttachedGeometryEdit> attachedRemovals = new List<RemoveAttachedGeometryEdit>();
            foreach( Change change in changes ) {
              SpatialFeatureLayer sfl = change.Layer as SpatialFeatureLayer;
              if( sfl != null ) {
                // main feature removal
                SpatialFeatureGraphic sfg = change.Graphic as SpatialFeatureGraphic;
                if( sfg != null ) {
                  RemoveFeatureEdit featureRemovalEdit = _editProvider.GetRemoveFeatureEdit( sfl, sfg );
                  featureRemovals.Add( sfg.SpatialFeature.Key, featureRemovalEdit );
                }
              } else {
                AttachedGeometryLayer agl = change.Layer as AttachedGeometryLayer;
                if( agl != null ) {
                  // must be an attached geometry
                  AttachedGeometryGraphic ag = change.Graphic as AttachedGeometryGraphic;
                  if( ag != null ) {
                    RemoveAttachedGeometryEdit atrEdit = _editProvider.GetRemoveAttachedGeometryEdit( change.Layer as AttachedGeometryLayer,
                      change.Graphic as AttachedGeometryGraphic );
                    attachedRemovals.Add( atrEdit );
                  }
                }
              }
            }

            List<IEdit> deleteEdits = new List<IEdit>();
            deleteEdits.AddRange( featureRemovals.Values );
            // Attached-geometry removals are dropped when their feature is already being removed.
            // For example, deleting feature A, A's attached geometry and B's attached geometry
            // gives two edits: remove A, and remove B's geometry.
            deleteEdits.AddRange( attachedRemovals.Where( removal => !featureRemovals.ContainsKey( removal.FeatureKey ) ) );

            // Several edits are wrapped in one MultiEdit so that a single undo reverts them
            // together. When there are no edits, nothing is pushed, but changes are still
            // reported.
            if( deleteEdits.Count > 1 ) {
              MultiEdit multiEdit = new MultiEdit( deleteEdits );
              _editStack.AddEdit( multiEdit );
            } else if( deleteEdits.Count == 1 ) {
              _editStack.AddEdit( deleteEdits[0] );
            }

            _mapViewModel.ReportHasChanges = true;
            break;

          case EditAction.Move:
            foreach( Change change in changes ) {
              IEdit editToAdd = null;

              // Moved labels become label-move edits and moved graphics on any LabeledLayer become
              // geometry edits; changes on other layers are skipped. Moves don't set
              // ReportHasChanges.
              if( change.Layer is LabelsLayer ) {
                editToAdd = _editProvider.GetLabelMoveEdit( change.Graphic as LabelGraphic );
              } else {
                LabeledLayer labeledLayer = change.Layer as LabeledLayer;
                if( labeledLayer != null ) {
                  editToAdd = _editProvider.GetGeometryEdit( labeledLayer, change.Graphic as FeatureOwnedGraphic );
                }
              }

              if( editToAdd != null ) {
                _editStack.AddEdit( editToAdd );
              }
            }
            break;
        }
      } catch( Exception ex) {
        MessageBox.Show(ex.Message, "Edit Failed", MessageBoxButton.OK, MessageBoxImage.Warning);
        ErrorLogger.Error(ex.Message, ex);
      }

      if( this.EditComplete != null ) {
        this.EditComplete();
      }
    }

    private string GetPartCountId( SpatialFeatureType partType ) {
      return LayerHelper.GetLayerId( partType.LayerKey );
    }

    private void InitializePartTypeAddCount() {
      foreach( SpatialFeatureType fl in _projectStorage.GetFeatureLayerList() ) {
        string partId = this.GetPartCountId( fl );
        _partTypeAddCount.Add( partId, _projectStorage.GetFeatureCount( fl.LayerKey ) );
      }
    }

    private void OnEditCompleted( object sender, EditEventArgs e ) {
      // Empty batches stop here, so neither AddEdit nor EditComplete runs for them.
      if( e.Edits.Any() ) {
        this.AddEdit( e.Action, e.Edits );
      }
    }

    private void OnEditEnabledLayersChanged( object sender, NotifyCollectionChangedEventArgs e ) {
      _editor.LayerIDs = _multiLayerManager.EditEnabledLayers;
    }

    private void OnEditorActivated( object sender, CommandEventArgs e ) {
      ErrorLogger.Debug("Editor activated: " + e.Action + " " + e.CommandParameter);
    }

    private void OnLayerManagerPropertyChanged( object sender, PropertyChangedEventArgs e ) {
      if( "SelectedSymbolSettings".Equals( e.PropertyName ) ) {
        // detach from old settings, if any
        if( _selectedSymbolSettings != null ) {
          _selectedSymbolSettings.SymbolSettingsChanged -= OnSymbolSettingsChanged;
        }

        _selectedSymbolSettings = _multiLayerManager.SelectedSymbolSettings;

        // listen for new settings
        if( _selectedSymbolSettings != null ) {
          _selectedSymbolSettings.SymbolSettingsChanged += OnSymbolSettingsChanged;
        }
      }
    }

    private void OnPartBrowserPartSelected( object sender, EventArgs e ) {
      LastPartSelected.CatalogFeatureType = this.Browser.CurrentFeatureType;
      LastPartSelected.AdditionalInfoFields = this.Browser.CurrentPartTypeAdditionalInfoFields;
      LastPartSelected.CategoryValues = this.Browser.SelectedPartCategoryValues;
    }

    private void OnSymbolSettingsChanged( object sender, SymbolSettingsChangedEventArgs e ) {
      // Settings changes become edits only while an attached geometry graphic is selected.
      if( (_selectedSymbolSettings == null)
        || (_selectedSymbolSettings.AttachedGeometryGraphic == null) ) {
        return;
      }

      this.EditSymbolSettings(
        _selectedSymbolSettings.AttachedGeometryGraphic,
        e.OldSettings,
        e.NewSettings );
    }
  }
}
