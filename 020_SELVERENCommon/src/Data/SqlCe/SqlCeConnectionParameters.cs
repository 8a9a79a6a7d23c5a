/*
 * A property bag of SQL CE connection-string options. Each option carries an attribute that holds
 * its connection-string keyword and default value. The constructor reflects over the runtime
 * type's properties and assigns every tagged one its default, so a new instance is fully populated
 * before any caller sets values. SqlCeCreationParameters adds further tagged options and gets its
 * defaults the same way.
 */
using System;
using System.Data.SqlServerCe;
using System.Reflection;

namespace SELVEREN.Common.Data.SqlCe
{
    public class SqlCeConnectionParameters
    {
        public SqlCeConnectionParameters()
        {
            // Runs in the base constructor, but GetType() returns the runtime type. A
            // SqlCeCreationParameters instance therefore also gets defaults for its own properties
            // here.
            SetDefaultValues();
        }

        [SqlCeConnectionStringProperty("Data Source", "")]
        public string DataSource { get; set; }

        [SqlCeConnectionStringProperty("Password", "")]
        public string Password { get; set; }

        [SqlCeConnectionStringProperty("Enlist", false)]
        public bool Enlist { get; set; }

        [SqlCeConnectionStringProperty("Max Buffer Size", 640)]
        public int MaxBufferSize { get; set; }

        [SqlCeConnectionStringProperty("Max Database Size", 128)]
        public int MaxDatabaseSize { get; set; }

        [SqlCeConnectionStringProperty("Mode", SqlCeFileMode.ReadWrite)]
        public SqlCeFileMode FileMode { get; set; }

        [SqlCeConnectionStringProperty("Default Lock Timeout", 2000)]
        public int DefaultLockTimeout { get; set; }

        [SqlCeConnectionStringProperty("Default Lock Escalation", 100)]
        public int DefaultLockEscalation { get; set; }

        [SqlCeConnectionStringProperty("Flush Interval", 10)]
        public int FlushInterval { get; set; }

        [SqlCeConnectionStringProperty("Autoshrink Threshold", 60)]
        public int AutoshrinkThreshold { get; set; }

        [SqlCeConnectionStringProperty("Temp Path", "")]
        public string TempPath { get; set; }

        [SqlCeConnectionStringProperty("Temp File Max Size", 128)]
        public int TempFileMaxSize { get; set; }

        [SqlCeConnectionStringProperty("Persist Security Info", false)]
        public bool PersistSecurityInfo { get; set; }

        protected void SetDefaultValues()
        {
            // Returns every public property. Only those carrying the attribute are touched; the
            // others keep their type defaults.
            var connectionParameterProperties = GetType().GetProperties();
            foreach (var connectionParameterProperty in connectionParameterProperties)
            {
                var atr = Attribute.GetCustomAttribute(connectionParameterProperty, typeof(SqlCeConnectionStringPropertyAttribute)) as SqlCeConnectionStringPropertyAttribute;
                if (atr != null)
                {
                    // The attribute's boxed default is assigned as is. It must fit the property's
                    // type, such as SqlCeFileMode.ReadWrite for FileMode, otherwise SetValue
                    // throws and construction fails.
                    connectionParameterProperty.SetValue(this, atr.DefaultPropertyValue, null);
                }
            }
        }
    }

    /// <summary>
    /// Adds encryption, locale and case-sensitivity options on top of the connection options. They
    /// are defaulted by the inherited constructor, not by code of their own.
    /// </summary>
    public class SqlCeCreationParameters : SqlCeConnectionParameters
    {
        [SqlCeConnectionStringProperty("Encryption Mode", SqlCeEncryptionMode.PlatformDefault)]
        public SqlCeEncryptionMode EncryptionMode { get; set; }

        [SqlCeConnectionStringProperty("Encrypt", false)]
        public bool Encrypt { get; set; }

        [SqlCeConnectionStringProperty("LCID", 0)]
        public int LocaleId { get; set; }

        [SqlCeConnectionStringProperty("Case Sensitive", false)]
        public bool CaseSensitive { get; set; }
    }

    /// <summary>
    /// Limited to properties, and internal, so only this assembly can tag options with keywords and
    /// defaults.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    internal sealed class SqlCeConnectionStringPropertyAttribute : Attribute
    {
        public SqlCeConnectionStringPropertyAttribute(string propertyName, object defaultProperyValue)
        {
            PropertyName = propertyName;
            DefaultPropertyValue = defaultProperyValue;
        }

        public string PropertyName { get; private set; }

        public object DefaultPropertyValue { get; private set; }
    }
}
