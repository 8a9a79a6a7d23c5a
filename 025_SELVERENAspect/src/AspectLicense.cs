/*
 * Extends the shared license type with a product tier derived from the part number, an imagery key
 * read from license server responses, and a rewrite of license XML so that it deserializes as this
 * type. ProductLevel compares PartNumber against fixed lists, and the two SetPartNumberTo methods
 * store serial and part numbers that map to Free and Demo. Sanitize reads a file, passes its text
 * through SanitizeContents and writes the result back over the same file.
 */
namespace SELVEREN.Aspect
{
    using System.IO;
    using System.Linq;
    using System.Text.RegularExpressions;
    using System.Xml;
    using System.Xml.Serialization;

    using SELVEREN.Common.Licensing;

    /// <summary>
    /// Contains license information.
    /// </summary>
    [XmlRoot(ElementName = "AspectLicense", Namespace = XmlNamespace, IsNullable = false)]
    public class AspectLicense : License
    {
        /// <summary>
        /// The XmlRoot attribute and GetXmlNamespaces both use this value, so written and expected
        /// documents agree.
        /// </summary>
        private const string XmlNamespace = "http://www.vendor.example/schema/aspect/license";

        public string BingImageryKey { get; set; }

        public AspectProductLevel ProductLevel
        {
            get
            {
                // Checks run in a fixed order and the first match wins; a part number found in no
                // list, including null, yields None.
                if (ProPartNumbers.Any(pn => pn == PartNumber))
                {
                    return AspectProductLevel.Professional;
                }

                if (StandardPartNumbers.Any(pn => pn == PartNumber))
                {
                    return AspectProductLevel.Standard;
                }

                if (PartNumber == FreeVersion)
                {
                    return AspectProductLevel.Free;
                }

                if (PartNumber == DemoVersion)
                {
                    return AspectProductLevel.Demo;
                }

                return AspectProductLevel.None;
            }
        }


        #region Overrides

        public override XmlSerializerNamespaces GetXmlNamespaces()
        {
            var ns = new XmlSerializerNamespaces();
            // Registering the namespace under the empty prefix makes the serializer write it as
            // the default xmlns instead of a generated prefix.
            ns.Add(string.Empty, XmlNamespace);
            return ns;
        }

        public override void Sanitize(string filePath)
        {
            string contents;
            // Try to sanitize the license file if possible.
            using (var sr = new StreamReader(filePath))
            {
                contents = sr.ReadToEnd();
            }

            // An empty file is left as it is rather than rewritten.
            if (string.IsNullOrEmpty(contents))
            {
                return;
            }

            contents = SanitizeContents(contents);

            // Passing false overwrites the file, so it holds only the sanitized text.
            using (var sr = new StreamWriter(filePath, false))
            {
                sr.Write(contents);
            }
        }

        public override string SanitizeContents(string contents)
        {
            // Any default xmlns whose value ends in "license" is replaced case-insensitively by
            // this type's namespace, before the element renames below.
            var workingContents = Regex.Replace(contents, _rootNsRegex, "xmlns=\"" + XmlNamespace + "\"", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            workingContents = workingContents.Replace("IntuiTraceActivationInfo", "AspectLicense");
            // These are plain substring replacements, so every occurrence is renamed, in opening
            // and closing tags alike.
            workingContents = workingContents.Replace("<License", "<AspectLicense");
            workingContents = workingContents.Replace("</License", "</AspectLicense");
            // When no namespace was present, the regex above changed nothing, so one is added to a
            // bare root tag.
            if (!workingContents.Contains("xmlns"))
            {
                // Add the namespace before the end of the Root Tag
                workingContents = Regex.Replace(workingContents, "<AspectLicense>", "<AspectLicense xmlns=\"http://www.vendor.example/schema/aspect/license\">");
            }

            return workingContents;
        }

        #endregion

        #region Overrides



        public override void UpdateFromLicenseResponse(LicenseResponse response)
        {
            // Base fields are updated first; this override only adds the imagery key.
            base.UpdateFromLicenseResponse(response);

            if (response.ResponseXml != null)
            {
                // The registration path is tried first, and the top-level imagery path only when
                // it yields no nodes.
                var keys = response.ResponseXml.SelectNodes("MessageXML/registration/imagery/key[@provider='bing']/@value");

                if (keys == null || keys.Count == 0)
                {
                    keys = response.ResponseXml.SelectNodes("MessageXML/imagery/key[@provider='bing']/@value");
                }

                if (keys != null)
                {
                    var bingKey = string.Empty;

                    // TakeWhile re-checks before each node, so the loop stops after the first
                    // non-empty value; values "", "k1", "k2" give "k1".
                    foreach (XmlNode key in keys.Cast<XmlNode>().TakeWhile(node => string.IsNullOrEmpty(bingKey)))
                    {
                        bingKey = key.Value;
                    }

                    // An existing key is kept when the response carries none.
                    if (!string.IsNullOrEmpty(bingKey))
                    {
                        BingImageryKey = bingKey;
                    }
                }
            }
        }

        #endregion

        public void SetPartNumberToFreeVersion()
        {
            // Serial and part number are set together so ProductLevel reports Free.
            SerialNumber = @"Free";
            PartNumber = FreeVersion;
        }

        public void SetPartNumberToDemoVersion()
        {
            SerialNumber = @"Demo";
            PartNumber = DemoVersion;
        }

        private static readonly string FreeVersion = @"111111";
        private static readonly string DemoVersion = @"111112";
        private static readonly string[] ProPartNumbers = { @"23276", @"23277", @"23121", @"23122", @"23766", @"23767" };
        private static readonly string[] StandardPartNumbers = { @"23754", @"23755" };
        private static string _rootNsRegex = "xmlns=\".*license\"";
    }
}
