/*
 * Wraps the result of a license-cloud request. When the result carries response text, it is parsed
 * as XML and partNumber, unlock, expiration and unitCount are read from MessageXML/registration.
 * Missing nodes leave the matching properties at their defaults. Unparseable XML becomes a
 * LicenseResponseException.
 */
using System;
using System.Globalization;
using System.Xml;

namespace SELVEREN.Common.Licensing
{
    public class LicenseResponse
    {
        public LicenseResponse(LicenseCloudRequestResult result, string serialNumber, string registrationNumber)
        {
            RequestResult = result;
            SerialNumber = serialNumber;
            RegistrationNumber = registrationNumber;

            // A null or empty response leaves ResponseXml null, ActivationCount 0, and the parsed
            // string and date properties null.
            if (!string.IsNullOrEmpty(result.Response))
            {
                try
                {
                    var doc = new XmlDocument();
                    // Stops the parser from fetching external DTDs or entities named in the
                    // server's reply.
                    doc.XmlResolver = null;
                    doc.LoadXml(result.Response);
                    ResponseXml = doc;
                }
                catch (XmlException e)
                {
                    throw new LicenseResponseException("Unable to convert license response to xml.", e);
                }
            }

            if (ResponseXml != null)
            {
                var registrationNode = ResponseXml.SelectSingleNode("MessageXML/registration");

                if (registrationNode != null)
                {
                    var partNumberNode = registrationNode.SelectSingleNode("partNumber");
                    // Reads the first child node's Value. That is the element's text when the
                    // element starts with text, and null otherwise.
                    if (partNumberNode != null && partNumberNode.FirstChild != null)
                    {
                        PartNumber = partNumberNode.FirstChild.Value;
                    }

                    var unlockNumberNode = registrationNode.SelectSingleNode("unlock");
                    if (unlockNumberNode != null && unlockNumberNode.FirstChild != null)
                    {
                        UnlockCode = unlockNumberNode.FirstChild.Value;
                    }

                    var expirationNode = registrationNode.SelectSingleNode("expiration");
                    if(expirationNode != null && expirationNode.FirstChild != null && !string.IsNullOrEmpty(expirationNode.FirstChild.Value))
                    {
                        // Surrounding whitespace is trimmed, then the text must match
                        // year-month-day with four, two and two digits exactly. Any other shape
                        // throws FormatException out of the constructor.
                        ExpirationDate = DateTime.ParseExact(expirationNode.FirstChild.Value.Trim(), "yyyy-MM-dd", CultureInfo.InvariantCulture);
                    }

                    var activationCountNode = registrationNode.SelectSingleNode("unitCount");
                    if (activationCountNode != null && activationCountNode.FirstChild != null && !string.IsNullOrEmpty(activationCountNode.FirstChild.Value))
                    {
                        try
                        {
                            // Parsed with the current culture. Non-numeric text is caught and
                            // ignored, leaving ActivationCount at 0.
                            int unitCount = int.Parse(activationCountNode.FirstChild.Value);
                            ActivationCount = unitCount;
                        }
                        catch (FormatException)
                        {
                        }
                    }
                }
            }
        }

        public int ActivationCount { get; private set; }

        /// <summary>
        /// Passes through whatever exception the request result recorded.
        /// </summary>
        public Exception Error => RequestResult.Exception;

        public DateTime? ExpirationDate { get; private set; }

        public string PartNumber { get; private set; }

        public string RegistrationNumber { get; private set; }

        /// <summary>
        /// Covers only transport-level failures. Serial-number statuses such as SerialNumberInvalid
        /// count as a completed request here.
        /// </summary>
        public bool RequestFailed => RequestResult.Status == LicenseCloudRequestStatus.ServerUnavailable || RequestResult.Status == LicenseCloudRequestStatus.Error || RequestResult.Status == LicenseCloudRequestStatus.TimedOut;

        public LicenseCloudRequestResult RequestResult { get; private set; }

        public XmlDocument ResponseXml { get; private set; }

        public string SerialNumber { get; private set; }

        public string UnlockCode { get; private set; }
    }
}
