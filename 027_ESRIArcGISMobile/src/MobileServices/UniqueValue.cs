#region

using System;
using System.Collections.Generic;

#endregion

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// Represents an unique value.
	/// </summary>
	public sealed class UniqueValue
	{
		/// <summary>
		/// Represents the field value of the unique value representing other not declared field values.
		/// </summary>
		public object this[String columnName]
		{
			get {
				return new object();
			}
		}

		/// <summary>
		/// Gets a ICollection containing the field indexes attached to this instance.
		/// </summary>
		/// <returns>The ICollection containing the field indexes</returns>
		public ICollection<int> Keys
		{
			get {
				// Returns a fresh empty array, so the collection is read-only and empty.
				return new int[]{};
			}
		}

		/// <summary>
		/// Gets a ICollection containing the field values attached to this instance.
		/// </summary>
		/// <returns></returns>
		public ICollection<object> Values
		{
			get {
                return new object[]{};
			}
		}

		/// <summary>
		/// Sets or Gets the field value connected to the field's index.
		/// </summary>
		/// <param name="index">The field index</param>
		/// <returns></returns>
		public object this[int index]
		{
			set { ; }
		}

		/// <summary>
		/// Gets the number of field indexes attached to this instance.
		/// </summary>
		/// <returns></returns>
		public int Count
		{
			get {
				return 0;
			}
		}
	}
}
