/*
 * Static lookup tables for parsing expressions. The first holds 36 uppercase keywords for spatial
 * relations and logic, sorted alphabetically. The second is a 59-entry byte table of token
 * classes.
 */
namespace SolriRo {
	internal class ShpComp
	{
		public static string[] keywords = new string[36]{"AND", "AREA", "BOUNDARY", "CONTAIN", "CONTAINS", "CROSS", "CROSSES", "DIM", "DISJOINT", "EQUAL", "EQUALS", "EXTERIOR", "FALSE", "G1", "G2", "IDENTICAL", "IN", "INSIDE", "INTERIOR", "INTERSECT", "INTERSECTION", "INTERSECTS", "LINEAR", "NIL", "NOT", "NULL", "OR", "OVERLAP", "OVERLAPS", "POINT", "RELATE", "TOPOFORM", "TOUCH", "TOUCHES", "TRUE", "XOR"};
		public static byte[] tokenclass = new byte[59]{2, 3, 7, 0, 0, 0, 0, 4, 0, 1, 1, 7, 11, 6, 6, 0, 0, 0, 7, 0, 0, 0, 3, 3, 8, 3, 2, 0, 0, 3, 13, 0, 0, 0, 11, 2, 9, 9, 1, 1, 1, 1, 1, 10, 10, 10, 10, 6, 6, 6, 6, 6, 6, 12, 12, 12, 12, 12, 12};
	}
}
