/*
 * A bindable list of coordinate rings that turns list edits and edits inside each ring into
 * GeometryChangedEventArgs raised through the ListChanged delegate. Rings given to InsertItem or
 * SetItem are stored as new CoordinateCollection instances built from them and subscribed to, and
 * rings that are replaced, removed or cleared are unsubscribed. For polygons, Shells and Holes
 * lazily split the rings into shells and counterclockwise holes, each hole going to a shell whose
 * envelope contains it; every notified change discards that split so the next read rebuilds it.
 */
namespace ESRI.ArcGIS.Mobile.Geometries
{
	using System;
	using System.ComponentModel;
	using System.Collections.Generic;


	internal class PartCollection : BindingList<CoordinateCollection>
	{
		/// <summary>
		/// A plain public delegate field, not an event; the private OnListChanged invokes it with
		/// this list as sender.
		/// </summary>
		public EventHandler<GeometryChangedEventArgs> ListChanged;
		private bool _isPolygon ;
		private List<CoordinateCollection> _shells ;
		/// <summary>
		/// _holes[i] holds the holes of _shells[i]; the two lists are rebuilt together so indices
		/// stay aligned.
		/// </summary>
		private List<List<CoordinateCollection>> _holes ;
		private bool _polygonStructureInitialized ;

		internal PartCollection(bool isPolygon)
		{
			_isPolygon = isPolygon ;
			_shells = new List<CoordinateCollection>() ;
			_holes = new List<List<CoordinateCollection>>() ;
		}


		/// <summary>
		/// Both list and ring changes end here, and the cached shell/hole split is dropped before
		/// the handler runs, so a handler that reads Shells or Holes gets a fresh split.
		/// </summary>
		private void OnListChanged(GeometryChangedType type, int newPartIndex, int oldPartIndex, int newVertexIndex, int oldVertexIndex, int verticesCount)
		{
			_shells.Clear();
			_holes.Clear();
			_polygonStructureInitialized = false ;

			if (this.ListChanged != null)
			{
				GeometryChangedEventArgs args = new GeometryChangedEventArgs(type, newPartIndex, oldPartIndex, 
					newVertexIndex, oldVertexIndex, verticesCount);
				this.ListChanged(this, args);
			}
		}

		// override OnListChanged and dispatch into the delegate
		protected override void OnListChanged(ListChangedEventArgs e)
		{
			GeometryChangedType type;
			switch (e.ListChangedType)
			{
				case ListChangedType.ItemAdded:
					type = GeometryChangedType.PartAdded;
					break;
				case ListChangedType.ItemDeleted:
					type = GeometryChangedType.PartDeleted;
					break;
				case ListChangedType.ItemChanged:					
					// Item replacements are reported as a part reset.
					type = GeometryChangedType.PartReset;
					break;
				default:
					// Resets and other list notifications become Cleared when no parts remain,
					// otherwise PartReset.
					if (this.Count == 0)
						type = GeometryChangedType.Cleared;
					else
						type = GeometryChangedType.PartReset;
					break;
			}

			// Whole-part changes carry no vertex data, so the vertex indices and count are -1.
			OnListChanged(type, e.NewIndex, e.OldIndex, -1, -1, -1);
		}

		internal List<List<CoordinateCollection>> Holes
		{
			get
			{
				if (!_isPolygon)
				{
					// Non-polygon collections have no shells or holes and return null rather than
					// an empty list.
					return null;
				}
				InitializePolygonStructure() ;
				return _holes ;
			}
		}

		internal List<CoordinateCollection> Shells
		{
			get
			{
				if (!_isPolygon)
				{
					return null;
				}
				InitializePolygonStructure();
				return _shells ;
			}
		}

