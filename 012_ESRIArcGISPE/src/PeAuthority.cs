using System;

namespace ESRI.ArcGIS.PE
{
	/* <summary>Internal representation of the "authority" named type described in the 
	 * CONTENTS document. This class is public because it is used to hold information
	 * about the reference data source from which supporting data like units and
	 * spheroids are obtained.  It is used primarily internally on the projection
	 * and projection parameter classes.</summary>
	 */
	public class PeAuthority : PeObject
	{
		/// <summary>
		/// The version is kept apart from the header. toString writes it after a colon in the name,
		/// and parse splits it off again.
		/// </summary>
		private string	mVersion;

		private void init()
		{
			mHdr = new PeHeader(PeDefs.PE_TYPE_AUTHORITY);
			mVersion = null;
		}

		internal PeAuthority()
		{
			init();
		}

		internal PeAuthority(PeHeader hdr)
		{
			init();
			// A header without an authority name yields a "CUSTOM" authority with user status.
			// Only the code and version are carried over.
			mHdr.setName(hdr.getAuthName()==null? "CUSTOM":hdr.getAuthName());
			mHdr.setStatus(PeDefs.PE_STATUS_USER);
			mHdr.setCode(hdr.getCode(), null, null);

			mVersion = hdr.getAuthVersion();
		}

		// <summary>(Public) Build a PeAuthority object from public information.</summary>
		//
		// This method checks the arguments for you.

		/// <summary>
		///  Constructor
		/// </summary>
		/// <param name="name">Authority name</param>
		/// <param name="code">Authority code</param>
		/// <param name="version">Authority version</param>

		public PeAuthority(string name, int code, string version)
		{
			// The rules are: a name is required and must be shorter than MAX_NAME_SIZE, and the
			// code must be strictly positive. Each failure throws, and fromArgs turns that into
			// null.
			if (name == null)
			{
				throw new PeProjectionException("PeAuthority()", PeExceptionDefs.PE_ERR_NEW_NULL_AUTHORITY_NAME);
			}
			if (name.Length >= PeDefs.PE_NAME_MAX)
			{
				throw new PeProjectionException("PeAuthority()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG,
																name);
			}
			if (code == 0  ||  code < 0)
			{
				throw new PeProjectionException("PeAuthority()", PeExceptionDefs.PE_ERR_NEW_INVALID_AUTHCODE,
															PeConvert.itoa(code));
			}
			// A missing or empty version is filled with a default only for the two names checked
			// below; other names keep what was passed.
			if (version == null || version.Length == 0)
			{
				if (PeString.equals(name, "ESRI"))
					version = "10.1.0";
				else if (PeString.equals(name, "EPSG"))
					version = "7.8.4";
			}

			init();
			mHdr.setName(name);
			mHdr.setStatus(PeDefs.PE_STATUS_USER);
			mHdr.setCode(code, null, null);
			mVersion = version;
		}


		/// <summary>
		///  Factory method (public).
		/// </summary>
		/// <param name="name">Authority name</param>
		/// <param name="code">Authority code</param>
		/// <param name="version">Authority version</param>
		/// <returns></returns>
		/// <remarks>
		///  Build a PeAuthority object from public information.  If any argument
		///  is invalid the method returns a null reference.
		/// </remarks>
		public static PeAuthority fromArgs(
			 string		name,
			 int		code,
			 string     version)
		{
			PeAuthority authority = null;

			// Constructor exceptions become a null result.
			try
			{
				authority = new PeAuthority(name, code, version);
			}
			catch (PeProjectionException)
			{
				authority = null;
			}

			return authority;
		}

