namespace SELVEREN.Aspect.Desktop.ViewModels
{
	/// <summary>
	/// Each value is described by the comment below it.
	/// </summary>
	public enum SynchableItemListState
	{
		Searching,	
		// Projects or CAD files are currently being searched;
		ItemsLoaded,
		//Projects or CAD files have been loaded for synchronization;
		NoItemsFound,
		//No Projects or CAD files were found in the path requested;
		OpeningItem,
		//Project or CAD File is being opened for display and viewing;
		Synchronizing,
		//Project or CAD file is being Synchronized;
		ItemInfoView,
		//Project or cad file info is being viewed.
	}
}
