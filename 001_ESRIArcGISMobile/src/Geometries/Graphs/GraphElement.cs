/*
 * Base for labelled graph elements: UpdateRelationship delegates to the overridable
 * ComputeRelationship, which does nothing unless a subclass overrides it.
 */
namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
	internal abstract class GraphElement
	{
		#region Protected Members

		protected Label m_label;

		#endregion

		#region Internal Properties

		public Label Label
		{
			get { return m_label; }
		}

		#endregion

		#region Internal Methods

		protected virtual void ComputeRelationship(GeometricRelationship geometricRelationship)
		{
		}

		public void UpdateRelationship(GeometricRelationship geometricRelationship)
		{
			ComputeRelationship(geometricRelationship);
		}

		#endregion
	}
}