		/// <summary>
		///  Factory method (public)
		/// </summary>
		/// <param name="str">Object description</param>
		/// <returns></returns>
		/// <remarks>
		///  Create a a PeAuthority object from a string representation of the object,
		///  if the string description is correct.  Refer to the CONTENTS document in this
		///  directory for more information on string descriptions.  If the string is not
		///  valid for this object it returns a null reference.
		/// </remarks>
		public static PeAuthority fromString(
			 string		str)
		{
			PeAuthority authority = null;

			try
			{
				// Null input, a token list that fails to parse, and any parse exception all give
				// null.
				if (str == null)
				{
					throw new PeProjectionException("PeAuthority.fromString()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_SYNTAX);
				}
				PeTokenList tl = new PeTokenList();
				if (tl.parse(str, PeDefs.PE_NAME_AUTHORITY) == 0)
				{
					authority = new PeAuthority();
					authority.parse(tl, 0);
					tl.Delete();
				}
			}
			catch (PeProjectionException)
			{
				authority = null;
			}

			return authority;
		}

		// <summary>(Public) Make a copy of this object as an instance of PeObject.</summary>

		/// <summary>
		///   Make a copy of this object as an instance of PeObject.
		/// </summary>
		/// <returns>A reference to the newly allocated object.</returns>
		public override PeObject clone()
		{
			PeAuthority a = new PeAuthority();
			a.mVersion = mVersion;
			a.mHdr = mHdr.clone();
			return a;
		}

		// <summary> (Public) Free the memory used by a PeAuthority object.</summary>

		/// <summary>
		/// Free the memory.
		/// </summary>
		public override void Delete()
		{
			mHdr = null;
			mVersion = null;
		}

		/* ------- inherited methods --------- */

		/* <summary> (Public) Return object code. </summary>*/
		/// <summary>
		///  Returns the object code
		/// </summary>
		public override int getCode()
		{
			return mHdr.getCode();
		}

		/* <summary> (Public) Setting object code. </summary>*/
		/// <summary>
		///  Setting object code
		/// </summary>
		/// <param name="code">Authority code</param>
		/// <param name="authName">Type of code</param>
		/// <param name="authVersion">Version of code</param>
		public override void setCode(int code, string authName, string authVersion)
		{
		}

		/// <summary>
		///  Test a PeObject to see if it is an equal value.
		/// </summary>
		/// <param name="peobj">The object to test for equivalence</param>
		/// <returns></returns>
		public override bool isEqual(PeObject peobj)
		{
			if (peobj != null && peobj is PeAuthority && isEqual((PeAuthority)peobj))
			{
				return true;
			}
			return false;
		}

		/// <summary>
		///  Test another PeAuthority for equivalence.
		/// </summary>
		/// <param name="authority">The PeAuthority to compare to thisobject</param>
		/// <returns></returns>
		/// <remarks>
		/// The two are equal if they have the same name and code.
		/// </remarks>
		public bool isEqual(PeAuthority authority)
		{
			// Only name and code are compared; the version is ignored.
			if (authority != null
			 && PeString.equals(getName(), authority.getName())
			 && getCode() == authority.getCode())
			{
				return true;
			}
			return false;
		}

		/// <summary>
		///   Returns a string representation of the object.
		/// </summary>
		/// <returns></returns>
		public override string toString()
		{
			return toString(0);
		}

		/// <summary>
		///   Returns a string representation of the object using the specified mode flag.
		/// </summary>
		/// <param name="mode">String mode</param>
		/// <returns></returns>
		public override string toString(int mode)
		{
			string name = getName();
			string retStr;

			// The version is appended only when the mode asks for it and one is set. Example: name
			// "N", version "2" and code 5 give the upper-cased keyword followed by ["N:2",5].
			if ((mode & PeDefs.PE_STR_AUTH_VERSION) != 0 && mVersion != null && mVersion.Length > 0)
			{
				name = name + ":" + getVersion();
			}
			retStr = PeDefs.PE_NAME_AUTHORITY.ToUpper() + "[\"" + name + "\"," + getCode() + "]";
			return retStr;
		}

		/* ------- other methods ------------- */

		/// <summary>
		///  The PeAuthority object for an PeAuthority refers to another PeAuthority.
		///  This method always returns a null.
		/// </summary>
		/// <returns></returns>
		public override PeAuthority getAuth()
		{
			// This returns a null because authority doesn't have an authority
			return null;
		}

		/// <summary>
		///   Does nothing (the method is unimplemented for PeAuthority)
		/// </summary>
		/// <param name="authority"></param>
		public override void setAuth(PeAuthority authority)
		{
			// Does nothing
		}

		/// <summary>
		///   Get the authority version from this object.
		/// </summary>
		/// <returns></returns>
		public string getVersion()
		{
			return mVersion;
		}

		/// <summary>
		///   Internal function used to setup the authority object.
		/// </summary>
		/// <param name="tl"></param>
		/// <param name="start"></param>
		/// <returns></returns>
		internal int parse(PeTokenList tl, int start)
		{
			string authName = null;
			string authVersion = null;

			int endtok;
			int	level;
			int		index,ntokens;
			int		next;
			int		code;

			// start must index the authority keyword token.
			if (start >= tl.getSize())
			{
				throw new PeProjectionException("PeAuthority.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_TOKEN_INDEX, PeConvert.itoa(start));
			}

			/*  save starting level */
			level = tl.getLevel(start);

			/*  calculate the last legal token */
			for (next = start+1; next < tl.getSize(); next++)
			{
				if (tl.getLevel(next) <= level)
				{
					break;
				}
			}

			// endtok is the first token at or above the keyword's level, one past this element. It
			// is returned so the caller resumes there.
			endtok = next;
			ntokens = endtok-start;

			// Keyword, name and code are required; further tokens before endtok are not read.
			if (ntokens < 3)
			{
				throw new PeProjectionException("PeAuthority.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS);
			}

			if (!PeString.equals(tl.getString(start), PeDefs.PE_NAME_AUTHORITY))
			{
				throw new PeProjectionException("PeAuthority.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME, PeDefs.PE_NAME_AUTHORITY);
			}
			start++;

			/* name */
			authName = tl.getString(start);
			start++;

			/* code */
			code = PeConvert.atoi(tl.getString(start));

			// A name written as "name:version" is split at the first colon. A leading colon (index
			// 0) leaves the whole text as the name.
			index = authName.IndexOf(':');
			if (index > 0)
			{
				authVersion = authName.Substring(index + 1);
				authName = authName.Substring(0, index);
			}
			mHdr.setName(authName);
			// Parsed objects get reference status, unlike the user status set by the constructors.
			mHdr.setStatus(PeDefs.PE_STATUS_NEW);
			mHdr.setCode(code, null, authVersion);
			mVersion = authVersion;

			return endtok;
		}
	} // PeAuthority
}
