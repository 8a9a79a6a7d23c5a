/*
 * Declares the routine signatures a database back end supplies: open, close, mask, flush, count,
 * create, delete, lookup by index, search by key, and adding, deleting and updating records. Every
 * one takes the PeDatabaseInfo it acts on. Most also take objtype and rectype to pick the object
 * and record kind, and all but close return a value. PeMathFunc stands apart as a scalar function
 * of x with extra arguments.
 */
namespace ESRI.ArcGIS.PE
{
	public delegate PeFactoryObj PeDatabaseIndexRtn(
	    PeDatabaseInfo db,                   
	    int objtype,                        
	    int rectype,                        
	    int index); 

	public delegate int PeDatabaseCreateRtn(
	    PeDatabaseInfo db,                  
	    int objtype,                        
	    int rectype); 

	public delegate int PeDatabaseDeleteRtn(
	    PeDatabaseInfo db,                  
	    int objtype,                        
	    int rectype); 

	public delegate int PeDatabaseOpenRtn(
	    PeDatabaseInfo db); 

	public delegate void PeDatabaseCloseRtn(
	    PeDatabaseInfo db); 

	public delegate int PeDatabaseFlushRtn(
	    PeDatabaseInfo db,                  
	    int objtype,                        
	    int rectype);                       

	public delegate int PeDatabaseMaskRtn(
	    PeDatabaseInfo db);                 

	public delegate int PeDatabaseCountRtn(
	    PeDatabaseInfo db,                  
	    int objtype,                        
	    int rectype);                       

	/// <summary>
	/// Search receives a keytype alongside the key, so one routine can accept more than one form of
	/// key for the same objtype and rectype.
	/// </summary>
	public delegate PeFactoryObj PeDatabaseSearchRtn(
	    PeDatabaseInfo db,                  
	    int objtype,                        
	    int rectype,                        
	    PeDatabaseKey key,                  
	    int keytype); 

	/// <summary>
	/// Adding a record takes the whole PeFactoryObj, while deleting one takes only a PeDatabaseKey,
	/// so a deletion needs no built object.
	/// </summary>
	public delegate int PeDatabaseAddrecRtn(   
		PeDatabaseInfo db,                  
		int objtype,                        
		int rectype,                        
		PeFactoryObj obj);                  

	public delegate int PeDatabaseDelrecRtn(
		PeDatabaseInfo db,                     
		int objtype,                           
		int rectype,                           
		PeDatabaseKey key); 

	public delegate int PeDatabaseUpdrecRtn(
	    PeDatabaseInfo db,                      
	    int objtype,                            
	    int rectype,                            
	    PeFactoryObj obj);                      

	/// <summary>
	/// Returns a double for the variable x, with any further inputs carried in args.
	/// </summary>
	internal delegate double PeMathFunc(double x, double[] args);
}
