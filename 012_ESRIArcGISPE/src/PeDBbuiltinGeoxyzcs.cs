/*
 * Holds one built-in Geoxyzcs record of code, name, geogcs code and linear unit code; toObj copies
 * them into a new PeFactoryObjGeoxyzcs.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	namespace DB
	{
		namespace Builtin
		{
			internal class PeDBbuiltinGeoxyzcs : PeDBbuiltinObject
			{
						 
				internal int mGeogcs;
				internal int mLinunit;
		 
				internal PeDBbuiltinGeoxyzcs ( int code, String name, int geogcs, int linunit )
				{
					mCode = code;
					mName = name;
					mGeogcs = geogcs;
					mLinunit = linunit;
		  
				}
				internal override PeFactoryObj toObj()
				{
					PeFactoryObjGeoxyzcs            tmp = new PeFactoryObjGeoxyzcs();
					// The authority name and version stamped on the header come from the entry
					// that getRange finds for mCode in range table 4.
					PeFactoryCodeRangeEntry      crange = PeFactoryCodeRanges.getRange ( 4, mCode );

					tmp.mHdr.setName( mName );
					tmp.mHdr.setCode( mCode, crange.getAuthName(), crange.getAuthVersion() );
		  
					tmp.mMacroGeogcs = mGeogcs;
					tmp.mMacroLinunit = mLinunit;
		  
					return tmp;
				}
			};
		}
	}
}
