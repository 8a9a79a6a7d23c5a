using System;
using System.Collections.Generic;
using System.Reflection;
using System.Text;
using System.Linq;
using System.Globalization;

namespace SELVEREN.Common.Data.SqlCe
{
    public static class SqlCeConnectionStringFactory
    {
        #region Internal Constants
        private const string DataSourceFormat = @"Data Source = '{0}';";
        private const string PasswordFormat = @"Password = '{0}';";
        private const string EnlistFormat = @"Enlist = '{0}';";
        private const string EncryptionModeFormat = @"Encryption Mode = '{0}';";
        private const string EncryptFormat = @"Encrypt = '{0}';";
        private const string MaxBufferSizeFormat = @"Max Buffer Size = {0};";
        private const string MaxDatabaseSizeFormat = @"Max Database Size = {0}";
        private const string FileModeFormat = @"File Mode = '{0}';";
        private const string DefaultLockTimeoutFormat = @"Default Lock Timeout = {0};";
        private const string DefaultLockEscalationFormat = @"Default Lock Escalation = {0};";
        private const string FlushIntervalFormat = @"Flush Interval = {0};";
        private const string AutoshrinkThresholdFormat = @"Autoshrink Threshold = {0};";
        private const string TempPathFormat = @"Temp Path = '{0}';";
        private const string TempFileMaxSizeFormat = @"Temp File Max Size = {0};";
        private const string PersistSecurityInfoFormat = @"Persist Security Info = '{0}';";
        private const string LocaleIdentifierFormat = @"LCID = {0};";
        private const string CaseSensitiveFormat = @"Case Sensitive = '{0}';";
        #endregion

        #region Public Static Methods
        /// <summary>
        /// Builds a connection string given the specified parameters
        /// </summary>
        /// <param name="parameters">Concrete SqlCeConnectionParameters object containing the connection parameters</param>
        /// <returns>SQL CE Connection String</returns>
        public static string GetSqlCeConnectionString(SqlCeConnectionParameters parameters)
        {
            return GetStringForSqlCeConnectionParameters(parameters);
        }

        /// <summary>
        /// Builds a creation string given the specified parameters. Combines normal connection string
        /// parameters and creation string parameters to determine full set
        /// </summary>
        /// <param name="parameters">Concrete SqlCeCreationParameters object containing the creation and connection parameters</param>
        /// <returns>SQL CE Creation and Connection String</returns>
        public static string GetSqlCeCreationString(SqlCeCreationParameters parameters)
        {
            var connectionString = GetStringForSqlCeConnectionParameters(parameters);
            var creationString = GetStringForSqlCeCreationParameters(parameters);
            return connectionString + creationString;
        }
        #endregion

        #region Private Static Methods
        private static string GetStringForSqlCeCreationParameters(SqlCeCreationParameters parameters)
        {
            var type = parameters.GetType();
            var properiesToCheck = type.GetProperties();
            return ParseSqlCeConnectionProperties(parameters, properiesToCheck);
        }

        private static string GetStringForSqlCeConnectionParameters(SqlCeConnectionParameters parameters)
        {
            var type = parameters.GetType();
            var properiesToCheck = type.GetProperties();
            return ParseSqlCeConnectionProperties(parameters, properiesToCheck);
        }

        /// <summary>
        /// Builds a string given a class instance and the properties (either excplicit or implied) that need to be added
        /// </summary>
        /// <param name="source">Object instance containing properties from which to build the connection string</param>
        /// <param name="properties">Properties (possibly implied or derived) that should be used to build the connection string</param>
        /// <returns>Connection string</returns>
        private static string ParseSqlCeConnectionProperties(object source, IEnumerable<PropertyInfo> properties)
        {
            var sb = new StringBuilder();
            foreach (var propertyInfo in properties)
            {
                var attribute = (SqlCeConnectionStringPropertyAttribute)Attribute.GetCustomAttribute(propertyInfo, typeof(SqlCeConnectionStringPropertyAttribute));
                if (attribute == null) continue;
                var propertyValue = propertyInfo.GetValue(source, null);
                if (propertyValue.Equals(attribute.DefaultPropertyValue)) continue;
                var propertyValueString = propertyValue.ToString();

                // Special handling of enums due to less than perfect values
                // Instead of 'PlatformDefault' we need to say 'Platform Default'
                if (propertyInfo.PropertyType == typeof(SqlCeEncryptionMode))
                    propertyValueString = GetStringForSqlCeEncryptionMode((SqlCeEncryptionMode)propertyValue);
                if (propertyInfo.PropertyType == typeof(SqlCeFileMode))
                    propertyValueString = GetStringForSqlCeFileMode((SqlCeFileMode)propertyValue);

                sb.AppendFormat(CultureInfo.InvariantCulture, @"{0} = ""{1}"";", attribute.PropertyName, propertyValueString);
            }
            return sb.ToString();
        }

        private static string GetStringForSqlCeEncryptionMode(SqlCeEncryptionMode encryptionMode)
        {
            var mode = string.Empty;
            switch (encryptionMode)
            {
                case SqlCeEncryptionMode.EngineDefault:
                    mode = "Engine Default";
                    break;
                case SqlCeEncryptionMode.PlatformDefault:
                    mode = "Platform Default";
                    break;
                case SqlCeEncryptionMode.Ppc2003Compatibility:
                    mode = "PPC2003 Compatibility";
                    break;
            }
            return mode;
        }

        private static string GetStringForSqlCeFileMode(SqlCeFileMode fileMode)
        {
            var mode = string.Empty;
            switch (fileMode)
            {
                case SqlCeFileMode.Exclusive:
                    mode = @"Exclusive";
                    break;
                case SqlCeFileMode.ReadWrite:
                    mode = @"Read Write";
                    break;
                case SqlCeFileMode.SharedRead:
                    mode = @"Shared Read";
                    break;
                case SqlCeFileMode.ReadOnly:
                    mode = @"Read Only";
                    break;
            }
            return mode;
        }
        #endregion
    }
}
