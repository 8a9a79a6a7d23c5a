namespace ESRI.ArcGIS.PE
{
	using System;

	public class PeFactoryCodeRanges
    {
		public PeFactoryCodeRanges()
		{
		}

		/// <summary>
		/// The overall code bounds, from 1000 to 210099.
		/// </summary>
		public const int PE_FACTORY_CODE_MIN = 1000;
        public const int PE_FACTORY_CODE_MAX = 210099;


        /// <summary>
        /// getTable scans this list in order and takes the first entry whose type matches.
        /// </summary>
        static PeFactoryCodeRangeTable[]  mList =  new PeFactoryCodeRangeTable[]
            {
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_GEOGCS, PeFactoryCodeRangeList.PE_CODERANGE_GEOGCS),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_PROJCS, PeFactoryCodeRangeList.PE_CODERANGE_PROJCS),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_VERTCS, PeFactoryCodeRangeList.PE_CODERANGE_VERTCS),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_GEOXYZCS, PeFactoryCodeRangeList.PE_CODERANGE_GEOXYZCS),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_HVCOORDSYS, PeFactoryCodeRangeList.PE_CODERANGE_HVCOORDSYS),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_DATUM, PeFactoryCodeRangeList.PE_CODERANGE_DATUM),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_VDATUM, PeFactoryCodeRangeList.PE_CODERANGE_VDATUM),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_GEOGTRAN, PeFactoryCodeRangeList.PE_CODERANGE_GEOGTRAN),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_VERTTRAN, PeFactoryCodeRangeList.PE_CODERANGE_VERTTRAN),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_ANGUNIT, PeFactoryCodeRangeList.PE_CODERANGE_ANGUNIT),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_LINUNIT, PeFactoryCodeRangeList.PE_CODERANGE_LINUNIT),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_AREAUNIT, PeFactoryCodeRangeList.PE_CODERANGE_AREAUNIT),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_PRIMEM, PeFactoryCodeRangeList.PE_CODERANGE_PRIMEM),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_SPHEROID, PeFactoryCodeRangeList.PE_CODERANGE_SPHEROID),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_METHOD, PeFactoryCodeRangeList.PE_CODERANGE_METHOD),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_HTMETHOD, PeFactoryCodeRangeList.PE_CODERANGE_HTMETHOD),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_VTMETHOD, PeFactoryCodeRangeList.PE_CODERANGE_VTMETHOD),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_PROJECTION, PeFactoryCodeRangeList.PE_CODERANGE_PROJECTION),
                new PeFactoryCodeRangeTable(PeFactory.PE_FACTORY_PARAMETER, PeFactoryCodeRangeList.PE_CODERANGE_PARAMETER)
            };

        public static PeFactoryCodeRangeTable getTable(int type)
        {
            for (int i = 0; i < mList.Length; i++)
            {
                if (mList[i].getType() == type)
                    return mList[i];
            }
            return null;
        }

        public static PeFactoryCodeRangeEntry getRange(int type, int code)
        {
            PeFactoryCodeRangeTable t = getTable(type);
          // Throws a NullReferenceException when the type has no table.
          return t.getRange(code);
        }

        
            /*
     * checks that a code is within the code range for a type
     */
        public static Boolean checkCodeByType(int type, int code)
        {
            switch (type)
            {
                // Combined type masks are answered as the union of the ranges of their parts.
                // Other combinations fall through to getTable and match nothing.
                case PeFactory.PE_FACTORY_GEOGCS | PeFactory.PE_FACTORY_PROJCS:
                    // union of geogcs and projcs
                    return checkCodeByType(PeFactory.PE_FACTORY_GEOGCS, code) ||
                        checkCodeByType(PeFactory.PE_FACTORY_PROJCS, code);
                case PeFactory.PE_FACTORY_DATUM | PeFactory.PE_FACTORY_VDATUM:
                    // union of datum and vdatum
                    return checkCodeByType(PeFactory.PE_FACTORY_DATUM, code) ||
                        checkCodeByType(PeFactory.PE_FACTORY_VDATUM, code);
                case PeFactory.PE_FACTORY_ANGUNIT | PeFactory.PE_FACTORY_LINUNIT:
                    // union of angunit and linunit
                    return checkCodeByType(PeFactory.PE_FACTORY_ANGUNIT, code) ||
                        checkCodeByType(PeFactory.PE_FACTORY_LINUNIT, code);
                
                default:
                    PeFactoryCodeRangeTable range = getTable(type);
                    return range != null && range.checkCode(code);
            }
        }

        /*
     * get a mask of types where a code fits in the range
     */
        public static int getMask(int mask, int code)
        {
            int ans = 0;
            for (int i = 0; i < mList.Length; i++)
            {
                if ((mList[i].getType() & mask) != 0 && mList[i].checkCode(code))
                {
                    ans |= mList[i].getType();
                }
            }
            return ans;
        }

        /*
     * checks and if applicable updates a factory objects code-name-version.
     */
        internal static void setCode(PeObject p, int code)
        {
            // Assumes the type has a table and the code lies in one of its ranges. Otherwise table
            // or entry is null and this throws.
            PeFactoryCodeRangeTable table = getTable(p.getType());
            PeFactoryCodeRangeEntry entry = table.getRange(code);
            p.setCode(code, entry.getAuthName(), entry.getAuthVersion());
        }
    }
}
