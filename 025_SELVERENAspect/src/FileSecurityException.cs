namespace SELVEREN.Aspect
{
    using System;
    using System.Runtime.Serialization;

    /// <summary>
    /// Exception indicating an encryption or decription exception, this exception may
    /// also be thrown for IO exceptions during those operations as well.
    /// </summary>
    public class FileSecurityException : Exception
    {
        #region Constructors

        /// <summary>
        /// Thrown for encryption and decryption failures. IO errors during those operations may
        /// also be wrapped in it.
        /// </summary>
        public FileSecurityException()
        {
        }

        public FileSecurityException(string message)
            : base(message)
        {
        }

        public FileSecurityException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        /// <summary>
        /// This constructor is what deserialization of the exception uses.
        /// </summary>
        protected FileSecurityException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        #endregion
    }
}
