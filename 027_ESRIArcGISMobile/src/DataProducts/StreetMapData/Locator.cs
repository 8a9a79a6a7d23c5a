namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
	using System;
	using System.Collections.Generic;
	using ESRI.ArcGIS.Mobile;

	/// <summary>
	/// One locator of a street map dataset. Its filters narrow the search down one input at a time.
	/// </summary>
	public class Locator : IDisposable
	{
	    private IntPtr _sdcLocatorHandle = IntPtr.Zero;
	    private List<LocatorFilter> _filters;

	    internal Locator(IntPtr sdcLocatorHandle)
	    {
	        _sdcLocatorHandle = sdcLocatorHandle;
	        Name = NativeMethods.SdcLocator.GetName(_sdcLocatorHandle);
	    }

	    ~Locator()
	    {
	        Dispose(false);
	    }

		public string Name { get; private set; }

		/// <summary>
		/// The filters in the order the locator asks for them.
		/// </summary>
		public IList<LocatorFilter> Filters
		{
		    get
		    {
		        if (_sdcLocatorHandle == IntPtr.Zero)
		        {
		            throw new ObjectDisposedException("Locator");
		        }
		        if (_filters == null)
		        {
		            int count = NativeMethods.SdcLocator.GetFilterCount(_sdcLocatorHandle);
		            _filters = new List<LocatorFilter>(count);
		            for (int i = 0; i < count; i++)
		            {
		                _filters.Add(new LocatorFilter(NativeMethods.SdcLocator.GetFilter(_sdcLocatorHandle, i)));
		            }
		        }
		        return _filters.AsReadOnly();
		    }
		}

		/// <summary>
		/// Clears the input given to every filter.
		/// </summary>
		public void Reset()
		{
		    if (_sdcLocatorHandle == IntPtr.Zero)
		    {
		        throw new ObjectDisposedException("Locator");
		    }
		    NativeMethods.SdcLocator.Reset(_sdcLocatorHandle);
		}

		public void Dispose()
		{
		    Dispose(true);
		    GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
		    if (disposing && _filters != null)
		    {
		        foreach (LocatorFilter filter in _filters)
		        {
		            filter.Dispose();
		        }
		        _filters = null;
		    }
		    if (_sdcLocatorHandle != IntPtr.Zero)
		    {
		        NativeMethods.SdcLocator.Release(_sdcLocatorHandle);
		        _sdcLocatorHandle = IntPtr.Zero;
		    }
		}
	}
}
