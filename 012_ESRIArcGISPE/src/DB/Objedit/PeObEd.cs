/*
 * Delegate pair: one loads a PeFactoryObj from a text line for a database, the other turns an
 * object back into a string under option flags.
 */
namespace ESRI.ArcGIS.PE.DB.Objedit
{     
	internal delegate PeFactoryObj PeDBobjeditLoadRtn(
	    PeDatabaseInfo db,   
	    string line);        
	internal delegate string PeDBobjeditSaveRtn(
	    PeFactoryObj obj,     
	    int opts);            
}
