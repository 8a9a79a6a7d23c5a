using System;

using System.Web;
using System.Security.Cryptography;
using System.Net.Sockets;
using System.Xml.Serialization;

namespace ESRI.ArcGIS.Mobile.MobileServices {
	#region RequestException and enum RequestErrorCode

	/// <summary>
	/// Defines an exception thrown when an error occurs during a service request by a mobile client.
	/// </summary>
	public class RequestException: Exception {
		private RequestErrorCode m_errorCode;
		/// <summary>
		/// Initializes a new instance of the RequestException class.
		/// </summary>
		public RequestException() {}

		/// <summary>
		/// Initializes a new instance of the RequestException class with a specified error message and sets the m_errorCode field to the
		/// internal server error.
		/// </summary>
		/// <param name="message">The error message that explains the reason of the exception.</param>
		public RequestException(string message) : base(message)  {
			// Both message-only constructors default the code to FatalServerError, so a caller
			// that gives no code still reports a failure code.
			m_errorCode	= RequestErrorCode.FatalServerError;
		}

		/// <summary>
		/// Initializes a new instance of the RequestExcepion class with a specified error message and sets the m_errorCode field.
		/// </summary>
		/// <param name="message">The error message that explains the reason of the exception.</param>
		/// <param name="innerException">The exception that is the cause of the current exception.</param>
		public RequestException(string message, Exception innerException) : base(message, innerException) {
			m_errorCode = RequestErrorCode.FatalServerError;
		}

		/// <summary>
		/// Initiallizes a new instance of the RequestException class with a specified request error code.
		/// </summary>
		/// <param name="errorCode">The request error code.</param>
		public RequestException(RequestErrorCode errorCode) {
			// Unlike the message constructors, this sets no message, so the base exception
			// supplies its default text.
			this.m_errorCode = errorCode;
		}

		/// <summary>
		/// Initializes a new instance of the RequestExcepion class with a specified error message and error code.
		/// </summary>
		/// <param name="errorMessage">The error message that explains the reason of the exception.</param>
		/// <param name="errorCode">The error code of the current exception.</param>
		public RequestException(string errorMessage, RequestErrorCode errorCode) : base(errorMessage) {
			m_errorCode = errorCode;
		}

		/// <summary>
		/// Initializes a new instance of the RequestExcepion class with a
		/// specified error message, error code, and a reference to the 
		/// inner exception that is the cause of this exception.
		/// </summary>
		/// <param name="errorMessage">The error message that explains the reason of the exception.</param>
		/// <param name="innerException">The exception that is the cause of the current exception.</param>
		/// <param name="errorCode">The error code of the current exception.</param>
		public RequestException(string errorMessage, Exception innerException, RequestErrorCode errorCode) : base(errorMessage, innerException) {
			m_errorCode = errorCode;
		}

		/// <summary>
		/// Gets or sets the request error code.
		/// </summary>
		public RequestErrorCode ErrorCode {
			get {return m_errorCode;}
			// The setter allows a handler to change the code after construction, for example
			// before rethrowing.
			set {m_errorCode = value;}
		}
	}
	#endregion
}
