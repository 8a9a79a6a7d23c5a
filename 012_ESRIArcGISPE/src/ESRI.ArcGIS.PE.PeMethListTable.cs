namespace ESRI.ArcGIS.PE
{
	class PeMethListTable
	{
		/// <summary>
		/// The order of this array is the order of the method list, so inserting an entry shifts
		/// the position of every entry after it.
		/// </summary>
		internal static PeMethListEntry[ ] mList = {
		//longitude rotation
			 PeMthLongitudeRotation.vector,
		//geocentric translation
			 PeMthGeocentricTranslation.vector,
		//molodensky
			 PeMthMolodensky.vector,
		//molodensky abridged
			 PeMthMolodenskyAbridged.vector,
		//position vector
			 PeMthPositionVector.vector,      
		//coordinate frame rotation
			 PeMthCoordinateFrame.vector,
		//NADCON
			 PeMthNADCON.vector,
		//NTv2
			 PeMthNTv2.vector,             
		//geographic 2D offset
			 PeMthGeographic2DOffset.vector,
		// Molodensky-Badekas
			 PeMthMolodenskyBadekas.vector,
		// method not known
			 PeMthNull.vector,
		// unit change
			 PeMthUnitChange.vector,
		// bursa-wolf
			 PeMthBursaWolf.vector,
		// HARN
			 PeMthHARN.vector	
		};
	} //eoc
}// eons ESRI.ArcGIS.PE