		private void InitializePolygonStructure()
		{
			if (_polygonStructureInitialized)
				return ;
			
			_shells.Clear() ;
			_holes.Clear() ;

			List<CoordinateCollection> circles = new List<CoordinateCollection>() ;

			for (int index = 0, count = this.Count ; index < count ; index ++)
			{
				CoordinateCollection cur = this[index] ;
				// Counterclockwise rings are hole candidates; every other ring is a shell and gets
				// an empty hole list at the same index.
				if (cur.IsCounterClockwise)
				{
					circles.Add(cur) ;
					continue ;
				}
				_shells.Add(cur) ;
				_holes.Add(new List<CoordinateCollection>()) ;
			}

			Envelope env1 = new Envelope() ;
			Envelope env2 = new Envelope() ;
			int select = -1 ;

			for (int i1 = 0, count1 = circles.Count ; i1 < count1 ; i1 ++)
			{
				CoordinateCollection circle = circles[i1] ;
				env1.Initialize(circle) ;
				select = -1 ;
			
				Coordinate start = circle[0] ;
				for (int i2 = 0, count2 = _shells.Count ; i2 < count2 ; i2 ++)
				{
					CoordinateCollection shell = _shells[i2] ;
					env2.Initialize(shell) ;
					// Containment compares envelopes only. The last matching shell wins, and
					// a hole inside no shell is not assigned.
					if (env2.Contains(env1))
					{
						select = i2 ;
					}
				}
                if (select >= 0)
                {
				    _holes[select].Add(circle) ;
                }
			}

			_polygonStructureInitialized = true ;
		}

		protected override void OnAddingNew(AddingNewEventArgs args)
		{
			if (args == null)
			{
				throw new ArgumentNullException("args");
			}
			// Objects from AddingNew are subscribed directly rather than rebuilt as a new
			// instance.
			CoordinateCollection cur = args.NewObject as CoordinateCollection;
			if (cur != null)
				cur.ListChanged += OnCoordinateCollectionChanged;
			base.OnAddingNew(args);
		}

		protected override void InsertItem(int index, CoordinateCollection item)
		{
			if (item == null)
			{
				throw new ArgumentNullException("item");
			}
			// The stored ring is a new instance built from item, and only that instance is
			// subscribed.
			CoordinateCollection cur = new CoordinateCollection(item);
			cur.ListChanged += OnCoordinateCollectionChanged;
			base.InsertItem(index, cur);
		}

		protected override void SetItem(int index, CoordinateCollection item)
		{
			// Setting the same reference is a no-op and raises no change.
			if (item == this[index])
			{
				return;
			}
			CoordinateCollection cur = base[index];
			// Unhook the outgoing ring so later edits to it no longer report into this list.
			cur.ListChanged -= OnCoordinateCollectionChanged;
            cur = new CoordinateCollection(item);
			cur.ListChanged += OnCoordinateCollectionChanged;

			base.SetItem(index, cur);
		}

		protected override void ClearItems()
		{
			// Handlers are detached before the base clear removes the items.
			foreach (CoordinateCollection cur in this)
			{
				cur.ListChanged -= OnCoordinateCollectionChanged;
			}
			base.ClearItems();
		}

		protected override void RemoveItem(int index)
		{
			CoordinateCollection cur = this[index];
			cur.ListChanged -= OnCoordinateCollectionChanged;
			base.RemoveItem(index);
		}

		private void OnCoordinateCollectionChanged(object sender, CoordinatesChangedEventArgs e)
		{
			// Coordinate change kinds not listed in the switch fall back to PartReset.
			GeometryChangedType type = GeometryChangedType.PartReset;
			switch (e.CoordinatesChangedType)
			{
				case CoordinatesChangedType.CoordinateAdded:
					type = GeometryChangedType.CoordinateAdded;
					break;
				case CoordinatesChangedType.CoordinateChanged:
					type = GeometryChangedType.CoordinateChanged;
					break;
				case CoordinatesChangedType.CoordinateDeleted:
					type = GeometryChangedType.CoordinateDeleted;
					break;
				case CoordinatesChangedType.CoordinateMoved:
					// Moves raise nothing and also leave the cached shell/hole split in place.
					return;
				case CoordinatesChangedType.RangeCoordinatesAdded:
					type = GeometryChangedType.RangeCoordinatesAdded;
					break;
				case CoordinatesChangedType.RangeCoordinatesRemoved:
					type = GeometryChangedType.RangeCoordinatesRemoved;
					break;
                case CoordinatesChangedType.Reversed:
                    type = GeometryChangedType.PartReversed;
                    break;
			}
			CoordinateCollection coords = sender as CoordinateCollection;
			int index = IndexOf(coords);
			// The ring's position in this list is the part index; the same vertex index is passed
			// as both new and old.
			OnListChanged(type, index, -1, e.VertexIndex, e.VertexIndex, e.VerticesCount);
		}
	}
}
