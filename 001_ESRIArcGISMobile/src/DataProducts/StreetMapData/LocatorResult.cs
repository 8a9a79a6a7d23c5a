using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
	/// <summary>
	/// Represents the result of a locator search.
	/// </summary>
	public class LocatorResult : IDisposable
	{
		/// <summary>
		/// From here on this object owns the handle, and Dispose or the finalizer releases it.
		/// ResultString is read once up front, so it stays readable after disposal.
		/// </summary>
		internal LocatorResult(IntPtr sdcLocatorResultItemHandle, LocationType locationType)
		{
			NativeHandle = sdcLocatorResultItemHandle;
			ResultString = NativeMethods.SdcLocatorResult.GetResultString(NativeHandle);
			this.LocationType = locationType;
		}

		/// <summary>
		/// Releases the native result when the object is finalized.
		/// </summary>
		~LocatorResult()
		{
			Dispose(false);
		}

		/// <summary>
		/// Gets the text of the result.
		/// </summary>
		public string ResultString
		{
			get; private set;
		}

		/// <summary>
		/// Gets the type of location this result holds.
		/// </summary>
		public LocationType LocationType
		{
			get; private set;
		}

		internal IntPtr NativeHandle
		{
			get; private set;
		}

		/// <summary>
		/// Returns the location candidates of this result.
		/// </summary>
		/// <returns>The candidate locations; none unless the result holds labels and locations.</returns>
		/// <exception cref="ObjectDisposedException">The result was disposed.</exception>
		public IEnumerable<Location> GetLocationCandidates()
		{
			// This is an iterator, so the disposal check runs on the first MoveNext, not when the
			// method is called. Only LabelAndLocation results yield candidates, and a failed GoTop
			// yields none.
			if (NativeHandle == IntPtr.Zero)
			{
				throw new ObjectDisposedException("LocatorResult");
			}
			if (this.LocationType == LocationType.LabelAndLocation)
			{
				if (!NativeMethods.SdcLocatorResult.GoTop(NativeHandle))
				{
					yield break;
				}
				while (!NativeMethods.SdcLocatorResult.IsEOF(NativeHandle))
				{
					yield return new Location(NativeMethods.SdcLocatorResult.GetNext(NativeHandle), this.LocationType);
				}
			}
		}

		/// <summary>
		/// Releases the native result.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Releases the native result.
		/// </summary>
		/// <param name="disposing">True when called from <see cref="Dispose()"/>; false when called from the finalizer.</param>
		protected virtual void Dispose(bool disposing)
		{
			// Zeroing the handle makes a repeated Dispose do nothing and marks the result as
			// disposed for GetLocationCandidates.
			if (NativeHandle != IntPtr.Zero)
			{
				NativeMethods.SdcLocatorResult.Release(NativeHandle);
				NativeHandle = IntPtr.Zero;
			}
		}
	}
}
