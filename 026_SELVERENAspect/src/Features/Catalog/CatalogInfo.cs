/*
 * Holds catalog metadata on top of SynchableItemInfo, adding the creator and the last editor, with
 * value equality over both and the base fields. Sanitize rewrites a catalog info XML file on disk
 * before it is read: it forces the root namespace to the expected URI and then applies the base
 * class's rewriting. Serialize writes the object back out, with namespace prefixes when the
 * serializer supports them.
 */
namespace SELVEREN.Aspect.Features.Catalog
{
    using System;
    using System.IO;
    using System.Text.RegularExpressions;
    using System.Xml.Serialization;
    using SELVEREN.Common.Serialization;

    [XmlRoot("CatalogInfo", Namespace = "http://schemas.example/schema/aspect/cataloginfo",
        IsNullable = false)]
    [Serializable]
    public class CatalogInfo : SynchableItemInfo
    {
        /// <summary>
        /// Matches xmlns="...cataloginfo" within one line, whatever comes before the final
        /// cataloginfo, so a root namespace that differs only in its leading part is replaced with
        /// the current URI.
        /// </summary>
        private static string _rootNsRegex = "xmlns=\".*cataloginfo\"";
        public CatalogInfo()
        {
        }

        public CatalogInfo(Guid catalogId) : base(catalogId)
        {
        }

        public string CreatedBy { get; set; }

        public string LastEditedBy { get; set; }

        protected bool Equals(CatalogInfo other)
        {
            return base.Equals(other) && string.Equals(CreatedBy, other.CreatedBy) && string.Equals(LastEditedBy, other.LastEditedBy);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // An exact type match is required, so a CatalogInfo never equals an instance of a
            // derived type even when the shared fields agree.
            if (obj.GetType() != this.GetType()) return false;
            return Equals((CatalogInfo) obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                int hashCode = base.GetHashCode();
                // Folds each string into the base hash with the 397 multiplier. Unchecked lets the
                // product wrap instead of throwing, and a null string counts as 0, which matches
                // string.Equals treating two nulls as equal.
                hashCode = (hashCode * 397) ^ (CreatedBy != null ? CreatedBy.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (LastEditedBy != null ? LastEditedBy.GetHashCode() : 0);
                return hashCode;
            }
        }

        public static bool operator ==(CatalogInfo left, CatalogInfo right)
        {
            // Static object.Equals handles null on either side before calling the virtual Equals,
            // so two null references compare equal.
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

        public static void Sanitize(string filePath)
        {
            if (string.IsNullOrEmpty(filePath)) return;

            // Read the file contents
            string contents;
            using (var reader = new StreamReader(filePath))
            {
                contents = reader.ReadToEnd();
            }

            if (string.IsNullOrEmpty(contents)) return;

            string sanitizedContents = Regex.Replace(contents, _rootNsRegex, "xmlns=\"http://schemas.example/schema/aspect/cataloginfo\"", RegexOptions.IgnoreCase | RegexOptions.Multiline);
            sanitizedContents = SynchableItemInfo.GetSanitizedContents(sanitizedContents);

            // If no updates, return
            if (sanitizedContents == contents) return;

            // Overwrite the original contents
            using (var writer = new StreamWriter(filePath, false))
            {
                writer.Write(sanitizedContents);
            }
        }
        public void Serialize(ISerializer<CatalogInfo> serializer, string filePath)
        {
            if (serializer == null)
            {
                throw new ArgumentNullException("serializer");
            }
            if (string.IsNullOrEmpty(filePath))
            {
                throw new ArgumentNullException("filePath");
            }

            // Only an IXmlSerializer can take namespace declarations; any other serializer gets
            // just the path and the object.
            var xmlSerializer = serializer as IXmlSerializer<CatalogInfo>;
            if (xmlSerializer != null)
            {
                var ns = new XmlSerializerNamespaces();
                ns.Add(string.Empty, "http://schemas.example/schema/aspect/cataloginfo");
                ns.Add("sii", "http://schemas.example/schema/aspect/synchableiteminfo");
                xmlSerializer.Serialize(filePath, this, ns);
            }
            else
            {
                serializer.Serialize(filePath, this);
            }
        }
    }
}
