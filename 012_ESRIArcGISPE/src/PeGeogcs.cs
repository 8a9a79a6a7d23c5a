//
//  Geographic Coordinate System
//

using System;

namespace ESRI.ArcGIS.PE
{
	// PeGeogcs is a class derived from PeCoordsys.
	// It defines a geographic coordinate system and adds data and functions
	//   to those inherited from PeCoordsys.

	public class PeGeogcs : PeCoordsys
	{

		private PeMetadata mMetadata;       // metadata object describing citation
		private PeAuthority mAuthority;  // authority object attached to this geogcs
		private PePrimem mPrimem;           // Prime meridian
		private PeAngunit mAngunit;         // angular units
		private PeDatum mDatum;             // geodetic datum

		// Internal method

		private void init()
		{
			mHdr = new PeHeader( 1 );
			mAuthority = null;
			mMetadata = null;
			mDatum = null;
			mPrimem = null;
			mAngunit = null;
		}

		// A PeGeogcs with no parameters set, not generally user callable.

		internal PeGeogcs()
		{
			init();
		}

		// The name can be null or the empty string "" to indicate that the
		//   coordinate system is undefined -- which is not necessarily a bad thing.
		// Name must be shorter than 80 characters.

		/// <param name="name">The name of the Geogcs being defined.
		/// </param>
		/// <param name="datum">A PeDatum object.
		/// </param>
		/// <param name="primem">A PePrimem object.
		/// </param>
		/// <param name="angunit">A PeAngunit object.
		/// </param>
		/// <exception cref="PeProjectionException">if the name is too long or
		///     the datum, prime meridian or angular unit is missing.
		/// </exception>
		public PeGeogcs( string name, PeDatum datum, PePrimem primem, PeAngunit angunit )
		{
			// Names of 80 or more characters are rejected, while null and "" are allowed. All
			// checks run before init, so a failed call never builds a header.
			if ( (name != null) && (name.Length >= 80 ) )
			{
				throw new PeProjectionException(
					"PeGeogcs()",
					354,
					name );
			}
			if(datum == null) {
				throw new PeProjectionException(
					"PeGeogcs()",
					334 );
			}
			if(primem == null) {
				throw new PeProjectionException(
					"PeGeogcs()",
					329 );
			}
			if(angunit == null) {
				throw new PeProjectionException(
					"PeGeogcs()",
					322 );
			}

			init();

			// The stored name is whatever the synonym lookup returns, which may differ from the
			// argument.
			mHdr.setName( PeSynonym.lookup( name, PeGeogcsSyns.getList() ) );
			mHdr.setStatus( 1 );
            
			mAuthority = null;

			mDatum = datum;
			mPrimem = primem;
			mAngunit = angunit;
            
		}

		/// <param name="name">The name of the Geogcs being defined.
		/// </param>
		/// <param name="datum">A PeDatum object.
		/// </param>
		/// <param name="primem">A PePrimem object.
		/// </param>
		/// <param name="angunit">A PeAngunit object.
		/// </param>
		/// <returns> The new PeGeogcs, or null if one could not be created.
		/// </returns>

		public static PeGeogcs fromArgs( string name, PeDatum datum, PePrimem primem,
			PeAngunit angunit )
		{
			PeGeogcs pegeogcs = null;

			try
			{
				pegeogcs = new PeGeogcs( name, datum, primem, angunit );
			}
			catch( PeProjectionException )
			{
				// Only PeProjectionException is turned into null; any other exception still
				// propagates.
				pegeogcs = null;
			}

			return pegeogcs;
		}

		/// <param name="str">A string representation of a geographic coordinate system.
		/// </param>
		/// <returns> A PeGeogcs on success or null on failure.
		/// </returns>

		public static PeGeogcs fromString( string str )
		{
			PeGeogcs pegeogcs = null;

			try
			{
				if ( str == null )
				{
					throw new PeProjectionException(
						"PeGeogcs.fromString()",
						456 );
				}

				PeTokenList tlist = new PeTokenList();

				// A nonzero tokenizer result makes this return null without throwing.
				if( tlist.parse( str, "geogcs" ) == 0 )
				{
					pegeogcs = new PeGeogcs();
					pegeogcs.parse( tlist, 0 );
					tlist.Delete();
				}
			}
			catch( PeProjectionException )
			{
				pegeogcs = null;
			}

			return pegeogcs;
		}

