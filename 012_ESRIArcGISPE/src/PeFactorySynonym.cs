/*
 * Immutable record of a synonym name, its actual name, its authority and a mistake flag. Both
 * lookups search the database's synonym records with the same name-and-authority key and differ
 * only in the key type passed. Each returns null when the name is null, without querying, and also
 * when no record matches. A found record is cast to PeFactoryObjSynonym and copied into a new
 * instance.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	public class PeFactorySynonym
	{
		String synName;
		String actName;
		String authName;
		bool mistake;

    public PeFactorySynonym(String syn, String act, String auth, bool m)
    {
      synName = syn;
      actName = act;
      authName = auth;
      mistake = m;
    }

    public String getSynName()
    {
      return synName;
    }
    public String getActName()
    {
      return actName;
    }
    public String getAuthName()
    {
      return authName;
    }
    public bool getMistake()
    {
      return mistake;
    }

		public static PeFactorySynonym lookupBySynonym(int type, String name, String auth)
		{
			if ( name == null )
				return null;

			PeDatabaseKeySynonym key = new PeDatabaseKeySynonym(name, auth);
		
			// The result must be a PeFactoryObjSynonym for the cast below to succeed.
			PeFactoryObj obj = PeDatabase.Search(0, null, type, PeDatabase.DB_REC_SYN, key, PeDatabase.DB_KEY_SYNONYM_S);
			if ( obj == null )
				return null;

			PeFactoryObjSynonym syn = (PeFactoryObjSynonym)obj;

			return new PeFactorySynonym(syn.syn_name, syn.act_name, syn.auth_name, syn.mistake);
		}

		public static PeFactorySynonym lookupByName(int type, String name, String auth)
		{
			if ( name == null )
				return null;

			PeDatabaseKeySynonym key = new PeDatabaseKeySynonym(name, auth);
		
			// Same query as lookupBySynonym except for the DB_KEY_SYNONYM_A key type.
			PeFactoryObj obj = PeDatabase.Search(0, null, type, PeDatabase.DB_REC_SYN, key, PeDatabase.DB_KEY_SYNONYM_A);
			if ( obj == null )
				return null;

			PeFactoryObjSynonym syn = (PeFactoryObjSynonym)obj;

			return new PeFactorySynonym(syn.syn_name, syn.act_name, syn.auth_name, syn.mistake);
		}
	}
}
