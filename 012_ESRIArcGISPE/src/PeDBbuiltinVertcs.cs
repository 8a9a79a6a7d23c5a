/*
 * Holds one built-in Vertcs record; toObj copies its name, code, datum and unit codes into a
 * PeFactoryObjVertcs and carries shift and direction as its first two parameters.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	namespace DB
	{
		namespace Builtin
		{
			internal class PeDBbuiltinVertcs : PeDBbuiltinObject
			{
				internal int mHVDatum;
				internal int mLinunit;
				internal double mShift;
				internal double mDirection;

				internal PeDBbuiltinVertcs ( int code, String name, int hvdatum, int linunit, double shift, double direction )
				{
					mCode = code;
					mName = name;
					mHVDatum = hvdatum;
					mLinunit = linunit;
					mShift = shift;
					mDirection = direction;
				}

				internal override PeFactoryObj toObj()
				{
					PeFactoryObjVertcs          tmp = new PeFactoryObjVertcs();
					// The authority name and version for the header come from the entry that
					// getRange finds for mCode in range table 8.
					PeFactoryCodeRangeEntry     crange = PeFactoryCodeRanges.getRange( 8, mCode);

					tmp.mHdr.setName( mName );
					tmp.mHdr.setCode( mCode, crange.getAuthName(), crange.getAuthVersion() );
					tmp.mMacroHVDatum = mHVDatum;
					tmp.mMacroLinunit = mLinunit;
					// All 16 slots are set to null first, so only slots 0 and 1 end up holding
					// values.
					tmp.mParams = new PeFactoryObjParameter[16];

					for ( int i = 0; i < 16; i++ )
					{
						tmp.mParams[i] = null;
					}
					tmp.mParams[0] =  new PeFactoryObjParameter ( 100006, mShift );
					tmp.mParams[1] =  new PeFactoryObjParameter ( 100007, mDirection );
					return tmp;
				}
			};
		}
	}
}