		/// <returns> Return a copy of object.
		/// </returns>

		public override PeObject clone()
		{
			// Each part is cloned rather than shared. Authority and metadata are copied only when
			// present.
			return new PeGeogcs() {
				mHdr = mHdr.clone(),
				mAuthority = ( mAuthority != null ) ? (PeAuthority) mAuthority.clone() : null,
				mMetadata = ( mMetadata != null ) ? (PeMetadata) mMetadata.clone() : null,
				mDatum = (PeDatum) mDatum.clone(),
				mPrimem = (PePrimem) mPrimem.clone(),
				mAngunit = (PeAngunit)mAngunit.clone() };
		}

		/// <param name="angunit">A PeAngunit used instead of PeGeogcs angunit
		/// </param>
		/// <returns> A copy of this PeGeogcs with the given angular unit.
		/// </returns>

		public PeGeogcs cloneAlterUnits( PeAngunit angunit )
		{
			if( angunit == null )
			{
				// A null unit gives a plain copy that keeps the current unit.
				return (PeGeogcs) this.clone();
			}

			return new PeGeogcs() {
				mHdr = mHdr.clone(),
				mMetadata = ( mMetadata != null ) ? (PeMetadata) mMetadata.clone() : null,
				mDatum = (PeDatum) mDatum.clone(),
				mPrimem = (PePrimem) mPrimem.clone(),
				mAngunit = (PeAngunit) angunit.clone() };
		}

		// Overridable method inherited from PeObject.
		// Delete all allocated space and ready the object for deletion.

		public override void Delete()
		{
			// A system handed to several owners is deleted by each of them; only the first call has work to do.
			if (mHdr == null) return;
			mHdr.Delete();
			mHdr = null;

			if( mAuthority != null )
				mAuthority.Delete();
			mAuthority = null;

			if( mMetadata != null )
				mMetadata.Delete();
			mMetadata = null;

			if( mDatum != null )
				mDatum.Delete();
			mDatum = null;

			if( mPrimem != null )
				mPrimem.Delete();
			mPrimem = null;

			if( mAngunit != null )
				mAngunit.Delete();
			mAngunit = null;
		}

		/// <param name="peobject">Always a PeGeogcs for this derived class.
		/// </param>

		public override bool isEqual( PeObject peobject )
		{
			// Equality compares name, datum, prime meridian and unit only; authority and metadata
			// are ignored.
			return ( ( peobject != null ) && ( peobject is PeGeogcs ) && this.isEqual( (PeGeogcs)peobject ) );
		}

		// peobject is checked to be the appropriate derived type

		/// <param name="coordsys">A PeGeogcs for this derived class.
		/// </param>

		public bool isEqual( PeCoordsys coordsys )
		{
			return ( ( coordsys != null ) && ( coordsys is PeGeogcs ) && this.isEqual( (PeGeogcs) coordsys ) );
		}

		// Is this equal to geogcs

		/// <param name="geogcs">The coordinate system being compared.
		/// </param>

		public bool isEqual( PeGeogcs geogcs )
		{
			if ( geogcs != null &&
				PeString.equals( getName(), geogcs.getName() ) &&
				mDatum.isEqual( geogcs.getDatum() ) &&
				mPrimem.isEqual( geogcs.getPrimem() ) &&
				mAngunit.isEqual( geogcs.getUnit() ) )
			{
				return true;
			}
			return false;
		}

		// Technique for getting an object's string representation.
		// Internally, this function calls toString( mode ), with mode == 0.

		/// <returns> String representation of a coordinate system.
		/// </returns>
		/// <seealso cref="toString(int)"/>

		public override string toString()
		{
			return toString( 0 );
		}

