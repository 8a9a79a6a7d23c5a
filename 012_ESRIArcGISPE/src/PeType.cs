/*
 * Republishes the engine's object type codes as public constants covering coordinate systems,
 * datums, transformations, units, prime meridians, spheroids, methods, projections, parameters and
 * metadata. Each one is copied from the matching PeDefs value, so a code the engine returns
 * compares equal to the constant here.
 */
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Object type codes as callers name them; the values are those of PeDefs.
	/// </summary>
	public class PeType
	{
		/// <summary>
		/// Because these are const, their values are compiled into any assembly that reads them, so
		/// a changed PeDefs value reaches such an assembly only after it is rebuilt.
		/// </summary>
		public const int PE_TYPE_NONE = PeDefs.PE_TYPE_NONE;
		public const int PE_TYPE_GEOGCS = PeDefs.PE_TYPE_GEOGCS;
		public const int PE_TYPE_PROJCS = PeDefs.PE_TYPE_PROJCS;
		public const int PE_TYPE_COORDSYS = PeDefs.PE_TYPE_COORDSYS;
		public const int PE_TYPE_GEOXYZCS = PeDefs.PE_TYPE_GEOXYZCS;
		public const int PE_TYPE_VERTCS = PeDefs.PE_TYPE_VERTCS;
		public const int PE_TYPE_HVCOORDSYS = PeDefs.PE_TYPE_HVCOORDSYS;
		public const int PE_TYPE_DATUM = PeDefs.PE_TYPE_DATUM;
		public const int PE_TYPE_VDATUM = PeDefs.PE_TYPE_VDATUM;
		public const int PE_TYPE_HVDATUM = PeDefs.PE_TYPE_HVDATUM;
		public const int PE_TYPE_GEOGTRAN = PeDefs.PE_TYPE_GEOGTRAN;
		public const int PE_TYPE_VERTTRAN = PeDefs.PE_TYPE_VERTTRAN;
		public const int PE_TYPE_LINUNIT = PeDefs.PE_TYPE_LINUNIT;
		public const int PE_TYPE_ANGUNIT = PeDefs.PE_TYPE_ANGUNIT;
		public const int PE_TYPE_UNIT = PeDefs.PE_TYPE_UNIT;
		public const int PE_TYPE_AREAUNIT = PeDefs.PE_TYPE_AREAUNIT;
		public const int PE_TYPE_PRIMEM = PeDefs.PE_TYPE_PRIMEM;
		public const int PE_TYPE_SPHEROID = PeDefs.PE_TYPE_SPHEROID;
		public const int PE_TYPE_METHOD = PeDefs.PE_TYPE_METHOD;
		public const int PE_TYPE_HTMETHOD = PeDefs.PE_TYPE_HTMETHOD;
		public const int PE_TYPE_VTMETHOD = PeDefs.PE_TYPE_VTMETHOD;
		public const int PE_TYPE_PROJECTION = PeDefs.PE_TYPE_PROJECTION;
		public const int PE_TYPE_PARAMETER = PeDefs.PE_TYPE_PARAMETER;
		public const int PE_TYPE_METADATA = PeDefs.PE_TYPE_METADATA;
	}
}
