/*
 * Wraps a labeled map layer and its optional labels layer as a bindable view model that exposes
 * visibility, opacity, editing, selection and filter state. It listens to PropertyChanged on both
 * layers and re-raises those changes under its own property names. It also merges the two layers'
 * selections into one list. Changes to visibility, labels, opacity and editing are written into a
 * LayerSettings object, which is saved to project storage once LoadSettings has applied the stored
 * values and subscribed to its changes. Filter actions are exposed as commands: editing opens a
 * lightbox or a context menu, removal clears the layer filter, and copy and zoom are raised as
 * events for subscribers to handle.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;
using SELVEREN.Common.Logging;
using SELVEREN.Aspect.Features.Catalog;
using System.Linq.Expressions;
using SELVEREN.Aspect.Desktop.ViewResources;
using Ninject;
using Image = System.Windows.Controls.Image;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    public class MultiLayer : ViewModelBase
    {
        /// <summary>
        /// The wrapped layer is never null, because the constructor rejects null. Its
        /// PropertyChanged events, and those of its labels layer, feed OnPropertyChanged.
        /// </summary>
        private readonly LabeledLayer _layer;
        private bool _editEnabled;
        /// <summary>
        /// Mirrors the current visibility, label, opacity and edit state, and the setters keep it
        /// up to date. Its own change events are saved to storage only after LoadSettings
        /// subscribes to them.
        /// </summary>
        private readonly LayerSettings _layerSettings;
        private bool _locked;
        /// <summary>
        /// _previousEditEnabled and _previousLabelVisibility hold the states stashed when the
        /// features are hidden, so that showing the features again can restore editing and labels.
        /// </summary>
        private bool _previousEditEnabled;
        private bool _previousLabelVisibility;
        private IList<Graphic> _selectedGraphics;
        private ICommand _showFilterOptions;
        private ICommand _removeFilterCommand;
        private ICommand _zoomToFilterCommand;

        public MultiLayer(LabeledLayer labeledLayer)
        {
            if (labeledLayer == null)
            {
                throw new ArgumentNullException("labeledLayer");
            }

            _layer = labeledLayer;
            // Only a labels layer that exists at construction is subscribed; one attached later
            // raises nothing through this view model.
            _layer.PropertyChanged += OnPropertyChanged;
            if (labeledLayer.LabelsLayer != null)
            {
                labeledLayer.LabelsLayer.PropertyChanged += OnPropertyChanged;
            }

            // IsEditable must be true before EditEnabled is set, because the setter ignores writes
            // on a non-editable layer. _layerSettings is still null at this point, which is why
            // the setters check it for null.
            IsEditable = true;
            EditEnabled = true;

            // Seeded after editing is switched on, so the settings start equal to the layer's
            // current state.
            _layerSettings = new LayerSettings
                                 {
                                     EditEnabled = EditEnabled,
                                     FeaturesVisible = FeaturesVisible,
                                     LabelsVisible = LabelsVisible,
                                     Opacity = Opacity
                                 };
        }

        public bool EditEnabled
        {
            get { return _editEnabled; }
            set
            {
                // Writes are silently dropped while the layer is locked or not editable. For
                // example, while the features are hidden Locked is true, so setting EditEnabled to
                // true leaves it false.
                if (!IsEditable || Locked) return;
                _editEnabled = value;
                // Turning editing off also unselects every selected graphic on both layers.
                if (!_editEnabled)
                    ClearSelection();

                if (_layerSettings != null)
                    _layerSettings.EditEnabled = EditEnabled;
                RaisePropertyChanged("EditEnabled");
            }
        }

        public LabeledLayer FeaturesLayer
        {

            get { return _layer; }
        }

        public bool FeaturesVisible
        {
            get
            {
                return _layer != null && _layer.Visible;
            }
            set
            {
                if (_layer == null) return;

                _layer.Visible = value;

                // Hiding stashes the label and edit states, turns both off, and locks last.
                // EditEnabled must be set to false before Locked becomes true, because the locked
                // setter would ignore the write.
                if (!value)
                {
                    _previousLabelVisibility = LabelsVisible;
                    LabelsVisible = false;
                    _previousEditEnabled = EditEnabled;
                    EditEnabled = false;
                    Locked = true;
                }
                else
                {
                    // Showing unlocks first so that the stored edit state can be written back. The
                    // stored values start as false, so showing a layer that was never hidden turns
                    // its labels and editing off.
                    Locked = false;
                    LabelsVisible = _previousLabelVisibility;
                    EditEnabled = _previousEditEnabled;
                }

                if (_layerSettings != null)
                    _layerSettings.FeaturesVisible = FeaturesVisible;
            }
        }

        public Envelope FullExtent
        {
            get { return _layer.CombinedExtent; }
        }

        public bool HasLabels
        {
            get { return _layer.LabelsLayer != null; }
        }

        public bool HasSelection
        {
            get { return _layer.SelectionCount > 0; }
        }

        public bool IsEditable { get; private set; }

        public LabelsLayer LabelsLayer
        {
            get { return _layer.LabelsLayer; }
        }

        public bool LabelsVisible
        {
            get
            {
                return _layer.LabelsLayer != null && _layer.LabelsLayer.Visible;
            }
            set
            {
                // Without a labels layer the value is neither applied nor recorded. No
                // notification is raised here; LabelsVisible changes are relayed from the labels
                // layer's Visible event.
                if (_layer.LabelsLayer != null)
                {
                    _layer.LabelsLayer.Visible = value;
                    if (_layerSettings != null)
                        _layerSettings.LabelsVisible = LabelsVisible;
                }
            }
        }

        public string LayerId
        {
            get { return _layer.ID; }
        }

        public string LayerName
        {
            get { return _layer.LayerName; }
        }

        public bool Locked
        {
            get { return _locked; }
            set
            {
                // Raises a notification on every write, even when the value is unchanged.
                _locked = value;
                RaisePropertyChanged("Locked");
            }
        }

        public double Opacity
        {
            get { return FeaturesLayer.Opacity; }
            set
            {
                // One opacity value drives both layers. The Opacity notification is not raised
                // here; it is relayed from the features layer's own change in OnPropertyChanged.
                FeaturesLayer.Opacity = value;
                if(this.LabelsLayer != null)
                    LabelsLayer.Opacity = value;

                if(_layerSettings != null)
                    _layerSettings.Opacity = value;
            }
        }

        public IList<Graphic> SelectedGraphics
        {
            get { return _selectedGraphics; }
            set
            {
                _selectedGraphics = value;
                RaisePropertyChanged("SelectedGraphics");
            }
        }

        private Bitmap _symbol;
        public Bitmap Symbol
        {
            get
            {
                // The icon is built lazily and cached once it is non-null. Only spatial feature
                // layers and attached-geometry layers get an icon; for other layer types the null
                // result is retried on every read.
                if (_symbol == null && FeaturesLayer != null)
                {
                    var layer = FeaturesLayer as SpatialFeatureLayer;

                    if (layer != null)
                    {
                        _symbol = LegendIconMaker.GetIconForLayer(layer);
                    }

                    var geoLayer = FeaturesLayer as AttachedGeometryLayer;

                    if (geoLayer != null)
                    {
                        _symbol = LegendIconMaker.GetIconForLayer(geoLayer);
                    }
                }

                return _symbol;
            }
        }

        public ICommand ShowFilterOptionsCommand
        {
            get
            {
                return _showFilterOptions ??
                       (_showFilterOptions = new RelayCommand<object>(ShowFilterOptions, CanShowFilterOptions));
            }
        }

        /// <summary>
        /// Always true, so the command can always execute.
        /// </summary>
        private bool CanShowFilterOptions(object obj)
        {
            return true;
        }

        public string FilterHeader
        {
            get
            {
                // Non-spatial layers show just the name. A spatial layer named Roads with 12 of
                // its 40 graphics visible gives "Roads filter (12/40)".
                var layer = FeaturesLayer as SpatialFeatureLayer;

                if (layer == null)
                { 
                    return LayerName;
                }

                return string.Format("{0} filter ({1}/{2})", LayerName,
                                     layer.VisibleGraphics.Count,
                                     layer.AllGraphics.Count);
            }
        }

        private void ShowFilterOptions(object parameters)
        {
            var layer = FeaturesLayer as SpatialFeatureLayer;

            // The command parameter decides the path: a Button on a layer with a filter gets a
            // context menu. Anything else opens the filter editor lightbox, including the layer
            // passed by the menu's own Edit item.
            Button button = null;
            if (parameters is Button)
            {
                button = parameters as Button;
            }
            // Only spatial feature layers have filter options; for other layers the command does
            // nothing.
            if(layer == null)
            {
                return;
            }

            if(layer.Filter == null || button == null)
            {
                LightboxMessage.ShowLightbox(Lightboxes.FilterEditor, 
                                             LayerFilterEditorViewModel.GetLightboxBundle(layer),
                                             LightboxHost.ProjectViewWindow);
                return;
            }

            
            // A fresh menu is built on each invocation, replacing any earlier menu on the button.
            button.ContextMenu = new ContextMenu();

            // The header text is bound to FilterHeader on this view model, so its counts refresh
            // while the menu is open whenever OnPropertyChanged raises FilterHeader. The item is
            // disabled so it acts only as a title.
            var headerTextBlock = new TextBlock { FontWeight = FontWeights.Bold };
            headerTextBlock.SetBinding(TextBlock.TextProperty,
                                       new Binding(HelperMethods.GetPropertyName(() => FilterHeader))
                                           {
                                               Source = this
                                           });
            button.ContextMenu.Items.Add(new MenuItem
                                      {
                                          Header = headerTextBlock,
                                          Icon = new Image { Source = ImageUtilities.ToBitmapSource(Symbol) },
                                          IsEnabled = false
                                      });

            button.ContextMenu.Items.Add(new Separator());

            // Reuses ShowFilterOptionsCommand with the layer as its parameter; since that
            // parameter is not a Button, the call goes straight to the filter editor.
            button.ContextMenu.Items.Add(new MenuItem
                                        {
                                            Header = "Edit",
                                            Command = ShowFilterOptionsCommand,
                                            CommandParameter = layer,
                                            Icon =
                                                new Image
                                                {
                                                    Source = ViewIconHelper.GetIcon(ViewResources.IconSize.I16, "tools")
                                                }
                                        });

            button.ContextMenu.Items.Add(new MenuItem
            {
                Header = "Remove",
                Command = RemoveFilterCommand,
                Icon =
                    new Image
                    {
                        Source = ViewIconHelper.GetIcon(ViewResources.IconSize.I16, "delete")
                    }
            });

            button.ContextMenu.Items.Add(new MenuItem
                                        {
                                            Header = "Zoom To",
                                            Command = ZoomToFilterCommand,
                                            Icon =
                                                new Image
                                                {
                                                    Source = ViewIconHelper.GetIcon(ViewResources.IconSize.I16, "zoom-to-layer")
                                                }
                                        });

            button.ContextMenu.Items.Add(new Separator());

            button.ContextMenu.Items.Add(new MenuItem
            {
                Header = "Copy",
                Command = CopyFilterCommand,
                Icon =
                    new Image
                    {
                        Source = ViewIconHelper.GetIcon(ViewResources.IconSize.I16, "copy")
                    }
            });


            button.ContextMenu.IsOpen = true;
        }
        protected ICommand CopyFilterCommand
        {
            get
            {
                return _copyFilterCommand ??
                       (_copyFilterCommand = new RelayCommand(RequestCopy, CanRequestCopy));
            }
        }
        /// <summary>
        /// Copying is offered only while the features layer has a filter.
        /// </summary>
        private bool CanRequestCopy()
        {
            if(this.FeaturesLayer == null)
            {
                return false;
            }

            if (FeaturesLayer == null) return false;
            if (FeaturesLayer.Filter == null) return false;
            return true;
        }
        public event EventHandler CopyFilterRequest;
        /// <summary>
        /// The copy itself is left to CopyFilterRequest subscribers; with none attached, the
        /// command does nothing.
        /// </summary>
        protected void RequestCopy()
        {
            if (CopyFilterRequest != null)
            {
                CopyFilterRequest(this, EventArgs.Empty);
            }
        }

        protected ICommand ZoomToFilterCommand
        {
            get
            {
                return _zoomToFilterCommand ??
                       (_zoomToFilterCommand = new RelayCommand(ZoomToFilter, CanZoomToFilter));
            }
        }

        /// <summary>
        /// Zooming is offered only for a filterable layer whose filter is set and which leaves at
        /// least one graphic visible.
        /// </summary>
        private bool CanZoomToFilter()
        {
            if (_layer == null) return false;
            var layer = _layer as FilterableLayer;
            if (layer == null) return false;
            if (layer.Filter == null) return false;
            if (layer.VisibleGraphics == null) return false;
            if (layer.VisibleGraphics.Count == 0) return false;
            return true;
        }
        /// <summary>
        /// As with copy, the zoom is carried out by ZoomToFilterRequest subscribers; this method
        /// only raises the event.
        /// </summary>
        private void ZoomToFilter()
        {
            if (ZoomToFilterRequest != null)
            {
                ZoomToFilterRequest(this, EventArgs.Empty);
            }
        }
        public event EventHandler ZoomToFilterRequest;

        private int _totalVisibleGraphics;
        public ICommand RemoveFilterCommand
        {
            get
            {
                return _removeFilterCommand ??
                       (_removeFilterCommand = new RelayCommand(RemoveFilter, CanRemoveFilter));
            }
        }

        public int TotalVisibleGraphics
        {
            // Hidden features count as zero visible graphics. A filterable layer reports its
            // filtered VisibleGraphics, while a plain graphics layer reports all of its graphics.
            get
            {
                if(this.FeaturesVisible)
                {
                    var layer = this.FeaturesLayer as FilterableLayer;
                    if(layer != null)
                    {
                        return layer.VisibleGraphics.Count;
                    }

                    var featureLayer = this.FeaturesLayer as GraphicsLayer;
                    if (featureLayer != null)
                    {
                        return featureLayer.Graphics.Count;
                    }

                }
                
                return 0;
            }
        }

        private int _totalGraphics;
        public int TotalGraphics
        {
            get
            {
                
                // Counts all graphics regardless of filter or visibility: AllGraphics for a
                // filterable layer, Graphics otherwise.
                var layer = this.FeaturesLayer as FilterableLayer;
                if (layer != null)
                {
                    return layer.AllGraphics.Count;
                }

                var featureLayer = this.FeaturesLayer as GraphicsLayer;
                if (featureLayer != null)
                {
                    return featureLayer.Graphics.Count;
                }

                return 0;
            }
        }

        /// <summary>
        /// Removal needs a filterable layer with a filter set.
        /// </summary>
        private bool CanRemoveFilter()
        {
            var layer = this.FeaturesLayer as FilterableLayer;
            if (layer == null) return false;
            if (layer.Filter == null) return false;
            return true;
        }

        private void RemoveFilter()
        {
            // A spatial feature layer is cleared through its own Filter property; otherwise the
            // filter is cleared on the features layer itself.
            var spatial = FeaturesLayer as SpatialFeatureLayer;
            if (spatial != null)
            {
                spatial.Filter = null;
                return;
            }
            var label = FeaturesLayer;
            
            if (label != null)

            {
                label.Filter = null;
                return;
            }
            var layer = FeaturesLayer as FilterableLayer;
            if (layer != null)
            {
                layer.Filter = null;
            }
        }

        private void ClearSelection()
        {
            // Snapshots both selections before unselecting, so the loop never enumerates a layer's
            // live selection while graphics are being unselected.
            var list = new List<Graphic>();
            if (FeaturesLayer != null && FeaturesLayer.SelectedGraphics != null)
                list.AddRange(FeaturesLayer.SelectedGraphics);
            if (LabelsLayer != null && LabelsLayer.SelectedGraphics != null)
                list.AddRange(LabelsLayer.SelectedGraphics);
            foreach (Graphic graphic in list)
                graphic.UnSelect();
        }

        /// <summary>
        /// Maps notifications from either layer onto this view model's property names. Most names
        /// are relayed whichever layer sends them, while Visible and Opacity are matched against
        /// the sender.
        /// </summary>
        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Filter, AllGraphics and VisibleGraphics changes also alter the counts in
            // FilterHeader, and the graphics lists feed TotalGraphics and TotalVisibleGraphics.
            if ("Filter".Equals(e.PropertyName) && FeaturesLayer != null)
            {
                RaisePropertyChanged(e.PropertyName);
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => FilterHeader));
            }
            if ("AllGraphics".Equals(e.PropertyName))
            {
                RaisePropertyChanged(e.PropertyName);
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => FilterHeader));
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => TotalGraphics));
            }
            if ("VisibleGraphics".Equals(e.PropertyName))
            {
                RaisePropertyChanged(e.PropertyName);
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => FilterHeader));               
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => TotalVisibleGraphics));
            }
            // Both layers raise Visible, so the sender decides between FeaturesVisible (which also
            // changes TotalVisibleGraphics) and LabelsVisible.
            if ("Visible".Equals(e.PropertyName))
            {
                if (sender == FeaturesLayer && FeaturesLayer != null)
                {
                    RaisePropertyChanged("FeaturesVisible");
                    RaisePropertyChanged("VisibleGraphics");
                    RaisePropertyChanged(HelperMethods.GetPropertyName(() => TotalVisibleGraphics));
                }
                if (sender == LabelsLayer && LabelsLayer != null)
                {
                    RaisePropertyChanged("LabelsVisible");
                }
            }
            // Only the features layer's opacity is relayed, because the Opacity setter keeps the
            // labels layer equal to it.
            if ("Opacity".Equals(e.PropertyName) && sender == FeaturesLayer)
            {
                RaisePropertyChanged("Opacity");
            }
            if ("SelectedGraphics".Equals(e.PropertyName))
            {
                if (sender == FeaturesLayer || sender == LabelsLayer)
                {
                    // The merged selection is rebuilt from the features layer and, when one exists,
                    // the label layer.
                    if (FeaturesLayer != null)
                    {
                        GraphicsLayer featuresLayer = FeaturesLayer;
                        IEnumerable<Graphic> fl = featuresLayer.SelectedGraphics;
                        IEnumerable<Graphic> ll = LabelsLayer != null ? LabelsLayer.SelectedGraphics : null;
                        // When nothing is selected, SelectedGraphics gets an empty list rather
                        // than null. One selected feature plus two selected labels yields a
                        // three-item list with the feature first.
                        if (fl == null && ll == null) SelectedGraphics = new List<Graphic>();
                        else
                        {
                            var list = new List<Graphic>();
                            if (fl != null) list.AddRange(fl);
                            if (ll != null) list.AddRange(ll);
                            if (list.Count == 0) SelectedGraphics = new List<Graphic>();
                            else SelectedGraphics = list;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Applies the stored settings to the layer and then starts saving further changes. If the
        /// settings fail to load, the error is logged and the current state is kept.
        /// </summary>
        public void LoadSettings(IProjectStorage storage)
        {
            // Unsubscribing first stops the values applied below from being saved straight back;
            // removing a handler that was never attached has no effect.
            if (_layerSettings != null)
                _layerSettings.PropertyChanged -= OnLayerSettingsChanged;
            LayerSettings settings;
            try
            {
                settings = LayerSettings.GetSettings(storage, LayerId);
            } catch(Exception ex)
            {
                ErrorLogger.Error("Failed to retreive layer settings for " + LayerId, ex);
                settings = null;
            }
            if (settings != null)
            {
                // FeaturesVisible goes first because its setter overwrites labels and editing,
                // which the next lines then restore. If the stored features are hidden, the layer
                // is locked, so the stored EditEnabled is ignored and editing stays off.
                FeaturesVisible = settings.FeaturesVisible;
                LabelsVisible = settings.LabelsVisible;
                Opacity = settings.Opacity;
                EditEnabled = settings.EditEnabled;
            }
            if (_layerSettings != null)
                _layerSettings.PropertyChanged += OnLayerSettingsChanged;
        }
       
        private void OnLayerSettingsChanged(object sender, PropertyChangedEventArgs e)
        {
            // Saves to the labels layer's storage when there is one, otherwise to the project
            // storage resolved from the application's Ninject kernel. Every settings change
            // triggers a full save.
            var project = LabelsLayer != null ? LabelsLayer.Storage : Desktop.App.Kernel.Get<IProjectStorage>();
            _layerSettings.Save(project, LayerId);
        }
        
        /// <summary>
        /// Enabling and disabling the filter apply only to spatial feature layers; for other layers
        /// both methods do nothing.
        /// </summary>
        public void DisableFilter()
        {
            var layer = this.FeaturesLayer as SpatialFeatureLayer;
            if (layer !=null )
            {
                layer.DisableFilter();
            }
        }
        public void EnableFilter()
        {
            var layer = this.FeaturesLayer as SpatialFeatureLayer;
            if (layer != null)
            {
                layer.EnableFilter();
            }
        }


        /// <summary>
        /// Backing field for CopyFilterCommand, created on first read like the other commands.
        /// </summary>
        protected ICommand _copyFilterCommand;
    }
}
