/*
 * Represents a map projection as a header name plus an optional authority and delegates for
 * forward and inverse transforms, horizon functions and constant building. An object is made from
 * a name, by parsing a token list, or through the internal constructor that supplies delegates
 * directly. The first two paths look the name up in the projection synonym list and then call
 * PeProjList.fillProjection. Each getter returns its own delegate when one is set and otherwise
 * asks PeProjList, so a supplied delegate overrides the registry. The authority is created lazily
 * from the header code and cached; setAuth and Delete release the old one.
 */
namespace ESRI.ArcGIS.PE {
    using System;

    public class PeProjection : PeObject {
        /// <summary>
        /// Cached or assigned authority, owned by this object, which deletes it on replacement and
        /// in Delete.
        /// </summary>
        private PeAuthority mAuthority;
        /// <summary>
        /// A null delegate field means the PeProjList entry is used instead; see the getters below.
        /// </summary>
        private PeProjectionFunction mForward;
        private PeProjectionFunction mInverse;
        private PeHorizonFunction mHorizonGCS;
        private PeHorizonFunction mHorizonPCS;
        private PeHorizonFunction mHorizonGCSRaster;
        private PeHorizonFunction mHorizonPCSRaster;
        private PePCSConstFunction mPCSconstfunc;

        /// <summary>
        /// Header type 0x4000 is the code PeUtils.typeToName maps to projection. Every constructor
        /// runs this before setting the name.
        /// </summary>
        private void init() {
            this.mHdr = new PeHeader(0x4000);
            this.mAuthority = null;
            this.mForward = null;
            this.mInverse = null;
            this.mHorizonGCS = null;
            this.mHorizonPCS = null;
            this.mHorizonGCSRaster = null;
            this.mHorizonPCSRaster = null;
            this.mPCSconstfunc = null;
        }

        /// <summary>
        /// Bare object for fromString and clone, which fill in the header afterwards.
        /// </summary>
        internal PeProjection() {
            this.init();
        }

        /// <summary>
        /// The name is checked against PeProjList before anything is built, so an unknown name
        /// throws instead of yielding an empty projection. Status 1 is the code
        /// PeUtils.statusToName calls new.
        /// </summary>
        public PeProjection(string name) {
            PeProjListEntry entry = PeProjList.getEntry(name);
            if (entry == null) {
                throw new PeProjectionException("PeProjection()", 0x154);
            }
            this.init();
            this.mHdr.setName(PeSynonym.lookup(name, PeProjectionSyns.getList()));
            this.mHdr.setStatus(1);
            PeProjList.fillProjection(this);
        }

        /// <summary>
        /// Builds a projection around caller-supplied delegates. A null name is allowed, but a name
        /// of 80 or more characters is rejected. forward and inverse are required, while the
        /// horizon and constant delegates may be null. The raster horizon delegates stay null, so
        /// their getters fall back to PeProjList.
        /// </summary>
        internal PeProjection(string name, PeProjectionFunction forward, PeProjectionFunction inverse, PeHorizonFunction horizonGCS, PeHorizonFunction horizonPCS, PePCSConstFunction PCSconstfunc) {
            if ((name != null) && (name.Length >= 80)) {
                throw new PeProjectionException("PeProjection()", 0x162);
            }
            if ((forward == null) || (inverse == null)) {
                throw new PeProjectionException("PeProjection()", 0x154);
            }
            this.init();
            this.mHdr.setName(PeSynonym.lookup(name, PeProjectionSyns.getList()));
            this.mHdr.setStatus(1);
            this.mForward = forward;
            this.mInverse = inverse;
            this.mHorizonGCS = horizonGCS;
            this.mHorizonPCS = horizonPCS;
            this.mPCSconstfunc = PCSconstfunc;
        }

        /// <summary>
        /// Wraps the throwing constructor so that an unknown name returns null.
        /// </summary>
        public static PeProjection fromArgs(string name) {
            PeProjection projection = null;
            try {
                projection = new PeProjection(name);
            }
            catch (PeProjectionException) {
                projection = null;
            }
            return projection;
        }

        /// <summary>
        /// Returns null for a null string, for a token-list parse that returns nonzero, or for any
        /// PeProjectionException raised while parsing.
        /// </summary>
        public static PeProjection fromString(string str) {
            PeProjection projection = null;
            try {
                if (str == null) {
                    throw new PeProjectionException("PeProjection.fromString()", 0x1c8);
                }
                PeTokenList ptl = new PeTokenList();
                if (ptl.parse(str, "projection") == 0) {
                    projection = new PeProjection();
                    // Parsing starts at token 0, which must be the projection keyword.
                    projection.parse(ptl, 0);
                    ptl.Delete();
                }
            }
            catch (PeProjectionException) {
                projection = null;
            }
            return projection;
        }

