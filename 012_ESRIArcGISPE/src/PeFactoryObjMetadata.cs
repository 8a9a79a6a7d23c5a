using System;
namespace ESRI.ArcGIS.PE
{
	
	/// <summary>* Factory object for Metadata </summary>
	///
	public class PeFactoryObjMetadata:PeFactoryObj
	{
		/// <summary>
		/// Only some of the fields below apply, depending on mType: mPrimem applies to coordinate
		/// systems and mFactor to linear units.
		/// </summary>
		public int mType; // Type code
		public int mAreacode; // Macro area
		
		/// <summary>
		/// The bounding box is stored as separate south, north, west and east values. All four are
		/// zero until they are set.
		/// </summary>
		public double mSlat; // Latitude of South bounding line
		public double mNlat; // Latitude of North bounding line
		public double mLlon; // Longitude of West bounding line
		public double mRlon; // Longitude of East bounding line
		
		public double mPrimem; // Prime meridian if Type=Coordsys
		public double mFactor; // Linear factor if Type=Linunit
		public double mAccuracy; // Accuracy (if any)
		
		public PeFactoryObjMetadata()
		{
			// The header type value here marks the object as metadata; the other factory objects
			// pass their own type values.
			mHdr = new PeHeader(16777216);
			
			mType = 0;
			mAreacode = 0;
			mSlat = 0.0;
			mNlat = 0.0;
			mLlon = 0.0;
			mRlon = 0.0;
			mPrimem = 0.0;
			mFactor = 0.0;
			mAccuracy = 0.0;
		}
		
		/// <summary>
		/// The header is cloned so that the copy and the original do not share a mutable header.
		/// </summary>
		public override PeFactoryObj clone()
		{
			PeFactoryObjMetadata copy = new PeFactoryObjMetadata();
			
			copy.mHdr = mHdr.clone();
			
			copy.mType = mType;
			copy.mAreacode = mAreacode;
			
			copy.mSlat = mSlat;
			copy.mNlat = mNlat;
			copy.mLlon = mLlon;
			copy.mRlon = mRlon;
			
			copy.mPrimem = mPrimem;
			copy.mFactor = mFactor;
			copy.mAccuracy = mAccuracy;
			
			return copy;
		}
	}
}