		/// <returns> String representation of a coordinate system, including its datum,
		///   prime meridian and angular unit, plus optional metadata and authority strings.
		/// </returns>
		public override string toString( int mode )
		{
			PeAuthority peauthority = null;

			int m = mode;

			// Bit 2 prints the authority at every level, because m goes to the parts unchanged.
			// Bit 1 alone prints it only at this level: both low bits are cleared before the
			// datum, prime meridian and unit are printed. So mode 1 becomes 0 for them, while mode
			// 3 stays 3.
			if ( ( m & 2 ) != 0 )
			{
				peauthority = getAuth();
			}
			else if ( ( m & 1 ) != 0 )
			{
				peauthority = getAuth();
				m = m & ~3;
			}

			string str = "geogcs".ToUpper() + "[\"" + this.getName() +
				"\"," + mDatum.toString( m ) + "," + mPrimem.toString( m) +
				"," + mAngunit.toString( m);

			if ( mMetadata != null )
			{
				str = str + "," + mMetadata.toString(m);
			}

			if ( peauthority != null )
			{
				str = str + "," + peauthority.toString(m);
			}

			str += "]";
			return str;
		}

		// Return the PeAuthority object, creating it from the header if necessary.

		/// <returns> The authority or null.
		/// </returns>

		public override PeAuthority getAuth()
		{
			// The authority is built lazily from the header's code and then cached. If building it
			// throws, null is returned and the build is tried again on the next call.
			if ( mAuthority != null )
			{
				return mAuthority;
			}
			else if ( mHdr.getCode() > 0 )
			{
				// PeAuthority does not know how to auto-check itself, for any derived
				//   object class, so we must do it here.

				try
				{
					mAuthority = new PeAuthority( mHdr );
				}
				catch ( PeProjectionException )
				{
					mAuthority = null;
				}

				return mAuthority;
			}

			return null;
		}

		// Set and delete the local authority object.

		/// <param name="authority">A PeAuthority (taken by this object).
		/// </param>

		public override void setAuth( PeAuthority authority )
		{
			// This object takes ownership of the given authority and deletes the one it held
			// before.
			if( mAuthority != null )
				mAuthority.Delete();

			mAuthority = authority;
		}

		// Get the PeDatum.

		/// <returns> Return the Geogcs' datum.
		/// </returns>
		public PeDatum getDatum()
		{
			return mDatum;
		}

		// Get the PePrimem.

		/// <returns> The prime meridian.
		/// </returns>

		public PePrimem getPrimem()
		{
			return mPrimem;
		}

		// Get the PeAngunit.

		/// <returns> The angular unit.
		/// </returns>

		public PeAngunit getUnit()
		{
			return mAngunit;
		}

		// Get metadata
		public override PeMetadata getMetadata()
		{
			return mMetadata;
		}

		// Set the metadata
		public override void setMetadata( PeMetadata metadata )
		{
			// This object takes ownership of the given metadata and deletes the metadata it held
			// before.
			if ( mMetadata != null )
			{
				mMetadata.Delete();
			}

			mMetadata = metadata;
		}

		// Initializes this object from the head of a token list.
		// The top token element must be "geogcs" and the second one the object's name.
		// Authority, metadata, primem, datum and unit object strings may follow;
		//   datum, primem and unit are required.

		/// <param name="tl">PeTokenList to parse.
		/// </param>
		/// <param name="start">An integer index into the token list representing the start string.
		/// </param>
		/// <exception cref="PeProjectionException">if the token list is not a valid geogcs.
		/// </exception>
		/// <returns> An integer to the token list representing the end of the string.
		/// </returns>

