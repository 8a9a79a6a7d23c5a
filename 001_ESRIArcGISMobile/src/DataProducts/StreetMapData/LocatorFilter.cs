namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
  using System;
  using System.Collections.Generic;
  using ESRI.ArcGIS.Mobile;

  /// <summary>
  /// Provides the search task context, which contains the search criteria and search results.
  /// </summary>
    public class LocatorFilter : IDisposable
    {
    IntPtr _sdcLocatorFilterHandle = IntPtr.Zero;
    IntPtr _sdcLocatorResultBrowserHandle = IntPtr.Zero;

    internal LocatorFilter(IntPtr sdcLocatorFilterHandle)
    {
      // This filter takes over the native handle and releases it in Dispose or the finalizer.
      _sdcLocatorFilterHandle = sdcLocatorFilterHandle;

      // Name is read once here and cached, so it stays readable after the filter is disposed.
      this.Name = NativeMethods.SdcLocatorFilter.GetName(_sdcLocatorFilterHandle);
    }

    /// <summary>
    /// Releases resources.
    /// </summary>
    ~LocatorFilter()
    {
      // The native handle is unmanaged, so it must be released even when the finalizer calls this.
      Dispose(false);
    }

    /// <summary>
    /// Gets the available search characters based on the current search input.
    /// </summary>
    public char[] AvailableCharacters
    {
      get
      {
        if (_sdcLocatorFilterHandle == IntPtr.Zero)
        {
          throw new ObjectDisposedException("LoctatorFilter");
        }

        return NativeMethods.SdcLocatorFilter.GetAvailableCharacters(_sdcLocatorFilterHandle).ToCharArray();
      }
    }

    /// <summary>
    /// Gets the current search filter.
    /// </summary>
    public string CurrentFilter
    {
      get
      {
        if (_sdcLocatorFilterHandle == IntPtr.Zero)
        {
          throw new ObjectDisposedException("LoctatorFilter");
        }

        return NativeMethods.SdcLocatorFilter.CurrentInput(_sdcLocatorFilterHandle);
      }
    }

    /// <summary>
    /// Gets the name of the location search filter.
    /// </summary>
    public string Name { get; private set; }

    /// <summary>
    /// Gets an enumerator of all the search results.
    /// </summary>    
    public IEnumerable<LocatorResult> GetResults()
    {
      // This method is an iterator, so this check runs only when enumeration starts, not when
      // GetResults is called.
      if (_sdcLocatorFilterHandle == IntPtr.Zero)
      {
        throw new ObjectDisposedException("LoctatorFilter");
      }

      IntPtr sdcLocatorResultBrowserHandle = IntPtr.Zero;

      try
      {
        sdcLocatorResultBrowserHandle = NativeMethods.SdcLocatorFilter.GetResultBrowser(_sdcLocatorFilterHandle);
        if (NativeMethods.SdcLocatorResultBrowser.GoTop(sdcLocatorResultBrowserHandle))
        {
          while (!NativeMethods.SdcLocatorResultBrowser.IsEOF(sdcLocatorResultBrowserHandle))
          {
            // LocationType queries the native filter again for every result.
            yield return new LocatorResult(NativeMethods.SdcLocatorResultBrowser.GetNext(sdcLocatorResultBrowserHandle), this.LocationType);
          }
        }
      }
      finally
      {
        // The finally block runs when enumeration ends or the enumerator is disposed, as foreach
        // does. An enumerator that is dropped early without disposal keeps its browser unreleased.
        if (sdcLocatorResultBrowserHandle != IntPtr.Zero)
        {
          NativeMethods.SdcLocatorResultBrowser.Release(sdcLocatorResultBrowserHandle);
        }
      }
    }

    /// <summary>
    /// Gets an enumerator of the search results within the given start and end indices.
    /// </summary>
    /// <param name="start">The zero-based index of the first search result in the range.</param>
    /// <param name="end">The zero-based index of the last result in the range.</param>    
    public IEnumerable<LocatorResult> GetResults(int start, int end)
    {
      if (_sdcLocatorFilterHandle == IntPtr.Zero)
      {
        throw new ObjectDisposedException("LoctatorFilter");
      }

      IntPtr sdcLocatorResultBrowserHandle = IntPtr.Zero;

      try
      {
        sdcLocatorResultBrowserHandle = NativeMethods.SdcLocatorFilter.GetResultBrowser(_sdcLocatorFilterHandle);
        // A false result from GoTop means nothing is yielded.
        if (NativeMethods.SdcLocatorResultBrowser.GoTop(sdcLocatorResultBrowserHandle))
        {
          // go to the beginning of the results
          for (int i = 0; i < start && !NativeMethods.SdcLocatorResultBrowser.IsEOF(sdcLocatorResultBrowserHandle); i++)
          {
            NativeMethods.SdcLocatorResultBrowser.GetNext(sdcLocatorResultBrowserHandle);
          }

          int pos = start;
          // This yields at most end - start + 1 results. For example, start 2 and end 5 yield the
          // results at indexes 2, 3, 4 and 5. If end is less than start, nothing is yielded.
          while (pos <= end && !NativeMethods.SdcLocatorResultBrowser.IsEOF(sdcLocatorResultBrowserHandle))
          {
            yield return new LocatorResult(NativeMethods.SdcLocatorResultBrowser.GetNext(sdcLocatorResultBrowserHandle), this.LocationType);
            pos++;
          }
        }
      }
      finally
      {
        if (sdcLocatorResultBrowserHandle != IntPtr.Zero)
        {
          NativeMethods.SdcLocatorResultBrowser.Release(sdcLocatorResultBrowserHandle);
        }
      }
    }

    /// <summary>
    /// Gets the location type of the search results. For example, point, line or area.
    /// </summary>
    public LocationType LocationType
    {
      get
      {
        if (_sdcLocatorFilterHandle == IntPtr.Zero)
        {
          throw new ObjectDisposedException("LocationType");
        }

        int resultType = NativeMethods.SdcLocatorFilter.GetResultType(_sdcLocatorFilterHandle);

        // Only code 2 maps to LabelAndLocation. Code 1 and any unknown code fall back to
        // LabelOnly.
        switch (resultType)
        {
          case 1: // label
            return DataProducts.StreetMapData.LocationType.LabelOnly;
          case 2: // label and locaiton
            return DataProducts.StreetMapData.LocationType.LabelAndLocation;
          default:
            return DataProducts.StreetMapData.LocationType.LabelOnly;
        }       
      }
    }

    /// <summary>
    /// Appends the given string to the end of the search input.
    /// </summary>
    /// <param name="value">The string to append to the end of the search input.</param>
    public void AppendToFilter(string value)
    {
      if (_sdcLocatorFilterHandle == IntPtr.Zero)
      {
        throw new ObjectDisposedException("LoctatorFilter");
      }

      // The disposal check comes first, so a disposed filter throws even for empty input. A live
      // filter ignores null or empty input without calling native code.
      if (string.IsNullOrEmpty(value))
      {
        return;
      }

      NativeMethods.SdcLocatorFilter.AppendString(_sdcLocatorFilterHandle, value);
    }

    /// <summary>
    /// Appends the given character to the end of the search input.
    /// </summary>
    /// <param name="value">The character to append to the end of the search input.</param>
    public void AppendToFilter(char value)
    {
      if (_sdcLocatorFilterHandle == IntPtr.Zero)
      {
        throw new ObjectDisposedException("LoctatorFilter");
      }

      NativeMethods.SdcLocatorFilter.AppendString(_sdcLocatorFilterHandle, value.ToString());
    }

    /// <summary>
    /// Determines if the supplied character is in the collection of the availabel characters for the current search input.
    /// </summary>
    /// <param name="value">The character to append to the end of the search input.</param>
    public bool IsCharacterAvailable(char value)
    {
      if (_sdcLocatorFilterHandle == IntPtr.Zero)
      {
        throw new ObjectDisposedException("LoctatorFilter");
      }

      return NativeMethods.SdcLocatorFilter.IsCharacterAvailable(_sdcLocatorFilterHandle, value);
    }

    /// <summary>
    /// Removes all the characters from the search input.
    /// </summary>
    public void RemoveAllCharacters()
    {
      if (_sdcLocatorFilterHandle == IntPtr.Zero)
      {
        throw new ObjectDisposedException("LoctatorFilter");
      }

      NativeMethods.SdcLocatorFilter.RemoveAllCharacters(_sdcLocatorFilterHandle);
    }

    /// <summary>
    /// Removes the last character from the search input.
    /// </summary>
    public void RemoveLastCharacters()
    {
      if (_sdcLocatorFilterHandle == IntPtr.Zero)
      {
        throw new ObjectDisposedException("LoctatorFilter");
      }

      NativeMethods.SdcLocatorFilter.RemoveLastCharacter(_sdcLocatorFilterHandle);
    }

    #region IDisposable Members

    /// <summary>
    /// Releases the resources that are used by the object.
    /// </summary>
    public void Dispose()
    {
      Dispose(true);
      // The handle is already released, so the finalizer has nothing left to do.
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
      // Zeroing the handle makes repeated Dispose calls do nothing and makes every other member
      // throw ObjectDisposedException.
      if (_sdcLocatorFilterHandle != IntPtr.Zero)
      {
        NativeMethods.SdcLocatorFilter.Release(_sdcLocatorFilterHandle);
        _sdcLocatorFilterHandle = IntPtr.Zero;
      }
    }

    #endregion
  }
}
