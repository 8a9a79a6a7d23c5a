/*
 * Declares a Group that holds a distance and a Unit from the spatial references namespace, both
 * settable only, with a ValueChanged event and an optional text argument on construction.
 */
using System;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
    public class DistanceGroup : Group
    {
		public DistanceGroup(string text, double distance, Unit unit)
		{
		}

		public DistanceGroup(double distance, Unit unit)
		{
		}

		public double Distance
		{
			set
			{
			}
		}
		public Unit Unit
		{
			set
			{
			}
		}

		public event EventHandler ValueChanged;
    }
}
