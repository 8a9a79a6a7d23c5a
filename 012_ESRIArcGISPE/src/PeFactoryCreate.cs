/*
 * Builds library objects from database records: create looks up a record of one type by code,
 * createMetadata looks up metadata by object type and code, and both return null when nothing is
 * found.
 */
namespace ESRI.ArcGIS.PE{
	internal class PeFactoryCreate {
		static internal PeObject create(int type,int code) {
			PeDatabaseKeyCode key=new PeDatabaseKeyCode(code);
			PeFactoryObj obj=PeFactoryFind.find(
				0,
				type,
				key,
				PeDatabase.DB_KEY_CODE
			);
			if (obj!=null) {
				return PeFactoryCreateObj.create(obj);
			}
			return (PeObject) null;
		}

		static internal PeMetadata createMetadata(int type,int code) {
			PeDatabaseKeyTypeCode key=new PeDatabaseKeyTypeCode(type,code);
			PeFactoryObj obj=PeFactoryFind.find(
				0,
				PeType.PE_TYPE_METADATA,
				key,
				PeDatabase.DB_KEY_TYPECODE
			);
			if (obj!=null) {
				return (PeMetadata) PeFactoryCreateObj.create(obj);
			}
			return (PeMetadata) null;
		}
	}
}
