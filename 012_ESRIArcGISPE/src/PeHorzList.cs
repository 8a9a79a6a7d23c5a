namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Manages a list of map projection horizon functions.
	/// </summary>
	internal class PeHorzList
	{
		/// <summary>
		/// General function to get an entry
		/// </summary>
		/// <param name="code">Projection code.</param>
		/// <returns>The matching entry, or null.</returns>
		private static PeHorzListEntry getEntry(int code)
		{
			// Linear search; the first entry with a matching code wins, so a duplicate code later
			// in the table is never reached.
			for (int i = 0; i < PeHorzListTable.mList.Length; i++)
			{
				if (code == PeHorzListTable.mList[i].mCode)
				{
					return (PeHorzListTable.mList[i]);
				}
			}
			return null;
		}  // getEntry

		/// <summary>
		/// Gets the geographic horizon function for a projection.
		/// </summary>
		/// <param name="projection">The projection.</param>
		/// <returns>The function, or null.</returns>
		internal static PeHorizonFunction getHorizonGCS(PeProjection projection)
		{
			// Every getter returns null both for an unknown projection code and for an entry whose
			// function slot is null.
			PeHorzListEntry entry = getEntry(projection.getCode());
			if (entry != null)
			{
				return (entry.mHorizonGCS);
			}
			return null;
		}  // getHorizonGCS 

		/// <summary>
		/// Gets the projected horizon function for a projection.
		/// </summary>
		/// <param name="projection">The projection.</param>
		/// <returns>The function, or null.</returns>
		internal static PeHorizonFunction getHorizonPCS(PeProjection projection)
		{
			PeHorzListEntry entry = getEntry(projection.getCode());
			if (entry != null)
			{
				return (entry.mHorizonPCS);
			}
			return null;
		}  // getHorizonPCS

		/// <summary>
		/// Gets the geographic raster horizon function for a projection.
		/// </summary>
		/// <param name="projection">The projection.</param>
		/// <returns>The function, or null.</returns>
		internal static PeHorizonFunction getHorizonGCSRaster(PeProjection projection)
		{
			PeHorzListEntry entry = getEntry(projection.getCode());
			if (entry != null)
			{
				// Some entries, such as the horizons above, register null raster functions, so
				// null is a normal result here.
				return (entry.mHorizonGCSRaster);
			}
			return null;
		}  // getHorizonGCSRaster

		/// <summary>
		/// Gets the projected raster horizon function for a projection.
		/// </summary>
		/// <param name="projection">The projection.</param>
		/// <returns>The function, or null.</returns>
		internal static PeHorizonFunction getHorizonPCSRaster(PeProjection projection)
		{
			PeHorzListEntry entry = getEntry(projection.getCode());
			if (entry != null)
			{
				return (entry.mHorizonPCSRaster);
			}
			return null;
		}  // getHorizonPCSRaster

		/// <summary>
		/// Gets the defaults function for a projection.
		/// </summary>
		/// <param name="projection">The projection.</param>
		/// <returns>The function, or null.</returns>
		internal static PePCSDefaultsFunction getDefaultsFunc(PeProjection projection)
		{
			PeHorzListEntry entry = getEntry(projection.getCode());
			if (entry != null)
			{
				return (entry.mPCSdefaultsfunc);
			}
			return null;
		}  // getDefaultsFunc

		/// <summary>
		/// Gets the information function for a projection.
		/// </summary>
		/// <param name="projection">The projection.</param>
		/// <returns>The function, or null.</returns>
		internal static PePCSInfoFunction getInfoFunc(PeProjection projection)
		{
			PeHorzListEntry entry = getEntry(projection.getCode());
			if (entry != null)
			{
				return (entry.mPCSinfofunc);
			}
			return null;
		}  // getInfoFunc
	}// class PeHorzList
}
