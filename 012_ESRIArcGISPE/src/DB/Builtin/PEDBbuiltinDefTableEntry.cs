/*
 * Pairs an object type and a macro-name prefix with its array of definition entries. It finds an
 * entry by code or by macro with a linear scan that returns the first match, or null when nothing
 * matches.
 */
using System;

using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
	class PeDBbuiltinDefTableEntry
	{
	   internal int type;
	   internal String prefix;
	   internal PeDBbuiltinDefEntry[] entries;
	
	   internal PeDBbuiltinDefTableEntry(int type, String prefix, PeDBbuiltinDefEntry[] e)
	   {
	      this.type = type;
		  this.prefix = prefix;
		  this.entries = e;   
	   }
	
	   internal PeDBbuiltinDefEntry findByInt(int code)
	   {
	      for (int n=0; n<entries.Length; n++)
	      {
	         if (entries[n].code == code) return entries[n];
	      }
	      return null;
	   }
	
	   internal PeDBbuiltinDefEntry findByMacro(String s)
	   {
	      for (int n=0; n<entries.Length; n++)
	      {
	         if (PeString.equals(entries[n].macro, s)) return entries[n];
	      }
	      return null;
	   }
	}
}
