/*
 * Describes one cab package. Its display name, file name and signed flag are read from XML, while
 * its folder, prerequisite name and install state are set at run time and left out of the XML.
 * Setting CabInstallState raises PropertyChanged so that listeners see changes in install state.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Xml.Serialization;

namespace SELVEREN.MobileBridge
{
    [Serializable]
    [XmlRoot(ElementName = "SmartDeviceCab", Namespace = "urn:velviza:datalink:smartdevicecab", IsNullable = false)]
    public class SmartDeviceCab : INotifyPropertyChanged
    {
        private SmartCabInstallState _smartCabInstallState;

        /// <summary>
        /// Parameterless constructor needed by XmlSerializer.
        /// </summary>
        public SmartDeviceCab()
        {
        }

        public SmartDeviceCab(string directoryPath, string displayName, string cabFileName, bool isSigned)
        {
            DirectoryPath = directoryPath;
            CabFileName = cabFileName;
            DisplayName = displayName;
            IsSigned = isSigned;
        }

        public string DisplayName
        {
            get;
            set;
        }

        [XmlIgnore]
        public string PrerequisiteName
        {
            get;
            set;
        }

        public string CabFileName
        {
            get;
            set;
        }

        public bool IsSigned
        {
            get;
            set;
        }

        [XmlIgnore]
        public SmartCabInstallState CabInstallState
        {
            get
            {
                return _smartCabInstallState;
            }

            set
            {
                _smartCabInstallState = value;
                // Raised on every set, even when the value does not change.
                NotifyPropertyChanged("CabInstallState");
            }
        }

        [XmlIgnore]
        public string DirectoryPath
        {
            get;
            set;
        }

        [XmlIgnore]
        public string FullCabPath
        {
            get
            {
                // Joins the run-time folder and the file name, so C:\apps\x and setup.cab give
                // C:\apps\x\setup.cab; it throws if DirectoryPath has not been set.
                return Path.Combine(DirectoryPath, CabFileName);
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
