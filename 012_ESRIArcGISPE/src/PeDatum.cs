using System;

namespace ESRI.ArcGIS.PE {
	/// <summary>
	/// Container for Datum Information
	/// </summary>
	public class PeDatum : PeHVDatum {
		private PeAuthority mAuthority;
		private PeSpheroid mSpheroid;

		private void init() {
			mHdr = new PeHeader(32);
			mAuthority = null;
			mSpheroid = null;
		}

		internal PeDatum() {
			init();
		}

		/// <summary>
		/// Create a datum with only the datum variant known.
		/// </summary>
		/// <param name="name">string defining the datum's name to 79 characters.</param>
		/// <param name="spheroid">the spheroid for the datum.</param>
		/// <exception cref="PeProjectionException">if the datum could not be created.</exception>
		public PeDatum(String name, PeSpheroid spheroid) {
			// Names are limited to 79 characters, so 80 or more throws. A null name passes this
			// check.
			if ((name != null) && name.Length >= 80)
				throw new PeProjectionException("PeDatum()", 354, name);
			if (spheroid == null)
				throw new PeProjectionException("PeDatum()", 327);

			init();
			// The name is stored after synonym lookup, so getName() may differ from the argument.
			mHdr.setName(PeSynonym.lookup(name, PeDatumSyns.getList()));
			// Status 1 marks a datum built from arguments. parse() sets 2 instead.
			mHdr.setStatus(1);
			mAuthority = null;
			mSpheroid = spheroid;
		}

		/// <summary>
		/// Create a datum from arguments.
		/// </summary>
		/// <param name="name">string defining the datum's name to 79 characters.</param>
		/// <param name="spheroid">the spheroid for the datum.</param>
		/// <returns>the datum.</returns>
		public static PeDatum fromArgs(String name, PeSpheroid spheroid) {
			// Failures give null here rather than an exception.
			PeDatum result = null;
			try {
				result = new PeDatum(name, spheroid);
			} catch (PeProjectionException) {
				result = null;
			}

			return result;
		}

		/// <summary>
		/// Create a datum from a string
		/// </summary>
		/// <param name="str">the string to use.</param>
		/// <returns>the datum.</returns>
		public static PeDatum fromString(String str) {
			PeDatum result = null;
			try {
				if (str == null) {
					throw new PeProjectionException("PeDatum.fromString()", 456);
				}

				PeTokenList list = new PeTokenList();
				// A nonzero parse result leaves result null.
				if (list.parse(str, "datum") == 0) {
					result = new PeDatum();
					result.parse(list, 0);
					list.Delete();
				}
			} catch (PeProjectionException) {
				result = null;
			}

			return result;
		}

		public override PeObject clone() {
			PeDatum p = new PeDatum();
			// Each component is cloned, so the copy shares no parts with this datum.
			p.mHdr = mHdr.clone();
			if (mAuthority == null)
				p.mAuthority = null;
			else
				p.mAuthority = (PeAuthority)mAuthority.clone();
			p.mSpheroid = (PeSpheroid)mSpheroid.clone();
			return p;
		}

		public override void Delete() {
			mHdr.Delete();
			mHdr = null;

			// The datum owns its authority and spheroid and deletes them with itself.
			if (mAuthority != null)
				mAuthority.Delete();
			mAuthority = null;
			if (mSpheroid != null)
				mSpheroid.Delete();
			mSpheroid = null;
		}

		/// <summary>
		/// Checks whether the object is a datum with equal name and spheroid
		/// </summary>
		/// <param name="peobj">the datum to check</param>
		/// <returns>true if the datums are equal</returns>
		public override bool isEqual(PeObject peobj) {
			return (peobj != null && peobj is PeDatum && isEqual((PeDatum) peobj));
		}

		/// <summary>
		/// Checks whether the datum is a datum with equal name and spheroid
		/// </summary>
		/// <param name="hvdatum">the datum to check</param>
		/// <returns>true if the datums are equal</returns>
		public bool isEqual(PeHVDatum hvdatum) {
			return (hvdatum != null && hvdatum is PeDatum && isEqual((PeDatum) hvdatum));
		}

		/// <summary>
		/// Checks the name and spheroid components of the datums.
		/// </summary>
		/// <param name="datum">the datum to check</param>
		/// <returns>true if the name and spheroid components are equal</returns>
		public bool isEqual(PeDatum datum) {
			// The authority is not compared. Only the name and the spheroid decide equality.
			return (datum != null && PeString.equals(getName(), datum.getName()) && mSpheroid.isEqual(datum.mSpheroid));
		}

