// Stand-in for the desktop GIS's geoprocessing framework (host of the geoprocessing tools): the
// function and factory interfaces a tool implements, the function name a factory gives the
// host's toolbox, and the utilities that unpack a parameter's value.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPFunction2
    {
        string Name { get; }
        string DisplayName { get; }
        IArray ParameterInfo { get; }
        IName FullName { get; }
        int HelpContext { get; }
        string HelpFile { get; }
        string MetadataFile { get; }
        UID DialogCLSID { get; }
        IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr);
        void UpdateParameters(IArray paramvalues, IGPEnvironmentManager pEnvMgr);
        void UpdateMessages(IArray paramvalues, IGPEnvironmentManager pEnvMgr, IGPMessages Messages);
        void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message);
        object GetRenderer(IGPParameter pParam);
        bool IsLicensed();
    }

    public interface IGPFunctionName
    {
        string Name { get; set; }
        string DisplayName { get; set; }
        string Description { get; set; }
        string Category { get; set; }
        string HelpFile { get; set; }
        int HelpContext { get; set; }
        IGPFunctionFactory Factory { get; set; }
    }

    /// <summary>
    /// What the toolbox shows of a function, and the factory that makes it.
    /// </summary>
    public class GPFunctionNameClass : IGPFunctionName, IName
    {
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public string Category { get; set; }
        public string HelpFile { get; set; }
        public int HelpContext { get; set; }
        public IGPFunctionFactory Factory { get; set; }
    }

    /// <summary>
    /// The host finds a toolbox's functions by name through its factory.
    /// </summary>
    public interface IGPFunctionFactory
    {
        IGPFunction2 GetFunction(string Name);
        IGPFunctionName GetFunctionName(string Name);
    }

    public interface IGPUtilities
    {
        IGPValue UnpackGPValue(object unk);
    }

    /// <summary>
    /// A parameter unpacks to its value; a value is its own.
    /// </summary>
    public class GPUtilitiesClass : IGPUtilities
    {
        public IGPValue UnpackGPValue(object unk)
        {
            IGPParameter parameter = unk as IGPParameter;
            if (parameter != null)
            {
                return parameter.Value;
            }
            return unk as IGPValue;
        }
    }
}
