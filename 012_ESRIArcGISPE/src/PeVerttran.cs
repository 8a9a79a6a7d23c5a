using System;
using System.Text;

namespace ESRI.ArcGIS.PE
{
	#region Vertical Coordinate Transformations

	/// <summary>
	/// <see cref="PeVerttran"/> is the class that models a vertical coordinate transformation.
	/// </summary>
	/// <remarks>
	/// Normally you will not need to interact with a <see cref="PeVerttran"/> object, rather you will refer to a tranformation rule 
	/// from the <EM><A HREF="help:vertical_coordinate_transformation_names.htm">Core Set of Vertical Coordinate Transformation Names</A></EM>.
	/// Specifically, you can load such a vertical coordinate transformation by passing the name of the vertical transformation rule 
	/// as a string to any of the 'getTransform' methods of the <see cref="PeVerticalControl"/> class. For example:
	/// <blockquote>
	///	<para><EM>C#:</EM></para>
	///	<code>
	///	PeVerttran vtran = 
	///		PeVerticalControl.Instance.getVerttran("ETRS_1989_to_DHHN_1992_DE_GK2");
	///	</code>
	/// </blockquote>
	/// </remarks>
	public class PeVerttran : PeObject
	{
		/// <summary>
		/// Authority is created on demand by getAuth; authority and metadata take no part in
		/// isEqual.
		/// </summary>
		private PeAuthority mAuthority;
		private PeMetadata mMetadata;
		private PeCoordsys mCoordsys;
		private PeVertcs mVertcs1;
		private PeVertcs mVertcs2;
		private PeVTMethod mVTMethod;
		/// <summary>
		/// Always PE_PARM_LEN slots indexed by parameter-list entry index; unused slots are null.
		/// </summary>
		private PeParameter[] mParameters;
		/// <summary>
		/// Cached grid constants, null until loadConstants succeeds; mConstStatus holds the
		/// matching PE_VT_* state.
		/// </summary>
		private PeConstants mVTconstants;
		private int mConstStatus;

		/// <summary>
		/// Resets every field and marks the constants not loaded; both the parse path and clone
		/// start from this state.
		/// </summary>
		private void init()
		{
			mHdr = new PeHeader(PeDefs.PE_TYPE_VERTTRAN);
			mAuthority = null;
			mMetadata = null;
			mCoordsys = null;
			mVertcs1 = null;
			mVertcs2 = null;
			mVTMethod = null;
			mParameters = null;
			mVTconstants = null;
			mConstStatus = PeDefs.PE_CONSTANTS_NOTLOADED;
		}

