// Stand-in for the desktop GIS's geoprocessing parameters and environments (host of the
// geoprocessing tools): a parameter holds its type, value, domain and state; the host marks it
// altered when the user sets it.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geoprocessing
{
    public enum esriGPParameterDirection
    {
        esriGPParameterDirectionInput,
        esriGPParameterDirectionOutput
    }

    public enum esriGPParameterType
    {
        esriGPParameterTypeRequired,
        esriGPParameterTypeOptional,
        esriGPParameterTypeDerived
    }

    public interface IGPParameter
    {
        string Name { get; }
        IGPValue Value { get; }
        bool Altered { get; }
        bool HasBeenValidated { get; }
    }

    public interface IGPParameter3 : IGPParameter
    {
    }

    public interface IGPParameterEdit3
    {
        string Name { get; set; }
        string DisplayName { get; set; }
        IGPDataType DataType { get; set; }
        IGPValue Value { get; set; }
        esriGPParameterDirection Direction { get; set; }
        esriGPParameterType ParameterType { get; set; }
        IGPDomain Domain { get; set; }
        bool Enabled { get; set; }
        UID ControlCLSID { get; set; }
    }

    public class GPParameterClass : IGPParameter3, IGPParameterEdit3
    {
        public GPParameterClass()
        {
            Enabled = true;
        }

        public string Name { get; set; }
        public string DisplayName { get; set; }
        public IGPDataType DataType { get; set; }
        public IGPValue Value { get; set; }
        public esriGPParameterDirection Direction { get; set; }
        public esriGPParameterType ParameterType { get; set; }
        public IGPDomain Domain { get; set; }
        public bool Enabled { get; set; }
        public UID ControlCLSID { get; set; }
        public bool Altered { get; set; }
        public bool HasBeenValidated { get; set; }
    }

    public enum esriGPExtentEnum
    {
        esriGPExtentDefault,
        esriGPExtentValue
    }

    public interface IGPExtent : IGPValue
    {
        IEnvelope GetExtent(out esriGPExtentEnum extentType);
    }

    /// <summary>
    /// The extent setting: the default (no extent) until an envelope is set, as text
    /// "xmin ymin xmax ymax".
    /// </summary>
    public class GPExtentClass : IGPExtent
    {
        private IEnvelope m_envelope;

        public IEnvelope GetExtent(out esriGPExtentEnum extentType)
        {
            extentType = m_envelope == null ? esriGPExtentEnum.esriGPExtentDefault : esriGPExtentEnum.esriGPExtentValue;
            return m_envelope;
        }

        public string GetAsText()
        {
            return m_envelope == null ? "DEFAULT" : new GPEnvelopeClass { XMin = m_envelope.XMin, YMin = m_envelope.YMin, XMax = m_envelope.XMax, YMax = m_envelope.YMax }.GetAsText();
        }

        public void SetAsText(string text)
        {
            // Only DEFAULT, empty text or four numbers are read here. Keywords the real extent
            // environment also accepts, such as MAXOF and MINOF, fall through to the envelope
            // parse and fail.
            if (string.IsNullOrEmpty(text) || text == "DEFAULT")
            {
                m_envelope = null;
                return;
            }
            GPEnvelopeClass envelope = new GPEnvelopeClass();
            envelope.SetAsText(text);
            m_envelope = envelope.Extent;
        }
    }

    public interface IGPEnvironment
    {
        string Name { get; }
        IGPValue Value { get; }
    }

    public class GPEnvironmentClass : IGPEnvironment
    {
        public string Name { get; set; }
        public IGPValue Value { get; set; }
    }

    public interface IGPEnvironmentManager
    {
        IGPEnvironment FindEnvironment(string name);
    }

    public interface IGeoProcessorSettings
    {
        bool OverwriteOutput { get; set; }
    }

    /// <summary>
    /// The host's environment settings: the extent environment and the overwrite setting.
    /// </summary>
    public class GPEnvironmentManagerClass : IGPEnvironmentManager, IGeoProcessorSettings
    {
        private readonly GPEnvironmentClass m_extent = new GPEnvironmentClass { Name = "Extent", Value = new GPExtentClass() };

        public bool OverwriteOutput { get; set; }

        public IGPEnvironment FindEnvironment(string name)
        {
            // Only the extent environment is known here. Any other name gives null, unlike the
            // real manager, which holds many environments.
            return name == m_extent.Name ? m_extent : null;
        }
    }
}
