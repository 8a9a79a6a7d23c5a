using System.Collections.Generic;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the contract that must be fulfilled by the view.
    /// </summary>
    public interface IPartPropertiesView : IUserNotifiable, IView
    {
        /// <summary>
        /// Fills the dictionary from data from the Input Controls.
        /// </summary>
        /// <returns>A dictionary representing the data which the Input Controls contain.</returns>
        Dictionary<string, object> FillDictionaryFromInputControls();

        /// <summary>
        /// Loads the part details.
        /// </summary>
        /// <param name="editableDataTags">The editable data tags.</param>
        /// <param name="readOnlyDataTags">The read only data tags.</param>
        /// <param name="geometryInfo">The geometry info.</param>
        void LoadPartDetails(IEnumerable<FeatureAttribute> editableDataTags, IEnumerable<FeatureAttribute> readOnlyDataTags, IEnumerable<FeatureAttribute> geometryInfo, SpatialFeature part);
    }
}
