namespace SELVEREN.Aspect.DataStorage {
	/// <summary>
	/// The different types of data changes (add, modify, delete).
	/// </summary>
	public enum DataChangeType { Add, Modify, Delete }

}
