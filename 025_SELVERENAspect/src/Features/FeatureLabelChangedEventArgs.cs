using System;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features
{
	/// <summary>
	/// The event arguments containing information about a label that has changed.
	/// </summary>
	public class FeatureLabelChangedEventArgs : EventArgs
	{
		/// <summary>
		/// Initializes a new instance of the FeatureLabelChangedEventArgs class.
		/// </summary>
		/// <param name="featureLabel">The feature label that changed.</param>
		/// <param name="dataChangeType">The type of database change.</param>
		public FeatureLabelChangedEventArgs( FeatureLabel featureLabel, DataChangeType dataChangeType )
		{
			// Both values are fixed at construction and cannot be changed by handlers.
			FeatureLabel = featureLabel;
			ChangeType = dataChangeType;
		}

		/// <summary>
		/// Gets the type of database change.
		/// </summary>
		public DataChangeType ChangeType { get; private set; }

		/// <summary>
		/// Gets the feature label that changed.
		/// </summary>
		public FeatureLabel FeatureLabel { get; private set; }
	}
}
