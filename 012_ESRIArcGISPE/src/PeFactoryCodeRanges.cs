/*
 * Links each object type to its table of code ranges and answers range questions against those
 * tables. getTable finds a type's table by a linear scan of mList. getRange and setCode go through
 * that lookup to reach the entry that holds a code. checkCodeByType and getMask test whether a
 * code falls in a type's ranges. checkCodeByType also accepts three combined type masks, which it
 * checks as the union of their two parts.
 */
namespace ESRI.ArcGIS.PE
{
	using System;

	public class PeFactoryCodeRanges
    {
		public PeFactoryCodeRanges()
		{
		}

		public const int PE_FACTORY_CODE_MIN = 1000;
        public const int PE_FACTORY_CODE_MAX = 210099;


        /// <summary>
        /// There is one table per type, and getTable scans them in this order. A type that is
        /// missing here has no table, so the checks below report false for it.
        /// </summary>
        static PeFactoryCodeRangeTable[]  mList =  new PeFactoryCodeRangeTable[]
            {
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_GEOGCS, PeFactoryCodeRangeList.PE_CODERANGE_GEOGCS),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_PROJCS, PeFactoryCodeRangeList.PE_CODERANGE_PROJCS),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_VERTCS, PeFactoryCodeRangeList.PE_CODERANGE_VERTCS),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_GEOXYZCS, PeFactoryCodeRangeList.PE_CODERANGE_GEOXYZCS),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_HVCOORDSYS, PeFactoryCodeRangeList.PE_CODERANGE_HVCOORDSYS),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_DATUM, PeFactoryCodeRangeList.PE_CODERANGE_DATUM),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_VDATUM, PeFactoryCodeRangeList.PE_CODERANGE_VDATUM),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_GEOGTRAN, PeFactoryCodeRangeList.PE_CODERANGE_GEOGTRAN),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_VERTTRAN, PeFactoryCodeRangeList.PE_CODERANGE_VERTTRAN),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_ANGUNIT, PeFactoryCodeRangeList.PE_CODERANGE_ANGUNIT),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_LINUNIT, PeFactoryCodeRangeList.PE_CODERANGE_LINUNIT),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_AREAUNIT, PeFactoryCodeRangeList.PE_CODERANGE_AREAUNIT),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_PRIMEM, PeFactoryCodeRangeList.PE_CODERANGE_PRIMEM),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_SPHEROID, PeFactoryCodeRangeList.PE_CODERANGE_SPHEROID),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_METHOD, PeFactoryCodeRangeList.PE_CODERANGE_METHOD),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_HTMETHOD, PeFactoryCodeRangeList.PE_CODERANGE_HTMETHOD),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_VTMETHOD, PeFactoryCodeRangeList.PE_CODERANGE_VTMETHOD),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_PROJECTION, PeFactoryCodeRangeList.PE_CODERANGE_PROJECTION),
                new PeFactoryCodeRangeTable(PeDefs.PE_TYPE_PARAMETER, PeFactoryCodeRangeList.PE_CODERANGE_PARAMETER)
            };

        /// <summary>
        /// Returns the first table whose type equals type exactly, or null. A combined mask such as
        /// GEOGCS|PROJCS matches no table here.
        /// </summary>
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
          // type must have a table in mList; otherwise t is null and this call throws.
          return t.getRange(code);
        }

        
            /*
     * checks that a code is within the code range for a type
     */
        public static Boolean checkCodeByType(int type, int code)
        {
            // The combined-mask cases come before default because getTable knows only single
            // types.
            switch (type)
            {
                // For example, a code inside the projcs ranges but outside the geogcs ranges fails
                // the first recursive check and passes the second, so the result is true.
                case PeDefs.PE_TYPE_GEOGCS | PeDefs.PE_TYPE_PROJCS:
                    // union of geogcs and projcs
                    return checkCodeByType(PeDefs.PE_TYPE_GEOGCS, code) ||
                        checkCodeByType(PeDefs.PE_TYPE_PROJCS, code);
                case PeDefs.PE_TYPE_DATUM | PeDefs.PE_TYPE_VDATUM:
                    // union of datum and vdatum
                    return checkCodeByType(PeDefs.PE_TYPE_DATUM, code) ||
                        checkCodeByType(PeDefs.PE_TYPE_VDATUM, code);
                case PeDefs.PE_TYPE_ANGUNIT | PeDefs.PE_TYPE_LINUNIT:
                    // union of angunit and linunit
                    return checkCodeByType(PeDefs.PE_TYPE_ANGUNIT, code) ||
                        checkCodeByType(PeDefs.PE_TYPE_LINUNIT, code);
                
                default:
                    PeFactoryCodeRangeTable range = getTable(type);
                    // A type with no table gives false instead of throwing.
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
                // Both conditions must hold: the table's type shares at least one bit with mask,
                // and its ranges hold code. For example, with mask GEOGCS|PROJCS and a code found
                // only in the projcs ranges, the result is just the PROJCS value.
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
            // p's type must have a table, and code must fall inside one of its entries, or one of
            // the next two lines throws.
            PeFactoryCodeRangeTable table = getTable(p.getType());
            PeFactoryCodeRangeEntry entry = table.getRange(code);
            // The authority name and version come from the range entry that holds the code.
            p.setCode(code, entry.getAuthName(), entry.getAuthVersion());
        }
    }
}
