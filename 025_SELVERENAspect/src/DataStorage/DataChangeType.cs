namespace SELVEREN.Aspect.DataStorage
{
    /// <summary>
    /// Kind of change applied to stored data.
    /// </summary>
    public enum DataChangeType
    {
        Add,
        Modify,
        Delete
    }
}
