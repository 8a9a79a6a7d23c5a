/*
 * Immutable outcome of a license cloud request: a status, the raw server response text and an
 * optional exception. The two-argument constructor leaves Exception null, so readers must check it
 * before use.
 */
using System;

namespace SELVEREN.Common.Licensing {
    public class LicenseCloudRequestResult {
        public LicenseCloudRequestResult(LicenseCloudRequestStatus requestStatus, string serverResponse)
            : this(requestStatus, serverResponse, null) {
        }

        public LicenseCloudRequestResult(LicenseCloudRequestStatus requestStatus, string serverResponse, Exception exception) {
            Status = requestStatus;
            Response = serverResponse;
            Exception = exception;
        }

        public Exception Exception { get; private set; }

        public string Response { get; private set; }

        public LicenseCloudRequestStatus Status { get; private set; }
    }
}
