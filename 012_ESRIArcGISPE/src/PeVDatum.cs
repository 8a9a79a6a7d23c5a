using System;

namespace ESRI.ArcGIS.PE
{
    /// <summary>Vertical datum</summary>
    /// <remarks>
    /// <para>This class contains a vertical datum. Conforms to Coordinate Reference Systems (CRS) in ISO 19111.</para>
    /// <para>When this object is a member of other objects the authority code can come from the outer scoped
    /// object. For example, if this spatial reference object is being created, the authority code is first
    /// searched in the hash table to find a full object. If it is not found in the hash table, an authority
    /// code can be embedded in the string that is describing this object. (e.g. GEOGCS["GCS_North_American_1927",...AUTHORITY["EPSG","4267"]).
    /// If there is no code in the hash table and no embedded authority object code, 
    /// the ID will default to UnknownCS. If the object is being created directly, the code can be embedded (as in the previous
    /// example) or it can also be independently extracted using the getAuth() method.
    /// </para>
    /// </remarks>
    /// <since>10</since>
    public class PeVDatum : PeHVDatum
    {
        /// <summary>
        /// Cached authority. getAuth fills it lazily from the header code. clone copies it, and
        /// Delete and setAuth delete it.
        /// </summary>
        private PeAuthority mAuthority;                // authority

        /// <summary>
        /// Every constructor runs this, so mHdr is set until Delete is called.
        /// </summary>
        private void init()
        {
            mHdr = new PeHeader(64);
            mAuthority = null;
        }

        internal PeVDatum()
        {
            init();
        }

        /// <summary>Construct from a name.</summary>
        /// <param name="name">The name to be used in the toString() method. Should be less than 80 characters in length.</param>
        /// <exception cref="PeProjectionException">if the name exceeds the set limit.</exception>
        /// <since>10</since>
        public PeVDatum(string name)
        {
            // Names of 80 characters or more are rejected before any state is built. A null name
            // skips this check.
            if (name != null && name.Length >= 80)
            {
                throw new PeProjectionException("PeVDatum()", 354, name);
            }

            init();

            // The stored name is the synonym-resolved form, so getName can differ from the
            // argument. isEqual compares these resolved names.
            mHdr.setName(PeSynonym.lookup(name, PeVDatumSyns.getList()));
            // Status 1 marks a datum built from a name. parse sets 2 instead.
            mHdr.setStatus(1);
        }

        /// <summary>Return a new PeVDatum object from the string passed in.</summary>
        /// <param name="name">The name of the PeVDatum object being created. This value is used in the toString() method. Should be less than 80 characters in length.</param>
        /// <returns>a new PeVDatum object. This object will contain a datum code if one was found
        /// in either the eocode from the outer scoped object or an embedded authority code.
        /// The default is to not embed authority codes.</returns>
        /// <since>10</since>
        public static PeVDatum fromArgs(string name)
        {
            // Any construction failure, such as an over-long name, yields null instead of an
            // exception.
            PeVDatum vdum = null;
            try
            {
                vdum = new PeVDatum(name);
            }
            catch (PeProjectionException)
            {
                vdum = null;
            }
            return vdum;
        }

        /// <summary>Create a PeVDatum object from the string passed in.</summary>
        /// <param name="str">The OGC style WKT string of the PeVDatum object being created.</param>
        /// <returns>a new PeVDatum object. This object will contain a datum code if one was found
        /// in either the eocode from the outer scoped object or an embedded authority code.
        /// The default is to not embed authority codes.</returns>
        /// <since>10</since>
        public static PeVDatum fromString(string str)
        {
            PeVDatum vdum = null;
            try
            {
                // A null string raises the same exception as a parse failure, so the caller gets
                // null either way.
                if (str == null)
                {
                    throw new PeProjectionException("PeVDatum.fromString()", 456);
                }

                PeTokenList tl = new PeTokenList();
                // An object is built only when tokenizing returns 0. Any other result leaves the
                // return value null.
                if (tl.parse(str, "vdatum") == 0)
                {
                    vdum = new PeVDatum();
                    vdum.parse(tl, 0);
                    tl.Delete();
                }
            }
            catch (PeProjectionException)
            {
                vdum = null;
            }
            return vdum;
        }

