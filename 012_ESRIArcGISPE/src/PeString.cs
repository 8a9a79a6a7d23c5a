using System;
using System.Collections.Generic;
using System.IO;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// String helpers of the engine. Names and keywords compare without regard to case.
	/// </summary>
	public class PeString
	{
		/// <summary>
		/// Case-insensitive equality; two nulls are equal, a null and a string are not.
		/// </summary>
		public static bool equals(string s1, string s2)
		{
			if (s1 == null || s2 == null)
				return s1 == s2;
			return string.Equals(s1, s2, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// True when s1 begins with s2 (compared over the length of s2, ignoring case).
		/// </summary>
		public static bool equalsLen2(string s1, string s2)
		{
			if (s1 == null || s2 == null)
				return false;
			return s1.StartsWith(s2, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// Case-insensitive position of name in str, or -1.
		/// </summary>
		public static int IndexOf(string str, string name)
		{
			if (str == null || name == null)
				return -1;
			return str.IndexOf(name, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// Splits a line at any of the delimiter characters and trims each field. A null or empty
		/// delimiter splits at white space and drops empty fields.
		/// </summary>
		public static string[] parseLine(string line, string delims)
		{
			if (line == null)
				return new string[0];
			if (string.IsNullOrEmpty(delims))
				return line.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
			string[] fields = line.Split(delims.ToCharArray());
			for (int i = 0; i < fields.Length; i++)
				fields[i] = fields[i].Trim();
			return fields;
		}

		/// <summary>
		/// Reads one logical line: a line that ends with a backslash continues on the next one.
		/// Returns null at the end of the file.
		/// </summary>
		public static string readMultiLine(TextReader reader)
		{
			string line = reader.ReadLine();
			if (line == null)
				return null;
			List<string> parts = new List<string>();
			while (line != null && line.EndsWith("\\"))
			{
				parts.Add(line.Substring(0, line.Length - 1));
				line = reader.ReadLine();
			}
			if (line != null)
				parts.Add(line);
			return string.Concat(parts.ToArray());
		}
	}
}
