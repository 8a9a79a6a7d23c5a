/*
 * Represents a named method that has forward and inverse functions, an optional authority, and the
 * text form HTMETHOD["name",AUTHORITY[...]]. Construction by name checks PeHTMethList for an entry
 * and then completes the object through fillHTMethod. Parsing reads the name and authority from a
 * token list and completes the object the same way. Names are normalized through the
 * PeHTMethodSyns synonym list, and equality compares only those names. Functions given explicitly
 * are stored; otherwise getForward and getInverse ask PeHTMethList on every call.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	/// <exclude/>
	public class PeHTMethod: PeObject
	{
		private PeAuthority mAuthority;
		private PeHTMethodFunction mForward, mInverse;

		private void init ()
		{
			mHdr = new PeHeader (PeDefs.PE_TYPE_HTMETHOD);
			mAuthority = null;
			mForward = null;
			mInverse = null;
		}

		internal PeHTMethod ()
		{
			init ();
		}

 		/// <summary>
 		/// Throws when PeHTMethList has no entry for the name, and fromArgs turns that exception
 		/// into null.
 		/// </summary>
 		public PeHTMethod (string name)
		{
			PeHTMethListEntry entry = PeHTMethList.getEntry (name);
			if (entry == null)
				throw new PeProjectionException ("PeHTMethod()", PeExceptionDefs.PE_ERR_NEW_INVALID_HTMETHOD_NAME);
			init ();
			mHdr.setName (PeSynonym.lookup (name, PeHTMethodSyns.getList ()));
			mHdr.setStatus (PeDefs.PE_STATUS_NEW);
	
			PeHTMethList.fillHTMethod (this);
		}

		/// <summary>
		/// Both functions are required. A null name is allowed here and still goes through the
		/// synonym lookup.
		/// </summary>
		internal PeHTMethod (string name, PeHTMethodFunction forward, PeHTMethodFunction inverse)
		{
			if (name != null && name.Length >= PeDefs.PE_NAME_MAX)
				throw new PeProjectionException ("PeHTMethod()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG, name);
			if (forward == null || inverse == null) {
				throw new PeProjectionException ("PeHTMethod()", PeExceptionDefs.PE_ERR_NEW_NULL_HTMETHOD);
			}
			init ();
			mHdr.setName (PeSynonym.lookup (name, PeHTMethodSyns.getList ()));
			mHdr.setStatus (PeDefs.PE_STATUS_NEW);
			mForward = forward;
			mInverse = inverse;
		}
				
		public static PeHTMethod fromArgs (string name)
		{
			PeHTMethod obj = null;
			try {
				obj = new PeHTMethod (name);
			} catch (PeProjectionException) {
				obj = null;
			}
			return obj;
		}

		public static PeHTMethod fromString (string str)
		{
			PeHTMethod htmethod = null;
			try {
				if (str == null)
					throw new PeProjectionException ("PeHTMethod.fromString()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_SYNTAX);
				PeTokenList tl = new PeTokenList ();
				if (tl.parse (str, PeDefs.PE_NAME_HTMETHOD) == 0) {
					htmethod = new PeHTMethod ();
					htmethod.parse (tl, 0);
					tl.Delete ();
				}	
			} catch (PeProjectionException) {
				htmethod = null;
			}
			return htmethod;
		}
    
		/// <summary>
		/// The copy shares the function references but gets its own header and authority, so
		/// deleting the copy's authority leaves this object's authority intact.
		/// </summary>
		public override PeObject clone ()
		{
			PeHTMethod obj = new PeHTMethod ();
			obj.mForward = mForward;
			obj.mInverse = mInverse;
			obj.mHdr = mHdr.clone ();
			obj.mAuthority = (mAuthority == null) ? null : (PeAuthority) mAuthority.clone ();
			return obj;
		}
    
		public override void Delete ()
		{
			mHdr.Delete ();
			mHdr = null;
			if (mAuthority != null)
				mAuthority.Delete ();
			mAuthority = null;
			mForward = null;
			mInverse = null;
		}
    
		public override bool isEqual (PeObject peobj)
		{
			return (peobj != null 
				&& peobj is PeHTMethod
				&& isEqual ((PeHTMethod) peobj));
		}
    
		public bool isEqual (PeHTMethod htmethod)
		{
			if (htmethod != null
			    && PeString.equals (getName (), htmethod.getName ())) {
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
			PeAuthority authority = null;
      
			// With PE_STR_AUTH_TOP the authority is written using the caller's mode. With
			// PE_STR_AUTH_ALL the mode is reset to none before it is passed to authority.toString.
			if ((mode & PeDefs.PE_STR_AUTH_TOP) != 0) {
				authority = getAuth ();
			} else if ((mode & PeDefs.PE_STR_AUTH_ALL) != 0) {
				authority = getAuth ();
				mode = PeDefs.PE_STR_OPTS_NONE;
			}

			string str = PeDefs.PE_NAME_HTMETHOD.ToUpper ()
					   + "[\"" + getName () + "\"";
			if (authority != null)
				str += "," + authority.toString (mode);
			str += "]";
			return str;
		}
    
		/// <summary>
		/// Builds the authority lazily from the header when the code is above zero and caches it.
		/// If construction fails, null is stored, so a later call tries again.
		/// </summary>
		public override PeAuthority getAuth ()
		{
			if (mAuthority != null)
				return mAuthority;
			if (mHdr.getCode () > 0) {
				try {
					mAuthority = new PeAuthority (mHdr);
				} catch (PeProjectionException) {
					mAuthority = null;
				}
				return mAuthority;
			}
			return null;
		}
    
		/// <summary>
		/// Any authority held before is deleted first, so it must not still be in use elsewhere.
		/// </summary>
		public override void setAuth (PeAuthority authority)
		{
			if (mAuthority != null)
				mAuthority.Delete ();
			mAuthority = authority;
		}
    
		internal PeHTMethodFunction getForward ()
		{
		    if (mForward != null)
			    return mForward;
        	        return PeHTMethList.getForward (this);
		}

		internal PeHTMethodFunction getInverse ()
		{
		    if (mInverse != null)
			    return mInverse;
	            return PeHTMethList.getInverse (this);
		}

		internal int parse (PeTokenList tl, int start)
		{
			PeAuthority authority = null;
			string name = null;
			int i, end, header_level;
			/* Handle HTMETHOD header */
			if (start >= tl.getSize ())
				throw new PeProjectionException ("PeHTMethod.parse()", 462, PeConvert.itoa (start));
			header_level = tl.getLevel (start);
			for (end = start + 1; end < tl.getSize (); end++)
				if (tl.getLevel (end) <= header_level)
					break;
			int limit = end;
			if ((end - start) < 2)
				throw new PeProjectionException ("PeHTMethod.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS);
			if (!PeString.equals (tl.getString (start), PeDefs.PE_NAME_HTMETHOD))
				throw new PeProjectionException ("PeHTMethod.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME, PeDefs.PE_NAME_HTMETHOD);
			start++;
			if (tl.getLevel (start) > header_level + 1)
				throw new PeProjectionException ("PeHTMethod.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_TOO_MANY_TOKENS);
			name = tl.getString (start);
			start++;
      
			/*  Handle authority & others */
			for (i = start; i < end; ) {
				if (tl.getLevel (i) < header_level + 1)
					throw new PeProjectionException ("PeHTMethod.parse()", 460);
				if (PeString.equals (tl.getString (i), PeDefs.PE_NAME_AUTHORITY)) {
			
					if (authority != null)
						throw new PeProjectionException ("PeHTMethod.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_AUTHORITY);
					authority = new PeAuthority ();
					i = authority.parse (tl, i);
		
				}
				else {
					int next;
					for (next = i + 1; next < end; next++)
						if (tl.getLevel (next) <= tl.getLevel (i))
							break;
					i = next;
				}
			}
   
			mHdr.setName (PeSynonym.lookup (name, PeHTMethodSyns.getList ()));
			mHdr.setStatus (PeDefs.PE_STATUS_STRING);
			mAuthority = authority;

		        // As in the name constructor, the object is completed by PeHTMethList.fillHTMethod
		        // once its header holds the normalized name.
		        PeHTMethList.fillHTMethod (this);
			return limit;
		}
	}
}
