/*
 * Declares a sealed Group with one constructor for each kind of value: string, with or without an
 * editable flag, then double, int and DateTime. StringValue can be set after construction but has
 * no getter.
 */
using System;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
    /// <summary>
    /// A class derived from Group derived specifically for reading a return
    /// </summary>
    public sealed class ReadOnlyAttributeGroup : Group
    {
		public ReadOnlyAttributeGroup(string labelText, string stringValue)
		{
		}

		/// <summary>
		/// This is the only overload that takes isEditable; the numeric and date overloads have no
		/// such flag.
		/// </summary>
		public ReadOnlyAttributeGroup(string labelText, string stringValue, bool isEditable)
		{
		}

		public ReadOnlyAttributeGroup(string labelText, double numericValue)
		{
		}

		public ReadOnlyAttributeGroup(string labelText, int numericValue)
		{
		}

		public ReadOnlyAttributeGroup(string labelText, DateTime dateValue)
		{
		}

        public string StringValue
        {
            set
            {
            }
        }
    }
}
