/*
 * Edits the symbology of one AttachedGeometryGraphic through properties bound in a lightbox. Each
 * setter writes the working SymbolSettings, raises PropertyChanged, changes the graphic's live
 * symbol in place, and then raises SymbolSettingsChanged with the previous and new settings. After
 * that it moves the baseline to the new settings. Closing the lightbox hides it and raises
 * CloseSymbologyLightBox.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
    using System;
    using System.Windows.Input;
    using System.Windows.Media;
    using ArcGIS;
    using ESRI.ArcGIS.Client.Symbols;
    using ESRI.ArcGIS.Mobile.Geometries;
    using Features.Catalog;
    using GalaSoft.MvvmLight;
    using GalaSoft.MvvmLight.Command;
    using Symbology;

    public class SymbolSettingsViewModel : ViewModelBase
    {
        #region Fields (4) 

        /// <summary>
        /// This is the baseline for the next change event. After every notification it is replaced
        /// with a DeepClone of the current settings, so each event describes only the step from the
        /// previous edit.
        /// </summary>
        private SymbolSettings _oldSymbolSettings;
        private ICommand _closeLightBoxCommand;
        private bool _isSymbologyLightBoxVisible;
        /// <summary>
        /// This is the working copy that every property getter reads. Setters write into it before
        /// they touch the symbol.
        /// </summary>
        private readonly SymbolSettings _currentSymbolSettings;

        #endregion Fields 

        #region Constructors (1) 

        public SymbolSettingsViewModel(AttachedGeometryGraphic attachedGeometryGraphic)
        {
            if (attachedGeometryGraphic == null)
            {
                throw new ArgumentNullException("attachedGeometryGraphic");
            }

            AttachedGeometryGraphic = attachedGeometryGraphic;

            _oldSymbolSettings = AttachedGeometryGraphic.GetSymbolSettings();
            // The working copy comes from DeepClone, so edits do not go into the baseline object.
            _currentSymbolSettings = SymbolSettings.DeepClone(_oldSymbolSettings);
        }

        #endregion Constructors 

        #region Events (2) 

        public event Action CloseSymbologyLightBox;

        public event EventHandler<SymbolSettingsChangedEventArgs> SymbolSettingsChanged;

        #endregion Events 

        #region Properties (8) 

        public AttachedGeometryGraphic AttachedGeometryGraphic { get; private set; }

        public ICommand CloseLightBoxCommand
        {
            // Created on the first access and reused afterwards.
            get { return _closeLightBoxCommand ?? (_closeLightBoxCommand = new RelayCommand(CloseLightBox)); }
        }

        public Color FillColor
        {
            // Fill is stored as a hex string and is converted through ColorHelper on every read.
            get { return ColorHelper.GetColorFromHexString(_currentSymbolSettings.Fill); }
            set
            {
                _currentSymbolSettings.Fill = ColorHelper.ToHexColorString(value);
                RaisePropertyChanged("FillColor");
                // UpdateFill reads FillColor and Opacity back from the working copy, so the
                // setting must be stored first.
                UpdateFill(AttachedGeometryGraphic.Symbol);
                NotifySymbolSettingsChanged();
            }
        }

        public GeometryType GeometryType
        {
            get { return AttachedGeometryGraphic.GeometryType; }
        }

        public bool IsSymbologyLightBoxVisible
        {
            get { return _isSymbologyLightBoxVisible; }
            set
            {
                _isSymbologyLightBoxVisible = value;
                RaisePropertyChanged("IsSymbologyLightBoxVisible");
            }
        }

        public Color LineColor
        {
            get { return ColorHelper.GetColorFromHexString(_currentSymbolSettings.BorderColor); }
            set
            {
                _currentSymbolSettings.BorderColor = ColorHelper.ToHexColorString(value);
                RaisePropertyChanged("LineColor");
                UpdateLineColor(AttachedGeometryGraphic.Symbol);
                NotifySymbolSettingsChanged();
            }
        }

        public int LineWidth
        {
            get { return _currentSymbolSettings.BorderThickness; }
            set
            {
                _currentSymbolSettings.BorderThickness = value;
                RaisePropertyChanged("LineWidth");
                // A LineSymbol gets this as Width; a FillSymbol gets it as its border thickness.
                UpdateLineWidth(AttachedGeometryGraphic.Symbol);
                NotifySymbolSettingsChanged();
            }
        }


        public double Opacity
        {
            // Opacity is not stored. It is derived from Transparency through
            // SymbolSettings.GetOpacity, and the setter stores it back through GetTransparency.
            get { return SymbolSettings.GetOpacity(_currentSymbolSettings.Transparency); }
            set
            {
                _currentSymbolSettings.Transparency = SymbolSettings.GetTransparency(value);
                RaisePropertyChanged("Opacity");
                // Unlike the colour setters, this changes the opacity on the symbol's existing
                // brushes instead of building new ones.
                UpdateOpacity(AttachedGeometryGraphic.Symbol);
                NotifySymbolSettingsChanged();
            }
        }

        #endregion Properties 

        #region Methods (6) 

        /// <summary>
        /// The flag is cleared before the event is raised, so handlers already see the lightbox as
        /// hidden.
        /// </summary>
        public void CloseLightBox()
        {
            IsSymbologyLightBoxVisible = false;
            if (CloseSymbologyLightBox != null)
            {
                CloseSymbologyLightBox();
            }
        }

        private void NotifySymbolSettingsChanged()
        {
            if (SymbolSettingsChanged != null)
            {
                // The event is raised before the baseline moves, so OldSettings holds the settings
                // from before this edit.
                SymbolSettingsChanged(this, new SymbolSettingsChangedEventArgs(SymbolSettings.DeepClone(_oldSymbolSettings), SymbolSettings.DeepClone(_currentSymbolSettings)));
            }

            // The baseline moves even when nothing is subscribed.
            _oldSymbolSettings = SymbolSettings.DeepClone(_currentSymbolSettings);
        }

        private void UpdateFill(Symbol symbol)
        {
            // Only fill symbols have a fill. The new brush carries the current Opacity so that the
            // colour change keeps the transparency.
            if (symbol is FillSymbol)
            {
                ((FillSymbol)symbol).Fill = new SolidColorBrush(FillColor) { Opacity = Opacity };
            }
        }

        private void UpdateLineColor(Symbol symbol)
        {
            // Lines keep their colour in Color, while fill symbols keep it in BorderBrush, so each
            // type is handled separately.
            if (symbol is LineSymbol)
            {
                ((LineSymbol)symbol).Color = new SolidColorBrush(LineColor) { Opacity = Opacity };
                return;
            }

            if (symbol is FillSymbol)
            {
                ((FillSymbol)symbol).BorderBrush = new SolidColorBrush(LineColor) { Opacity = Opacity };
            }
        }

        /// <summary>
        /// The return stops a LineSymbol from reaching the fill check.
        /// </summary>
        private void UpdateLineWidth(Symbol symbol)
        {
            if (symbol is LineSymbol)
            {
                ((LineSymbol)symbol).Width = LineWidth;
                return;
            }

            if (symbol is FillSymbol)
            {
                ((FillSymbol)symbol).BorderThickness = LineWidth;
            }
        }

        private void UpdateOpacity(Symbol symbol)
        {
            // The existing brushes must already be set, because their Opacity is changed directly
            // and no new brush is created here.
            if (symbol is LineSymbol)
            {
                ((LineSymbol)symbol).Color.Opacity = Opacity;
                return;
            }

            if (symbol is FillSymbol)
            {
                ((FillSymbol)symbol).BorderBrush.Opacity = Opacity;
                ((FillSymbol)symbol).Fill.Opacity = Opacity;
            }
        }

        #endregion Methods 
    }

    /// <summary>
    /// Carries the settings before and after one edit; the constructor rejects null for either.
    /// </summary>
    public class SymbolSettingsChangedEventArgs : EventArgs
    {
        #region Constructors (1) 

        public SymbolSettingsChangedEventArgs(SymbolSettings oldSettings, SymbolSettings newSettings)
        {
            if (oldSettings == null)
            {
                throw new ArgumentNullException("oldSettings");
            }

            if (newSettings == null)
            {
                throw new ArgumentNullException("newSettings");
            }

            OldSettings = oldSettings;
            NewSettings = newSettings;
        }

        #endregion Constructors 

        #region Properties (2) 

        public SymbolSettings NewSettings { get; private set; }

        public SymbolSettings OldSettings { get; private set; }

        #endregion Properties 
    }
}
