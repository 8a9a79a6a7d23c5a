/*
 * Maps alternative object names to their actual names using one synonym table per object type.
 */
namespace ESRI.ArcGIS.PE{
	public class PeSynonym {
		/// <summary>
		/// Returns the actual name of the first entry whose synonym PeString.equals name; with no
		/// match or no list it returns name unchanged, and for a null name it returns the empty
		/// string, never null.
		/// </summary>
		static internal string lookup(
			string name,
			PeSynonymEntry[] list
		) {
			if (name!=null && list!=null) {
				for (int i=0;i<list.Length;i++) {
					if (PeString.equals(name,list[i].getSynName())) {
						return list[i].getActName();
					}
				}
			}
			if (name!=null) {
				return name;
			}
			return "";
		}

        /// <summary>
        /// Picks the table for the object type and delegates to the inner lookup. A type with no
        /// case returns null instead of the name, unlike the inner lookup, so callers see null for
        /// an unsupported type and the name itself for an unknown synonym.
        /// </summary>
        static public string lookup(string name,int type) {
            switch (type) {
                case PeType.PE_TYPE_GEOGCS:
                    return lookup(name,PeGeogcsSyns.getList());
                case PeType.PE_TYPE_PROJCS:
                    return lookup(name,PeProjcsSyns.getList());
                case PeType.PE_TYPE_VERTCS:
                    return lookup(name,PeVertcsSyns.getList());
                case PeType.PE_TYPE_GEOXYZCS:
                    return lookup(name,PeGeoxyzcsSyns.getList());
                case PeType.PE_TYPE_HVCOORDSYS:
                    return lookup(name,PeHVCoordsysSyns.getList());
                case PeType.PE_TYPE_DATUM:
                    return lookup(name,PeDatumSyns.getList());
                case PeType.PE_TYPE_VDATUM:
                    return lookup(name,PeVDatumSyns.getList());
                case PeType.PE_TYPE_GEOGTRAN:
                    return lookup(name,PeGeogtranSyns.getList());
                case PeType.PE_TYPE_VERTTRAN:
                    return lookup(name,PeVerttranSyns.getList());
                case PeType.PE_TYPE_ANGUNIT:
                    return lookup(name,PeAngunitSyns.getList());
                case PeType.PE_TYPE_LINUNIT:
                    return lookup(name,PeLinunitSyns.getList());
                case PeType.PE_TYPE_PRIMEM:
                    return lookup(name,PePrimemSyns.getList());
                case PeType.PE_TYPE_SPHEROID:
                    return lookup(name,PeSpheroidSyns.getList());
                case PeType.PE_TYPE_METHOD:
                    return lookup(name,PeMethodSyns.getList());
                case PeType.PE_TYPE_HTMETHOD:
                    return lookup(name,PeHTMethodSyns.getList());
                case PeType.PE_TYPE_VTMETHOD:
                    return lookup(name,PeVTMethodSyns.getList());
                case PeType.PE_TYPE_PROJECTION:
                    return lookup(name,PeProjectionSyns.getList());
                case PeType.PE_TYPE_PARAMETER:
                    return lookup(name,PeParameterSyns.getList());
            }
            return null;
        }
	}
}
