/*
 * An XML-described custom action whose name, file name, root path type and type string are
 * serialized, with ActionFolder filled in at run time. DoCustomAction dispatches on ActionType and
 * moves CabInstallState from Installing to Installed on success, or to Error before any exception
 * leaves. Each state change is raised through PropertyChanged.
 */
using System;
using System.ComponentModel;
using System.Xml.Serialization;

namespace SELVEREN.MobileBridge.Types
{
    [Serializable]
    [XmlRoot(ElementName = "CustomAction", Namespace = "urn:velviza:datalink:CustomAction", IsNullable = false)]
    public class CustomAction : INotifyPropertyChanged
    {
        private SmartCabInstallState _smartInstallState;

        public string ActionName { get; set; }
        public string ActionFileName { get; set; }
        
        public ActionRootPathType ActionFileRootPath { get; set; }

        [XmlIgnore]
        public string ActionFolder { get; set; }

        [XmlIgnore]
        public string DisplayName
        {
            get
            {
                return ActionName;
            }

            set
            {
                ActionName = value;
            }
        }

        public string ActionType { get; set; }

        [XmlIgnore]
        public SmartCabInstallState CabInstallState
        {
            get { return (_smartInstallState); }
            set
            {
                _smartInstallState = value;
                NotifyPropertyChanged("CabInstallState");
            }
        }

        public void DoCustomAction(Object obj)
        {
            CabInstallState = SmartCabInstallState.Installing;
            
            switch (ActionType)
            {
                // Matched exactly and case-sensitively; a null or any other value falls to the
                // default case.
                case "CopyFilesCustomAction":
                {
                    // The work runs on a copy, so the copy's own state changes do not reach this
                    // object's listeners; this object's state is set separately.
                    var action = new CopyFilesCustomAction(this);

                    if (obj is Rapi.JSRapi)
                    {
                        try
                        {
                            // Exceptions from the copy, such as a missing ActionFolder or
                            // unreadable XML, set Error and are rethrown unchanged.
                            action.DoAction(obj);
                        }
                        catch (Exception)
                        {
                            CabInstallState = SmartCabInstallState.Error;
                            throw;
                        }
                    }
                    else
                    {
                        CabInstallState = SmartCabInstallState.Error;
                        throw (new ArgumentException("object for CopyFilesCustomAction type must be of type JSRapiEx."));
                    }
                }
                    break;
                default:   
                {
                    CabInstallState = SmartCabInstallState.Error;
                    string errMsg  = string.Format("{0} not a supported action type.",ActionType);
                    throw new NotSupportedException(errMsg);
                }
            }
            // Reached only when the copied action has completed without throwing.
            CabInstallState = SmartCabInstallState.Installed;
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