        public override PeObject clone() {
            // Delegates are shared between the copies while the header and authority are cloned,
            // so deleting one copy leaves the other's header and authority intact.
            return new PeProjection { mForward = this.mForward, mInverse = this.mInverse, mHorizonGCS = this.mHorizonGCS, mHorizonPCS = this.mHorizonPCS, mHorizonGCSRaster = this.mHorizonGCSRaster, mHorizonPCSRaster = this.mHorizonPCSRaster, mPCSconstfunc = this.mPCSconstfunc, mHdr = this.mHdr.clone(), mAuthority = (this.mAuthority == null) ? null : ((PeAuthority) this.mAuthority.clone()) };
        }

        /// <summary>
        /// The header is null afterwards, so the object must not be used again; the authority is
        /// deleted because this object owns it.
        /// </summary>
        public override void Delete() {
            this.mHdr.Delete();
            this.mHdr = null;
            if (this.mAuthority != null) {
                this.mAuthority.Delete();
            }
            this.mAuthority = null;
            this.mForward = null;
            this.mInverse = null;
            this.mHorizonGCS = null;
            this.mHorizonPCS = null;
            this.mHorizonGCSRaster = null;
            this.mHorizonPCSRaster = null;
            this.mPCSconstfunc = null;
        }

        /// <summary>
        /// Only another PeProjection can match; null or any other object type gives false.
        /// </summary>
        public override bool isEqual(PeObject peobj) {
            return (((peobj != null) && (peobj is PeProjection)) && this.isEqual((PeProjection) peobj));
        }

        /// <summary>
        /// Equality is by name alone, except that Gauss_Kruger and Transverse_Mercator are treated
        /// as the same projection in either order. For example, a Transverse_Mercator object equals
        /// one named Gauss_Kruger.
        /// </summary>
        public bool isEqual(PeProjection projection) {
            if (projection != null) {
                if (PeString.equals(this.getName(), projection.getName())) {
                    return true;
                }
                if (PeString.equals(this.getName(), "Gauss_Kruger") && PeString.equals(projection.getName(), "Transverse_Mercator")) {
                    return true;
                }
                if (PeString.equals(this.getName(), "Transverse_Mercator") && PeString.equals(projection.getName(), "Gauss_Kruger")) {
                    return true;
                }
            }
            return false;
        }

        public override string toString() {
            return this.toString(0);
        }

        /// <summary>
        /// Bit 2 of mode includes the authority and passes mode on unchanged. Bit 1 alone also
        /// includes it but clears the two low bits, so mode 1 prints the authority with mode 0.
        /// With neither bit set, only the PROJECTION keyword and quoted name are printed.
        /// </summary>
        public override string toString(int mode) {
            int full = mode;
            PeAuthority outAuthority = null;
            if ((full & 2) != 0) {
                outAuthority = this.getAuth();
            } else if ((full & 1) != 0) {
                outAuthority = this.getAuth();
                full &= -4;
            }
            string result = "projection".ToUpper() + "[\"" + this.getName() + "\"";
            if (outAuthority != null) {
                result = result + "," + outAuthority.toString(full);
            }
            result = result + "]";
            return result;
        }

        /// <summary>
        /// Returns the cached authority, or builds one from the header when its code is positive. A
        /// failed build leaves the cache null, so the next call tries again. A code of 0 or less
        /// returns null.
        /// </summary>
        public override PeAuthority getAuth() {
            if (this.mAuthority != null) {
                return this.mAuthority;
            }
            if (this.mHdr.getCode() > 0) {
                try {
                    this.mAuthority = new PeAuthority(this.mHdr);
                }
                catch (PeProjectionException) {
                    this.mAuthority = null;
                }
                return this.mAuthority;
            }
            return null;
        }

        /// <summary>
        /// Takes ownership of the given authority after deleting the previous one; passing null
        /// clears it.
        /// </summary>
        public override void setAuth(PeAuthority authority) {
            if (this.mAuthority != null) {
                this.mAuthority.Delete();
            }
            this.mAuthority = authority;
        }

        /// <summary>
        /// parms must have exactly 16 slots, or -1 is returned. Every slot is nulled first, so with
        /// no defaults function the result is 0 and all slots are null.
        /// </summary>
        public int getDefaults(PeParameter[] parms) {
            if ((parms == null) || (parms.Length != 0x10)) {
                return -1;
            }
            for (int i = 0; i < 0x10; i++) {
                parms[i] = null;
            }
            PePCSDefaultsFunction defaults = PeProjList.getDefaultsFunc(this);
            if (defaults == null) {
                return 0;
            }
            return defaults(parms);
        }

