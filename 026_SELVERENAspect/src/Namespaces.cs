namespace SELVEREN.Aspect
{
    /// <summary>
    /// XML namespaces of the files the handheld writes; each is the one its class declares.
    /// </summary>
    public static class Namespaces
    {
        public const string PREFERENCES = "http://schemas.fieldmaps.example/schema/aspect/preferences";
        public const string GEOMETRY_COLLECTION_SETTINGS = "http://www.sytador.com/schema/aspect/geometrycollectionsettings";
        public const string GPS_CONNECTION_SETTINGS = "http://www.schemas.example/schema/aspect/gpsconnectionsettings";
    }
}
