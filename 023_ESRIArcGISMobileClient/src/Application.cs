// The client library's framework bases that the repository lacks, written from the skeleton's
// files: tasks, extensions, project and data sources, with the members the skeleton overrides.
using System.Collections.ObjectModel;
using System.Xml;

namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// The lifecycle and XML hooks all have empty bodies, so a subclass overrides only the ones it
    /// needs, and calling the base does nothing.
    /// </summary>
    public abstract class Extension
    {
        protected internal virtual void Initialize()
        {
        }

        protected internal virtual void OnOwnerInitialized()
        {
        }

        protected internal virtual void Uninitialize()
        {
        }

        public virtual void ReadXml(XmlReader reader)
        {
        }

        public virtual void WriteXml(XmlWriter writer)
        {
        }
    }

    public abstract class ProjectExtension : Extension
    {
    }

    /// <summary>
    /// Adds nothing to Collection&lt;T&gt; beyond limiting items to Extension subclasses.
    /// </summary>
    public class ExtensionCollection<T> : Collection<T> where T : Extension
    {
    }

    /// <summary>
    /// Subclasses must supply Execute; the inherited Extension hooks stay optional.
    /// </summary>
    public abstract class Task : Extension
    {
        public abstract void Execute();
    }

    public class Project
    {
    }

    /// <summary>
    /// Initialize, AddToMap and Uninitialize are abstract, so every data source implements them;
    /// XML reading and writing default to doing nothing.
    /// </summary>
    public abstract class DataSourceInfo
    {
        public abstract void Initialize(CredentialsRequiredCallback credentialsRequiredCallback);

        public abstract void AddToMap(IMap map);

        public abstract void Uninitialize();

        public virtual void ReadXml(XmlReader reader)
        {
        }

        public virtual void WriteXml(XmlWriter writer)
        {
        }
    }

    /// <summary>
    /// Has no named members; like every enum, its default value is 0.
    /// </summary>
    public enum CredentialsType
    {
    }

    public abstract class Field
    {
        public virtual void ReadXml(XmlReader reader)
        {
        }

        public virtual void WriteXml(XmlWriter writer)
        {
        }
    }

    /// <summary>
    /// Both SetProperties overloads do nothing here; a subclass fills its properties from a row or
    /// a reader by overriding them.
    /// </summary>
    public class Feature
    {
        protected virtual void SetProperties(MobileServices.FeatureDataRow row)
        {
        }

        protected virtual void SetProperties(MobileServices.FeatureDataReader reader)
        {
        }
    }

    public class FeatureCollection<T> : Collection<T> where T : Feature
    {
    }

    public enum SystemFeatureActionType
    {
    }

    public class FeatureTypeFilter
    {
    }

    public enum ClauseConnector
    {
    }
}
