namespace SELVEREN.Aspect {
    using SELVEREN.Common.Licensing;
    using System.Xml.Serialization;
    using System.IO;
    using System.Text.RegularExpressions;
    using System;
    using System.Xml;
    using System.Linq;

    /// <summary>
    /// Represents an Aspect license file.
    /// </summary>
    [XmlRoot(ElementName = "AspectLicense", Namespace = "http://www.vendor.example/schema/aspect/license", IsNullable = false)]
    public class AspectLicense : License {
        private static readonly string FreeVersion = "111111";
        private static readonly string DemoVersion = "111112";
        private static readonly string[] ProPartNumbers = new string[] { "23276", "23277", "23121", "23122", "23766", "23767" };
        private static readonly string[] StandardPartNumbers = new string[] { "23754", "23755" };

        #region Fields

        private static string _rootNsRegex = @"xmlns="".*license""";

        #endregion

        #region Properties

        public string BingImageryKey { get; set; }

        /// <summary>
        /// Gets the product level from the part number.
        /// </summary>
        /// <value>The product level.</value>
        public AspectProductLevel ProductLevel {
            get {
                // Part numbers are checked in tier order; a number in no list gives None.
                if (ProPartNumbers.Any(pn => pn == this.PartNumber)) {
                    return AspectProductLevel.Professional;
                }
                if (StandardPartNumbers.Any(pn => pn == this.PartNumber)) {
                    return AspectProductLevel.Standard;
                }
                if (this.PartNumber == FreeVersion) {
                    return AspectProductLevel.Free;
                }
                if (this.PartNumber == DemoVersion) {
                    return AspectProductLevel.Demo;
                }

                return AspectProductLevel.None;
            }
        }

        #endregion

        #region Public methods
        /// <summary>
        /// Returns the set of xml namespaces for this xml type.
        /// </summary>
        /// <returns></returns>
        public override XmlSerializerNamespaces GetXmlNamespaces() {
            var namespaces = new XmlSerializerNamespaces();
            namespaces.Add(string.Empty, "http://www.vendor.example/schema/aspect/license");

            return namespaces;
        }

        /// <summary>
        /// Removes some inconsistencies in old license files.
        /// </summary>
        /// <param name="filePath">The file path.</param>
        public override void Sanitize(string filePath) {
            var contents = string.Empty;

            // There are several older license styles floating around
            // Since we have to support all, we'll sanitize all for convenience
            using (var sr = new StreamReader(filePath)) {
                contents = sr.ReadToEnd();
            }

            if (string.IsNullOrEmpty(contents)) {
                // Empty files are left untouched rather than rewritten.
                return;
            }

            contents = SanitizeContents(contents);

            // The file is overwritten in place with the sanitized text; it is opened for writing
            // only after reading has finished.
            using (var sw = new StreamWriter(filePath, false)) {
                sw.Write(contents);
            }
        }

        /// <summary>
        /// Sanitizes the specified contents.
        /// </summary>
        /// <param name="contents">The contents.</param>
        /// <returns>Sanitized file contents.</returns>
        public override string SanitizeContents(string contents) {
            // The greedy Singleline pattern can reach across lines up to the last match of
            // "license" followed by a quote, so any root namespace ending in license is rewritten
            // to the current one.
            string sanitized = Regex.Replace(contents, _rootNsRegex, @"xmlns=""http://www.vendor.example/schema/aspect/license""", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            sanitized = sanitized.Replace("IntuiTraceActivationInfo", "AspectLicense");
            // Replacing the "<License" prefix also renames any element whose name starts with
            // License.
            sanitized = sanitized.Replace("<License", "<AspectLicense");
            sanitized = sanitized.Replace("</License", "</AspectLicense");

            // Files with no namespace at all get one added to the bare root element, which must
            // appear exactly as written.
            if (!sanitized.Contains("xmlns")) {
                sanitized = Regex.Replace(sanitized, @"<AspectLicense>", @"<AspectLicense xmlns=""http://www.vendor.example/schema/aspect/license"">");
            }

            return sanitized;
        }

        public override void UpdateFromLicenseResponse(LicenseResponse response) {
            base.UpdateFromLicenseResponse(response);

            if (response.ResponseXml != null) {
                // The registration path is tried first; the top-level imagery path is used only
                // when that finds nothing.
                XmlNodeList xmlNodeList = response.ResponseXml.SelectNodes("MessageXML/registration/imagery/key[@provider='bing']/@value");

                if (xmlNodeList == null || xmlNodeList.Count == 0) {
                    xmlNodeList = response.ResponseXml.SelectNodes("MessageXML/imagery/key[@provider='bing']/@value");
                }

                if (xmlNodeList != null) {
                    string key = string.Empty;

                    // TakeWhile stops after the first node with a non-empty value, so the first
                    // non-empty key wins.
                    foreach (XmlNode bingKey in xmlNodeList.Cast<XmlNode>().TakeWhile(bingKey => string.IsNullOrEmpty(key))) {
                        key = bingKey.Value;
                    }

                    // An existing key is kept when the response contains no non-empty key.
                    if (!string.IsNullOrEmpty(key)) {
                        BingImageryKey = key;
                    }
                }
            }
        }

        /// <summary>
        /// Sets the serial number and part number to the Free Version serial and part number.
        /// </summary>
        public void SetPartNumberToFreeVersion() {
            // The serial number becomes the literal text Free while the part number makes
            // ProductLevel report Free.
            SerialNumber = "Free";
            PartNumber = FreeVersion;
        }

        /// <summary>
        /// Sets the serial number and part number to the Demo Version serial and part number.
        /// </summary>
        public void SetPartNumberToDemoVersion() {
            // Demo uses the same scheme, so ProductLevel reports Demo.
            SerialNumber = "Demo";
            PartNumber = DemoVersion;
        }

        #endregion
    }
}
