/*
 * A custom action that loads a list of SmartDeviceFile entries from an XML file in its
 * ActionFolder and can write that list back. It is built from a plain CustomAction by copying its
 * fields, and DoAction reads the list and then marks the action Installed.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using SELVEREN.MobileBridge.Rapi;

namespace SELVEREN.MobileBridge.Types
{
    public class CopyFilesCustomAction : CustomAction
    {
        public CopyFilesCustomAction()
        {
        }

        public CopyFilesCustomAction(CustomAction action)
        {
            // Copies the name, file name, resolved folder and type; ActionFileRootPath and the
            // install state are not copied.
            ActionFileName = action.ActionFileName;
            ActionName = action.ActionName;
            ActionFolder = action.ActionFolder;
            ActionType = action.ActionType;
        }

        public IList<SmartDeviceFile> Files { get; set; }

        public void DoAction(object obj)
        {
            var jsRapi = (JSRapi)obj;

            // ActionFolder is resolved by the finder from the root path type; without it, the XML
            // path below cannot be formed.
            if (string.IsNullOrEmpty(ActionFolder))
            {
                throw (new System.InvalidOperationException("Action file path not set."));
            }

            GetListOfSmartDeviceFiles();
            CabInstallState = SmartCabInstallState.Installed;
        }

        public IList<SmartDeviceFile> GetListOfSmartDeviceFiles()
        {
            Files = new List<SmartDeviceFile>();
            var customActionXmlFile = Path.Combine(ActionFolder, ActionFileName);

            using (var fileStream = new FileStream(customActionXmlFile, FileMode.Open, FileAccess.Read))
            {
                // Uses root element SmartDeviceFiles in the smartdevicefile namespace;
                // SaveListOfSmartDeviceFiles uses the same root, so files it writes can be read
                // back here.
                var smartDeviceFileSerializer = new XmlSerializer(typeof(List<SmartDeviceFile>), new XmlRootAttribute { ElementName = "SmartDeviceFiles", Namespace = "urn:velviza:datalink:smartdevicefile" });
                Files = (List<SmartDeviceFile>)smartDeviceFileSerializer.Deserialize(fileStream);
            }

            return Files;
        }

        public void SaveListOfSmartDeviceFiles()
        {
            // FileMode.Create replaces the file with the current Files list.
            using (var fileStream = new FileStream(Path.Combine(ActionFolder, ActionFileName), FileMode.Create))
            {
                var smartDeviceFileSerializer = new XmlSerializer(typeof(List<SmartDeviceFile>), new XmlRootAttribute { ElementName = "SmartDeviceFiles", Namespace = "urn:velviza:datalink:smartdevicefile" });
                smartDeviceFileSerializer.Serialize(fileStream, Files);
            }
        }
    }
}
