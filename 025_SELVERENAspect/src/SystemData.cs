using System;
using System.Globalization;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace SELVEREN.Aspect
{
    /// <summary>
    /// Serializable settings object for holding aspect system data.
    /// This is a singleton object, so there should only be once instance of it per process. Access
    /// it with the SystemData.Instance property.
    /// </summary>
    [Serializable]
    [XmlRoot(ElementName = "SystemData", Namespace = "urn:northwind:aspect:systemdata", IsNullable = false)]
    public class SystemData
    {
        private const string MyDocumentsPath = @"\My Documents";
        private const Language DefaultCurrentLanguage = Language.English;
        /// <summary>
        /// Relative to the user's application data folder; the constructor and Load both combine it
        /// with that folder.
        /// </summary>
        private const string SystemDataFilePath = @"Northwind Labs\Aspect\SystemData.xml";
        private const string SystemDataRemoteFilePath = @"Northwind Labs\Aspect\remoteFiles\SystemData.xml";
        private readonly object _padlock;
        private string _aspectActivationCode;
        private Language _currentLanguage;
        private Unit _currentUnit;
        private string _filePath;

        private string _aspectInstallDirectory;
        private string _aspectRegistrationNumber;
        private string _aspectSerialNumber;

        private SystemData()
        {
            _padlock = new object();
            string appDataDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            _filePath = Path.Combine(appDataDirectory, SystemDataFilePath);

            // The settings directory is created up front because Save opens the file with
            // FileMode.Create, which does not create missing folders.
            if (!Directory.Exists(Path.GetDirectoryName(_filePath)))
            {
                try
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(_filePath));
                }
                catch (IOException ioEx)
                {
                    // The original IOException is not kept as an inner exception; only its message
                    // is.
                    throw new Exception(ioEx.Message);
                }
            }
        }

        /// <summary>
        /// The path to the file the system data was read from, or is going to be saved to. This is used to determine where to load and save the file from. 
        /// You must make sure that the directory structure exists before you call Save.
        /// </summary>
        public string FilePath { get { return _filePath; } }

        /// <summary>
        /// The current default language. This is used to determine languages for external sources.
        /// </summary>
        public Language CurrentLanguage
        {
            get { lock (_padlock) { return _currentLanguage; } }
            set { lock (_padlock) { _currentLanguage = value; } }
        }

        /// <summary>
        /// The current registration number.
        /// </summary>
        public string AspectRegistrationNumber
        {
            get { lock (_padlock) { return _aspectRegistrationNumber; } }
            set { lock (_padlock) { _aspectRegistrationNumber = value; } }
        }

        /// <summary>
        /// The current activation code.
        /// </summary>
        public string AspectActivationCode
        {
            get { lock (_padlock) { return _aspectActivationCode; } }
            set { lock (_padlock) { _aspectActivationCode = value; } }
        }

        public string AspectSerialNumber
        {
            get { lock (_padlock) { return _aspectSerialNumber; } }
            set { lock (_padlock) { _aspectSerialNumber = value; } }
        }

        /// <summary>
        /// The directory where the install is located
        /// </summary>
        public string AspectInstallDirectory
        { 
            get { lock (_padlock) { return _aspectInstallDirectory; } }
            set { lock (_padlock) { _aspectInstallDirectory = value; } }
        }

        /// <summary>
        /// True if system Data has been loaded this process, false otherwise.
        /// </summary>
        [XmlIgnore]
        public bool IsLoaded { get; private set; }

        /// <summary>
        /// Singleton design patter thread safe Singleton initialization without use of synchronization.
        /// http://msdn.microsoft.com/en-us/library/ms998558.aspx
        /// </summary>
        private class SingletonCreator
        {
            /// <summary>
            /// The type initializer builds the first instance. After DisposeInstance or a failed
            /// load it is null, and Instance builds a new one, with no lock around the check.
            /// </summary>
            private static SystemData _instance = new SystemData();

            /// <summary>
            /// True if an instance has been instantiated.
            /// </summary>
            public static bool IsInstantiated
            {
                get { return (_instance != null); }
            }

            internal static SystemData Instance
            {
                get
                {
                    if (_instance == null)
                        _instance = new SystemData();

                    // Loading happens on the first Instance access, so the first caller pays the
                    // file read.
                    if (!_instance.IsLoaded)
                    {
                        try
                        {
                            _instance.Load(false);
                        }
                        catch (Exception)
                        {
                            // A failed load drops the instance, so the next access starts over
                            // instead of returning a half-loaded object.
                            _instance = null;
                            throw;
                        }
                    }
                    return _instance;
                }
            }

            public static void Dispose()
            {
                if (_instance != null)
                    _instance = null;
            }
        }

        /// <summary>
        /// True if an instance of SystemData has been instantiated, false otherwise.
        /// </summary>
        [XmlIgnore]
        public static bool IsInstanceActive
        {
            get
            {
                return SingletonCreator.IsInstantiated;
            }
        }

        /// <summary>
        /// Gets the current language culture based on the CurrentLanguage.
        /// </summary>
        [XmlIgnore]
        public CultureInfo CurrentLanguageCulture
        {
            get
            {
                lock(_padlock)
                {
                    // Any language other than Spanish falls back to en-US.
                    switch (_currentLanguage)
                    {
                        case Language.Spanish:
                            return new CultureInfo("es-ES", false);
                        default: //Default language is English
                            return new CultureInfo("en-US", false);
                    }
                }
            }
        }

    /// <summary>
        /// Accessor for the SystemData instance.
        /// </summary>
        public static SystemData Instance
        {
            get
            {
                return SingletonCreator.Instance;
            }
        }

        public static void DisposeInstance()
        {
            SingletonCreator.Dispose();
        }

        #region Default Methods

        /// <summary>
        /// Loads the serialized form of SystemData from disk and sets the file path it was read from.
        /// </summary>
        public void Load(bool remote)
        {
            string appDataDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            string filePath = Path.Combine(appDataDirectory, SystemDataFilePath);

            // Load always reads the local path, whatever the remote argument is.
            if (File.Exists(filePath))
            {
                try
                {
                    // Read the file from the persistent store
                    using (Stream stream = new FileStream(filePath, FileMode.Open))
                    {
                        var xmlSerializer = new XmlSerializer(typeof(SystemData));
                        var deserialized = (SystemData)xmlSerializer.Deserialize(stream);

                        CurrentLanguage = deserialized.CurrentLanguage;

                        AspectRegistrationNumber = deserialized.AspectRegistrationNumber;
                        AspectActivationCode = deserialized.AspectActivationCode;
                        AspectSerialNumber = deserialized.AspectSerialNumber;

                        // The install directory is copied straight into the field, skipping the
                        // property lock.
                        _aspectInstallDirectory = deserialized._aspectInstallDirectory;

                        _filePath = filePath;
                    }
                }
                catch (XmlException)
                {
                    // NOTE: we are not going to delete the corrupted file so that it can be used to debug what actually happened in the field.
                    SetDefault();
                }
                catch (InvalidOperationException)
                {
                    SetDefault();
                }
                catch (IOException)
                {
                    SetDefault();
                }
            }
            else
            {
                SetDefault();
            }

            // IsLoaded becomes true even after falling back to defaults, so Instance never retries
            // the load.
            IsLoaded = true;
        }

        /// <summary>
        /// Serializes all of the members of SystemData to an xml file on disk based on the FilePath property.
        /// </summary>
        public void Save()
        {
            try
            {
                // make sure there is a file path set before writing
                if (string.IsNullOrEmpty(_filePath))
                {
                    // The fallback path is the same one the constructor builds.
                    _filePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), SystemDataFilePath);
                }

                // Write to persistent store
                using (Stream stream = new FileStream(_filePath, FileMode.Create))
                {
                    var xmlSerializerNamespaces = new XmlSerializerNamespaces();
                    // The empty prefix is bound to a namespace different from the XmlRoot
                    // namespace.
                    xmlSerializerNamespaces.Add("", "urn:northwind:frs:systemdata");

                    var xmlSerializer = new XmlSerializer(typeof(SystemData));
                    xmlSerializer.Serialize(stream, this, xmlSerializerNamespaces);
                }
            }
            catch (IOException ioEx)
            {
                throw new Exception(ioEx.Message);
            }
            catch (XmlException xmlEx)
            {
                throw new Exception(xmlEx.Message);
            }
        }
  
        private void SetDefault()
        {
            // Defaults leave the install directory as it is; only the language and the three
            // registration strings are reset.
            CurrentLanguage = Language.English;

            AspectRegistrationNumber = "";
            AspectActivationCode = "";
            AspectSerialNumber = "";

            // Save can throw, so a failed write here propagates out of Load and Instance.
            Save();
        }

        #endregion

        /// <summary>
        /// The current known languages supported.
        /// </summary>
        public enum Language
        {
            /// <summary>
            /// English
            /// </summary>
            English,

            /// <summary>
            /// Spanish
            /// </summary>
            Spanish
        }

        /// <summary>
        /// The current known units supported.
        /// </summary>
        public enum Unit
        {
            /// <summary>
            /// English (Feet)
            /// </summary>
            English,

            /// <summary>
            /// Metric (Meter)
            /// </summary>
            Metric
        }
    }
}
