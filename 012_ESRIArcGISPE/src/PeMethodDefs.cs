using System;

namespace ESRI.ArcGIS.PE
{
	/**
	 * Contains the codes of the transformation methods.
	 */
	public class PeMethodDefs
	{
		public const int PE_MTH_LONGITUDE_ROTATION			= 9601;
		public const int PE_MTH_GEOCENTRIC_TRANSLATION		= 9603; /*!< Produces x, y, z in geocentric representation*/
		public const int PE_MTH_MOLODENSKY					= 9604;	/*!< Molodensky Datum Transformation Technique*/
		public const int PE_MTH_MOLODENSKY_ABRIDGED			= 9605;	/*!< Abridged Molodensky Datum Transformation Technique*/
		public const int PE_MTH_POSITION_VECTOR				= 9606;	/*!< Positional Vector Transformation Technique*/
		public const int PE_MTH_COORDINATE_FRAME			= 9607;	/*!< Coordinate frame rotation*/
		public const int PE_MTH_NADCON						= 9613; /*!< NADCON*/
		public const int PE_MTH_NTV2						= 9615; /*!< National Transformation Version 2*/
		public const int PE_MTH_GEOGRAPHIC_2D_OFFSET		= 9619;	/*!< 2D transformation grid*/
		public const int PE_MTH_MOLODENSKY_BADEKAS			= 9636;	/*!< Molodensky-Badekas Transformation Method*/
		public const int PE_MTH_NULL						= 109600;
		public const int PE_MTH_UNIT_CHANGE					= 109601;
		public const int PE_MTH_BURSA_WOLF					= 109607;
		public const int PE_MTH_HARN						= 109613;
	}
}
