/*
 * Shows one text label per spatial feature of a parent labeled layer, in a separate filterable
 * layer whose ID is the label prefix plus the parent's ID. AddFeature goes through the overridden
 * GetNewGraphic. That method reads the feature's label from storage, creating and storing an empty
 * one if none exists, and asks the parent layer where to place it. It then builds a TextSymbol
 * with the fixed font size and the constructor's offsets and wraps it in a LabelGraphic. Graphics
 * are found by feature key in the base class's AllGraphics, and MoveLabel and UpdateLabel change
 * the position or text of graphics already there.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Client.Symbols;
using ESRI.ArcGIS.Client.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Xaml;

using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Symbology;

using Geometry = ESRI.ArcGIS.Client.Geometry.Geometry;


namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    public class LabelsLayer : FilterableLayer
    {
        public static readonly string LabelLayerPrefix = "LBL_";

        /// <summary>
        /// Entries are dropped in RemoveFeature when the removed graphic is a key here.
        /// </summary>
        private readonly Dictionary<Graphic, Key> _graphicPartKeyMap = new Dictionary<Graphic, Key>();
        private readonly int _labelXOffset;
        private readonly int _labelYOffset;
        private int _fontSize;

        public LabelsLayer(LabeledLayer parentLayer, IProjectStorage storage, int labelXOffset, int labelYOffset)
            : base(parentLayer.LayerKey, GeometryType.Polyline, storage)
        {
            ParentLayer = parentLayer;
            _labelXOffset = labelXOffset;
            _labelYOffset = labelYOffset;
            // With the "LBL_" prefix the format adds a second underscore, so a parent ID of
            // "Roads" gives "LBL__Roads".
            ID = String.Format("{0}_{1}", LabelLayerPrefix, parentLayer.ID);
            // Must run before any symbol is built, because GetSymbol reads _fontSize.
            SetSymbolFont();
        }

        public LabeledLayer ParentLayer { get; private set; }

        public override Graphic RemoveFeature(Key key)
        {
            // The base class does the removal; a null result means there was nothing under that
            // key, so the map is left alone.
            Graphic result = base.RemoveFeature(key);
            if (result != null)
            {
                if (_graphicPartKeyMap.ContainsKey(result))
                {
                    _graphicPartKeyMap.Remove(result);
                }
            }
            return result;
        }

        public void AddFeature(SpatialFeature spatialFeature)
        {
            FeatureOwnedGraphic newGraphic = GetNewGraphic(spatialFeature);
            AddGraphic(newGraphic);
        }

        public LabelGraphic FindGraphic(Key featureKey)
        {
            if (AllGraphics.ContainsKey(featureKey))
            {
                // Throws InvalidCastException if the graphic stored under the key is not a
                // LabelGraphic.
                return (LabelGraphic)AllGraphics[featureKey];
            }
            return null;
        }

        public TextSymbol GetSymbol(FeatureLabel featureLabel)
        {
            // An empty color is written back into the passed label as white, so the caller's
            // FeatureLabel is changed by this call.
            if (String.IsNullOrEmpty(featureLabel.Color))
            {
                featureLabel.Color = ColorHelper.ToHexColorString(Colors.White);
            }
            var brush = ColorHelper.GetBrushFromHex(featureLabel.Color);
            ControlTemplate template;
            // With no running WPF application there are no resources to read, and the symbol gets
            // a null template.
            if (Application.Current != null)
            {
                template = (ControlTemplate)Application.Current.Resources["LabelMarkerTemplate"];
            }
            else
            {
                template = null;
            }
            var symbol = new TextSymbol
                         {
                             Text = featureLabel.Text,
                             FontSize = _fontSize,
                             OffsetX = _labelXOffset,
                             OffsetY = _labelYOffset,
                             Foreground = brush,
                             ControlTemplate = template
                         };

            return symbol;
        }

        protected LabelGraphic GetGraphic(Symbol symbol, Geometry geometry, SpatialFeature spatialFeature, FeatureLabel featureLabel)
        {
            // OriginalGeometry is a separate clone, so later changes to Geometry leave the
            // original position recorded apart.
            var newGraphic = new LabelGraphic(this, spatialFeature, featureLabel)
                             {
                                 Symbol = (TextSymbol)symbol,
                                 Geometry = geometry,
                                 OriginalGeometry = ESRI.ArcGIS.Client.Geometry.Geometry.Clone(geometry),
                                 OriginalLabelText = featureLabel.Text
                             };

            // Check if a specific symbol is defined for this line
            if (!String.IsNullOrEmpty(featureLabel.Color))
            {
                // Replaces the brush built by GetSymbol and records OriginalColor. Because
                // GetSymbol fills an empty color with white first, this branch runs for every
                // label built through GetNewGraphic.
                newGraphic.Symbol.Foreground = new SolidColorBrush(ColorHelper.GetColorFromHexString(featureLabel.Color));
                newGraphic.OriginalColor = ColorHelper.GetColorFromHexString(featureLabel.Color);
            }
            return newGraphic;
        }

        protected override FeatureOwnedGraphic GetNewGraphic(SpatialFeature spatialFeature)
        {
            FeatureLabel featureLabel = GetLabel(spatialFeature);
            MapPoint point = ParentLayer.GetLabelPosition(spatialFeature, featureLabel);

            // The parent layer gives no position for some features; then no symbol or graphic is
            // built and null is returned.
            if (point == null)
            {
                return null;
            }

            TextSymbol symbol = GetSymbol(featureLabel);
            LabelGraphic newGraphic = GetGraphic(symbol, point, spatialFeature, featureLabel);

            return newGraphic;
        }

        protected bool HasFeatureObject(Key featureKey)
        {
            return AllGraphics.ContainsKey(featureKey);
        }

        protected void MoveLabel(Key featureKey, Geometry geometry)
        {
            // Null input is ignored silently rather than thrown.
            if (featureKey == null || geometry == null) return;

            if (AllGraphics.ContainsKey(featureKey))
            {
                Graphic graphic = AllGraphics[featureKey];
                // The new point is derived from the passed geometry by LabelGraphic, not from the
                // parent layer's position logic.
                MapPoint newLabelPosition = LabelGraphic.GetLabelPosition(geometry);
                graphic.Geometry = newLabelPosition;
            }
        }

        protected void UpdateLabel(Key featureKey, FeatureLabel label)
        {
            // Only the key is checked; label must be non-null whenever a graphic exists for the
            // key.
            if (featureKey == null) return;

            if (AllGraphics.ContainsKey(featureKey))
            {
                Graphic graphic = AllGraphics[featureKey];
                TextSymbol textSymbol = graphic.Symbol as TextSymbol;
                if (textSymbol != null)
                {
                    // Only the text changes; color, position and OriginalLabelText stay as they
                    // were.
                    textSymbol.Text = label.Text;
                }
            }
        }

        private FeatureLabel GetLabel(SpatialFeature spatialFeature)
        {
            FeatureLabel result = Storage.GetFeatureLabel(spatialFeature.Key);
            if (result == null)
            {                
                result = new FeatureLabel { FeatureKey = spatialFeature.Key, Text = string.Empty };
                // Storing the empty label means later calls for the same feature find it instead
                // of creating another.
                Storage.Add(spatialFeature, result);
            }
            return result;
        }

        private void SetSymbolFont()
        {
            _fontSize = 14;
        }
    }
}
