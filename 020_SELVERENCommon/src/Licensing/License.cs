/*
 * Abstract base for license data serialized to XML, with each property mapped to a lower-case
 * element name and the expiration stored under "expr". Subclasses supply the XML namespaces and
 * may override the sanitize hooks, which do nothing by default. A license response refreshes the
 * four activation fields and leaves the contact fields as they are.
 */
using System;
using System.Xml;
using System.Xml.Serialization;

namespace SELVEREN.Common.Licensing
{
    public abstract class License
    {
        #region Properties (17)

        [XmlElement("address")]
        public String Address { get; set; }

        [XmlElement("city")]
        public String City { get; set; }

        [XmlElement("company")]
        public String Company { get; set; }

        [XmlElement("country")]
        public String Country { get; set; }

        [XmlElement("emailAddress")]
        public String EmailAddress { get; set; }

        [XmlElement("expr")]
        public DateTime? Expiration { get; set; }

        [XmlElement("firstName")]
        public String FirstName { get; set; }

        [XmlElement("lastName")]
        public String LastName { get; set; }

        [XmlElement("partNumber")]
        public String PartNumber { get; set; }

        [XmlElement("serialNumber")]
        public string SerialNumber { get; set; }

        [XmlElement("state")]
        public String State { get; set; }

        [XmlElement("unlockCode")]
        public String UnlockCode { get; set; }

        [XmlElement("zipCode")]
        public String ZipCode { get; set; }

        [XmlElement("registrationNumber")]
        public string RegistrationNumber { get; set; }

        #endregion Properties

        #region Methods (4)

        // Public Methods (4) 

        public abstract XmlSerializerNamespaces GetXmlNamespaces();

        public virtual void Sanitize(string filePath)
        {
        }

        /// <summary>
        /// The default returns the contents unchanged, so the base class applies no rewriting.
        /// </summary>
        public virtual string SanitizeContents(string contents)
        {
            return contents;
        }

        /// <summary>
        /// Overwrites expiration, unlock code, part number and registration number with the
        /// response's values, including any nulls it carries; the other properties are untouched.
        /// </summary>
        public virtual void UpdateFromLicenseResponse(LicenseResponse response)
        {
            Expiration = response.ExpirationDate;
            UnlockCode = response.UnlockCode;
            PartNumber = response.PartNumber;
            RegistrationNumber = response.RegistrationNumber;
        }

        #endregion Methods
    }
}
