/*
 * Builds the three groups of attributes that a part-properties view shows for one spatial feature.
 * The constructor splits the incoming data tags into an editable group and a read-only group. It
 * also computes measurement text in the user's preferred unit: perimeter and area for polygons,
 * length for polylines, and the coverage perimeter and area when coverage is present. Assigning
 * View links the view back to this controller and hands it the groups and the feature through
 * LoadPartDetails.
 */
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Mobile.UI.Views;
using MVCSharpCF.Core;
using Ninject;

namespace SELVEREN.Aspect.Mobile.UI.Controllers
{
    public class PartPropertiesController : ControllerBase<IPartPropertiesView>
    {
        #region Instance Fields

        private readonly IEnumerable<FeatureAttribute> _editableDataTags;
        private readonly IEnumerable<FeatureAttribute> _geometryInfo;
        private readonly IEnumerable<FeatureAttribute> _readOnlyDataTags;
        private readonly SpatialFeature _spatialFeature;

        #endregion

        #region Constructors

        /// <summary>
        /// spatialFeature is dereferenced at once and must not be null; coverageDataTag may be
        /// null.
        /// </summary>
        public PartPropertiesController(IEnumerable<FeatureAttribute> dataTags, SpatialFeature spatialFeature, GeometryAttribute coverageDataTag)
        {
            _spatialFeature = spatialFeature;
            var geometry = spatialFeature.Geometry;

            // These LINQ queries are deferred, so they are re-evaluated against dataTags each time
            // the view enumerates them; an editable tag named "Label" is left out. Tags whose type
            // matches neither filter appear in neither group.
            _editableDataTags = from tag in dataTags
                                where (tag.AttributeType==AttributeType.EditableString || tag.AttributeType==AttributeType.EditableNumeric) && tag.Name != "Label"
                                select tag;

            _readOnlyDataTags = from tag in dataTags
                                where tag.AttributeType==AttributeType.ReadOnlyString || tag.AttributeType==AttributeType.Guid
                                select tag;

            var geometryInfo = new List<FeatureAttribute>();
            // Preferences comes from the global Ninject kernel, and its MeasureUnit sets the unit
            // for every computed value below.
            var preferences = Runner.NinjectKernel.Get<Preferences>();
            // With no geometry the list stays empty, and coverage is skipped even when it has a
            // value.
            if (geometry != null)
            {
                if (geometry.GeometryType == GeometryType.Polygon)
                {
                    // "0.##" keeps at most two decimals and drops trailing zeros, so 12.345 gives
                    // "12.35" and 10.0 gives "10". The unit string is appended with no space, and
                    // its boolean is true only for area values.
                    var perimeter = new StringAttribute(string.Format("{0} Perimeter", Properties.Resources.MapObjectIdentifier),
                                                        (((Polygon)geometry).GetPerimeter(preferences.MeasureUnit)).ToString("0.##") + UnitsConverter.GetUnitString(preferences.MeasureUnit, false))
                    { AttributeType = AttributeType.ReadOnlyString };

                    var area = new StringAttribute(string.Format("{0} Area", Properties.Resources.MapObjectIdentifier),
                                                   (((Polygon)geometry).GetArea(preferences.MeasureUnit)).ToString("0.##") + UnitsConverter.GetUnitString(preferences.MeasureUnit, true))
                    { AttributeType = AttributeType.ReadOnlyString };

                    geometryInfo.Add(perimeter);
                    geometryInfo.Add(area);
                }
                else if (geometry.GeometryType == GeometryType.Polyline)
                {
                    var length = new StringAttribute(string.Format("{0} Length", Properties.Resources.MapObjectIdentifier),
                                                     (((Polyline)geometry).GetLength(preferences.MeasureUnit)).ToString("0.##") + UnitsConverter.GetUnitString(preferences.MeasureUnit, false))
                    { AttributeType = AttributeType.ReadOnlyString };

                    geometryInfo.Add(length);
                }
                
                // Coverage is read whatever the feature's own geometry type is, and its value is
                // cast to Polygon, which throws if it holds another geometry type.
                if (coverageDataTag != null && coverageDataTag.Value != null)
                {
                    var perimeter = new StringAttribute("Coverage Perimeter",
                                                        ((((Polygon)coverageDataTag.Value).GetPerimeter(preferences.MeasureUnit)).ToString("0.##") + UnitsConverter.GetUnitString(preferences.MeasureUnit, false)))
                    { AttributeType = AttributeType.ReadOnlyString };

                    var area = new StringAttribute("Coverage Area",
                                                    (((Polygon)coverageDataTag.Value).GetArea(preferences.MeasureUnit)).ToString("0.##") + UnitsConverter.GetUnitString(preferences.MeasureUnit, true))
                    { AttributeType = AttributeType.ReadOnlyString };

                    geometryInfo.Add(perimeter);
                    geometryInfo.Add(area);
                }
            }

            _geometryInfo = geometryInfo;
        }

        #endregion

        #region Overrides of ControllerBase<IPartPropertiesView>

        public override IPartPropertiesView View
        {
            get
            {
                return base.View;
            }
            set
            {
                // The order matters: the base view is stored first, then the controller is linked,
                // then the details are loaded. A null value throws at the next line, and every
                // assignment reloads the details.
                base.View = value;
                base.View.Controller = this;
                View.LoadPartDetails(_editableDataTags, _readOnlyDataTags, _geometryInfo, _spatialFeature);
            }
        }

        #endregion
    }
}
