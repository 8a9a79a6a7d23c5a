/*
 * Talks to a licensing web service through an IHttpServer. Activation posts the customer details
 * and a split registration number; a check posts the serial and registration numbers. Each reply
 * is wrapped in a LicenseResponse. Both posts send a UTF-8 form body and try up to RetryCount
 * times. The last failure becomes a TimedOut or Error status instead of an exception. For checks,
 * an XML error code in the reply is mapped to a LicenseCloudRequestStatus.
 */
using System;
using System.Configuration;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;
using SELVEREN.Common.Web;

namespace SELVEREN.Common.Licensing
{
    public class LicenseServer : ILicenseCloud
    {
        // Web Services
        // The server's address is the "LicenseServer" application setting; without one, this machine.
        private static readonly Uri ServerUri = new Uri(ConfigurationManager.AppSettings["LicenseServer"] ?? @"http://localhost:8642/");
        /// <summary>
        /// These relative paths resolve against ServerUri, so the path part and trailing slash of
        /// the setting affect the final address.
        /// </summary>
        public static readonly Uri ActivateUrl = new Uri(ServerUri, @"UnlockSoftware/register");
        public static readonly Uri CheckUrl = new Uri(ServerUri, @"UnlockSoftware/update");
        public static readonly Uri SoftwareUpdateUrl = new Uri(ServerUri, @"UnlockSoftware/version");
        public static readonly NetworkCredential FtpCredentials = new NetworkCredential(@"<FTP_USER>", @"<FTP_PASSWORD>");

        private readonly IHttpServer _httpServer;

        public LicenseServer(IHttpServer httpServer)
        {
            if (httpServer == null)
            {
                throw new ArgumentNullException("httpServer");
            }

            _httpServer = httpServer;
            // By default each request gets three attempts, and a Timeout of 5000 is passed to
            // IHttpServer.PostData on each attempt.
            RetryCount = 3;
            Timeout = 5000;
        }

        public int RetryCount { get; set; }

        public int Timeout { get; set; }

        public LicenseResponse ActivateLicense(License license, string registrationNumber, Version version)
        {
            var result = PostLicenseActivationToServer(license, registrationNumber, version);
            var response = new LicenseResponse(result, license.SerialNumber, registrationNumber);
            return response;
        }

        public LicenseResponse GetLicenseInfoFromServer(string serialNumber, string registrationNumber)
        {
            // Always queries as Production, so the devmode flag in PostLicenseCheckToServer is
            // never sent from this path.
            var result = PostLicenseCheckToServer(serialNumber, registrationNumber, LicenseSource.Production);

            var response = new LicenseResponse(result, serialNumber, registrationNumber);
            return response;
        }

        private LicenseCloudRequestStatus? FindErrorInResponse(string serverResponse)
        {
            using (XmlReader reader = XmlReader.Create(new StringReader(serverResponse)))
            {
                // Looks for the first error element and then an errorcode inside it; a reply with
                // neither counts as NoError.
                if (!reader.EOF)
                {
                    if (reader.ReadToFollowing("error"))
                    {
                        if (reader.ReadToDescendant("errorcode"))
                        {
                            // A non-integer errorcode throws here; the caller's catch treats that
                            // like any other failure and tries again.
                            int errorCode = reader.ReadElementContentAsInt();

                            // Codes 2 and 28 both map to SerialNumberToBig. Any code not listed
                            // gives null, which the caller turns into NoError.
                            switch (errorCode)
                            {
                                case 1:
                                    return LicenseCloudRequestStatus.SerialNumberIsBlank;
                                case 2:
                                case 28:
                                    return LicenseCloudRequestStatus.SerialNumberToBig;
                                case 3:
                                    return LicenseCloudRequestStatus.SerialNumberInvalid;
                                case 4:
                                    return LicenseCloudRequestStatus.SerialNumberNotRegistered;
                                case 6:
                                    return LicenseCloudRequestStatus.SerialNumberNotActivatedForThisDevice;
                            }
                            return null;
                        }
                    }
                }
                return LicenseCloudRequestStatus.NoError;
            }
        }

