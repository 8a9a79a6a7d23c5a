/*
 * Exception that carries the CancellationToken responsible for a cancellation, along with the
 * usual message and inner exception; every constructor sets Token. CancellationToken resolves to
 * this namespace's own type, since only System is imported.
 */
using System;

namespace SELVEREN.Common.Tasks {
    public class OperationCancelledException : Exception {
        public OperationCancelledException(CancellationToken cancellationToken) {
            Token = cancellationToken;
        }

        public OperationCancelledException(CancellationToken cancellationToken, string message)
            : base(message) {
            Token = cancellationToken;
        }

        public OperationCancelledException(CancellationToken cancellationToken, string message, Exception innerException)
            : base(message, innerException) {
            Token = cancellationToken;
        }

        public CancellationToken Token { get; private set; }
    }
}