		public override String toString() {
			return toString(0);
		}

		public override String toString(int mode) {
			PeAuthority authority = null;
			int newmode = mode;

			// Bit 2 includes the authority and passes the mode on unchanged. Bit 1 includes it
			// only at this level and clears bits 1 and 2 for the nested parts. Mode 1 gives
			// newmode 0, and mode 3 stays 3 because bit 2 is tested first.
			if ((newmode & 2) != 0)
				authority = getAuth();
			else if ((newmode & 1) != 0) {
				authority = getAuth();
				newmode &= ~3;
			}

			// Output has the form DATUM["name",<spheroid>[,<authority>]].
			String buf = "datum".ToUpper() +
				"[\"" + getName() + "\"," + mSpheroid.toString(newmode);
			if (authority != null)
				buf += "," + authority.toString(newmode);
			buf += "]";
			return buf;
		}

		public override PeAuthority getAuth() {
			if (mAuthority != null)
				return mAuthority;

			// No authority --

			if (mHdr.getCode() > 0) {
				try {
					mAuthority = new PeAuthority(mHdr);
				} catch (PeProjectionException) {
					mAuthority = null;
				}
				return mAuthority;
			} else
				return null; // no authority
		}

		/// <summary>
		/// The datum takes ownership of the new authority and deletes the one it replaces.
		/// </summary>
		public override void setAuth(PeAuthority authority) {
			if (mAuthority != null)
				mAuthority.Delete();
			mAuthority = authority;
		}

		public PeSpheroid getSpheroid() {
			return mSpheroid;
		}

		/// <summary>
		/// Parse a datum from a token list
		/// </summary>
		/// <param name="tl">the list to parse.</param>
		/// <param name="start">the position to begin parsing.</param>
		/// <returns>the start position of the token following this datum in the token list.</returns>
		internal int parse(PeTokenList tl, int start) {
			PeAuthority authority = null;
			PeSpheroid spheroid = null;
			String name = null;
			int level, end, num;
			int i, j;

			if (start >= tl.getSize())
				throw new PeProjectionException("PeDatum.parse()", 462, PeConvert.itoa(start));

			// The datum covers every following token nested deeper than its keyword.
			level = tl.getLevel(start);
			for (i = start + 1; i < tl.getSize(); i++) {
				if (tl.getLevel(i) <= level) break;
			}
			end = i; // parse until here
			num = end - start;

			// At least the keyword and a name are required.
			if (num < 2)
				throw new PeProjectionException("PeDatum.parse()", 459);

			if (!PeString.equals(tl.getString(start), "datum"))
				throw new PeProjectionException("PeDatum.parse()", 466, "datum");
			start++;

			// The name must be a direct child of the keyword.
			if (tl.getLevel(start) > level + 1)
				throw new PeProjectionException("PeDatum.parse()", 465);

			name = tl.getString(start++);

			// j is always set to the token after the current child, so the loop moves forward.
			for (i = start; i < end; i = j) {
				if (tl.getLevel(i) < level + 1) { // token is out of order --
					throw new PeProjectionException("PeDatum.parse()", 460);
				}
				if (PeString.equals(tl.getString(i),"authority")) {
					if (authority != null)
						throw new PeProjectionException("PeDatum.parse()", 403);
					authority = new PeAuthority();
					j = authority.parse(tl, i);
				} else if (PeString.equals(tl.getString(i),"spheroid") || PeString.equals(tl.getString(i),"ELLIPSOID")) {
					if (spheroid != null)
						throw new PeProjectionException("PeDatum.parse()", 415);
					spheroid = new PeSpheroid();
					j = spheroid.parse(tl, i);
				} else { // unknown token --
					// An unknown child is skipped together with all tokens nested under it.
					for (j = i + 1; j < end; j++) {
						if (tl.getLevel(j) <= tl.getLevel(i))
							break;
					}
				}
			}
			// The spheroid is mandatory and the authority is optional.
			if (spheroid == null)
				throw new PeProjectionException("PeDatum.parse()", 442);

			// Fields change only after the whole parse succeeds, so a throw leaves this datum as
			// it was.
			mHdr.setName(PeSynonym.lookup(name, PeDatumSyns.getList()));
			mHdr.setStatus(2);
			mAuthority = authority;
			mSpheroid = spheroid;

			return end;
		}
	}

}
