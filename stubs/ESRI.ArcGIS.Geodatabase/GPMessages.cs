// Stand-in for the desktop GIS's geoprocessing messages (host of the geoprocessing tools): the
// messages a tool adds, kept in order with their kind and code. The host's message catalogue
// is not to be had: a code's message is the code itself.
using System.Collections.Generic;
using System.Globalization;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriGPMessageType
    {
        esriGPMessageTypeInformative,
        esriGPMessageTypeWarning,
        esriGPMessageTypeError,
        esriGPMessageTypeAbort
    }

    public interface IGPMessage
    {
        esriGPMessageType Type { get; }
        int ErrorCode { get; }
        string Description { get; }
        bool IsError();
    }

    public interface IGPMessages
    {
        int Count { get; }
        IGPMessage GetMessage(int index);
        void AddMessage(string message);
        void AddWarning(string message);
        void AddError(int errorCode, string message);
        void AddAbort(string message);
        void ReplaceError(int index, int errorCode, string message);
    }

    public class GPMessageClass : IGPMessage
    {
        public esriGPMessageType Type { get; set; }
        public int ErrorCode { get; set; }
        public string Description { get; set; }

        public bool IsError()
        {
            return Type == esriGPMessageType.esriGPMessageTypeError;
        }
    }

    /// <summary>
    /// For a tool's UpdateMessages the host holds one message per parameter, which the tool
    /// replaces with an error for a bad parameter.
    /// </summary>
    public class GPMessagesClass : IGPMessages
    {
        private readonly List<GPMessageClass> m_messages = new List<GPMessageClass>();

        public int Count
        {
            get { return m_messages.Count; }
        }

        public IGPMessage GetMessage(int index)
        {
            return m_messages[index];
        }

        public void AddMessage(string message)
        {
            Add(esriGPMessageType.esriGPMessageTypeInformative, 0, message);
        }

        public void AddWarning(string message)
        {
            Add(esriGPMessageType.esriGPMessageTypeWarning, 0, message);
        }

        public void AddError(int errorCode, string message)
        {
            Add(esriGPMessageType.esriGPMessageTypeError, errorCode, message);
        }

        public void AddAbort(string message)
        {
            Add(esriGPMessageType.esriGPMessageTypeAbort, 0, message);
        }

        public void ReplaceError(int index, int errorCode, string message)
        {
            m_messages[index] = new GPMessageClass { Type = esriGPMessageType.esriGPMessageTypeError, ErrorCode = errorCode, Description = message };
        }

        private void Add(esriGPMessageType type, int errorCode, string message)
        {
            m_messages.Add(new GPMessageClass { Type = type, ErrorCode = errorCode, Description = message });
        }
    }

    public interface IGPMessageManager
    {
        string GetMessage(int code);
    }

    public class GPMessageManagerClass : IGPMessageManager
    {
        public string GetMessage(int code)
        {
            return code.ToString(CultureInfo.InvariantCulture);
        }
    }
}
