namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// Lookups over PeProjListTable.mList; each search is a linear scan that returns the first
    /// match.
    /// </summary>
    public class PeProjList
    {
        /// <summary> search PROJ_LIST </summary>
        /// <param name="code"> the index to search
        /// @return PeProjListEntry or null
        /// </param>
        public static PeProjListEntry getEntry(int code)
        {
            for (int n = 0; n < getSize(); n++) { if (code == PeProjListTable.mList[n].mCode) { return PeProjListTable.mList[n]; } }
            return null;
        }

        /// <summary> search PROJ_LIST </summary>
        /// <param name="name"> the name to search
        /// @return PeProjListEntry or null
        /// </param>
        public static PeProjListEntry getEntry(string name)
        {
            // Aliases from PeProjectionSyns are replaced by the canonical name first, so a synonym
            // finds the same entry.
            name = PeSynonym.lookup(name, PeProjectionSyns.getList());

            for (int n = 0; n < getSize(); n++)
            {
                if (PeString.equals(name, PeProjListTable.mList[n].mName)) { return PeProjListTable.mList[n]; }
            }
            return null;
        }

        /// <summary> search PROJ_LIST </summary>
        /// <param name="code"> the index to search
        /// @return PeProjection or null
        /// </param>
        public static PeProjection getProjection(int code)
        {
            PeProjListEntry pli = getEntry(code);
            // Builds a new projection from the table's name; a failing constructor gives null
            // instead of an exception.
            if (pli != null) { try {return new PeProjection(pli.mName);} catch (PeProjectionException e) { return null; } }
            return null;
        }

        /// <summary> search PROJ_LIST </summary>
        /// <param name="name"> the name to search
        /// @return PeProjection or null
        /// </param>
        public static PeProjection getProjection(string name)
        {
            PeProjListEntry pli = getEntry(name);
            if (pli != null) { try {return new PeProjection(pli.mName);} catch (PeProjectionException e) { return null; } }
            return null;
        }
    
        /// <summary> search PROJ_LIST </summary>
        /// <param name="projection"> the name to search
        /// </param>
        public static void fillProjection(PeProjection projection)
        {
            // Looked up by name; when nothing matches, the projection is left unchanged.
            PeProjListEntry pli = getEntry(projection.getName());
            if (pli != null) { projection.setCode(pli.mCode, pli.mAuthName, pli.mAuthVersion); }
        }

        /// <summary> search PROJ_LIST </summary>
        /// <param name="projection"> the code to search
        /// </param>
        public static void setCode(PeProjection projection)
        {
            // Looked up by its current code, then given that code again with the table's authority
            // name and version.
            PeProjListEntry pli = getEntry(projection.getCode());
            if (pli != null) { projection.setCode(pli.mCode, pli.mAuthName, pli.mAuthVersion); }
        }

        /// <summary> search PROJ_LIST </summary>
        /// <param name="n"> the index to search
        /// @return the  integer code or -1
        /// </param>
        public static int getCode(int n)
        {
            // An out-of-range index gives -1 rather than throwing.
            if (n >= 0 && n < getSize()) { return PeProjListTable.mList[n].mCode; }
            return -1;
        }

        /// <summary> search PROJ_LIST </summary>
        /// <param name="n"> the index to search
        /// @return the name or null
        /// </param>
        public static string getName(int n)
        {
            if (n >= 0 && n < getSize()) { return PeProjListTable.mList[n].mName; }
            return null;
        }

        /// <summary> size of PROJ_LIST </summary>
        /// @return the number of entries
        public static int getSize() { return PeProjListTable.mList.Length; }

        /* ------------------------------------------------------------------------------------- */
        /* ------------------------------- package internal --------------------------------- */
        /* ------------------------------------------------------------------------------------- */

        /// <summary> search PROJ_LIST </summary>
        /// <param name="projection"> the projection
        /// @return the function mForwardTransformer or null
        /// </param>
        internal static PeProjectionFunction getForward(PeProjection projection)
        {
            // Forward, inverse and constant functions are found by code, so a projection whose
            // code is not in the table gets null.
            PeProjListEntry lpe = getEntry(projection.getCode());
            if (lpe != null) { return lpe.mFwd; }
            return null;
        }


        /// <summary> search PROJ_LIST </summary>
        /// <param name="projection"> the projection
        /// @return the function PROJ_LIST[projection.mName].mInv or null
        /// </param>
        internal static PeProjectionFunction getInverse(PeProjection projection)
        {
            PeProjListEntry lpe = getEntry(projection.getCode());
            if (lpe != null) { return lpe.mInv; }
            return null;
        }


        /// <summary> search PROJ_LIST </summary>
        /// <param name="projection"> the projection
        /// @return the function PCSconstfunc or null
        /// </param>
        internal static PePCSConstFunction getPCSconstfunc(PeProjection projection)
        {
            PeProjListEntry lpe = getEntry(projection.getCode());
            if (lpe != null) { return lpe.mPCSconstfunc; }
            return null;
        }

        /// <summary>
        /// Horizon, defaults and info functions come from PeHorzList, not from this table.
        /// </summary>
        internal static PeHorizonFunction getHorizonGCS(PeProjection projection) { return PeHorzList.getHorizonGCS(projection); }
        internal static PeHorizonFunction getHorizonPCS(PeProjection projection) { return PeHorzList.getHorizonPCS(projection); }
        internal static PeHorizonFunction getHorizonGCSRaster(PeProjection projection) { return PeHorzList.getHorizonGCSRaster(projection); }
        internal static PeHorizonFunction getHorizonPCSRaster(PeProjection projection) { return PeHorzList.getHorizonPCSRaster(projection); }

        /// <summary> search PROJ_LIST </summary>
        /// <param name="projection"> the projection
        /// @return the function PCSdefaultsMin or null
        /// </param>
        internal static PePCSDefaultsFunction getDefaultsFunc(PeProjection projection) { return PeHorzList.getDefaultsFunc(projection); }

        /// <summary> search PROJ_LIST </summary>
        /// <param name="projection"> the projection
        /// @return the info function or null
        /// </param>
        internal static PePCSInfoFunction getInfoFunc(PeProjection projection) { return PeHorzList.getInfoFunc(projection); }

    }
}
