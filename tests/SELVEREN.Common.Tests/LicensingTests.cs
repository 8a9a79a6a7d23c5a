/*
 * Checks a local licence provider that combines a licence file, a registration number for the
 * machine and a licence server. A stored licence whose unlock code does not verify counts as not
 * licensed, and its unlock code is cleared. While a refusing server runs, activation and cloud
 * provision fail without writing a licence file, and a forced refresh and the update check fail as
 * well.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using LicenseServer;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Web;
using Xunit;

namespace SELVEREN.Common.Tests
{
    /// <summary>
    /// The smallest concrete licence for the generic provider; it supplies null for its XML
    /// namespaces.
    /// </summary>
    public class TestLicense : License
    {
        public override XmlSerializerNamespaces GetXmlNamespaces()
        {
            return null;
        }
    }

    /// <summary>
    /// The licence checks run as the programs join them: a licence file, the registration number of
    /// this machine and the licence server at its default address, where the refusing stand-in
    /// answers.
    /// </summary>
    [Collection("LicenseServer")]
    public class LicensingTests
    {
        private static LocalLicenseProvider<TestLicense> NewProvider(out string file)
        {
            // The licence file is placed in the folder of a new test database path.
            file = Path.Combine(Path.GetDirectoryName(TestDatabase.NewFile()), "licence.act");
            return new LocalLicenseProvider<TestLicense>(file, new SELVEREN.Common.Licensing.LicenseServer(new HttpServer()), new UniqueIdRegistrationProvider("ABCD", "salt-of-test"));
        }

        [Fact]
        public void StoredLicenceNeedsAValidUnlockCodeBeforeItsExpiryCounts()
        {
            string file;
            var provider = NewProvider(out file);

            // Reading the provision before any licence is stored creates the file and gives a
            // 16-character registration number, the same one the stored licence then carries.
            var first = provider.GetStoredLicenseProvision();
            Assert.Equal(LicenseState.NotLicensed, first.LicenseState);
            Assert.True(File.Exists(file));
            Assert.Equal(16, first.RegistrationNumber.Length);
            Assert.Equal(first.RegistrationNumber, provider.GetStoredLicense().RegistrationNumber);

            var stored = new TestLicense { SerialNumber = "1234-5678", UnlockCode = "0123456789ABCDEF", Expiration = DateTime.Now.AddDays(15) };
            // The unlock code does not verify for this registration number. The licence therefore
            // stays not licensed, and the stored code is cleared to empty despite the future
            // expiry.
            provider.SaveLicense(stored);
            var provision = provider.GetStoredLicenseProvision();
            Assert.Equal(LicenseState.NotLicensed, provision.LicenseState);
            Assert.Equal(string.Empty, provider.GetStoredLicense().UnlockCode);

            // Activating with the same code is refused as InvalidUnlockCode.
            Assert.Equal(ActivationResult.InvalidUnlockCode, provider.ActivateLicense(stored, "0123456789ABCDEF", DateTime.Now.AddDays(15)));
        }

        [Fact]
        public void LicenceServerRefusesActivationAndRefresh()
        {
            using (var server = new RefusingLicenseServer("http://localhost:8642/"))
            {
                string file;
                var provider = NewProvider(out file);
                var license = new TestLicense { SerialNumber = "1234-5678", FirstName = "A", LastName = "B" };

                // The server refuses the activation, so the result is Error and no licence file is
                // written.
                Assert.Equal(ActivationResult.Error, provider.ActivateLicense(license, new Version(1, 0)));
                Assert.False(File.Exists(file));

                Assert.Equal(LicenseState.NotLicensed, provider.GetCloudLicenseProvision("1234-5678").LicenseState);
                Assert.False(File.Exists(file));

                provider.SaveLicense(new TestLicense { SerialNumber = "1234-5678", UnlockCode = "0123456789ABCDEF" });
                // A forced refresh of the saved licence still yields NotLicensed and clears its
                // unlock code.
                Assert.Equal(LicenseState.NotLicensed, provider.GetStoredLicenseProvision(true).LicenseState);
                Assert.Equal(string.Empty, provider.GetStoredLicense().UnlockCode);
                Assert.Throws<WebServerUnavailableException>(() => provider.GetAvailableSoftwareUpdate(new Version(1, 0, 0, 0), SELVEREN.Common.Updates.AllowedUpgradeLevel.Major, LicenseSource.None));
                // The calls above reached the server at least six times in all.
                Assert.True(server.RequestCount >= 6);
            }
        }
    }
}
