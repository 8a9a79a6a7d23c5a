namespace ESRI.ArcGIS.PE{
	internal class PeFactoryCreate {
		/// <summary>
		/// Looks up by authority code alone; returns null when no database holds the code.
		/// </summary>
		static internal PeObject create(int type,int code) {
			PeDatabaseKeyCode key=new PeDatabaseKeyCode(code);
			PeFactoryObj obj=PeFactoryFind.find(
				PeFactoryRelation.PE_FACTORY_RELATION_AUTH_CODE,
				type,
				key,
				PeDatabaseKeyType.PE_KEY_TYPE_CODE
			);
			if (obj!=null) {
				return PeFactoryCreateObj.create(obj);
			}
			return (PeObject) null;
		}

		/// <summary>
		/// Metadata is keyed by both object type and code, since one code can occur under several
		/// types.
		/// </summary>
		static internal PeMetadata createMetadata(int type,int code) {
			PeDatabaseKeyTypeCode key=new PeDatabaseKeyTypeCode(type,code);
			PeFactoryObj obj=PeFactoryFind.find(
				PeFactoryRelation.PE_FACTORY_RELATION_AUTH_CODE,
				PeType.PE_TYPE_METADATA,
				key,
				PeDatabaseKeyType.PE_KEY_TYPE_TYPECODE
			);
			if (obj!=null) {
				return (PeMetadata) PeFactoryCreateObj.create(obj);
			}
			return (PeMetadata) null;
		}
	}
}