		internal PeVerttran()
		{ 
			init();
		}
		/// <summary>
		/// This constructor allows you to construct your own <see cref="PeVerttran"/>. Normally you will not use 
		/// this constructor. Rather you will load them predefined vertical coordinate transformations by name using the 'getTransform'
		/// methods of the <see cref="PeVerticalControl"/> class.
		/// </summary>
		/// <param name="name">The name of the Verttran. You should attempt to use the names of predefined vertical coordinate transformation as listed on in the 
		/// <EM><A HREF="help:vertical_coordinate_transformation_names.htm">Core Set of Vertical Coordinate Transformation Names</A></EM></param>
		/// <param name="coordsys">The underlying coordinate system.</param>
		/// <param name="vertcs1">The source vertical coordinate system.</param>
		/// <param name="vertcs2">The target vertical coordinate system.</param>
		/// <param name="vtmethod">The vertical datum transformational method.</param>
		/// <param name="parameters">An array containing the parameters of the transformation.</param>
		/// <exception cref="PeProjectionException">Thrown if an invalid projection is detected.</exception>
		public PeVerttran(string name, PeCoordsys coordsys, PeVertcs vertcs1, PeVertcs vertcs2, PeVTMethod vtmethod, PeParameter[] parameters)
		{
			// All checks run before init, so nothing is built for a rejected call. A null name
			// passes; a name of PE_MAX_NAME_LENGTH characters or more is rejected.
			if (name != null && name.Length >= PeDefs.PE_NAME_MAX)
				throw new PeProjectionException("PeVerttran()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG, name);
			if (vertcs1 == null)
				throw new PeProjectionException("PeVerttran()", PeExceptionDefs.PE_ERR_WKT_MISSING_VERTCS1);
			if (vertcs2 == null)
				throw new PeProjectionException("PeVerttran()",PeExceptionDefs.PE_ERR_WKT_MISSING_VERTCS2);
			if (vtmethod == null)
				throw new PeProjectionException("PeVerttran()",PeExceptionDefs.PE_ERR_WKT_MISSING_VTMETHOD);
			if (parameters == null)
				throw new PeProjectionException("PeVerttran()",PeExceptionDefs.PE_ERR_NEW_NULL_PARAMETERS);

			init();
			// The name goes through the synonym list, so an alias is stored under its listed name.
			mHdr.setName(PeSynonym.lookup(name, PeVerttranSyns.getList()));
			// Built from arguments the object is marked partial; parse marks it complete.
			mHdr.setStatus(PeDefs.PE_STATUS_NEW);
			mAuthority = null;
			// Coordsys may be null. The passed objects become owned by this object: Delete frees
			// them, so they must not also belong to another object.
			mCoordsys = coordsys;
			mVertcs1 = vertcs1;
			mVertcs2 = vertcs2;
			mVTMethod = vtmethod;
			mParameters = parameters;
			mVTconstants = null;
		}
		/// <summary>
		/// Returns a new instance of <see cref="PeVerttran"/> if possible. If not, a <b>null</b> object is turned. Normally you do not need to use this 
		/// function as you can use one of the 'getTransform' methods of the PeVerticalControl object to get a vertical coordinates transformation by name.
		/// </summary>
		/// <param name="name">The name of the Verttran. You should attempt to use the names of predefined vertical coordinate transformations as listed in 
		/// the <EM><A HREF="help:vertical_coordinate_transformation_names.htm">Core Set of Vertical Coordinate Transformation Names</A></EM>.</param>
		/// <param name="coordsys">The underlying coordinate system.</param>
		/// <param name="vertcs1">The source vertical coordinate system.</param>
		/// <param name="vertcs2">The target vertical coordinate system.</param>
		/// <param name="vtmethod">The vertical datum transformational method.</param>
		/// <param name="parameters">An array containing the parameters of the transformation.</param>
		/// <returns>A vertical coordinates transformation.</returns>
		public static PeVerttran fromArgs(string name, PeCoordsys coordsys, PeVertcs vertcs1, PeVertcs vertcs2, PeVTMethod vtmethod, PeParameter[] parameters)
		{
			// Turns any constructor validation failure into a null result instead of an exception.
			PeVerttran verttran = null;
			try 
			{
				verttran = new PeVerttran(name, coordsys, vertcs1, vertcs2, vtmethod, parameters);
			}
			catch (PeProjectionException) 
			{
				verttran = null;
			}
			return verttran;
		}
		/// <summary>
		/// Converts a string representation of a <see cref="PeVerttran"/> into an object. The only possible 
		/// exceptions are because of incorrect program logic.
		/// </summary>
		/// <param name="str">A string representation of a vertical transformation</param>
		/// <returns>A <see cref="PeVerttran"/> representation of <EM>str</EM> if successful, or null if not.</returns> 
		public static PeVerttran fromString(string str)
		{
			PeVerttran verttran = null;
			try
			{
				// A null string is thrown and caught below, so it yields null like any parse
				// failure.
				if (str == null)
					throw new PeProjectionException("PeVerttran.fromString()", 456);
				PeTokenList tokens = new PeTokenList();
				// A nonzero tokenizer result also yields null, without an exception.
				if (tokens.parse(str, "verttran") == 0)
				{
					verttran = new PeVerttran();
					// Any parse error throws and is caught below, giving null.
					verttran.parse(tokens, 0);
					tokens.Delete();
				}
			}
			catch(PeProjectionException)
			{
				verttran = null;
			}
			return verttran;
		}
		/// <summary>
		/// Creates a deep copy of the vertical coordinate transformation. This normally will only be used for writing customizations of the 
		/// library. Since ESRI supports both full and partial instantiation you only need to create a new <see cref="PeVerttran"/> object or use its 
		/// 'clone' method when you really need a separate deep copy of the object.
		/// </summary>
		/// <returns>The clone.</returns>
		public override PeObject clone()
		{
			// It is better to create a new PeVerttran and then copy selected fields
			// to it rather than cloning it first and then deleting what we don't need
			
			PeVerttran verttran = new PeVerttran();
			// Deep copy of every owned part; the clone owns its copies and can be deleted
			// independently.
			verttran.mHdr = this.mHdr.clone();
			verttran.mAuthority = (this.mAuthority == null) ? null : (PeAuthority)this.mAuthority.clone();
			verttran.mMetadata = (this.mMetadata == null) ? null : (PeMetadata)this.mMetadata.clone();
			verttran.mCoordsys = (this.mCoordsys == null) ? null : (PeCoordsys)this.mCoordsys.clone();
			// Source, target and method are cloned unconditionally; the constructor and parse both
			// refuse to leave them null.
			verttran.mVertcs1 = (PeVertcs)this.mVertcs1.clone();
			verttran.mVertcs2 = (PeVertcs)this.mVertcs2.clone();
			verttran.mVTMethod = (PeVTMethod)this.mVTMethod.clone();
			verttran.mParameters = null;
			// Cached constants are not copied: the clone starts with none and status not loaded,
			// so it needs its own loadConstants.
			verttran.mVTconstants = null;
			if (this.mParameters != null)
			{
				// The full slot layout is copied so each parameter keeps its index.
				verttran.mParameters = new PeParameter[PeDefs.PE_PARM_MAX];
				for (int k=0; k<PeDefs.PE_PARM_MAX; k++)
				{
					if (this.mParameters[k] == null)
						verttran.mParameters[k] = null;
					else
						verttran.mParameters[k] = (PeParameter)this.mParameters[k].clone();
				}
			}
			
			return verttran;
		}
		/// <summary>
		/// Deletes a copy of <see cref="PeVerttran"/> by reclaiming related memory.
		/// </summary>
		public override void Delete()
		{
			// Frees every owned sub-object including the cached constants; with mHdr null the
			// object cannot be used afterwards.
			mHdr.Delete();
			mHdr = null;
			if (mAuthority != null)
				mAuthority.Delete();
			mAuthority = null;
			if (mMetadata != null)
				mMetadata.Delete();
			mMetadata = null;
			if (mCoordsys != null)
				mCoordsys.Delete();
			mCoordsys = null;
			if (mVertcs1 != null)
				mVertcs1.Delete();
			mVertcs1 = null;
			if (mVertcs2 != null)
				mVertcs2.Delete();
			mVertcs2 = null;
			if (mVTMethod != null)
				mVTMethod.Delete();
			mVTMethod = null;
			if (mVTconstants != null)
				mVTconstants.Delete();
			mVTconstants = null;
			if (mParameters != null) 
			{
				for (int k=0; k<PeDefs.PE_PARM_MAX; k++) 
				{
					if (mParameters[k] != null) 
					{
						mParameters[k].Delete();
						mParameters[k] = null;
					}
				}
			}
			mParameters = null;
		}
		/// <summary>
		/// Determines if <EM>peobject</EM> is equal to this vertical coordinate transformation. Keep in mind that the 
		/// method makes field comparisons and does not compare metadata or authority fields.
		/// </summary>
		/// <returns>True if <EM>peobject</EM> equals the vertical coordinate transformation.</returns>
		public override bool isEqual(PeObject peobject)
		{
			return ((peobject != null) && 
				(peobject is PeVerttran && isEqual((PeVerttran)peobject)));
		}
		/// <summary>
		/// Determines if <EM>verttran</EM> is equal to this vertical coordinate transformation. Keep in mind that the 
		/// method makes parameter name comparisions, not value comparisons, and does not compare metadata or authority fields.
		/// </summary>
		/// <returns>True if <EM>verttran</EM> equals the vertical coordinate transformation.</returns>
		public bool isEqual(PeVerttran verttran)
		{
			int k;

			if (verttran != null) 
			{
				// Two null coordinate systems count as equal; one null and one set do not.
				if ((this.mCoordsys == null && verttran.mCoordsys != null) ||
					(this.mCoordsys != null && verttran.mCoordsys == null))
					return false;
				else if (this.mCoordsys != null && !this.mCoordsys.isEqual(verttran.mCoordsys))
					return false;

				if ((this.mParameters != null && verttran.mParameters == null) ||
					(this.mParameters == null && verttran.mParameters != null))
					return false;
				else if (this.mParameters != null)
				{
					// Slot-by-slot comparison: the same parameter must sit at the same index in
					// both.
					for (k = 0; k < PeDefs.PE_PARM_MAX; k++)
					{
						if ((this.mParameters[k] == null && verttran.mParameters[k] != null) ||
							(this.mParameters[k] != null && verttran.mParameters[k] == null))
							return false;
						else if (this.mParameters[k] != null && !this.mParameters[k].isEqual(verttran.mParameters[k]))
							return false;
					}
				}
				
				// Source and target are compared in order, so a transformation and its reverse are
				// not equal.
				return (PeString.equals(this.getName(), verttran.getName()) &&
					this.mVertcs1.isEqual(verttran.mVertcs1) &&
					this.mVertcs2.isEqual(verttran.mVertcs2) &&
					this.mVTMethod.isEqual(verttran.mVTMethod));
			}
			return false;
		}
		/// <summary>
		/// Returns a string representation of the vertical coordinate transformation.
		/// </summary>
		/// <returns>A string representation of the vertical coordinate transformation.</returns>
		public override string toString()
		{
			return this.toString(PeDefs.PE_STR_AUTH_ALL);
		}	
		/// <summary>
		/// Returns a string representation of the vertical coordinate transformation.
		/// </summary>
		/// <param name="mode">If mode contains the PE_PRINT_AUTH bit the output will have authority. If PE_PRINT_NAMED it will contain names instead of numbers.</param>
		/// <returns>A string representation of the vertical coordinate transformation.</returns>
		public override string toString(int mode)
		{
			PeAuthority temp_auth = null;
			int modecode = mode;
			
			// With AUTH the mode passes unchanged and every nested object prints its authority
			// too. With only NAMED this object prints its authority, but both bits are cleared for
			// nested objects.
			if ((modecode & PeDefs.PE_STR_AUTH_TOP) !=0L)
				temp_auth = this.getAuth();
			else if ((modecode & PeDefs.PE_STR_OPTS_NONE) != 0L)
			{
				temp_auth = this.getAuth();
				modecode &= ~(PeDefs.PE_STR_AUTH_TOP | PeDefs.PE_STR_OPTS_NONE);
			}
 			// Output order is name, optional coordinate system, source, target, method, parameters
 			// in slot order, metadata, authority. Source must come before target, since parse
 			// takes the first vertcs as the source.
 			StringBuilder pname = new StringBuilder("verttran".ToUpper() + "[\"" + this.getName() + "\",");
			if (mCoordsys != null)
				pname.Append(mCoordsys.toString(modecode) + ",");
			pname.Append(mVertcs1.toString(modecode) + "," + mVertcs2.toString(modecode) + "," + mVTMethod.toString(modecode));
			if (mParameters != null)
			{
				for (int k=0; k<PeDefs.PE_PARM_MAX; k++) 
				{
					if (mParameters[k] != null) 
					{
						pname.Append("," + mParameters[k].toString(modecode));
					}
				}
			}
			if (mMetadata != null)
				pname.Append("," + mMetadata.toString(modecode));
			if (temp_auth != null)
				pname.Append("," + temp_auth.toString(modecode));
			pname.Append("]");
			return pname.ToString();
		}
		/// <summary>
		/// Gets the authority of the vertical coordinate transformation.
		/// </summary>
		/// <returns>The authority of the vertical coordinate transformation.</returns>
		public override PeAuthority getAuth()
		{
			if (mAuthority != null)
			{
				return mAuthority;
			}
			
			//Create a new PeAuthority object only if we can create a valid one
			if (mHdr.getCode() > 0)
			{
				try
				{
					mAuthority = new PeAuthority(mHdr);
				}
				catch(PeProjectionException)
				{
					mAuthority = null;
				}
			
				return mAuthority;
			}
			
			return null;
		}
		/// <summary>
		/// Sets the authority of the vertical coordinate transformation.
		/// </summary>
		/// <param name="authority">The authority of the vertical coordinate transformation.</param>
		public override void setAuth(PeAuthority authority)
		{
			// The previous authority is freed and the new one becomes owned by this object.
			if (mAuthority != null)
				mAuthority.Delete();
			mAuthority = authority;
		}
		/// <summary>
		/// Returns the basic coordinate system used.
		/// </summary>
		/// <returns>The basic coordinate system.</returns>
		public PeCoordsys getCoordsys()
		{
			return mCoordsys;
		}
		/// <summary>
		/// Gets the source vertical coordinate system.
		/// </summary>
		/// <returns>The source vertical coordinate system.</returns>
		public PeVertcs getVertcs1()
		{
			return mVertcs1;
		}
		/// <summary>
		/// Gets the target vertical coordinate system.
		/// </summary>
		/// <returns>The target vertical coordinate system.</returns>
		public PeVertcs getVertcs2()
		{
			return mVertcs2;
		}
		/// <summary>
		/// Gets the vertical datum transformational method.
		/// </summary>
		/// <returns>The vertical datum transformational method.</returns>
		public PeVTMethod getVTMethod()
		{
			return mVTMethod;
		}
		/// <summary>
		/// Gets the parameters of the vertical coordinate transformation.
		/// </summary>
		/// <returns>The parameters of the vertical coordinate transformation.</returns>
		public PeParameter[] getParameters()
		{
			return mParameters;
		}
		/// <summary>
		/// Gets the metadata associated with the vertical coordinate transformation.
		/// </summary>
		/// <returns>The metadata associated with the vertical coordinate transformation.</returns>
		public PeMetadata getMetadata()
		{
			return mMetadata;
		}
		/// <summary>
		/// Sets the metadata associated with the vertical coordinate transformation.
		/// </summary>
		/// <param name="metadata">The metadata associated with the vertical coordinate transformation.</param>
		public void setMetadata(PeMetadata metadata)
		{
			// The previous metadata is freed and the new one becomes owned by this object.
			if (mMetadata != null)
				mMetadata.Delete();
			mMetadata = metadata;
		}
		/// <summary>
		/// Loads all constants associated with the vertical coordinate transformation. 
		/// When <see cref="PeVerticalControl"/> reads a vertical grid shift file 
		/// it will cache much of the data associated with by calling this function. Normally you will not need to use this function unless you 
		/// wish to cache the constants before any transformations are executed. <b>loadConstants</b> sets the constant status as follows:
		/// <ul>
		/// <li>PE_VT_NOTLOADED constants have not been loaded</li>
		/// <li>PE_VT_LOADED constants are cached</li>
		/// <li>PE_VT_ERR constants could not be loaded</li>
		/// <li>PE_VT_CHANGED constant is preserved, but the existing constant must be reinitialized next time the projection is used</li>
		/// </ul>
		/// </summary>
		/// <param name="loadData">This parameter is currently ignored.</param>
		/// <returns>True if successful. False if not.</returns>
		public bool loadConstants(bool loadData)
		{
			bool status = false;
			// always unload first
			unloadConstants();
			// A method without a constant function needs no grid: status becomes CHANGED and the
			// call reports success.
			PeVTConstFunction constfunc = mVTMethod.getVTConstFunc();
			if (constfunc != null)
			{
				// The grid-name parameter slot must be set whenever the method has a constant
				// function; its name is what the loader receives.
				String filename = mParameters[PeDefs.PE_PARM_ND].getName();
				mVTconstants = constfunc(filename);
				// A null result from the loader sets PE_VT_ERROR and returns false, with no
				// constants cached.
				if (mVTconstants != null)
				{
					mConstStatus = PeDefs.PE_CONSTANTS_LOADED;
					status = true;
				}
				else
				{
					mConstStatus = PeDefs.PE_CONSTANTS_CANTLOAD;
					status = false;
				}
			}
			else
			{
				mConstStatus = PeDefs.PE_CONSTANTS_NOTUSED;
				status = true;
			}
			return status;
		}
		/// <summary>
		/// Frees the cached constants of the vertical coordinate transformation.
		/// </summary>
		public void unloadConstants()
		{
			// Leaves mConstStatus untouched; loadConstants sets it after reloading.
			if (mVTconstants != null)
			{
				mVTconstants.Delete();
				mVTconstants = null;
			}
		}
		/// <summary>
		/// Gets the status of the constants used by the vertical coordinate transformation.
		/// </summary>
		/// <returns>The status of the constants used by the vertical coordinate transformation.</returns>
		public int getConstStatus()
		{
			return mConstStatus;
		}
		internal PeConstants getVTConstants()
		{
			return mVTconstants;
		}
		/// <summary>
		/// Parses the subtree whose first token, at start, must be "verttran" and returns the index
		/// just past it. Fields are assigned only after every check passes, so a throw leaves this
		/// object as it was.
		/// </summary>
		internal int parse(PeTokenList tl, int start)
		{
			PeAuthority temp_auth = null;
			PeMetadata temp_meta = null;
			PeGeogcs temp_geogcs = null;
			PeProjcs temp_projcs = null;
			PeVertcs temp_vertcs1 = null;
			PeVertcs temp_vertcs2 = null;
			PeVTMethod temp_vt = null;
			PeParameter[] temp_parms = new PeParameter[PeDefs.PE_PARM_MAX];
			String temp_name = null;
			int indent;
			int stop;
			int length;
			int k;
			int	next = 0;
			PeCoordsys temp_coordsys = null;

		
			if (start >= tl.getSize())
				throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_TOKEN_INDEX, PeConvert.itoa(start));
			for (k=0;k<PeDefs.PE_PARM_MAX;k++)
				temp_parms[k] = null;
			// The subtree ends at the first later token not deeper than the keyword. E.g. levels
			// 0,1,1,2,1,0 from start 0 give stop 5.
			indent = tl.getLevel(start);
			for (k = start+1; k<tl.getSize(); k++) 
			{
				if (tl.getLevel(k) <= indent)
					break;
			}
			stop   = k;
			length = stop - start;
			// At least the keyword and a name are required.
			if (length < 2)
				throw new PeProjectionException("PeVerttran.parse()", 459);
			if (!PeString.equals(tl.getString(start), "verttran"))
				throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME,"verttran");
			start++;
			// The name must be a direct child; a deeper token here means there is none.
			if (tl.getLevel(start) > (indent+1))
				throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_SYNTAX_NAME_NOT_FOUND);
			temp_name = tl.getString(start);
			start++;
			// Children may come in any order; each branch sets next to the index after that
			// child's subtree.
			for (k = start; k<stop; k=next) 
			{
				if (tl.getLevel(k) < (indent+1))
					throw new PeProjectionException("PeVerttran.parse()", 460);
				if (PeString.equals(tl.getString(k), "authority"))
				{
					if (temp_auth != null)
						throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_DUPLICATE_AUTHORITY);
					temp_auth = new PeAuthority();
					next = temp_auth.parse(tl, k);
				}
				else if (PeString.equals(tl.getString(k), "metadata"))
				{
					if (temp_meta != null)
						throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_DUPLICATE_METADATA);
					temp_meta = new PeMetadata();
					next = temp_meta.parse(tl, k);
				}
				else if (PeString.equals(tl.getString(k), "projcs"))
				{
					// At most one coordinate system, geographic or projected.
					if (temp_geogcs != null || temp_projcs != null)
						throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_DUPLICATE_COORDSYS);
					temp_projcs = new PeProjcs();
					next = temp_projcs.parse(tl, k);
				}
				else if (PeString.equals(tl.getString(k), "geogcs"))
				{
					if (temp_geogcs != null || temp_projcs != null)
						throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_DUPLICATE_COORDSYS);
					temp_geogcs = new PeGeogcs();
					next = temp_geogcs.parse(tl, k);
				}
				else if (PeString.equals(tl.getString(k), "vertcs"))
				{
					// The first vertcs is the source and the second the target; a third is
					// rejected.
					if (temp_vertcs1 != null && temp_vertcs2 != null)
						throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_DUPLICATE_VERTCS);
					if (temp_vertcs1 == null)
					{
						temp_vertcs1 = new PeVertcs();
						next = temp_vertcs1.parse(tl, k);
					}
					else
					{
						temp_vertcs2 = new PeVertcs();
						next = temp_vertcs2.parse(tl, k);
					}
				}
				else if (PeString.equals(tl.getString(k), "vtmethod"))
				{
					if (temp_vt != null)
						throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_DUPLICATE_VTMETHOD);
					temp_vt = new PeVTMethod();
					next = temp_vt.parse(tl, k);
				}
				else 
				{
					// A parameter must be known to the parameter list, allowed for vertical
					// transformations by its type bit, and given once. It is stored at the list's
					// index for it.
					if (PeString.equals(tl.getString(k), "parameter"))
					{
						PeParameter temp_parm = new PeParameter();
						next = temp_parm.parse(tl, k);
						String temp = temp_parm.getName();
						PeParmListEntry entry = PeParmList.getEntry(temp);
						if (entry == null)
							throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_INVALID_PARAMETER);
						if ((entry.mType & PeDefs.PE_TYPE_VERTTRAN) == 0)
							throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_INVALID_PARAMETER);
						int index = entry.mIndex;
						if (temp_parms[index] != null)
							throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_DUPLICATE_PARAMETER, temp);
						temp_parms[index] = temp_parm;
					}
					// For parameters and unknown keywords alike, next skips all deeper tokens, so
					// unrecognized children are ignored rather than rejected.
					next = k + 1;
					for (;next<stop; next++) 
					{
						if (tl.getLevel(next) <= tl.getLevel(k))
							break;
					}
				}
			}
			// The coordinate system stays null when neither kind was given.
			if (temp_geogcs != null)
				temp_coordsys = temp_geogcs;
			else // projcs
				temp_coordsys = temp_projcs;
			// Source, target and method are mandatory.
			if (temp_vertcs1 == null)
				throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_MISSING_VERTCS1);
			if (temp_vertcs2 == null)
				throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_MISSING_VERTCS2);
			if (temp_vt == null)
				throw new PeProjectionException("PeVerttran.parse()",PeExceptionDefs.PE_ERR_WKT_MISSING_VTMETHOD);
			mHdr.setName(PeSynonym.lookup(temp_name, PeVerttranSyns.getList()));
			mHdr.setStatus(PeDefs.PE_STATUS_STRING);
			mAuthority = temp_auth;
			mMetadata = temp_meta;
			mCoordsys = temp_coordsys;
			mVertcs1 = temp_vertcs1;
			mVertcs2 = temp_vertcs2;
			mVTMethod = temp_vt;
			mParameters = temp_parms;
			return stop;
		}
	}

	#endregion
}