        private LicenseCloudRequestResult PostLicenseActivationToServer(License license, string registationNumber, Version version)
        {
            // Requires at least 16 characters; for example, ABCD1234EFGH5678 splits into ABCD,
            // 1234, EFGH and 5678. A shorter string throws ArgumentOutOfRangeException here,
            // outside the retry loop, so the exception reaches the caller.
            var regNum1 = registationNumber.Substring(0, 4);
            var regNum2 = registationNumber.Substring(4, 4);
            var regNum3 = registationNumber.Substring(8, 4);
            var regNum4 = registationNumber.Substring(12, 4);

            var stringBuilder = new StringBuilder();

            // Values are appended as given, and the email address is sent twice, as email and as
            // email_conf.
            stringBuilder.AppendFormat("fname={0}", license.FirstName);
            stringBuilder.AppendFormat("&lname={0}", license.LastName);
            stringBuilder.AppendFormat("&company={0}", license.Company);
            stringBuilder.AppendFormat("&address={0}", license.Address);
            stringBuilder.AppendFormat("&city={0}", license.City);
            stringBuilder.AppendFormat("&state={0}", license.State);
            stringBuilder.AppendFormat("&zip={0}", license.ZipCode);
            stringBuilder.AppendFormat("&country={0}", license.Country);
            stringBuilder.AppendFormat("&email={0}", license.EmailAddress);
            stringBuilder.AppendFormat("&email_conf={0}", license.EmailAddress);
            stringBuilder.AppendFormat("&serial={0}", license.SerialNumber);
            stringBuilder.AppendFormat("&regNum1={0}", regNum1);
            stringBuilder.AppendFormat("&regNum2={0}", regNum2);
            stringBuilder.AppendFormat("&regNum3={0}", regNum3);
            stringBuilder.AppendFormat("&regNum4={0}", regNum4);
            // The version is written through its ToString, for example 2.1.0.5.
            stringBuilder.AppendFormat("&version={0}", version);

            // now turn that into a byte array
            var urlDataBytes = Encoding.UTF8.GetBytes(stringBuilder.ToString());

            // Each failed attempt except the last is swallowed, and the request is sent again at
            // once with no delay. For RetryCount 3, a timeout on attempts 1 and 2 followed by a
            // success on attempt 3 returns the success.
            for (var attempt = 1; attempt <= RetryCount; attempt++)
            {
                try
                {
                    var response = _httpServer.PostData(ActivateUrl, urlDataBytes, Timeout, "application/x-www-form-urlencoded");

                    // For activation, an empty or null reply counts as Error, unlike a check,
                    // where it counts as NoError.
                    return String.IsNullOrEmpty(response) ? new LicenseCloudRequestResult(LicenseCloudRequestStatus.Error, response)
                                                                : new LicenseCloudRequestResult(LicenseCloudRequestStatus.NoError, response);
                }
                catch (TimeoutException)
                {
                    // Only the last attempt's exception decides the status: a TimeoutException
                    // gives TimedOut, and anything else gives Error with the exception attached.
                    if (attempt == RetryCount)
                    {
                        var response = String.Empty;
                        return new LicenseCloudRequestResult(LicenseCloudRequestStatus.TimedOut, response);
                    }
                }
                catch (Exception ex)
                {
                    if (attempt == RetryCount)
                    {
                        var response = String.Empty;
                        return new LicenseCloudRequestResult(LicenseCloudRequestStatus.Error, response, ex);
                    }
                }
            }
            // Reached only when RetryCount is zero or negative, because otherwise every path
            // through the last attempt returns.
            return new LicenseCloudRequestResult(LicenseCloudRequestStatus.Error, String.Empty);
        }

        private LicenseCloudRequestResult PostLicenseCheckToServer(string serialNumber, string registrationNumber, LicenseSource licenseSource)
        {
            var licenseServerUrlString = "serial=" + serialNumber + "&regNum=" + registrationNumber;

            // The development flag is added only for LicenseSource.Development.
            if (licenseSource == LicenseSource.Development)
            {
                licenseServerUrlString += "&devmode=1";
            }

            // now turn that into a byte array
            var urlDataBytes = Encoding.UTF8.GetBytes(licenseServerUrlString);

            for (var attempt = 1; attempt <= RetryCount; attempt++)
            {
                try
                {
                    var response = _httpServer.PostData(CheckUrl, urlDataBytes, Timeout, "application/x-www-form-urlencoded");
                    // An empty reply is treated as success, with nothing to parse.
                    if (String.IsNullOrEmpty(response))
                    {
                        return new LicenseCloudRequestResult(LicenseCloudRequestStatus.NoError, response);
                    }

                    var status = FindErrorInResponse(response);
                    return status != null ? new LicenseCloudRequestResult(status.Value, response) : new LicenseCloudRequestResult(LicenseCloudRequestStatus.NoError, response);
                }
                catch (TimeoutException)
                {
                    if (attempt == RetryCount)
                    {
                        var response = String.Empty;
                        return new LicenseCloudRequestResult(LicenseCloudRequestStatus.TimedOut, response);
                    }
                }
                catch (Exception ex)
                {
                    if (attempt == RetryCount)
                    {
                        var response = String.Empty;
                        return new LicenseCloudRequestResult(LicenseCloudRequestStatus.Error, response, ex);
                    }
                }
            }
            return new LicenseCloudRequestResult(LicenseCloudRequestStatus.Error, String.Empty);
        }
    }
}
