/*
 * Holds a named list of doubles and converts it to and from the text form
 * ARRAY["name",count,v1,...]. The public constructor validates the input and copies the caller's
 * values. fromArgs and fromString wrap construction and parsing so that a PeProjectionException
 * becomes a null result. parse reads the tokens produced by PeTokenList and returns where it
 * stopped. No code or authority is kept, so getCode returns 0, getAuth returns null and their
 * setters do nothing.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	/// <exclude/>
	public class PeArray: PeObject
	{
		private int mNumValues;
		private double [] mValues;
  
		private void init ()
		{
			mHdr = new PeHeader (PeDefs.PE_TYPE_ARRAY);
			mNumValues = 0;
			mValues = null;
		}
    
		internal PeArray () // for use in 'fromString'
		{    
			init ();
		}
    
		/// <summary>
		/// A null name becomes empty. Only the first numValues entries of values are copied, so
		/// values may be longer than numValues, and the caller's array is not kept.
		/// </summary>
		public PeArray (string name, int numValues, double [] values)
		{
			if (name == null)
				name = "";
			if (name != null && name.Length >= PeDefs.PE_NAME_MAX)
				throw new PeProjectionException ("PeArray()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG, name);
			if (numValues <= 0 || numValues > PeDefs.PE_PARM_MAX)
				throw new PeProjectionException ("PeArray()", PeExceptionDefs.PE_ERR_NEW_INVALID_NUM_VALUES);
			if (values == null)
				throw new PeProjectionException ("PeArray()", PeExceptionDefs.PE_ERR_NEW_NULL_VALUES);

			init ();
			mHdr.setName (name);
			mHdr.setStatus (PeDefs.PE_STATUS_NEW);
			mNumValues = numValues;
			mValues = new double [mNumValues];
			Array.Copy (values, 0, mValues, 0, mNumValues);
		}
    
		public static PeArray fromArgs (string name, int numValues, double [] values)
		{
			PeArray obj = null;
			try {
				obj = new PeArray (name, numValues, values);
			} catch (PeProjectionException) {
				obj = null;
			}
			return obj;
		}
    
		public static PeArray fromString (string str)
		{
			PeArray array = null;
			try {
				if (str == null)
					throw new PeProjectionException ("PeArray.fromString()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_SYNTAX);
				PeTokenList tl = new PeTokenList ();
				// A non-zero result from tl.parse leaves array null without raising an exception.
				if (tl.parse (str, PeDefs.PE_NAME_ARRAY) == 0) {
					array = new PeArray ();
					array.parse (tl, 0);
					tl.Delete ();
				}
			} catch (PeProjectionException) {
				array = null;
			}
			return array;
		}
    
		public override PeObject clone ()
		{
			PeArray obj = new PeArray ();
			obj.mHdr = mHdr.clone ();
			obj.mNumValues = mNumValues;
			obj.mValues = new double [obj.mNumValues];
			Array.Copy (mValues, 0, obj.mValues, 0, obj.mNumValues);
			return obj;
		}
    
		public override void Delete ()
		{
			mHdr.Delete ();
			mHdr = null;
			mNumValues = 0;
			mValues = null;
		}

		public override int getCode () { return 0; }
    
		public override void setCode (int code, string authName, string authVersion) { }
    
		public override bool isEqual (PeObject peobj)
		{
			return (peobj != null 
				&& peobj is PeArray
				&& isEqual ((PeArray) peobj));
		}
    
		/// <summary>
		/// Arrays are equal only when the names match, the counts match and every value is exactly
		/// equal, with no tolerance.
		/// </summary>
		public bool isEqual (PeArray array)
		{
			if (array != null) {
				if ((!PeString.equals (getName (), array.getName ()))
				    || mNumValues != array.mNumValues) {
					return false;
				}
				for (int i = 0; i < mNumValues; i++) {
					if (mValues [i] != array.mValues [i])
						return false;
				}
				return true;
			}
			return false;
		}

		public override string toString ()
		{
			return toString (PeDefs.PE_STR_OPTS_NONE);
		}

		public override string toString (int mode)
		{
			string str = PeDefs.PE_NAME_ARRAY.ToUpper ()
					  + "[\"" + getName () + "\""
					  + "," + mNumValues;
			for (int i = 0; i < mNumValues; i++) {
				str += "," + PeConvert.dtoa (mValues [i]);
			}
			str += "]";
			return str;
		}

		public override PeAuthority getAuth () { return null; }
    
		public override void setAuth (PeAuthority authority) { }
    
		public static PeArray getDefaultArray (PeHTMethod htmethod)
		{
			return PeHTMethList.getDefaultArray (htmethod);
		}
    
		public void setName (string name) { mHdr.setName (name); }
    
		public int getNumValues () { return mNumValues; }
    
		/// <summary>
		/// Returns the internal array itself, so a caller writing into it changes this object.
		/// </summary>
		public double [] getValues () { return mValues; }
    
		/// <summary>
		/// Unlike the constructor, this does no range checks, and a count of zero or less leaves
		/// mValues null.
		/// </summary>
		public void setValues (int numValues, double [] values)
		{
			mValues = null;
			mNumValues = numValues;
			mValues = null;
			if (numValues > 0) {
				mValues = new double [mNumValues];
				Array.Copy (values, 0, mValues, 0, mNumValues);
			}
		}

		internal int parse (PeTokenList tl, int start)
		{
			string name = null;
			if (start >= tl.getSize ())
				throw new PeProjectionException ("PeArray.parse()", 462, PeConvert.itoa (start));
			int numValues;
			double [] values;

			/* Handle ARRAY header */
			int header_level = tl.getLevel (start);
			int end;
			// end stops at the first token that is not nested deeper than the header, so end -
			// start counts the ARRAY keyword and every token under it.
			for (end = start + 1; end < tl.getSize (); end++)
				if (tl.getLevel (end) <= header_level)
					break;
			int limit = end;
			int toc = end - start;
			if (toc < 2)
				throw new PeProjectionException ("PeArray.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS);
			if (!PeString.equals (tl.getString (start), PeDefs.PE_NAME_ARRAY))
				throw new PeProjectionException ("PeArray.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME, PeDefs.PE_NAME_ARRAY);
			start++;
			if (tl.getLevel (start) > header_level + 1)
				throw new PeProjectionException ("PeArray.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_TOO_MANY_TOKENS);
			name = tl.getString (start);
			start++;
      
			if (tl.getLevel (start) > header_level + 1)
				throw new PeProjectionException ("PeArray.parse()", 448);
			numValues = PeConvert.atoi (tl.getString (start));
			values = new double [numValues];
			// The subtree must hold exactly the keyword, the name, the count and the values. For
			// ARRAY["a",2,1.5,3], toc is 5, which equals 2 + 3.
			if (numValues + 3 != toc || numValues > PeDefs.PE_PARM_MAX)
				throw new PeProjectionException ("PeArray.parse()", 425);
			start++;
			for (int i = 0; i < numValues; i++) {
				if (tl.getLevel (i + start) < header_level + 1)
					throw new PeProjectionException ("PeArray.parse()", 460);
				values [i] = PeConvert.atod (tl.getString (i + start));
			}
   
			mHdr.setName (name);
			mHdr.setStatus (PeDefs.PE_STATUS_STRING);
			mNumValues = numValues;
			mValues = values;
			// Returns the index just past this array's tokens, so a caller parsing an enclosing
			// object can continue from there.
			return limit;
		}
	}
}