        /// <summary>
        /// Prefers a delegate set by the internal constructor; otherwise looks up the registry
        /// entry for this projection.
        /// </summary>
        internal PeProjectionFunction getForward() {
            if (this.mForward != null) {
                return this.mForward;
            }
            return PeProjList.getForward(this);
        }

        internal PeProjectionFunction getInverse() {
            if (this.mInverse != null) {
                return this.mInverse;
            }
            return PeProjList.getInverse(this);
        }

        internal PeHorizonFunction getHorizonGcs() {
            if (this.mHorizonGCS != null) {
                return this.mHorizonGCS;
            }
            return PeProjList.getHorizonGCS(this);
        }

        internal PeHorizonFunction getHorizonPcs() {
            if (this.mHorizonPCS != null) {
                return this.mHorizonPCS;
            }
            return PeProjList.getHorizonPCS(this);
        }

        internal PeHorizonFunction getHorizonGcsRaster() {
            if (this.mHorizonGCSRaster != null) {
                return this.mHorizonGCSRaster;
            }
            return PeProjList.getHorizonGCSRaster(this);
        }

        internal PeHorizonFunction getHorizonPcsRaster() {
            if (this.mHorizonPCSRaster != null) {
                return this.mHorizonPCSRaster;
            }
            return PeProjList.getHorizonPCSRaster(this);
        }

        internal PePCSConstFunction getPCSConstFunc() {
            if (this.mPCSconstfunc != null) {
                return this.mPCSconstfunc;
            }
            return PeProjList.getPCSconstfunc(this);
        }

        /// <summary>
        /// Parses one projection node beginning at token start and returns the index just past its
        /// subtree, so a caller can resume there. Sets the name, status 2 (string in PeUtils) and
        /// the authority, then fills the delegates from PeProjList.
        /// </summary>
        internal int parse(PeTokenList tl, int start) {
            PeAuthority authority = null;
            string name = null;
            int i;
            int end;
            int used = 0;
            if (start >= tl.getSize()) {
                throw new PeProjectionException("PeProjection.parse()", 0x1ce, PeConvert.itoa(start));
            }
            int level = tl.getLevel(start);
            // The subtree ends at the first token whose level is not deeper than the keyword's.
            // For tokens projection and Mercator at start 0 with nothing deeper after them, end is
            // 2 and length 2 passes the check below.
            for (i = start + 1; i < tl.getSize(); i++) {
                if (tl.getLevel(i) <= level) {
                    break;
                }
            }
            end = i;
            int length = end - start;
            // At least the keyword and a name are required.
            if (length < 2) {
                throw new PeProjectionException("PeProjection.parse()", 0x1cb);
            }
            if (!PeString.equals(tl.getString(start), "projection")) {
                throw new PeProjectionException("PeProjection.parse()", 0x1d2, "projection");
            }
            start++;
            // The name must be a direct child of the keyword.
            if (tl.getLevel(start) > (level + 1)) {
                throw new PeProjectionException("PeProjection.parse()", 0x1d1);
            }
            name = tl.getString(start);
            start++;
            // Children after the name are walked one subtree at a time: i jumps to used, the index
            // after the subtree just consumed.
            for (i = start; i < end; i = used) {
                if (tl.getLevel(i) < (level + 1)) {
                    throw new PeProjectionException("PeProjection.parse()", 0x1cc);
                }
                // At most one authority child is accepted; its parse returns the next index to
                // visit.
                if (PeString.equals(tl.getString(i), "authority")) {
                    if (authority != null) {
                        throw new PeProjectionException("PeProjection.parse()", 0x193);
                    }
                    authority = new PeAuthority();
                    used = authority.parse(tl, i);
                    continue;
                }
                // Any other child is skipped together with all tokens nested under it, so
                // unrecognized elements do not fail the parse.
                used = i + 1;
                while (used < end) {
                    if (tl.getLevel(used) <= tl.getLevel(i)) {
                        break;
                    }
                    used++;
                }
            }
            // As in the public constructor, the parsed name is looked up in the projection synonym
            // list before it is stored.
            this.mHdr.setName(PeSynonym.lookup(name, PeProjectionSyns.getList()));
            this.mHdr.setStatus(2);
            this.mAuthority = authority;
            PeProjList.fillProjection(this);
            return end;
        }
    }
}
