using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml.Serialization;
using SELVEREN.Common.Serialization;

namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// Catalog metadata stored as XML. The root namespace is fixed here, and Sanitize rewrites
    /// older files so that they match it.
    /// </summary>
    [Serializable]
    [XmlRoot(ElementName = "CatalogInfo",
        Namespace = "http://schemas.fieldmaps.example/schema/aspect/cataloginfo",
        IsNullable = false)]
    public class CatalogInfo : SynchableItemInfo
    {
        #region Static Fields

        /// <summary>
        /// Matches an xmlns attribute whose value ends in "cataloginfo", whatever came before it.
        /// The greedy .* stays on one line and runs to the last such ending on that line.
        /// </summary>
        private static string _rootNsRegex = @"xmlns="".*cataloginfo""";

        #endregion Static Fields

        #region Constructors and Destructors

        public CatalogInfo()
        {
        }

        public CatalogInfo(Guid catalogId)
            : base(catalogId)
        {
        }

        #endregion Constructors and Destructors

        #region Public Properties

        public string CreatedBy { get; set; }

        public string LastEditedBy { get; set; }

        #endregion Public Properties

        /// <summary>
        /// Adds CreatedBy and LastEditedBy to the base comparison. The strings are compared
        /// ordinally, and null equals null.
        /// </summary>
        protected bool Equals(CatalogInfo other)
        {
            return base.Equals(other) && string.Equals(CreatedBy, other.CreatedBy) && string.Equals(LastEditedBy, other.LastEditedBy);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // An exact type match is required, so an instance of a derived type never equals a
            // plain CatalogInfo.
            if (obj.GetType() != GetType()) return false;
            return Equals((CatalogInfo)obj);
        }

        /// <summary>
        /// Must hash the same fields that Equals compares. The unchecked block lets the multiply by
        /// 397 wrap on overflow instead of throwing.
        /// </summary>
        public override int GetHashCode()
        {
            unchecked
            {
                var hashCode = base.GetHashCode();
                hashCode = (hashCode * 397) ^ (CreatedBy != null ? CreatedBy.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (LastEditedBy != null ? LastEditedBy.GetHashCode() : 0);
                return hashCode;
            }
        }

        /// <summary>
        /// The static Equals handles null on either side, so null == null is true.
        /// </summary>
        public static bool operator ==(CatalogInfo left, CatalogInfo right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(CatalogInfo left, CatalogInfo right)
        {
            return !Equals(left, right);
        }      

        public static CatalogInfo New()
        {
            return new CatalogInfo(Guid.NewGuid());
        }

        /// <summary>
        /// Sanitizes and fixes the CatalogInfo file and saves it to disk if the sanitized contents are different
        /// This is meant to fix changes in the xml contract such as updated namespaces. This could
        /// have been done with an XSLT also.
        /// </summary>
        /// <param name="filePath">The file path to the CatalogInfo XML file.</param>
        public static void Sanitize(string filePath)
        {
            // A null or empty path returns quietly, as does an empty file. Nothing is thrown in
            // either case.
            if (string.IsNullOrEmpty(filePath))
            {
                return;
            }
            string contents;
            using (var reader = new StreamReader(filePath))
            {
                contents = reader.ReadToEnd();
            }

            if (string.IsNullOrEmpty(contents))
            {
                return;
            }

            const string ns = "http://schemas.fieldmaps.example/schema/aspect/cataloginfo";

            // fix the xmlns so it's always there
            var sanitized = Regex.Replace(contents, _rootNsRegex, @"xmlns=""" + ns + @"""",
                RegexOptions.IgnoreCase | RegexOptions.Compiled);

            //fix the SynchableItemInfo element
            sanitized = GetSanitizedContents(sanitized);

            // if the strings are different, write the sanitized version to the file
            // doing this so we don't rewrite all of the files the first time in a
            // row and update the LastEditDateTime
            if (sanitized != contents)
            {
                // Passing false overwrites the whole file. This only runs when a replacement
                // actually changed the text.
                using (var writer = new StreamWriter(filePath, false))
                {
                    writer.Write(sanitized);
                }
            }
        }

        public void Serialize(ISerializer<CatalogInfo> serializer, string filePath)
        {
            if (serializer == null)
            {
                throw new ArgumentNullException("serializer");
            }
            // An empty path also throws ArgumentNullException, the same as null.
            if (string.IsNullOrEmpty(filePath))
            {
                throw new ArgumentNullException("filePath");
            }

            var xmlSer = serializer as IXmlSerializer<CatalogInfo>;

            // XML serializers get explicit prefixes: the catalog namespace becomes the default and
            // SynchableItemInfo elements use "sii". Other serializers write with their own
            // defaults.
            if (xmlSer != null)
            {
                var xmlSerializerNamespaces = new XmlSerializerNamespaces();
                xmlSerializerNamespaces.Add(string.Empty, "http://schemas.fieldmaps.example/schema/aspect/cataloginfo");
                xmlSerializerNamespaces.Add("sii", "http://schemas.fieldmaps.example/schema/aspect/synchableiteminfo");

                xmlSer.Serialize(filePath, this, xmlSerializerNamespaces);
            }
            else
            {
                serializer.Serialize(filePath, this);
            }
        }
    }
}
