/*
 * Describes one file to copy between a local and a remote directory, together with an overwrite
 * flag. The four values are XML-serialized, and each setter raises PropertyChanged. The full-path
 * properties combine a directory with the file name and are left out of the XML.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Xml.Serialization;

namespace SELVEREN.MobileBridge.Types
{
    [Serializable]
    [XmlRoot(ElementName = "SmartDeviceFile", Namespace = "urn:velviza:datalink:smartdevicefile", IsNullable = false)]
    public class SmartDeviceFile : INotifyPropertyChanged
    {
        [XmlIgnore]
        private string _localDirectory;

        [XmlIgnore]
        private string _remoteDirectory;

        [XmlIgnore]
        private string _fileName;

        [XmlIgnore]
        private bool _overWritable;

        public SmartDeviceFile()
        {
        }

        /// <summary>
        /// Assigns the fields directly, so construction raises no PropertyChanged events.
        /// </summary>
        public SmartDeviceFile(string localDirectory, string remoteDirectory, string fileName, bool overWritable)
        {
            _localDirectory = localDirectory;
            _remoteDirectory = remoteDirectory;
            _fileName = fileName;
            _overWritable = overWritable;
        }

        public string LocalDirectory
        {
            get
            {
                return _localDirectory;
            }

            set
            {
                // Setters notify on every assignment, including ones that leave the value
                // unchanged.
                _localDirectory = value;
                NotifyPropertyChanged("LocalDirectory");
            }
        }

        public string RemoteDirectory
        {
            get
            {
                return _remoteDirectory;
            }

            set
            {
                _remoteDirectory = value;
                NotifyPropertyChanged("RemoteDirectory");
            }
        }

        public string FileName
        {
            get
            {
                return _fileName;
            }

            set
            {
                _fileName = value;
                NotifyPropertyChanged("FileName");
            }
        }

        public bool OverWritable
        {
            get
            {
                return _overWritable;
            }

            set
            {
                _overWritable = value;
                NotifyPropertyChanged("OverWritable");
            }
        }

        [XmlIgnore]
        public string LocalFullPath
        {
            get
            {
                // Path.Combine returns the file name alone if it is rooted, and throws if either
                // part is null, for example before the fields have been filled.
                return Path.Combine(_localDirectory, _fileName);
            }
        }

        [XmlIgnore]
        public string RemoteFullPath
        {
            get
            {
                // Combined with the host's path rules, so \Program Files\App and a.dll give
                // \Program Files\App\a.dll.
                return Path.Combine(_remoteDirectory, _fileName);
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Does nothing when no handler is attached.
        /// </summary>
        protected void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
