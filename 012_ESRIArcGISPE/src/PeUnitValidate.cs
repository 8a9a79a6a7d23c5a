using System;

namespace ESRI.ArcGIS.PE
{
	// Takes a number (the value of a unit) and a string (the name of a unit).
	// Checks to see if the value/name pair is a "known unit".
	// If the pair matches a table entry, return the table value. Otherwise, return the input value.
	internal class PeUnitValidate 
	{
		// Takes a number (the value of an angular unit) and a string (the name of
		// an angular unit).  Returns the table value of the first angular unit
		// whose value matches and whose name matches (a null name matches any);
		// otherwise returns the input value.
		internal static double validateAngunit (double value, String name)
		{
			// Matching uses PE_EQ, so a value only approximately equal to a table entry is snapped
			// to the exact table value.
			int    i;

			for (i = 0; i < PeAngunitTbl. list.Length; i++)
			{
				if (PeMacros.PE_EQ(value, PeAngunitTbl.list[i].value))
				{
					// A null name skips the name check, so the first table entry with an equal
					// value wins; table order decides among units sharing a value.
					if (name==null || PeString.equals(name, PeAngunitTbl.list[i].name))
						return PeAngunitTbl.list[i].value;
				}
			}

			return (value);
		}  // validateAngunit 

		// Takes a number (the value of a linear unit) and a string (the name of
		// a linear unit).  Returns the table value of the first linear unit
		// whose value matches and whose name matches (a null name matches any);
		// otherwise returns the input value.
		internal static double validateLinunit (double value, String name)
		{
			int    i;

			for (i = 0; i < PeLinunitTbl. list.Length; i++)
			{
				if (PeMacros.PE_EQ(value, PeLinunitTbl.list[i].value))
				{
					if (name==null || PeString.equals(name, PeLinunitTbl.list[i].name))
						return PeLinunitTbl.list[i].value;
				}
			}

			return (value);
		}  // validateLinunit

		// Takes a number (the value of any kind of unit) and a string (the name of
		// any kind of unit).  Searches the angular units first, then the linear
		// units, and returns the table value of the first entry whose value and
		// name both match; otherwise returns the input value.
		internal static double validateAny (double value, String name)
		{
			int    i;

			// Unlike the two methods above, a null name gets no special case here; it goes
			// straight to PeString.equals.
			for (i = 0; i < PeAngunitTbl. list.Length; i++)
			{
				if (PeMacros.PE_EQ(value, PeAngunitTbl.list[i].value)
				 && PeString.equals(name, PeAngunitTbl.list[i].name))
					return PeAngunitTbl.list[i].value;
			}

			// Angular units are tried first, so a pair matching both tables returns the angular
			// entry.
			for (i = 0; i < PeLinunitTbl. list.Length; i++)
			{
				if (PeMacros.PE_EQ(value, PeLinunitTbl.list[i].value)
				 && PeString.equals(name, PeLinunitTbl.list[i].name))
					return PeLinunitTbl.list[i].value;
			}

			return (value);
		}  // validateAny
	};  // class PeUnitValidate
}