        /// <summary> 
        /// Make a copy of this object.
        /// <para>This overrides a virtual function from the base class.</para>
        /// </summary>
        /// <returns> Copy of this object.</returns>
        /// <since>10</since>
        public override PeObject clone()
        {
            PeVDatum other = new PeVDatum();
            // This header replaces the one made by the default constructor. The authority is
            // copied only if one is held, so a clone may still build its own from the header code
            // later.
            other.mHdr = mHdr.clone();
            if (mAuthority != null)
                other.mAuthority = (PeAuthority)mAuthority.clone();
            return other;
        }

        /// <summary> 
        /// Delete this object's internal headers and memory associated with copy constructor and 
        /// the assignment operators. This is only necessary to use as a cleanup, and for places
        /// where PE objects are embedded inside other PE objects. 
        /// <para> This overrides a virtual function from the base class. </para>
        /// </summary>
        /// <since>10</since>
        public override void Delete()
        {
            // After this the object must not be used again, because mHdr is null.
            mHdr.Delete(); mHdr = null;
            if (mAuthority != null) mAuthority.Delete(); mAuthority = null;
        }

        /// <summary> 
        /// Return true if this vertical datum object is equal to another.
        /// <para>This overrides a virtual function from the base class.</para>
        /// </summary>
        /// <param name="peobj"> A PE projection object later cast as PeObject.</param>
        /// <returns>yes (true) or no (false)</returns>
        /// <since>10</since>
        public override bool isEqual(PeObject peobj)
        {
            if (peobj == null || !(peobj is PeVDatum)) return false;
            // Any object that is not a PeVDatum, including other PeHVDatum kinds, compares
            // unequal.
            return isEqual((PeVDatum)peobj);
        }

        /// <summary> Return true if this HVDatum object is equal to another.</summary>
        /// <param name="hvdatum"> A datum object.</param>
        /// <returns>yes (true) or no (false)</returns>
        /// <since>10</since>
        public bool isEqual(PeHVDatum hvdatum)
        {
            if (hvdatum == null || !(hvdatum is PeVDatum)) return false;
            return isEqual((PeVDatum)hvdatum);
        }

        /// <summary> Return true if this vertical datum object is equal to another.</summary>
        /// <param name="vdatum"> A vertical datum object.</param>
        /// <returns>yes (true) or no (false)</returns>
        /// <since>10</since>
        public bool isEqual(PeVDatum vdatum)
        {
            if (vdatum == null) return false;
            // Only names count and authority codes are ignored, so two datums with the same name
            // but different codes are equal.
            return PeString.equals(getName(), vdatum.getName());
        }

        /// <summary>Return a string form of this vertical datum.</summary>
        /// <returns><para>A string. This a depiction of the object in the form of
        /// a string that corresponds to the Well-Known Text Representation format and is human readable.</para></returns>
        /// <since>10</since>
        public override string toString()
        {
            return toString(0);
        }

        /// <summary>Return a string form of this vertical datum and the embedded auth code if desired.</summary>
        /// <param name="mode"><para>This mode determines the behavior of the toString(). </para> 
        /// <para>Zero is the default.</para>
        /// <para>Use two to automatically embed any stored authority information's EPSG code.</para>
        /// <para>To embed this object's eopg code set the mode to one.</para></param>
        /// <returns><para>A string. This a depiction of the object in the form of
        /// a string that corresponds to the Well-Known Text Representation format and is human readable.</para></returns>
        /// <since>10</since>
        public override string toString(int mode)
        {
            PeAuthority tmp = null;

            int lmode = mode;  // local mode

            // Bit 2 wins and is passed on unchanged. Bit 1 alone still embeds the authority but
            // clears bits 1 and 2 before passing the mode on. For example, mode 3 passes 3, mode 1
            // passes 0 and mode 5 passes 4.
            if ((lmode & 2) != 0)
            {
                tmp = getAuth();
            }
            else if ((lmode & 1) != 0)
            {
                tmp = getAuth();
                lmode &= ~3;
            }

            // The result is VDATUM["name"] or, with an authority, VDATUM["name",<authority text>].
            // Mode 0 never includes the authority.
            string tmpString = "vdatum".ToUpper() + "[\"" + getName() + "\"";
            if (tmp != null)
            {
                tmpString += "," + tmp.toString(lmode);
            }
            tmpString += "]";
            return tmpString;
        }

