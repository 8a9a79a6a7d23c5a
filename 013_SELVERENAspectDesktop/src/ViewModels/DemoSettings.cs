/*
 * Stores a demo expiry time in a hidden settings file and turns it into a license status.
 * CheckDemoLicenseAndCreateIfNone accepts only the serial DEMO. If the settings file exists, it
 * reports whether the stored expiry has passed; otherwise it writes a new expiry 15 days ahead
 * through SaveDemoSettings. HasDemoLicenseExpired reads the stored expiry without creating
 * anything, and GetDemoSettings deserializes the file named by FilePath.
 */
using System;
using SELVEREN.Common;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    [Serializable]
    public class DemoSettings
    {
        public DateTime DemoExpire { get; set; }
        public string FilePath { get; set; }

        public DemoSettings()
        {
        }

        public DemoSettings(string fileAndPath)
        {
            FilePath = fileAndPath;
        }

        public void SaveDemoSettings(DemoSettings demoSettings)
        {
            try
            {                               
                string settingVariableContents = SerializationHelpers.SerializeToString(demoSettings);
                // The file is written from the object passed in, using its FilePath rather than
                // this instance's.
                System.IO.File.WriteAllText(demoSettings.FilePath, settingVariableContents);
                System.IO.FileInfo info = new System.IO.FileInfo(demoSettings.FilePath);
                // Assigning Attributes replaces every existing attribute with Hidden alone.
                info.Attributes = System.IO.FileAttributes.Hidden;
            }
            catch (System.Exception)
            {
                // The failure is logged and rethrown as a new exception with a fixed message,
                // which CheckDemoLicenseAndCreateIfNone catches and reports as DemoLicenseError.
                ErrorLogger.Error("Error on saving Demo Expiration time");
                throw new System.Exception("Demo License Error");
            }

        }

        public DemoSettings GetDemoSettings()
        {
            // A missing file yields null, which both status checks report as NotUsingDemoLicense.
            if (System.IO.File.Exists(FilePath))
            {
                string serializedSetting = System.IO.File.ReadAllText(FilePath);
                DemoSettings variable = SerializationHelpers.Deserialize<DemoSettings>(serializedSetting);
                return variable;
            }
            return null;
        }

        public enum DemoLicenseStatus
        {
            NotUsingDemoLicense = 1,
            UsingDemoLicense,
            DemoLicenseExpired,
            DemoLicenseError
        };

        public DemoLicenseStatus HasDemoLicenseExpired(DemoSettings demoSettings)
        {
            try
            {
                // Existence is checked on Locations.DemoSettingsFile, while the contents are read
                // from the FilePath of the object passed in. No file gives UsingDemoLicense, and
                // any exception gives NotUsingDemoLicense.
                if (System.IO.File.Exists(Locations.DemoSettingsFile))
                {
                    DemoSettings fsettings = demoSettings.GetDemoSettings();
                    if (fsettings == null)
                        return DemoLicenseStatus.NotUsingDemoLicense;

                    return HasTimeExpiredOnDemo(fsettings.DemoExpire) ? DemoLicenseStatus.DemoLicenseExpired : DemoLicenseStatus.UsingDemoLicense;
                }
                return DemoLicenseStatus.UsingDemoLicense;

            }
            catch (System.Exception ex)
            {
                ErrorLogger.Error("Error getting Demo Expiration time.", ex);
                return DemoLicenseStatus.NotUsingDemoLicense;
            }
        }

        public DemoLicenseStatus CheckDemoLicenseAndCreateIfNone(string serialNumber, DemoSettings demoSettings)
        {
            try
            {
                // Upper-casing makes the match case-insensitive, so "demo" qualifies; a null
                // serial throws here and ends as DemoLicenseError.
                string sn = serialNumber.ToUpper();
                if (sn == "DEMO")       //we only support the DEMO Serial Number for 15 day usage only.
                {
                    if (System.IO.File.Exists(Locations.DemoSettingsFile))
                    {
                        DemoSettings fsettings = demoSettings.GetDemoSettings();
                        if (fsettings == null)
                            return DemoLicenseStatus.NotUsingDemoLicense;

                        return HasTimeExpiredOnDemo(fsettings.DemoExpire) ? DemoLicenseStatus.DemoLicenseExpired : DemoLicenseStatus.UsingDemoLicense;
                    }
                    //When the time stamp file does not exist then we want to create a variable for time stamp recording
                    DateTime currentTime = DateTime.Now;   
                    // The expiry is local time plus 15 days and is written only on the first DEMO
                    // check that finds no settings file.
                    DateTime newTime = currentTime.AddDays(15);
                    demoSettings.DemoExpire = newTime;
                    demoSettings.SaveDemoSettings(demoSettings);
                    return DemoLicenseStatus.UsingDemoLicense;
                }
                return DemoLicenseStatus.NotUsingDemoLicense;                
            }
            catch (System.Exception ex)
            {
                ErrorLogger.Error("Error on Checking for a valid Demo Expiration time.", ex);
                return DemoLicenseStatus.DemoLicenseError;
            }
        }

        private bool HasTimeExpiredOnDemo(DateTime expireDemoDateTime)
        {
            //see if the current time has exceeded the time stamp
            DateTime currentTime = DateTime.Now;
            // The demo counts as expired only when now is strictly later than the stored time, so
            // at the exact expiry instant it is still valid.
            int result = DateTime.Compare(currentTime, expireDemoDateTime);
            if (result > 0)
                return true;

            return false;
        }
    }
}
