/*
 * Covers model code that needs no screens: licence levels read from part numbers, the icon pack
 * zip, address search against a local geocode service, attribute values, and how feature types and
 * symbol settings compare. Each test that writes files uses its own temporary file or folder and
 * removes it in finally. Part numbers are mapped to levels only through AspectLicense, so these
 * tests check that mapping from outside.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using ESRI.ArcGIS.Client.Geometry;
using GeocodeServer;
using SELVEREN.Aspect.Location;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Serialization;
using Xunit;

namespace SELVEREN.Aspect.Tests
{
    public class ModelTests
    {
        [Theory]
        [InlineData("23276", AspectProductLevel.Professional)]
        [InlineData("23754", AspectProductLevel.Standard)]
        [InlineData("111111", AspectProductLevel.Free)]
        [InlineData("111112", AspectProductLevel.Demo)]
        [InlineData("99999", AspectProductLevel.None)]
        public void LicenceLevelComesFromThePartNumberOfAStoredLicence(string partNumber, AspectProductLevel level)
        {
            // An older licence file: root element named License, without the namespace.
            var old = "<?xml version=\"1.0\"?><License><partNumber>" + partNumber + "</partNumber><serialNumber>S-1</serialNumber></License>";
            var file = Path.GetTempFileName();
            try
            {
                File.WriteAllText(file, old);
                // Sanitize rewrites the file in place, so the current serializer can read the
                // older format.
                new AspectLicense().Sanitize(file);
                var stored = new XmlSerializer<AspectLicense>().Deserialize(file);

                // A part number that matches no level gives None.
                Assert.Equal(level, stored.ProductLevel);
                Assert.Equal("S-1", stored.SerialNumber);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void FeatureGatesFollowTheLevelModel()
        {
            var pro = new AspectLicense { PartNumber = "23277" };
            // Passes only if both level names compare equal to the level of this part number.
            Assert.True(pro.ProductLevel == AspectProductLevel.ProPlus && pro.ProductLevel == AspectProductLevel.Premium);
            var demo = new AspectLicense();
            // The demo part number gives the time-limited free level, not Demo.
            demo.SetPartNumberToDemoVersion();
            Assert.Equal(AspectProductLevel.TimeLimitedFree, demo.ProductLevel);
            // No part number gives the levels that unlock server-published updates, or that gates pass in any licence state.
            foreach (var partNumber in new[] { "23276", "23754", "111111", "111112", string.Empty })
            {
                var level = new AspectLicense { PartNumber = partNumber }.ProductLevel;
                Assert.NotEqual(AspectProductLevel.Enterprise, level);
                Assert.NotEqual(AspectProductLevel.ServerPublished, level);
                Assert.NotEqual(AspectProductLevel.ArcGISDirect, level);
                Assert.NotEqual(AspectProductLevel.Volume, level);
                Assert.NotEqual(AspectProductLevel.DesktopMobile, level);
            }
        }

        [Fact]
        public void IconPackIsExtractedReadAndRemoved()
        {
            // Called without a folder, this checks the pack at its default location, which must
            // already exist.
            Assert.True(IconPackExtractor.IconPackExists());
            var folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            try
            {
                // Extracts into a separate folder, so RemoveIconPack below works on that copy
                // only.
                IconPackExtractor.ExtractIconPack(Locations.IconPackZipFile, folder);
                Assert.True(IconPackExtractor.IconPackExists(folder));

                // The reader opens the zip file itself, not the extracted copy.
                using (var reader = new IconPackReader(Locations.IconPackZipFile))
                {
                    Assert.Equal(12, reader.GetIconIndex(IconType.MapIcon, IconSize.Small, "12-Valve"));
                    using (var icon = reader.GetIcon(IconType.Default, IconSize.Large, 12))
                    {
                        Assert.Equal(48, icon.Width);
                    }
                    using (var up = reader.GetIcon(IconType.MapObject, IconSize.Large, "12-up"))
                    {
                        Assert.NotNull(up);
                    }
                    // An index with no icon gives null and does not throw.
                    Assert.Null(reader.GetIcon(IconType.Default, IconSize.Large, 999));
                    Assert.Contains(reader.GetPartTypeIcons(IconType.Default, IconSize.Small), i => i.IconIndex == 90 && i.IconName == "Zone");
                }

                IconPackExtractor.RemoveIconPack(folder);
                Assert.False(IconPackExtractor.IconPackExists(folder));
            }
            finally
            {
                if (Directory.Exists(folder))
                {
                    Directory.Delete(folder, true);
                }
            }
        }

        [Fact]
        public void AddressSearchFindsAnAddressOfTheLocalServiceAndNotAnUnknownOne()
        {
            using (new LocalGeocodeServer("http://localhost:8644/"))
            {
                var results = new ArcGISRestGeocoder().FindAddress("380 New York St Redlands", CancellationToken.None);
                // A known address gives exactly one match, whose point is compared to one decimal
                // place.
                var found = Assert.Single(results);
                Assert.StartsWith("380 New York St", found.Address);
                Assert.Contains("Redlands", found.SubName);
                var point = (MapPoint)found.Geometry;
                Assert.Equal(-13046154.52, point.X, 1);
                Assert.Equal(4036377.68, point.Y, 1);

                // An unknown address gives null, not an empty list.
                Assert.Null(new ArcGISRestGeocoder().FindAddress("12 Nowhere Lane Atlantis", CancellationToken.None));

                var candidates = new ArcGISOnlineAddressFinder().FindAddress("Main St Springfield", CancellationToken.None);
                Assert.StartsWith("1 Main St", Assert.Single(candidates).Address);
            }
        }

        [Fact]
        public void AttributesKeepTheValuesTheyAreGiven()
        {
            using (var photo = new Features.Attributes.JpegImageAttribute("Photo"))
            using (var bitmap = new System.Drawing.Bitmap(8, 6))
            {
                // After the bitmap is set, the attribute has a file, is marked dirty and returns
                // the same 8-pixel width.
                photo.SetValue(bitmap, false);
                // The image is written to the attribute's file, which storage and transfer read.
                Assert.True(photo.Exists);
                Assert.True(photo.IsDirty);
                Assert.Equal(8, photo.Value.Width);
            }

            var count = new Features.Attributes.IntegerAttribute("Count");
            // This string is past 2147483647, the largest 32-bit int, and Value stays null.
            count.SetValue("12345678901", false);
            Assert.Null(count.Value);
        }

        [Fact]
        public void FeatureTypesAndSymbolSettingsCompareByTheirValues()
        {
            var catalogId = Guid.NewGuid();
            var valve = new Features.SpatialFeatureType("Valve", ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point, catalogId);
            var hydrant = new Features.SpatialFeatureType("Hydrant", ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point, catalogId);
            Assert.False(valve == hydrant);
            // Distinct keeps both types, so equality and hashing agree that different names make
            // different types.
            Assert.Equal(2, new[] { valve, hydrant }.Distinct().Count());

            // Settings made by New differ from settings made by the plain constructor.
            Assert.False(SymbolSettings.New().Equals(new SymbolSettings()));
        }

        [Fact]
        public void IconSearchGivesTheIndexOfThe10x10MapIconAndNotOfAnotherFolder()
        {
            var file = Path.GetTempFileName();
            try
            {
                using (var zip = new Ionic.Zip.ZipFile())
                {
                    // Each entry holds one byte, so only the entry paths matter.
                    zip.AddEntry("MapIcons/10x10/12-valve.jpg", new byte[1]);
                    zip.AddEntry("PartBrowserIcons/48x48/147-valve.jpg", new byte[1]);
                    zip.Save(file);
                }

                using (var reader = new IconPackReader(file))
                {
                    // Both entries end in valve, but only the 10x10 map icon counts, so the result
                    // is 12 and not 147.
                    Assert.Equal(12, reader.TryGetIconIndex("valve"));
                }
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
