namespace SELVEREN.Aspect.DataStorage
{
    /// <summary>
    /// Kind of change applied to stored data.
    /// </summary>
    public enum DataChangeType
    {
        Add,
        Modify,
        Delete,

        // Names the programs use; a rename has no change of its own in storage.
        Added = Add,
        Insert = Add,
        Modified = Modify,
        Update = Modify,
        Deleted = Delete,
        Rename = 3,
    }
}
