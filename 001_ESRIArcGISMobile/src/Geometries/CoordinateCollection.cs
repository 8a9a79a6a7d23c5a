using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.Geometries
{
  /// <summary>
  /// Container for multiple <see cref="Coordinate"/> instances.
  /// </summary>
  /// <seealso cref="Coordinate"/>
  public sealed class CoordinateCollection : IList<Coordinate>, IRaiseItemChangedEvents
  {
    private Envelope _extent;
    private PropertyChangedEventHandler _propertyChangedEventHandler;
    private int _lastChangeIndex;

    /// <summary>
    /// Occurs whenever coordinates are added, removed, modified, or the entire 
    /// list is refreshed.
    /// </summary>
    public event EventHandler<CoordinatesChangedEventArgs> ListChanged;

    /// <summary>
    /// Initializes a new instance of the <see cref="CoordinateCollection"/> class.
    /// </summary>
    public CoordinateCollection()
    {
      Items = new Coordinate[0];
      RaiseListChangedEvents = true;
    }

    /// <summary>
    /// Builds the list from interleaved x,y pairs starting at index; count is the number of
    /// doubles, so count 6 yields three coordinates. An odd count leaves the trailing value unread
    /// by the sizing but still read as an x in the loop.
    /// </summary>
    internal CoordinateCollection(double[] xyValues, int index, int count)
      : this()
    {
      // Halving count sizes the backing array exactly, so no growth happens while the pairs are
      // added.
      int size = count >> 1;
      Items = new Coordinate[size];

      for (int i = index, iMax = index + count; i < iMax; i += 2)
        AddWithoutEvent(new Coordinate(xyValues[i], xyValues[i + 1]));
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="CoordinateCollection"/> class
    /// that contains <see cref="Coordinate"/> data copied from the specified collection.
    /// </summary>
    /// <param name="collection">
    /// The collection whose coordinates are copied to
    /// the new list.
    /// </param>
    /// <exception cref="ArgumentNullException">
    /// <c>collection</c> is <see langword="null"/>.
    /// </exception>
    public CoordinateCollection(IEnumerable<Coordinate> collection)
      : this()
    {
      if (collection == null)
        throw new ArgumentNullException("collection");

      // When the source knows its count, one exact-size array and a bulk copy are used; each copied
      // coordinate then gets its property-changed handler attached.
      ICollection<Coordinate> c = collection as ICollection<Coordinate>;
      if (c != null)
      {
        int count = c.Count;
        Items = new Coordinate[count];
        c.CopyTo(Items, 0);
        foreach (Coordinate coordinate in Items)
          AttachedCoordinatePropertyChanged(coordinate);
        Count = count;
      }
      else
      {
        Count = 0;
        // Unknown-length sources start at capacity 4 and grow by doubling through AddWithoutEvent,
        // which also attaches each coordinate's change handler.
        Items = new Coordinate[4];
        using (IEnumerator<Coordinate> en = collection.GetEnumerator())
        {
          while (en.MoveNext())
          {
            AddWithoutEvent(en.Current);
          }
        }
      }
    }

    internal CoordinateCollection(Coordinate coordinate)
      : this()
    {
      AddWithoutEvent(coordinate);
    }

    #region IList, ICollection, and IEnumerable implementations

    /// <exception cref="ArgumentNullException">
    /// <c>item</c> must be specified.
    /// </exception>
    /// <param name="item"></param>
    public void Add(Coordinate item)
    {
      if (item == null)
        throw new ArgumentNullException("item");

      // The index is captured under the lock but the event is raised after the lock is released,
      // so listeners never run while this collection is locked.
      int changedIndex = -1;
      lock (this)
      {
        changedIndex = AddWithoutEvent(item);
      }

      if (changedIndex >= 0)
      {
        OnListChanged(CoordinatesChangedType.CoordinateAdded, changedIndex, 1);
      }
    }

    /// <returns>one index</returns>
    private int AddWithoutEvent(Coordinate item)
    {
      // Callers must hold the lock or own the instance; this raises no event, so the caller
      // decides whether and when to notify.
      EnsureCapacity(1);
      Items[Count++] = item;
      // Every structural change bumps Version so any live Enumerator fails on its next MoveNext
      // instead of reading shifted items.
      Version++;
      AttachedCoordinatePropertyChanged(item);
      return Count - 1;
    }

    /// <summary>
    /// Adds a new coordinate to the end of the <see cref="CoordinateCollection"/>.
    /// </summary>
    /// <param name="x">The x-coordinate.</param>
    /// <param name="y">The y-coordinate.</param>
    public void Add(double x, double y)
    {
      Add(new Coordinate(x, y));
    }

    /// <summary>
    /// Adds the elements of the specified collection to the end of the
    /// <see cref="CoordinateCollection"/>.
    /// </summary>
    /// <param name="collection">The collection whose elements should be
    /// added to the end of the <see cref="CoordinateCollection"/>.</param>
    public void AddRange(IEnumerable<Coordinate> collection)
    {
      InsertRange(Count, collection);
    }

    /// <summary>
    /// Removes all coordinates from the <see cref="CoordinateCollection"/>.
    /// </summary>
    public void Clear()
    {
      // Handlers are detached before the slots are nulled; clearing first would leave the old
      // coordinates still wired to this collection.
      lock (this)
      {
        // Walks the whole backing array, including unused slots beyond Count; those are null and
        // the detach call returns early for null.
        foreach (Coordinate coordinate in Items)
          DetachCoordinatePropertyChanged(coordinate);

        Array.Clear(Items, 0, Count);
        Count = 0;
        Version++;
      }

      // Index and count of -1 tell listeners the whole list was reset rather than a single
      // position changed.
      OnListChanged(
        CoordinatesChangedType.Cleared,
        -1,
        -1);
    }

    /// <summary>
    /// Determines whether a coordinate is in the <see cref="CoordinateCollection"/>.
    /// </summary>
    /// <param name="item">The coordinate to locate in the <see cref="CoordinateCollection"/>.</param>
    /// <returns>
    /// <see langword="true"/> if the <see cref="Coordinate"/> is found in the
    /// <see cref="CoordinateCollection"/>; otherwise, <see langword="false"/>.
    /// </returns>
    public bool Contains(Coordinate item)
    {
      lock (this)
      {
        // Null items are matched by reference; any other item is matched by EquivalentTo, so two
        // distinct coordinates with the same position count as contained.
        if (item == null)
        {
          for (int i = 0; i < Count; i++)
            if (Items[i] == null)
              return true;
        }
        else
        {
          for (int i = 0; i < Count; i++)
            if (Items[i].EquivalentTo(item))
              return true;
        }
      }

      return false;
    }

    /// <summary>
    /// Copies the entire <see cref="CoordinateCollection"/> to a compatible
    /// one-dimensional array, starting at the specified index of the target array.
    /// </summary>
    /// <param name="array">The one-dimensional <see cref="Array"/> that is the
    /// destination of the elements copied from <see cref="CoordinateCollection"/>.
    /// The <see cref="Array"/> must have zero-based indexing.</param>
    /// <param name="arrayIndex">The zero-based index in <see paramref="array"/> at which
    /// copying begins.</param>
    public void CopyTo(Coordinate[] array, int arrayIndex)
    {
      lock (this)
      {
        Array.Copy(Items, 0, array, arrayIndex, Count);
      }
    }

    private int Version
    {
      get;
      set;
    }

    /// <summary>
    /// The new capacity must not drop below Count, otherwise live coordinates would be lost; that
    /// case throws.
    /// </summary>
    private void SetCapacity(int value)
    {
      if (value == Items.Length)
        return;

      lock (this)
      {
        if (value < Count)
          throw new ArgumentOutOfRangeException("value");

        if (value > 0)
        {
          var newItems = new Coordinate[value];

          if (Count > 0)
            Array.Copy(Items, 0, newItems, 0, Count);

          Items = newItems;
        }
        else
          Items = new Coordinate[0];
      }
    }

    /// <summary>
    ///   Gets the number of <see cref="Coordinate"/>s in the collection.
    /// </summary>
    public int Count
    {
      get;
      private set;
    }

    /// <summary>
    /// Counts the coordinates left after collapsing runs of consecutive equivalent ones; for
    /// A,A,B,B,B it gives 2. Only adjacent duplicates are discounted.
    /// </summary>
    internal int SafeCount
    {
      get
      {
        int cnt = Count;
        for (int i = Count - 1; i > 0; i--)
        {
          if (this[i - 1].EquivalentTo(this[i]))
            cnt--;
        }

        return cnt;
      }
    }

    /// <summary>
    /// Returns an enumerator that iterates through the <see cref="CoordinateCollection"/>.
    /// </summary>
    /// <returns>
    /// An <see cref="Enumerator"/> that can be used
    /// to iterate through the <see cref="CoordinateCollection"/>.
    /// </returns>
    public IEnumerator<Coordinate> GetEnumerator()
    {
      return new Enumerator(this);
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }

    /// <summary>
    /// Searches for the specified object and returns the zero-based index of the
    /// first occurrence within the entire <see cref="CoordinateCollection"/>.
    /// </summary>
    /// <param name="item">
    /// The <see cref="Coordinate"/> to locate in the <see cref="CoordinateCollection"/>.
    /// </param>
    /// <returns>
    /// The zero-based index of the first occurrence of item within the entire
    /// <see cref="CoordinateCollection"/>, if found; otherwise, -1.
    /// </returns>
    public int IndexOf(Coordinate item)
    {
      int idx = -1;
      lock (this)
      {
        for (int i = 0; i < Count; i++)
        {
          // Matching is by EquivalentTo rather than by reference, so the first coordinate at the
          // same position is returned even if it is another object.
          if (Items[i].EquivalentTo(item))
          {
            idx = i;
            break;
          }
        }
      }

      return idx;
    }

    /// <summary>
    /// Inserts an element into the <see cref="CoordinateCollection"/> at the
    /// specified index.
    /// </summary>
    /// <param name="index">The zero-based index at which
    /// <see paramref="item"/> should be inserted.</param>
    /// <param name="item">The <see cref="Coordinate"/> to insert.</param>
    public void Insert(int index, Coordinate item)
    {
      if (item == null)
        throw new ArgumentNullException("item");

      // Index equal to Count is allowed and appends at the end.
      if (index > Count)
        throw new ArgumentOutOfRangeException("index");

      lock (this)
      {
        index = InsertWithoutEvent(index, item);
      }

      if (index >= 0)
        OnListChanged(CoordinatesChangedType.CoordinateAdded, index, 1);
    }

    /// <returns>
    /// Index or -1
    /// </returns>
    private int InsertWithoutEvent(int index, Coordinate item)
    {
      EnsureCapacity(1);

      // Shifts the tail one slot right to open the gap; EnsureCapacity above guarantees room for
      // it.
      if (index < Count)
        Array.Copy(Items, index, Items, index + 1, Count - index);

      AttachedCoordinatePropertyChanged(item);
      Items[index] = item;

      Count++;
      Version++;
      return index;
    }

    /// <summary>
    /// Inserts the elements of a collection into the <see cref="CoordinateCollection"/>
    /// at the specified index.
    /// </summary>
    /// <param name="index">The zero-based index at which the new elements should be inserted.</param>
    /// <param name="collection">
    /// The collection whose elements should be inserted into the <see cref="CoordinateCollection"/>.
    /// The collection itself cannot be <see langword="null"/>, but it can contain elements that
    /// are <see langword="null"/>.
    /// </param>
    public void InsertRange(int index, IEnumerable<Coordinate> collection)
    {
      if (collection == null)
        throw new ArgumentNullException("collection");
      if (index > Count)
        throw new ArgumentOutOfRangeException("index");

      // Null coordinates in the source are skipped, so cnt can be smaller than the source length
      // and the event reports only what was actually inserted.
      int cnt = 0;
      lock (this)
      {
        using (IEnumerator<Coordinate> e = collection.GetEnumerator())
        {
          int i = index;
          while (e.MoveNext())
          {
            if (e.Current != null)
            {
              // Each insert lands after the previous one, so the source order is kept in the
              // collection.
              InsertWithoutEvent(i++, e.Current);
              cnt++;
            }
          }
        }
      }

      // No event and no version bump when nothing was inserted.
      if (cnt != 0)
      {
        Version++;
        OnListChanged(CoordinatesChangedType.RangeCoordinatesAdded, index, cnt);
      }
    }

    bool ICollection<Coordinate>.IsReadOnly
    {
      get { return false; }
    }

    internal Coordinate[] Items
    {
      get;
      private set;
    }

    #endregion

    #region IRaiseItemChangedEvents Implementation

    bool IRaiseItemChangedEvents.RaisesItemChangedEvents
    {
      get { return true; }
    }

    #endregion

    internal bool RaiseListChangedEvents
    {
      get;
      set;
    }

    /// <summary>
    /// Removes the first occurrence of a specific coordinate from the
    /// <see cref="CoordinateCollection"/>.
    /// </summary>
    /// <param name="item">
    /// The <see cref="Coordinate"/> to remove from the <see cref="CoordinateCollection"/>.
    /// </param>
    /// <returns>
    /// <see langword="true"/> if item is successfully removed; otherwise,
    /// <see langword="false"/>.  This method also returns <see langword="false"/> if
    /// <see paramref="item"/> was not found in the <see cref="CoordinateCollection"/>.
    /// </returns>
    public bool Remove(Coordinate item)
    {
      int idx = -1;
      // Events are turned off so the RemoveAt below does not notify; a single event is raised
      // afterwards once the previous event state has been restored.
      var eventState = TurnOffEvents();
      try
      {
        lock (this)
        {
          idx = IndexOf(item);
          if (idx < 0)
            return false;

          RemoveAt(idx);
        }
      }
      finally
      {
        // Restores the caller's event state even when RemoveAt throws.
        ResetEvents(eventState);
      }

      if (idx >= 0)
      {
        OnListChanged(CoordinatesChangedType.CoordinateDeleted,
          idx, 1);
        return true;
      }

      return false;
    }

    /// <summary>
    /// Removes the element at the specified index of the <see cref="CoordinateCollection"/>.
    /// </summary>
    /// <param name="index">The zero-based index of the element to remove.</param>
    public void RemoveAt(int index)
    {
      if (index >= Count)
        throw new ArgumentOutOfRangeException("index");

      lock (this)
      {
        RemoveAtWithoutEvent(index);
      }

      OnListChanged(CoordinatesChangedType.CoordinateDeleted, index, 1);
    }

    private void RemoveAtWithoutEvent(int index)
    {
      // The handler is detached before the slot is overwritten by the shift, while the reference
      // is still at this index.
      DetachCoordinatePropertyChanged(Items[index]);
      int lastIndex = Count - 1;
      if (index < lastIndex)
        Array.Copy(Items, index + 1, Items, index, lastIndex - index);

      Count--;
      // Clears the now-unused last slot so the backing array does not keep the removed coordinate
      // alive.
      Items[Count] = null;
      Version++;
    }

    /// <summary>
    /// Removes the range of coordinates between the specified start and end index. Note that
    /// for polygon rings the start index can be greater than the end index, which will result
    /// in the removal both coordinates which lie before and after the end index.
    /// </summary>
    /// <param name="startIndex">
    /// The start index of the range.
    /// </param>
    /// <param name="endIndex">
    /// The end index of the range.
    /// </param>
    public void RemoveBetweenRange(int startIndex, int endIndex)
    {
      int removeCount = 0;

      // Indexes equal to Count pass this check; startIndex and endIndex themselves are kept, only
      // the coordinates strictly between them are removed.
      if (startIndex > Count || endIndex > Count
          || startIndex < 0 || endIndex < 0)
      {
        throw new ArgumentOutOfRangeException("StartIndex and EndIndex");
      }

      // don't allow for negative distances between indices if this isn't a ring
      if (!IsARing && startIndex > endIndex)
      {
        int temp = startIndex;
        startIndex = endIndex;
        endIndex = temp;
      }

      lock (this)
      {
        // Wrapping case: removes everything after startIndex up to the end, plus everything before
        // endIndex. Example: Count 10, start 7, end 2 removes indexes 8, 9, 0 and 1, leaving six
        // coordinates beginning with the old index 2.
        if (startIndex > endIndex)
        {
          // remove all the start to Count points
          for (int i = startIndex + 1; i < Count; i++)
          {
            removeCount++;
            DetachCoordinatePropertyChanged(Items[i]);
          }

          // remove all the 0 to end range
          for (int i = 0; i < endIndex; i++)
          {
            removeCount++;
            DetachCoordinatePropertyChanged(Items[i]);
          }
          Count -= removeCount;

          // Shifts the surviving block so the old endIndex coordinate becomes index 0.
          Array.Copy(Items, endIndex, Items, 0, Count);

          // Nulls every slot past the new Count so removed coordinates are not kept alive by the
          // backing array.
          for (int i = Count; i < Items.Length; i++)
            Items[i] = null;
        }
        else
        {
          // Adjacent indexes have nothing between them, so it returns without a version bump or an
          // event.
          if (endIndex - startIndex == 1)
            return;

          // removeCount is the index distance, one more than the number of coordinates actually
          // removed; for start 2 and end 5 it is 3 while two coordinates (3 and 4) go.
          removeCount = (endIndex - startIndex);
          // New Count after dropping the interior; with Count 10, start 2 and end 5 this is 8.
          int cntTo = (Count - (endIndex - startIndex - 1));

          for (int i = startIndex + 1; i < endIndex; i++)
            DetachCoordinatePropertyChanged(Items[i]);

          if (startIndex < cntTo)
          {
            // Moves the coordinates from endIndex onward so they follow startIndex directly.
            Array.Copy(Items, endIndex, Items,
              startIndex + 1, cntTo - startIndex - 1);
          }

          for (int i = cntTo; i < Count; i++)
            Items[i] = null;

          Count = cntTo;
        }
        Version++;
      }

      OnListChanged(CoordinatesChangedType.RangeCoordinatesRemoved, startIndex, removeCount);
    }

    /// <summary>
    /// Replaces the absolute end-points of this <see cref="CoordinateCollection"/>
    /// instance's <see cref="Coordinate"/> of this collection starting
    /// at the index 'startIndex' up to 'endIndex' with all
    /// <see cref="Coordinate"/>s found in the passed
    /// in <see paramref="segment"/>.
    /// </summary>
    /// <param name="startIndex">The start index of this
    /// <see cref="CoordinateCollection"/> that will be included in the operation.</param>
    /// <param name="endIndex">The end index of this
    /// <see cref="CoordinateCollection"/> that will be included in the operation.</param>
    /// <param name="segment">The sequence of <see cref="Coordinate"/> instances to
    /// insert between the end-points of the
    /// <see cref="CoordinateCollection"/>.</param>
    public void ReplaceSegment(int startIndex, int endIndex,
      IEnumerable<Coordinate> segment)
    {
      // Equal indexes duplicate the vertex at startIndex, so the segment is
      // inserted between the vertex and its copy.
      if (startIndex != endIndex)
        RemoveBetweenRange(startIndex, endIndex);
      else
        Insert(startIndex + 1, Items[startIndex]);

      // determine if we're to insert the whole thing
      // or around a polygon ring. (if 'endIndex' is 
      // less than 'startIndex' it implies that we want 
      // to insert around the ring.
      if (startIndex <= endIndex)
        InsertRange(startIndex + 1, segment);
      else
        InsertRange(Count, segment);
    }

    /// <summary>
    /// Reverses the order of the coordinates in the entire collection.
    /// </summary>
    public void Reverse()
    {
      Reverse(0, Count);
    }

    /// <summary>
    /// Reverses the order of the coordinates in the specified range.
    /// </summary>
    /// <param name="index">
    /// The 0-base starting index of the range to reverse.
    /// </param>
    /// <param name="count">
    /// The number of coordinates in the range to reverse. Must be less
    /// than the total number of coordinates in the collection.
    /// </param>
    public void Reverse(int index, int count)
    {
      if (index < 0 || count < 0)
        throw new ArgumentOutOfRangeException("index");

      lock (this)
      {
        if (Count - index < count)
          throw new ArgumentOutOfRangeException("count");

        // Reverses only the backing array; coordinate objects are unchanged and keep their
        // handlers.
        Array.Reverse(Items, index, count);
        Version++;
      }
      // Reported as a whole-list change with index -1 because every position in the range may have
      // moved.
      OnListChanged(CoordinatesChangedType.Reversed, -1, count);
    }

    private void EnsureCapacity(int additionalSize)
    {
      lock (this)
      {
        int requiredSize = Count + additionalSize;
        // Grows when the new count would reach the capacity, so there is always at least one free
        // slot after an add.
        if (requiredSize < Items.Length)
          return;

        // Growth doubles the capacity, starting from 4, or jumps straight to the required size if
        // doubling is not enough; from capacity 4 with 4 items the next add grows it to 8.
        int newCapacity = Items.Length == 0 ? 4 : Items.Length << 1;
        if (newCapacity < requiredSize)
          newCapacity = requiredSize;

        SetCapacity(newCapacity);
      }
    }

    /// <summary>
    /// Sorts coordinates.
    /// </summary>
    /// <remarks>
    /// Calls <see cref="CoordinateCollection.Sort(int,int,IComparer{Coordinate})"/>
    /// to sort the entire list.
    /// </remarks>
    public void Sort()
    {
      Sort(0, Count, null);
    }

    /// <summary>
    /// Sorts the coordinates in the <see cref="CoordinateCollection"/> using the specified
    /// <see cref="IComparer{T}"/> interface.
    /// </summary>
    /// <remarks>
    /// Calls <see cref="CoordinateCollection.Sort(int,int,IComparer{Coordinate})"/>
    /// to sort the entire list.
    /// </remarks>
    public void Sort(IComparer<Coordinate> comparer)
    {
      Sort(0, Count, comparer);
    }

    /// <summary>
    /// Sorts the coordinates in a range of elements in <see cref="CoordinateCollection"/>
    /// using the specified <see cref="IComparer{T}"/> interface.
    /// </summary>
    /// <param name="index">The zero-based starting index of the coordinate collection range to
    /// sort.</param>
    /// <param name="count">The length of the coordinate collection range to sort.</param>
    /// <param name="comparer">The <see cref="IComparer{T}"/> implementation to
    /// use when comparing coordinates, or null to use the default comparer.</param>
    public void Sort(int index, int count, IComparer<Coordinate> comparer)
    {
      if (index < 0 || count < 0)
        throw new ArgumentOutOfRangeException("index");

      lock (this)
      {
        if (Count - index < count)
          throw new ArgumentOutOfRangeException("count");

        // A null comparer uses the default ordering of Coordinate.
        Array.Sort(Items, index, count, comparer);
        Version++;
      }
      // Sorting is reported as a reset since positions change arbitrarily.
      OnListChanged(CoordinatesChangedType.Reset, -1, count);
    }

    /// <summary>
    /// Gets or sets the <see cref="Coordinate"/> at the specified index.
    /// </summary>
    /// <value></value>
    /// <returns>
    /// The <see cref="Coordinate"/> at the specified index.
    /// </returns>
    /// <exception cref="ArgumentOutOfRangeException">
    /// <c>index</c> is not a valid index in the
    /// <see cref="CoordinateCollection"/>.</exception>
    public Coordinate this[int index]
    {
      get
      {
        Coordinate ret;
        lock (this)
        {
          if (index >= Count)
            throw new ArgumentOutOfRangeException("index");
          ret = Items[index];
        }
        return ret;
      }
      set
      {
        if (value == null)
          throw new ArgumentNullException("value");

        lock (this)
        {
          if (index >= Count)
            throw new ArgumentOutOfRangeException("index");

          // Assigning the same instance is a no-op: no handler churn, no version bump and no
          // event.
          if (ReferenceEquals(Items[index], value))
            return;

          // Handlers move from the old coordinate to the new one so only coordinates in the list
          // notify this collection.
          DetachCoordinatePropertyChanged(Items[index]);
          AttachedCoordinatePropertyChanged(value);

          Items[index] = value;
          Version++;
        }
        OnListChanged(CoordinatesChangedType.CoordinateChanged, index, 1);
      }
    }

    private void AttachedCoordinatePropertyChanged(Coordinate item)
    {
      if (item == null)
        return;

      INotifyPropertyChanged npc = item as INotifyPropertyChanged;

      if (npc == null)
        return;

      // One delegate instance is cached so the same handler object is added and removed from every
      // coordinate.
      if (_propertyChangedEventHandler == null)
      {
        _propertyChangedEventHandler =
          CoordinatePropertyChanged;
      }

      npc.PropertyChanged += _propertyChangedEventHandler;
    }

    private void DetachCoordinatePropertyChanged(Coordinate item)
    {
      if (item == null)
        return;

      INotifyPropertyChanged npc = item as INotifyPropertyChanged;
      if (npc != null && (_propertyChangedEventHandler != null))
      {
        npc.PropertyChanged -= _propertyChangedEventHandler;
      }
    }

    private void CoordinatePropertyChanged(object sender,
      PropertyChangedEventArgs e)
    {
      if (RaiseListChangedEvents == false)
        return;

      if (sender == null || e == null || string.IsNullOrEmpty(e.PropertyName))
        return;

      Coordinate coord = sender as Coordinate;
      if (coord == null)
        return;

      // Caches the last index that changed so repeated edits of one coordinate skip the linear
      // search.
      int index = _lastChangeIndex;
      var mustLookForCoord = index < 0 || index >= Count;

      if (index >= 0 && index < Count)
      {
        // If the cached slot holds a coordinate at another position, the index is looked up again.
        // IndexOf matches by position, so an earlier equivalent coordinate may be reported
        // instead.
        if (!this[index].EquivalentTo(coord))
          mustLookForCoord = true;
      }

      if (mustLookForCoord)
      {
        index = IndexOf(coord);
        _lastChangeIndex = index;
      }

      // A coordinate no longer in the list stops notifying this collection.
      if (index == -1)
      {
        DetachCoordinatePropertyChanged(coord);
        return;
      }
      else
      {
        OnListChanged(CoordinatesChangedType.CoordinateChanged, index, 1);
      }
    }

    private void OnListChanged(CoordinatesChangedType type, int index, int count)
    {
      if (RaiseListChangedEvents == false)
        return;

      // The cached Extent is dropped only when events are enabled; changes made with events off
      // leave the old extent cached.
      _extent = null;

      if (ListChanged == null)
        return;

      var args = new CoordinatesChangedEventArgs(type, index, count);
      ListChanged(this, args);
    }

    private void ResetEvents(bool eventState)
    {
      RaiseListChangedEvents = eventState;
    }

    private bool TurnOffEvents()
    {
      bool eventState = RaiseListChangedEvents;
      RaiseListChangedEvents = false;

      return eventState;
    }

    /// <summary>
    /// Sequentially examines the collection finding any duplicated coordinates
    /// and removing all coordinate duplicates that directly proceed another.
    ///
    /// <para>
    /// This method does not find and remove all duplicates from
    /// the collection, it searches the collection and removes only
    /// those duplicates that directly proceed one another in the
    /// collection.
    /// </para>
    /// </summary>
    public void RemoveDuplicatedCoordinates()
    {
      bool state = TurnOffEvents();

      try
      {
        lock (this)
        {
          // Going backwards keeps lower indexes valid while later items are removed. With events
          // off, no per-item event is raised, and no summary event follows either.
          for (int i = Count - 1; i > 0; i--) // go backwards
          {
            if (this[i - 1].EquivalentTo(this[i]))
              RemoveAt(i);
          }
        }
      }
      finally
      {
        ResetEvents(state);
      }
    }

    /// <summary>
    /// Gets the <see cref="Envelope"/> that the entire set of  <see cref="Coordinate"/> instances
    /// held by this <see cref="CoordinateCollection"/> object belongs to.
    /// </summary>
    /// <remarks>
    /// The <see cref="Extent"/> property should be used instead of this method.
    /// It gives direct access to the <see cref="Extent"/> for the coordinates.
    /// </remarks>
    [Obsolete(@"Use Extent")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public Envelope GetEnvelope()
    {
      return this.Extent;
    }

    /// <summary>
    /// Gets the <see cref="Envelope"/> that the entire set of  <see cref="Coordinate"/> instances
    /// held by this <see cref="CoordinateCollection"/> object belongs to.
    /// </summary>
    /// <value>
    /// The <see cref="Envelope"/> for all the <see cref="Coordinate"/> instances
    /// in the collection.
    /// </value>
    public Envelope Extent
    {
      get
      {
        lock (this)
        {
          // The extent is built lazily and reused until the next change that notifies listeners.
          if (_extent == null)
            _extent = new Envelope(this);
        }

        return _extent;
      }
    }

    /// <summary>
    /// Gets the nearest coordinate along or on this geometry,
    /// and the segment index the nearest coordinate lies on to a target coordinate.
    /// </summary>
    /// <param name="targetCoordinate">The target <see cref="Coordinate"/>.</param>
    /// <param name="queryNearestCoordinate">The <see cref="Coordinate"/> that is
    /// the nearest one found from this geometry.</param>
    /// <param name="segmentIndex">The segment index the <paramref name="queryNearestCoordinate"/>
    /// lies on. The <paramref name="segmentIndex"/> is the index of the first coordinate
    /// used to form to form the segment. The other coordinate is found by providing
    /// the passed in the <paramref name="segmentIndex"/>+1 to this
    /// <see cref="CoordinateCollection"/>.</param>
    /// <param name="squareDistanceFound">The squared distance from the 
    /// <paramref name="queryNearestCoordinate"/> to the
    /// <paramref name="targetCoordinate"/>.</param>
    /// <returns>
    /// <see langword="true"/> if a point was found from
    /// the geometry to the target coordinate; otherwise <see langword="false"/>.
    /// </returns>
    /// <exception cref="ArgumentNullException">
    /// <c>targetCoordinate</c> or
    /// <c>queryNearestCoordinate</c> is <see langword="null"/>.
    /// </exception>
    public bool GetNearestCoordinate(
      Coordinate targetCoordinate,
      Coordinate queryNearestCoordinate,
      ref int segmentIndex,
      ref double squareDistanceFound)
    {
      if (targetCoordinate == null)
        throw new ArgumentNullException("targetCoordinate");

      if (queryNearestCoordinate == null)
        throw new ArgumentNullException("queryNearestCoordinate");

      // Outputs are reset first, so a false return always leaves an empty coordinate, index -1 and
      // double.MaxValue.
      queryNearestCoordinate.SetEmpty();
      segmentIndex = -1;
      squareDistanceFound = double.MaxValue;

      lock (this)
      {
        int count = this.Count;

        if (count == 0)
          return false;
        // A single point has no segment, so the vertex search gives the answer and segmentIndex is
        // 0.
        if (count == 1)
          return GetNearestVertex(targetCoordinate, queryNearestCoordinate,
            ref segmentIndex, ref squareDistanceFound);

        var closest = new Coordinate();

        for (int startingIndex = 0; startingIndex < count - 1; startingIndex++)
        {
          double sqDist = ClosestCoordinateToLineSegment(
            this[startingIndex], this[startingIndex + 1],
            targetCoordinate, closest);

          // A strict less-than keeps the first segment on a tie, so a point equidistant to two
          // segments reports the lower index.
          if (sqDist < squareDistanceFound)
          {
            queryNearestCoordinate.Assign(closest);
            segmentIndex = startingIndex;
            squareDistanceFound = sqDist;
          }
        }
      }

      return segmentIndex >= 0;
    }

    /// <summary>
    /// Gets the nearest vertex on this geometry,
    /// and the index the nearest vertex lies on to a target coordinate.
    /// </summary>
    /// <param name="inputCoordinate">The target <see cref="Coordinate"/>.</param>
    /// <param name="queryNearestVertex">The <see cref="Coordinate"/> that is
    /// the nearest one found from this collection of coordinates.</param>
    /// <param name="vertexIndex">The index the <paramref name="queryNearestVertex"/>
    /// lies on. The <paramref name="vertexIndex"/> is the index of the coordinate
    /// closest to the target coordinate.</param>
    /// <param name="squareDistanceFound">The squared distance from the
    /// <paramref name="queryNearestVertex"/> to the
    /// <paramref name="inputCoordinate"/>.</param>
    /// <returns>
    /// <see langword="true"/> if a point was found from
    /// the geometry to the target coordinate; otherwise <see langword="false"/>.
    /// </returns>
    /// <exception cref="ArgumentNullException">
    /// <c>inputCoordinate</c> or
    /// <c>queryNearestVertex</c> is <see langword="null"/>.
    /// </exception>
    public bool GetNearestVertex(
      Coordinate inputCoordinate,
      Coordinate queryNearestVertex,
      ref int vertexIndex,
      ref double squareDistanceFound)
    {
      if (inputCoordinate == null)
        throw new ArgumentNullException("inputCoordinate");

      if (queryNearestVertex == null)
        throw new ArgumentNullException("queryNearestVertex");

      vertexIndex = -1;
      queryNearestVertex.SetEmpty();
      squareDistanceFound = double.MaxValue;

      lock (this)
      {
        int count = Count;

        if (count == 0)
          return false;

        // The search stops early on an exact hit, since no vertex can be closer than distance 0.
        for (int i = 0, iLast = count; (i < iLast) && (squareDistanceFound > 0d); i++)
        {
          var qc = this[i];

          double sqDist = inputCoordinate.SquareDistance(qc);
          if (sqDist < squareDistanceFound)
          {
            vertexIndex = i;
            queryNearestVertex.Assign(qc);
            squareDistanceFound = sqDist;
          }
        }
      }

      return vertexIndex >= 0;
    }

    /// <summary>
    /// Gets the index of the last <see cref="Coordinate"/> instance held by
    /// this collection.
    /// </summary>
    public int LastIndex
    {
      get { return Count - 1; }
    }

    /// <summary>
    /// Gets if this <see cref="Coordinate"/>s in this <see cref="CoordinateCollection"/>
    /// point flow in a counter clockwise direction when plotted in planar space.
    /// </summary>
    /// <value>
    /// <see langword="true"/> if the <see cref="CoordinateCollection"/> is
    /// serialized counter-clockwise; otherwise <see langword="false"/>.
    /// </value>
    public bool IsCounterClockwise
    {
      get
      {
        bool ret;
        lock (this)
        {
          ret = CheckIsCounterClockwise(this);
        }

        return ret;
      }
    }

    /// <summary>
    /// Serializes the coordinates such that when plotted in planar space
    /// they will flow in a clockwise manner. Also, if the first
    /// and last are not equal, appends another <see cref="Coordinate"/>
    /// with the same x and y values as the first one.
    /// </summary>
    public void MakeShell()
    {
      MakeRing();

      if (IsCounterClockwise)
        Reverse();
    }

    /// <summary>
    /// Serializes the coordinates such that when plotted in planar space
    /// they will flow in a counter-clockwise manner. Also, if the first
    /// and last are not equal, appends another <see cref="Coordinate"/>
    /// with the same x and y values as the first one.
    /// </summary>
    public void MakeHole()
    {
      MakeRing();

      if (!IsCounterClockwise)
        Reverse();
    }

    /// <summary>
    /// Appends a <see cref="Coordinate"/> with the same x and y
    /// as the first coordinate, when the first and last
    /// <see cref="Coordinate"/> in the collection are
    /// not equal.
    /// </summary>
    public void MakeRing()
    {
      // With zero or one coordinate there is nothing to close.
      if (Count <= 1)
        return;

      int changedIndex = -1;

      lock (this)
      {
        if (!IsARing)
        {
          // Appends the first coordinate object itself, not a copy, so the closing point is the
          // same instance as the start point.
          changedIndex = AddWithoutEvent(this[0]);
        }
      }

      if (changedIndex >= 0)
      {
        OnListChanged(CoordinatesChangedType.CoordinateAdded,
          changedIndex, 1);
      }
    }

    /// <summary>
    /// Gets whether the <see cref="Coordinate"/>s of this <see cref="CoordinateCollection"/>,
    /// when drawn, produce a shell - assuming that the first and last Coordinate
    /// forms a ring, two Coordinates are enough to make a ring.
    /// </summary>
    /// <value>
    /// <see langword="true"/> if this object's Coordinates,
    /// when drawn, form a ring and flow clockwise; otherwise <see langword="false"/>.
    /// </value>
    public bool IsAShell
    {
      get
      {
        bool ret;
        lock (this)
        {
          bool isARing = IsARing;
          ret = isARing && !IsCounterClockwise;
        }

        return ret;
      }
    }

    /// <summary>
    /// Gets whether this <see cref="CoordinateCollection"/> of coordinates,
    /// when drawn, produce a hole - assuming that the first and last Coordinate
    /// forms a ring, two Coordinates are enough to make a ring.
    /// </summary>
    /// <value>
    /// <see langword="true"/> if this collection's coordinates,
    /// when drawn, form a ring and flow counter-clockwise; otherwise <see langword="false"/>.
    /// </value>
    public bool IsAHole
    {
      get
      {
        bool ret;
        lock (this)
        {
          bool isARing = IsARing;
          ret = isARing && IsCounterClockwise;
        }

        return ret;
      }
    }

    /// <summary>
    /// Static method that determined whether the passed in collection
    /// forms a ring.
    /// </summary>
    /// <param name="coordinates">
    /// Coordinate collection to test if it forms a ring.
    /// </param>
    /// <returns>
    /// <see langword="true"/> if the collection forms a ring i.e. the first and last
    /// <see cref="Coordinate"/> are the same; otherwise <see langword="false"/>.
    /// </returns>
    public static bool CollectionIsARing(ICollection<Coordinate> coordinates)
    {
      // A ring needs at least two coordinates here, unlike IsARing, which needs three.
      if (coordinates == null || coordinates.Count < 2)
        return false;

      Coordinate firstCoordinate = null;
      Coordinate lastCoordinate = null;

      IList<Coordinate> coords = coordinates as IList<Coordinate>;
      if (coords != null)
      {
        firstCoordinate = coords[0];
        lastCoordinate = coords[coords.Count - 1];
      }
      else
      {
        foreach (Coordinate coord in coordinates)
        {
          if (firstCoordinate == null)
            firstCoordinate = coord;

          lastCoordinate = coord;
        }
      }

      if (firstCoordinate == null || lastCoordinate == null)
        return false;

      return (firstCoordinate.EquivalentTo(lastCoordinate));
    }

    /// <summary>
    /// Gets whether this <see cref="CoordinateCollection"/> instance
    /// forms a ring. If there are only two coordinates in this collection
    /// then <see langword="false"/> is returned.
    /// </summary>
    /// <value>
    /// <see langword="true"/> if this collection's coordinates
    /// form a ring, false otherwise.
    /// </value>
    /// <remarks>
    /// For this method to return <see langword="true"/> the collection must also
    /// have three or more coordinates.
    /// </remarks>
    public bool IsARing
    {
      get
      {
        bool ret;
        lock (this)
        {
          // Two coordinates never count as a ring, even if they are equivalent.
          if (Count <= 2)
            return false;
          ret = this[0].EquivalentTo(this[LastIndex]);
        }

        return ret;
      }
    }

    /// <summary>
    /// Creates a clone of this <see cref="CoordinateCollection"/>.
    /// </summary>
    /// <returns>
    /// A clone of this coordinate collection.
    /// </returns>
    public CoordinateCollection Clone()
    {
      CoordinateCollection newCollection;
      lock (this)
      {
        var newCoordinateList = new List<Coordinate>(Count);

        // Each coordinate is copied, so edits to the clone do not change this collection.
        foreach (Coordinate coordinate in this)
          newCoordinateList.Add(new Coordinate(coordinate));

        newCollection = new CoordinateCollection(newCoordinateList);
      }

      return newCollection;
    }

    /// <summary>
    /// Determines whether this <see cref="CoordinateCollection"/> instance represents
    /// the same coordinates as the passed in geometry. Two lists of coordinates are
    /// equivalent if all their coordinates are equivalent in the same order
    /// or in reversed order.
    /// </summary>
    /// <param name="other">The coordinates to compare for equivalency.</param>
    /// <returns>
    /// <see langword="true"/> if this <see cref="CoordinateCollection"/> is
    /// equivalent to the specified coordinates.
    /// </returns>
    public bool EquivalentTo(CoordinateCollection other)
    {
      if (other == null)
        return false;

      lock (this)
      {
        if (Count != other.Count)
          return false;

        // Despite the names, each flag stays true while that direction still matches and becomes
        // false at the first mismatch; the loop exits once both directions have failed.
        bool notEquivalentForward = true;
        bool notEquivalentReversedOrder = true;

        for (int i = 0, iMax = Count, j = Count - 1; i < iMax; i++, j--)
        {
          if (!this[i].EquivalentTo(other[i]))
            notEquivalentForward = false;

          if (!this[i].EquivalentTo(other[j]))
            notEquivalentReversedOrder = false;

          if (!notEquivalentForward && !notEquivalentReversedOrder)
            return false;
        }
      }

      return true;
    }

    private int SignOfDet2x2(double deltaX1, double deltaY1, double deltaX2, double deltaY2)
    {
      // Axis-aligned vectors are resolved from signs only, avoiding a rounding error in the
      // product of very large or very small values.
      if (deltaX1 == 0 || deltaY2 == 0) // vertical or horizontal
      {
        if (deltaY1 == 0 || deltaX2 == 0) // vertical or horizontal
          return 0;

        if (deltaY1 > 0)
        {
          if (deltaX2 > 0)
            return -1;
          else
            return 1;
        }
        else
        {
          if (deltaX2 > 0)
            return 1;
          else
            return -1;
        }
      }
      else if (deltaY1 == 0 || deltaX2 == 0) // vertical or horizontal
      {
        if (deltaY2 > 0)
        {
          if (deltaX1 > 0)
            return 1;
          else
            return -1;
        }
        else
        {
          if (deltaX1 > 0)
            return -1;
          else
            return 1;
        }
      }

      // Cross product of the two deltas: positive means a left turn. For (1,0) then (0,1) this
      // gives 1.
      double det = (deltaX1 * deltaY2) - (deltaX2 * deltaY1);
      return Math.Sign(det);
    }

    private int SideOfCoordinateAlongLine(Coordinate p1, Coordinate p2, Coordinate q)
    {
      double deltaX1 = p2.X - p1.X;
      double deltaY1 = p2.Y - p1.Y;
      // The second vector runs from p2 to q, so the sign gives the turn direction at p2.
      double deltaX2 = q.X - p2.X;
      double deltaY2 = q.Y - p2.Y;

      return SignOfDet2x2(deltaX1, deltaY1, deltaX2, deltaY2);
    }

    private bool CheckIsCounterClockwise(IList<Coordinate> coordinates)
    {
      if (coordinates == null)
        return false;

      int coordCount = coordinates.Count;

      // A closed ring needs at least four coordinates (three distinct plus the closing one); fewer
      // always report false.
      if (coordCount < 4)
        return false;

      Coordinate topCoord = coordinates[0];
      int topIndex = 0;

      // find top vertex
      for (int i = 1; i < coordCount; i++)
      {
        // The highest vertex is convex, so the turn there gives the winding of the whole ring. On
        // ties, the first one found is kept.
        if (coordinates[i].Y > topCoord.Y)
        {
          topCoord = coordinates[i];
          topIndex = i;
        }
      }

      int aboveIndex = topIndex;

      // find first previous point distinct from topCoord
      do
      {
        aboveIndex--;
        // Steps backwards with wrap-around, skipping coordinates equivalent to the top vertex,
        // such as the closing duplicate.
        if (aboveIndex < 0)
          aboveIndex = coordinates.Count - 1;

      } while (coordinates[aboveIndex].EquivalentTo(topCoord) &&
        aboveIndex != topIndex);

      int aboveIndex2 = topIndex;

      // find first next point that is distinct from topCoord
      do
      {
        // Steps forwards with wrap-around for the same reason.
        aboveIndex2 = (aboveIndex2 + 1) % (coordinates.Count);
      } while (coordinates[aboveIndex2].EquivalentTo(topCoord) &&
        aboveIndex2 != topIndex);

      Coordinate prev = coordinates[aboveIndex];
      if (prev.EquivalentTo(topCoord))
        return false;

      Coordinate next = coordinates[aboveIndex2];
      if (next.EquivalentTo(topCoord))
        return false;

      // A spike where the neighbours coincide gives no usable turn, so it reports false.
      if (prev.EquivalentTo(next))
        return false;

      int side = SideOfCoordinateAlongLine(prev, topCoord, next);

      // A collinear case falls back to comparing x: the ring counts as counter-clockwise when the
      // previous point is to the right of the next.
      if (side == 0)
        return (prev.X > next.X);
      else // +1 is ccw, -1 is cw
        return (side > 0);
    }

    private double ClosestCoordinateToLineSegment(
      Coordinate c1, Coordinate c2,
      Coordinate targetCoordinate,
      Coordinate closestCoordinate)
    {
      // A zero-length segment collapses to its start point and avoids a division by zero below.
      if (c1.EquivalentTo(c2))
      {
        closestCoordinate.Assign(c1);
        return targetCoordinate.SquareDistance(closestCoordinate);
      }

      double dx = (c2.X - c1.X);  // X differential
      double dy = (c2.Y - c1.Y);  // Y differential

      double pdx = (targetCoordinate.X - c1.X);
      double pdy = (targetCoordinate.Y - c1.Y);

      double dap = (pdx * dx) + (pdy * dy);
      double denom = (dx * dx) + (dy * dy);

      // A negative projection means the target lies before c1, so c1 is the closest point.
      if (((dap < 0) && (denom > 0)) || ((dap > 0) && (denom < 0)))
      {
        closestCoordinate.Assign(c1);
        return targetCoordinate.SquareDistance(closestCoordinate);
      }

      // A projection past the squared length means the target lies beyond c2.
      if (dap > denom)
      {
        closestCoordinate.Assign(c2);
        return targetCoordinate.SquareDistance(closestCoordinate);
      }

      // the point concerned lies between the start
      // and end, find the UV
      double uv = dap / denom;
      double oneMinusUv = (1.0 - uv);

      closestCoordinate.Assign((oneMinusUv * c1.X) + (uv * c2.X),
        (oneMinusUv * c1.Y) + (uv * c2.Y));

      return targetCoordinate.SquareDistance(closestCoordinate);
    }

    /// <summary>
    /// An enumerator for the <see cref="CoordinateCollection"/>.
    /// </summary>
    /// <exception cref="InvalidOperationException"> This <see cref="Enumerator"/> is no longer valid.</exception>
    public struct Enumerator : IEnumerator<Coordinate>
    {
      private CoordinateCollection _coordinates;
      private int _currentIndex;
      private int _version;
      private Coordinate _currentCoordinate;

      internal Enumerator(CoordinateCollection list)
      {
        _coordinates = list;
        _currentIndex = 0;
        _version = list.Version;
        _currentCoordinate = null;
      }

      /// <summary>
      /// Move the enumerator use the next found object in the <see cref="CoordinateCollection"/>.
      /// </summary>
      /// <exception cref="InvalidOperationException"> The existing object was
      /// changed while using the enumerator.</exception>
      /// <returns>
      /// <see langword="true"/> if the enumerator was able to move
      /// to the next object; otherwise <see langword="false"/> is returned when
      /// there are no more remaining items in the <see cref="CoordinateCollection"/>.
      /// </returns>
      public bool MoveNext()
      {
        // The version check is done outside the lock, so a change made while another thread is
        // enumerating may be caught only on a later call.
        if (_version != _coordinates.Version)
          throw new InvalidOperationException(Resources.InvalidOperationException_CollectionChanged);

        lock (_coordinates)
        {
          if (_currentIndex < _coordinates.Count)
          {
            _currentCoordinate = _coordinates.Items[_currentIndex];
            _currentIndex++;
            return true;
          }

          // Count + 1 marks the enumerator as finished, which the non-generic Current uses to
          // throw.
          _currentIndex = _coordinates.Count + 1;
          _currentCoordinate = null;
        }

        return false;
      }

      /// <summary>
      /// Gets the current <see cref="Coordinate"/>.
      /// </summary>
      public Coordinate Current
      {
        get { return _currentCoordinate; }
      }

      /// <summary>
      /// Gets the current <see cref="Coordinate"/> object representation.
      /// </summary>
      /// <value></value>
      /// <returns>
      /// The <see cref="Coordinate"/>, as <see cref="System.Object"/>,
      /// held by this <see cref="Enumerator"/>.
      /// </returns>
      /// <exception cref="InvalidOperationException"> This <see cref="Enumerator"/> is no longer valid.</exception>
      object IEnumerator.Current
      {
        get
        {
          object ret;

          lock (_coordinates)
          {
            // The non-generic Current throws both before the first MoveNext and after the end; the
            // generic Current returns null instead.
            if (_currentIndex == 0 || _currentIndex == _coordinates.Count + 1)
              throw new InvalidOperationException();

            ret = _currentCoordinate;
          }

          return ret;
        }
      }

      void IEnumerator.Reset()
      {
        if (_version != _coordinates.Version)
          throw new InvalidOperationException(Resources.InvalidOperationException_CollectionChanged);

        _currentIndex = 0;
        _currentCoordinate = null;
      }

      /// <summary>
      /// Free resources of the <see cref="Enumerator"/>.
      /// </summary>
      public void Dispose()
      {
        // no-op
      }
    }
  }
}
