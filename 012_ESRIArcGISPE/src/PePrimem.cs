using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	///     Describes the Greenwich Meridian or an alternate longitude origin.<p>
	/// </summary>
	public class PePrimem : PeObject
	{
		private PeAuthority mAuthority;
		private double mLongitude;

        private void init() { mHdr = new PeHeader(1024); mAuthority = null; mLongitude = 0.0; }

		internal PePrimem()
		{
            init();
		}

        /// <summary> 
		///     Creates a new Primem instance based upon name and longitude.<p>
		/// </summary>
		/// <param name="name">
		///     Name of the Primem.<p>
		/// </param>
		/// <param name="longitude">
		///     Longitude of the Primem from Greenwich.<p>
		/// </param>
		/// <returns> 
		///     A Primem object.<p>
		/// </returns>
		/// 
		public PePrimem(string name, double longitude)
		{
			// Names of 80 or more characters and longitudes beyond ±180 are rejected before any
			// state is set.
			if (name != null && name.Length >= 80)
				throw new PeProjectionException("PePrimem()",354,name);
			if (PeMacros.PE_ABS(longitude) > 180.0)
				throw new PeProjectionException("PePrimem()",301,PeConvert.dtoa(longitude));
			init();
			// The name is replaced by its canonical form from the prime-meridian synonym list.
			mHdr.setName(PeSynonym.lookup(name, PePrimemSyns.getList()));
			// Reset status to defined here (just inserted)
			mHdr.setStatus(1);

			mAuthority = null;

			mLongitude = longitude;
		}

	    /// <summary>
		///     Creates a Primem, returning null instead of throwing when the arguments are invalid.<p>
		/// </summary>
		/// <param name="name">
		///     Name of the Primem.<p>
		/// </param>
		/// <param name="longitude">
		///     Longitude of the Primem from Greenwich.<p>
		/// </param>
		/// <returns> 
		///     A Primem object, or null.<p>
		/// </returns>
		/// <seealso cref="PePrimem(String, double)"/>
		/// <seealso cref="PeProjectionException"/>
		///
        public static PePrimem fromArgs(string name, double longitude)
		{
			PePrimem primem = null;

			try
			{
				// Any PeProjectionException from the constructor yields null instead.
				primem = new PePrimem(name, longitude);
			}
			catch (PeProjectionException)
			{
				primem = null;
			}
			return primem;
		}

        /// <summary> 
		/// 	Creates an instance of a Primem object from a string.<p>
		/// 
		/// 	The format of the string is:<p>
		/// 
		/// 	primem [ name, longitude, auth ]<p>
		/// 
		/// where name is the name of the primem, longitude is the longitude of the 
		/// primem from greenwich, and auth is the authority values <p>
		/// 
		/// if there are no authority values the auth field can be omitted<p>
		/// 
		/// </summary>
		/// <returns>
		///     A PrimeMeridian instance that is described by the input string, or null.<p>
		/// </returns>
		///
		public static PePrimem fromString(string str)
		{
			PePrimem olddatum = null;
            PeTokenList tl;
			
			try 
			{
				// Null input and parse failures both return null; a non-zero result from the
				// tokenizer also leaves null.
				if (str == null)
					throw new PeProjectionException("PePrimem.fromString()",456);
				tl = new PeTokenList();
				if (tl.parse(str, "primem") == 0) 
				{
					olddatum = new PePrimem();
					olddatum.parse(tl, 0);
					tl.Delete();
				}
			}
			catch (PeProjectionException)
			{
				olddatum = null;
			}

			return olddatum;
		}

		public override PeObject clone()
		{
			PePrimem copy = new PePrimem();

			copy.mLongitude = mLongitude;
			// Header and authority are cloned, so the copy shares no objects with this one.
			copy.mHdr    = (PeHeader) mHdr.clone();
			copy.mAuthority = (mAuthority == null) ? null : (PeAuthority) mAuthority.clone();

			return copy;
		}

		public override void Delete()
		{
			// After Delete the header is null, so the object must not be used again.
			mHdr.Delete(); mHdr = null;
			if (mAuthority != null) mAuthority.Delete(); mAuthority = null;
		}
		
		/// <summary>
		///     Compare this Primem with another to see if they are equivalent.<p>
		/// 
		///     Two Primem objects are equal if their names and longitudes are equal.<p>
		/// </summary>
		/// <param name="peobj">
		///     The Primem to compare to this one.<p>
		/// </param>
		/// <returns> 
		///     True if they are equal.<p>
		/// </returns>
		public override bool isEqual(PeObject peobj)
		{
			return peobj != null && peobj is PePrimem &&
				this.isEqual((PePrimem)peobj);
		}

        /// <summary>
		///     Compare this Primem with another to see if they are equivalent.<p>
		/// 
		///     Two Primem objects are equal if their names and longitudes are equal.<p>
		/// </summary>
		/// <param name="primem">
		///     The Primem to compare to this one.<p>
		/// </param>
		/// <returns> 
		///     True if they are equal.<p>
		/// </returns>
		/// 
		public bool isEqual(PePrimem primem)
		{
			// Authority is ignored; longitudes are compared with PE_EQ tolerance rather than
			// exactly.
			return (primem != null &&
				PeString.equals(getName(),primem.getName()) &&
				PeMacros.PE_EQ(mLongitude,primem.mLongitude));
		}

        ///
		/// <summary> 
		///     Get the string representation of the Primem.<p>
		/// </summary>
		/// <returns> 
		///     The string equivalent of the primem.<p>
		/// </returns>
		/// <seealso cref="PePrimem.toString(int)"/>
        public override string toString()
		{
			return toString(0);
		}

        /// <summary> 
		///     Get the string representation of the Primem.<p>
		/// </summary>
		/// <param name="mode">
		///     Bits that indicate unusual or debugging output modes.<p>
		/// </param>
		/// <returns> 
		///     The string equivalent of the primem.<p>
		/// </returns>
		///
		public override string toString(int mode)
		{
			PeAuthority auth = null;
			int smode = mode;

            // Bit 2 includes the authority and passes the mode on. Bit 1 alone includes it but
            // clears bits 1 and 2 for the authority's own output. The result looks like
            // PRIMEM["name",lon,AUTHORITY...].
            if ((smode & 2) != 0)
                auth = getAuth();
            else if ((smode & 1) != 0) {
                auth = getAuth();
                smode &= ~3;
            }

            System.String str = "primem".ToUpper() + "[\"" + getName() + "\","+PeConvert.dtoa(mLongitude);
            if (auth != null)
              str = str + "," + auth.toString(smode);
            str += "]";
            return str;
		}
		
		/// <summary>
		///     Get the authority of the Primem.<p>
		/// </summary>
		/// <returns> 
		///     Authority of the Primem.<p>
		/// </returns>
		///
        public override PeAuthority getAuth()
		{
            if (mAuthority != null)
                return mAuthority;
			else if (mHdr.getCode() > 0)
			{
				try
				{
					mAuthority = new PeAuthority(mHdr);
				}
				catch (PeProjectionException )
				{
					mAuthority = null;
				}
				return mAuthority;
			}
			else
				return null;
		}

        /// <summary>
		///     Set the authority of the Primem.<p>
		/// </summary>
		/// <param name="authority">
		///     Authority of the Primem.<p>
		/// </param>
		///
        public override void setAuth(PeAuthority authority)
		{
            // This object takes ownership of the new authority and deletes the old one.
            if (mAuthority != null)
                mAuthority.Delete();
            mAuthority = authority;
		}
		
		/// <summary>
		///     Get the defining longitude of the Primem.<p>
		/// </summary>
		/// <returns> 
		///     Longitude of the Primem.<p>
		/// </returns>
        ///
        public double getLongitude()
		{
			return this.mLongitude;
		}

		/// <summary> 
		/// Fills in an instance of a Primem object from a token list.
		/// </summary>
		/// <param name="tl">
		///     The token list to fill in the primem from.<p>
		/// </param>
		/// <param name="start">
		///     The position in the token list to start parsing.<p>
		/// </param>
		/// <returns>
		///     location in the token list of the end of the primem
		/// </returns>
		/// 
		///
        internal int parse(PeTokenList tl, int start)
		{
			PeAuthority authority = null;
		string name = null;
		double longitude = 0.0;
		int level, end, length;
			int next_begin = 0;

			if (start >= tl.getSize())
				throw new PeProjectionException("PePrimem.parse()",462,PeConvert.itoa(start));
			level = tl.getLevel(start);
			// The primem ends at the first later token whose level is not deeper than the
			// keyword's.
			for ( end = start + 1; end < tl.getSize(); end++)
				if (tl.getLevel(end) <= level)
					break;
			length = end - start;
			// Keyword, name and longitude need at least three tokens.
			if (length < 3)
				throw new PeProjectionException("PePrimem.parse()",459);
			if (!PeString.equals(tl.getString(start),"primem"))
				throw new PeProjectionException("PePrimem.parse()",466,"primem");
			start++;
			if (tl.getLevel(start) > level+1)
				throw new PeProjectionException("PePrimem.parse()",465);
			name = tl.getString(start);
			start++;

			longitude = PeConvert.atod(tl.getString(start));   
			if (PeMacros.PE_ABS(longitude) > 180.0)
                throw new PeProjectionException("PePrimem()", 419, PeConvert.dtoa(longitude));
			start++;

			// Each remaining child is either one authority (a second one throws) or skipped
			// together with all its nested tokens.
			for (int i = start; i < end; i = next_begin)
			{
				if (tl.getLevel(i) < level+1)
					throw new PeProjectionException("PePrimem.parse()",460);
						
				if (PeString.equals(tl.getString(i),"authority"))
				{
					if (authority != null)
						throw new PeProjectionException("PePrimem.parse()",403);
					authority = new PeAuthority();
					next_begin = authority.parse(tl,i);
				}
				else
				{
					for (next_begin = i+1; next_begin < end; next_begin++)
						if (tl.getLevel(next_begin) <= tl.getLevel(i))
							break;
				}
			}

			// Fields are set only after all checks pass, so a throw leaves them unchanged. Status
			// 2 marks a parsed object, versus 1 from the constructor.
			mHdr.setName(PeSynonym.lookup(name, PePrimemSyns.getList()));
			mHdr.setStatus(2);

			mAuthority = authority;

				mLongitude = longitude;

			// Returns the index just past the primem, so the caller can continue from there.
			return end; 
		}
	}
}
