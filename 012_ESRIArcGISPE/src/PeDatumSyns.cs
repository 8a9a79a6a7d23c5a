/*
 * Static table of datum name synonyms: each entry pairs a variant datum name with another datum
 * name, and one name can be the target of several variants, as D_Piton_des_Neiges and D_Reunion
 * both pair with D_Reunion_1947.
 */
namespace ESRI.ArcGIS.PE
{
    public class PeDatumSyns
    {
        private static PeSynonymEntry[] list =
        {
            new PeSynonymEntry("D_Deutsche_Hauptdreiecksnetz","D_Deutsches_Hauptdreiecksnetz", null,true),
            new PeSynonymEntry("D_K0_1949","D_Kerguelen_Island_1949", null,true),
            new PeSynonymEntry("D_Kasai_1955","D_Kasai_1953", null,true),
            new PeSynonymEntry("D_North_American_1983_CSRS98","D_North_American_1983_CSRS", null,true),
            new PeSynonymEntry("D_Observ_Meteorological_1939","D_Observatorio_Meteorologico_1939", null,true),
            new PeSynonymEntry("D_Phillipine_Reference_System_1992","D_Philippine_Reference_System_1992", null,true),
            new PeSynonymEntry("D_Piton_des_Neiges","D_Reunion_1947", null,true),
            new PeSynonymEntry("D_Reunion","D_Reunion_1947", null,true),
            new PeSynonymEntry("D_Tahaa","D_Tahaa_1954", null,true),
            new PeSynonymEntry("D_Tahiti","D_Tahiti_1952", null,true)
        };
        /// <summary>
        /// Returns the shared array itself, not a copy, so a change made through it is seen by
        /// every caller.
        /// </summary>
        public static PeSynonymEntry[] getList() { return list; }
    }
}