		internal int parse( PeTokenList tl, int start )
		{
			PeAuthority peauthority = null;
			PeMetadata pemetadata = null;
			PeDatum pedatum = null;
			PePrimem peprimem = null;
			PeAngunit peangunit = null;
			string name = null;

			int level;
			int i;
			int j;
			int num;
			int next = 0;

			if( start >= tl.getSize() )
			{
				throw new PeProjectionException(
					"PeGeogcs.parse()",
					462,
					PeConvert.itoa( start ) );
			}

			level = tl.getLevel( start );

			// i stops at the first token after start that is no deeper than start. Tokens start
			// through i-1 therefore form this geogcs list, and i is the value returned.
			for( i = start + 1; i < tl.getSize(); i++ )
				if( tl.getLevel( i ) <= level )
					break;

			num = i - start;
			// A list of fewer than two tokens has no name after the keyword.
			if ( num < 2 )
			{
				throw new PeProjectionException(
					"PeGeogcs.parse()",
					459 );
			}

			if ( !PeString.equals( tl.getString( start ), "geogcs" ) )
			{
				throw new PeProjectionException(
					"PeGeogcs.parse()",
					466,
					"geogcs");
			}
			start++;

			// The name must be a plain element of this list, not the head of a nested sublist.
			if ( tl.getLevel( start ) > level + 1 )
			{
				throw new PeProjectionException(
					"PeGeogcs.parse()",
					465 );
			}

			name = tl.getString( start );
			start++;

			// Each pass moves j to the token after the element just read. The sub-parsers return
			// that index, so they must stop at or before i.
			for( j = start; j < i; j = next )
			{
				// Tokens deeper than level + 1 belong to a sublist and are consumed by that
				// sublist's own parser. A shallower token here means the list is malformed.
				if( tl.getLevel( j ) < level + 1)
				{
					throw new PeProjectionException( "PeGeogcs.parse()",
						460 );
				}
                
				// Optionally check extra token
				if ( PeString.equals( tl.getString( j ), "authority" ) )
				{
					// Each keyword may appear only once, and a repeat throws rather than
					// overwrites. "unit" and "angunit" count as the same keyword.
					if ( peauthority != null )
					{
						throw new PeProjectionException(
							"PeGeogcs.parse()",
							403 );
					}
					peauthority = new PeAuthority();
					next = peauthority.parse( tl, j );
				}
				else if ( PeString.equals( tl.getString( j ), "metadata" ) )
				{
					if ( pemetadata != null )
					{
						throw new PeProjectionException(
							"PeGeogcs.parse()",
							472 );
					}
					pemetadata = new PeMetadata();
					next = pemetadata.parse( tl, j );
				}
				else if ( PeString.equals( tl.getString( j ), "datum" ) )
				{
					if ( pedatum != null )
					{
						throw new PeProjectionException(
							"PeGeogcs.parse()",
							405 );
					}
					pedatum = new PeDatum();
					next = pedatum.parse( tl, j );
				}
				else if ( PeString.equals( tl.getString( j ), "primem" ) )
				{
					if ( peprimem != null )
					{
						throw new PeProjectionException(
							"PeGeogcs.parse()",
							412 );
					}
					peprimem = new PePrimem();
					next = peprimem.parse( tl, j );
				}
				else if ( PeString.equals( tl.getString( j ), "unit" ) ||
					PeString.equals( tl.getString( j ), "angunit" ) )
				{
					if ( peangunit != null )
					{
						throw new PeProjectionException(
							"PeGeogcs.parse()",
							401 );
					}
					peangunit = new PeAngunit();
					next = peangunit.parse( tl, j );
				}
				else
				{
					// Skip unknown constants and any sub-lists

					for( next = j + 1; next < i; next++ )
						if( tl.getLevel( next ) <= tl.getLevel( j ) )
							break;
				}
			}

			// Check that required values are present

			if( pedatum == null )
			{
				throw new PeProjectionException(
					"PeGeogcs.parse()",
					431 );
			}
			if( peprimem == null )
			{
				throw new PeProjectionException(
					"PeGeogcs.parse()",
					440 );
			}
			if( peangunit == null )
			{
				throw new PeProjectionException(
					"PeGeogcs.parse()",
					427 );
			}

			// Now save the values

			mHdr.setName( PeSynonym.lookup( name, PeGeogcsSyns.getList() ) );
			mHdr.setStatus( 2 );
			// No field changes until every check above has passed, so a parse that throws leaves
			// the fields as they were.
			mAuthority = peauthority;
			mMetadata = pemetadata;
			mDatum = pedatum;
			mPrimem = peprimem;
			mAngunit = peangunit;
			return i;
		}
	}
}
