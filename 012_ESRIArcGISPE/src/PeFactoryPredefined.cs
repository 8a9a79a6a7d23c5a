using System;
using System.Collections.Generic;
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Static helpers that list predefined factory objects as name/code pairs, sorted by name,
	/// optionally filtered by geographic extent.
	/// </summary>
	public class PeFactoryPredefined
	{
		public const int PE_EXTENT_OPTS_NONE	 = 0;
		/// <summary>
		/// Bit flag tested with a bitwise AND, so it can be combined with other option bits; NONE
		/// keeps only results fully inside the extent.
		/// </summary>
		public const int PE_EXTENT_OPTS_PARTIAL = 2;

		/**
		 * Creates and returns a list of the objects of the requested type from the 
		 * PE object factory's database that lie within a geographic extent.	 Each 
		 * list item contains a description (name) of a projection engine object and 
		 * a unique key value that identifies that object within the database.
		 * @param type
		 * Object type: a geographic, projected, geocentric, vertical or 
		 * horizontal-vertical coordinate system, a geographic transformation or a 
		 * vertical transformation.	 Any other type returns null.
		 * @param ext
		 * Extent that the returned objects must lie in.
		 * @param options
		 * PE_EXTENT_OPTS_NONE | PE_EXTENT_OPTS_PARTIAL
		 * Partial extent list will include objects that partially overlap the extent.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] getList(int type, PeGCSExtent ext, int options, PeInteger num) 
		{
			PeTable[] lst = null;

			int ret;
			PeFactoryCodeRangeTable range;
			List<PeTable> slist;
			PeDatabaseKeyTypeCode key;
			int t, c;
			PeFactoryCodeRangeEntry rng;
			PeGCSExtent ext_tmp;
			PeFactoryObj obj, link;
			PeDatabaseKeyCode key2;
			PeFactoryObjMetadata m;
			bool keep;

			// Extent filtering is only defined for these types; any other type sets num to 0 and
			// returns null without touching the database.
			switch (type)
			{
			case PeType.PE_TYPE_GEOGCS:
			case PeType.PE_TYPE_PROJCS:
			case PeType.PE_TYPE_GEOXYZCS:
			case PeType.PE_TYPE_VERTCS:
			case PeType.PE_TYPE_HVCOORDSYS:
			case PeType.PE_TYPE_GEOGTRAN:
			case PeType.PE_TYPE_VERTTRAN:
				break;
			default:
				if (num != null) 
				{
					num.val = 0;
				}
				return null;
			}

			// The database must be initialized before the code range table and find calls are
			// used.
			PeDatabase.init(null, 0);

			/* use the code range table to find out what to search for */
			range = PeFactoryCodeRanges.getTable(type);
			// With no range table for the type the result stays null and num is set to 0, which
			// differs from an empty array.
			if (range != null) 
			{
				slist = new List<PeTable>();
				key = new PeDatabaseKeyTypeCode(type, 0);

				for (t = 0; t < range.getSize(); ++t) 
				{
					rng = range.getEntry(t);
					// Both range bounds are inclusive, so every code from min to max inclusive is
					// probed, including codes that have no object.
					for (c = rng.getMinCode(); c <= rng.getMaxCode(); ++c) 
					{	
						// The key object is reused across iterations; only its code changes, so it
						// must not be kept by the callee between calls.
						key.code = c;

						/* read in the GCS metadata */
						obj = PeFactoryFind.find(0, PeDefs.PE_TYPE_METADATA, key, 3);
						// Only entries whose low four status bits are non-zero are considered; a
						// found entry with status bits all zero is skipped.
						if (obj != null&& (obj.mHdr.getStatus() & 15) != 0) 
						{
							m = (PeFactoryObjMetadata) obj;
							ext_tmp = new PeGCSExtent(m.mLlon, m.mSlat,
								m.mRlon, m.mNlat, m.mPrimem, m.mFactor);
							// The return code selects keep rules below: 4 always keeps, 2 and 3
							// keep only with the partial option, anything else drops the code.
							ret = PeGCSExtent.gcs_extent_intersect(ext, ext_tmp, null);

							/* see if our rectangle isn't outside this one */
							keep = false;
							switch (ret) 
							{
							case 2:
							case 3:
								if ((options & PE_EXTENT_OPTS_PARTIAL) != 0) 
								{
									keep = true;
								}
								break;
							case 4:
								keep = true;
								break;
							default:
								break;
							}
			
							if (keep) 
							{

								/* make sure the database object is really there, we're caching
								 * these ranges now so we need to verify we haven't dropped it
								 */
								key2 = new PeDatabaseKeyCode(c);
								link = PeFactoryFind.find(0, type, key2, 1);
								if (link != null) 
								{
									slist.Add(new PeTable(c, link.mHdr.getName()));
								}
							}
						}
					}
				}

				lst = slist.ToArray();
				// Sorting is by name only, so entries with equal names keep no defined relative
				// order.
				Array.Sort(lst, compare);
			}

			if (num != null) 
			{
				// num reports 0 both when nothing matched and when the list is null.
				num.val = (lst == null ? 0 : lst.Length);
			}

			return lst;
		}

		/**
		 * Creates and returns a list of all objects of the requested type.	 Each list 
		 * item contains a description (name) of a projection engine object and a unique 
		 * key value that identifies that object within the database.
		 * @param type
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] getList(int type, PeInteger num) 
		{
			PeTable[] lst = null;

			PeFactoryCodeRangeTable range;
			List<PeTable> slist;
			PeDatabaseKeyCode key;
			int t, c;
			PeFactoryCodeRangeEntry rng;
			PeFactoryObj obj;

			// Method, projection and parameter types are served from in-memory lists rather than
			// the database ranges.
			switch (type) 
			{
			case PeType.PE_TYPE_METHOD:
				return method(num);
			case PeType.PE_TYPE_VTMETHOD:
				return vtmethod(num);
			case PeType.PE_TYPE_HTMETHOD:
				return htmethod(num);
			case PeType.PE_TYPE_PROJECTION:
				return projection(num);
			case PeType.PE_TYPE_PARAMETER:
				return parameter(num);
			}			

			PeDatabase.init(null, 0);

			/* use the code range table to find out what to search for */
			range = PeFactoryCodeRanges.getTable(type);
			if (range != null) 
			{
				slist = new List<PeTable>();
				key = new PeDatabaseKeyCode(0);

				for (t = 0; t < range.getSize(); ++t) 
				{
					rng = range.getEntry(t);
					for (c = rng.getMinCode(); c <= rng.getMaxCode(); ++c) 
					{	
						key.code = c;
						// Same status rule as the extent variant: an object counts only if its low
						// four status bits are non-zero.
						obj = PeFactoryFind.find(0, type, key, 1);
						if (obj != null && (obj.mHdr.getStatus() & 15) != 0) 
						{
							slist.Add(new PeTable(c, obj.mHdr.getName()));
						}
					}
				}

				lst = slist.ToArray();
				Array.Sort(lst, compare);
			}

			if (num != null) 
			{
				num.val = (lst == null ? 0 : lst.Length);
			}

			return lst;
		}
  
		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeGeogcs objects
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] geogcs(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_GEOGCS, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeProjcs objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] projcs(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_PROJCS, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeVertcs objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] vertcs(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_VERTCS, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeGeoxyzcs objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] geoxyzcs(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_GEOXYZCS, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeHVCoordsys.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] hvcoordsys(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_HVCOORDSYS, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeDatum objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] datum(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_DATUM, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeVDatum objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] vdatum(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_VDATUM, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeGeogtran objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] geogtran(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_GEOGTRAN, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeVerttran objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] verttran(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_VERTTRAN, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeAngunit objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] angunit(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_ANGUNIT, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeLinunit objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] linunit(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_LINUNIT, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeAreaunit objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] areaunit(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_AREAUNIT, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PePrimem objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] primem(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_PRIMEM, num);
		}

		/**
		 * Creates and returns a list of the code numbers that describe all available 
		 * PeSpheroid objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] spheroid(PeInteger num) 
		{
			return getList(PeType.PE_TYPE_SPHEROID, num);
		}

		/**
		 * Creates and returns a list of the strings that describe all available 
		 * PeMethod objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] method(PeInteger num) 
		{
			int n = PeMethList.getSize();
			PeTable[] tables = new PeTable[n];
			for (int i = 0; i < n; i++) 
			{
				tables[i] = new PeTable(PeMethList.getCode(i), PeMethList.getName(i));
			}

			// The in-memory list order is not kept; callers get the entries re-sorted by name.
			Array.Sort(tables, compare);

			if (num != null) 
			{
				num.val = tables.Length;
			}

			return tables;
		}

		/**
		 * Creates and returns a list of the strings that describe all available 
		 * PeHTMethod objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] htmethod(PeInteger num) 
		{
			int n = PeHTMethList.getSize();
			PeTable[] tables = new PeTable[n];
			for (int i = 0; i < n; i++) 
			{
				tables[i] = new PeTable(PeHTMethList.getCode(i), PeHTMethList.getName(i));
			}

			Array.Sort(tables, compare);

			if (num != null) 
			{
				num.val = tables.Length;
			}

			return tables;
		}

		/**
		 * Creates and returns a list of the strings that describe all available 
		 * PeVTMethod objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] vtmethod(PeInteger num) 
		{
			int n = PeVTMethList.getSize();
			PeTable[] tables = new PeTable[n];
			for (int i = 0; i < n; i++) 
			{
				tables[i] = new PeTable(PeVTMethList.getCode(i), PeVTMethList.getName(i));
			}
			
			Array.Sort(tables, compare);

			if (num != null) 
			{
				num.val = tables.Length;
			}

			return tables;
		}

		/**
		 * Creates and returns a list of the strings that describe all available 
		 * PeProjection objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] projection(PeInteger num) 
		{
			int n = PeProjList.getSize();
			PeTable[] tables = new PeTable[n];
			for (int i = 0; i < n; i++) 
			{
				tables[i] = new PeTable(PeProjList.getCode(i), PeProjList.getName(i));
			}

			Array.Sort(tables, compare);

			if (num != null) 
			{
				num.val = tables.Length;
			}

			return tables;		
		}

		/**
		 * Creates and returns a list of the strings that describe all available 
		 * PeParameter objects.
		 * @param num
		 * number of items in returned list
		 * @return
		 * list with all items
		 */
		public static PeTable[] parameter(PeInteger num) 
		{
			int n = PeParmList.getSize();
			PeTable[] tables = new PeTable[n];
			for (int i = 0; i < n; i++) 
			{
				tables[i] = new PeTable(PeParmList.getCode(i), PeParmList.getName(i));
			}

			Array.Sort(tables, compare);

			if (num != null) 
			{
				num.val = tables.Length;
			}

			return tables;
		}

		/**
		 * Frees array created by getList functions
		 * @param list
		 * list to delete
		 */
		public static void Delete(PeTable[] list) 
		{
			if (list != null) 
			{
				for (int i = 0; i < list.Length; ++i) 
				{
					list[i].setName(null);
				}
				list = null;
			}
		}

		/// <summary>
		/// Ordinal-style string comparison of names; a null name in the first entry throws.
		/// </summary>
		private static int compare(PeTable p1, PeTable p2) 
		{
			return p1.getName().CompareTo(p2.getName());
		}

	}
}
