using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// Represents a feature type that is being rendered with an unique value renderer.
	/// </summary>
	public class UniqueValueFeatureType : FeatureType
	{
		/// <summary>
		/// Gets the used UniqueValue of this feature type.
		/// </summary>
		public UniqueValue UniqueValue
		{
			get {
				;
				return null;
			}
		}

		/// <summary>
		/// Gets the used UniqueValueRenderer.
		/// </summary>
		public UniqueValueRenderer UniqueValueRenderer
		{
            get { return null; }
		}

		/// <summary>
		/// Sets up a new row for this feature type.
		/// </summary>
		public override void InitializeRow(FeatureDataRow row)
		{
			;
		}
	}
}