        /// <summary>Return an PeAuthority object from this class.</summary>
        /// <returns>an authority object, or null if no authority code is available.</returns>
        /// <since>10</since>
        public override PeAuthority getAuth()
        {
            // This returns the held object itself, not a copy. Deleting it would leave this datum
            // holding a deleted authority.
            if (mAuthority != null)
            {
                return mAuthority;
            }
            else if (mHdr.getCode() > 0)
            {
                // With a positive header code and no cached authority, one is built from the
                // header and cached. A failed build returns null and is tried again on the next
                // call.
                try
                {
                    mAuthority = new PeAuthority(mHdr);
                }
                catch (PeProjectionException)
                {
                    mAuthority = null;
                }
                return mAuthority;
            }
            else
            {
                return null;
            }
        }

        /// <summary>Set the authority code in this object. This object takes ownership of the PeAuthority pointer passed in.</summary>
        /// <param name="authority">The authority object to be set.</param>
        /// <since>10</since>
        public override void setAuth(PeAuthority authority)
        {
            // This takes ownership: any previous authority is deleted first, and null simply
            // clears it.
            if (mAuthority != null) mAuthority.Delete();
            mAuthority = authority;
        }

        internal int parse(PeTokenList tl, int start)
        {
            PeAuthority auth = null;
            string name = null;

            int level, end;
            int n = 0;

            // Determine the factual length of the list
            if (start >= tl.getSize())
                throw new PeProjectionException("PeVDatum.parse()", 462, PeConvert.itoa(start));

            level = tl.getLevel(start);

            // The element spans from start up to the next token at the same or a shallower level.
            // end is that token's index, or the list size if none follows.
            int i = start + 1;
            for (; i < tl.getSize(); i++)
            {
                if (tl.getLevel(i) <= level) break;
            }
            end = i;

            // At least the keyword and the name must be present.
            if ((end - start) < 2)
                throw new PeProjectionException("PeVDatum.parse()", 459);

            if (!PeString.equals(tl.getString(start), "vdatum"))
                throw new PeProjectionException("PeVDatum.parse()", 466, "vdatum");

            start++;

            // The next element must be a string that is the datum name.
            if (tl.getLevel(start) > (level + 1))
                throw new PeProjectionException("PeVDatum.parse()", 465);

            name = tl.getString(start);
            start++;

            // Each pass moves i just past the current sub-element, so nested tokens are never read
            // as keywords.
            for (i = start; i < end; i = n)
            {
                if (tl.getLevel(i) < level + 1)
                    throw new PeProjectionException("PeVDatum.parse()", 460);

                // At most one AUTHORITY is accepted, and a second one raises an error.
                if (PeString.equals(tl.getString(i), "authority"))
                {
                    if (auth != null)
                        throw new PeProjectionException("PeVDatum.parse()", 403);

                    auth = new PeAuthority();
                    // The returned index becomes the next loop index.
                    n = auth.parse(tl, i);
                }
                else
                {
                    // Unknown keyword, skip
                    n = i + 1;
                    for (; n < end; n++)
                    {
                        if (tl.getLevel(n) <= tl.getLevel(i))
                            break;
                    }
                }
            }

            // The name and status are set only after the whole element is read, so an error leaves
            // the header as init made it.
            mHdr.setName(PeSynonym.lookup(name, PeVDatumSyns.getList()));
            mHdr.setStatus(2);

            mAuthority = auth;

            // Returning end lets an enclosing parser carry on after this element.
            return end;
        }

    } //class
} //Namespace
