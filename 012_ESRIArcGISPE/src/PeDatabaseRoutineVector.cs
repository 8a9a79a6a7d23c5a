using System;
using System.IO;
using System.Reflection;
namespace ESRI.ArcGIS.PE
{
	//
	// PeDatabaseRoutineVector
	//
	/// <summary> This class stores the vector of routines that define a given type of database. The vector is
	/// used to define basic database operations. Since add_record is optional, it should be set to
	/// NULL if it will not be used.</summary>
	public class PeDatabaseRoutineVector
	{
		private PeDatabaseOpenRtn openRtn;
		private PeDatabaseCloseRtn closeRtn;
		private PeDatabaseMaskRtn maskRtn;
		private PeDatabaseCreateRtn createRtn;
		private PeDatabaseDeleteRtn deleteRtn;
		private PeDatabaseFlushRtn flushRtn;
		private PeDatabaseAddrecRtn addrecRtn;
		private PeDatabaseUpdrecRtn updrecRtn;
		private PeDatabaseDelrecRtn delrecRtn;
		private PeDatabaseCountRtn countRtn;
		private PeDatabaseIndexRtn indexRtn;
		private PeDatabaseSearchRtn searchRtn;
		
		/// <summary> Build a routine vector that represents a database type.</summary>
		public PeDatabaseRoutineVector(PeDatabaseOpenRtn openRtn, PeDatabaseCloseRtn closeRtn, PeDatabaseMaskRtn maskRtn, PeDatabaseCreateRtn createRtn, PeDatabaseDeleteRtn deleteRtn, PeDatabaseFlushRtn flushRtn, PeDatabaseAddrecRtn addrecRtn, PeDatabaseUpdrecRtn updrecRtn, PeDatabaseDelrecRtn delrecRtn, PeDatabaseCountRtn countRtn, PeDatabaseIndexRtn indexRtn, PeDatabaseSearchRtn searchRtn)
		{
			this.openRtn = openRtn;
			this.closeRtn = closeRtn;
			this.maskRtn = maskRtn;
			this.createRtn = createRtn;
			this.deleteRtn = deleteRtn;
			this.flushRtn = flushRtn;
			this.addrecRtn = addrecRtn;
			this.updrecRtn = updrecRtn;
			this.delrecRtn = delrecRtn;
			this.countRtn = countRtn;
			this.indexRtn = indexRtn;
			this.searchRtn = searchRtn;
		}
		
		/// <summary> Return the open routine.</summary>
		public PeDatabaseOpenRtn getOpenRtn()
		{
			return openRtn;
		}
		
		/// <summary> Return the close routine.</summary>
		public PeDatabaseCloseRtn getCloseRtn()
		{
			return closeRtn;
		}
		
		/// <summary> Return the mask routine.</summary>
		public PeDatabaseMaskRtn getMaskRtn()
		{
			return maskRtn;
		}
		
		/// <summary> Return the create routine.</summary>
		public PeDatabaseCreateRtn getCreateRtn()
		{
			return createRtn;
		}
		
		/// <summary> Return the delete routine.</summary>
		public PeDatabaseDeleteRtn getDeleteRtn()
		{
			return deleteRtn;
		}
		
		/// <summary> Return the flush routine.</summary>
		public PeDatabaseFlushRtn getFlushRtn()
		{
			return flushRtn;
		}
		
		/// <summary> Return the addrec routine.</summary>
		public PeDatabaseAddrecRtn getAddrecRtn()
		{
			return addrecRtn;
		}
		
		/// <summary> Return the updrec routine.</summary>
		public PeDatabaseUpdrecRtn getUpdrecRtn()
		{
			return updrecRtn;
		}
		
		/// <summary> Return the delrec routine.</summary>
		public PeDatabaseDelrecRtn getDelrecRtn()
		{
			return delrecRtn;
		}
		
		/// <summary> Return the count routine.</summary>
		public PeDatabaseCountRtn getCountRtn()
		{
			return countRtn;
		}
		
		/// <summary> Return the index routine.</summary>
		public PeDatabaseIndexRtn getIndexRtn()
		{
			return indexRtn;
		}
		
		/// <summary> Return the search routine.</summary>
		public PeDatabaseSearchRtn getSearchRtn()
		{
			return searchRtn;
		}
		
		/// <summary> Return the requested database routine vector.</summary>
		internal static PeDatabaseRoutineVector getVector(System.String name)
		{
			// Works on a copy so the name suffixes below never alter the caller's string.
			System.String nm = new System.String(name.ToCharArray());
			// Only these three names get a suffix; any other name is loaded exactly as given.
			if (nm.Equals("pe_db_builtin") || nm.Equals("pe_db_objedit") || nm.Equals("pe_db_wkt"))
			{
				// The suffix follows the executing assembly, so a "#cf" build loads "#cf" database
				// assemblies and any other build loads names ending in "#".
				if (Assembly.GetExecutingAssembly().GetName().Name.EndsWith("#cf"))
					nm += "#cf";
				else
					nm += "#";
			}
			Assembly assem = null;
			AssemblyName aName = new AssemblyName();
			aName.Name = nm;
			try
			{
				// A missing assembly yields null rather than an exception; other load failures
				// still propagate to the caller.
				assem = Assembly.Load(aName);
			}
			catch (System.IO.FileNotFoundException)
			{
				return null;
			}
			if (assem == null)
			{
				return null;
			}
			
			// The loaded assembly must expose a type named "PeDatabaseVector" with a public
			// parameterless constructor and a parameterless public getVector method.
			Type type = assem.GetType("PeDatabaseVector");
			if (type == null)
				return null;
			object instance = System.Activator.CreateInstance(type);
			if (instance == null)
			{
				return null;
			}
			MethodInfo mInfo = type.GetMethod("getVector");
			if (mInfo == null)
			{
				return null;
			}
			object obj = mInfo.Invoke(instance, null);
			if (obj == null)
			{
				return null;
			}
			// A result of any other type is treated like a missing database and gives null.
			return (obj is PeDatabaseRoutineVector?(PeDatabaseRoutineVector) obj:null);
		}
	}
}
