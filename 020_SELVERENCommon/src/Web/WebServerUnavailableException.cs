/*
 * Plain Exception subtype with the three standard constructors, each forwarding its arguments
 * unchanged to System.Exception.
 */
using System;

namespace SELVEREN.Common.Web
{
	public class WebServerUnavailableException : Exception
	{
		public WebServerUnavailableException()
			: base()
		{
		}

		public WebServerUnavailableException(string message)
			: base(message)
		{
		}

		public WebServerUnavailableException(string message, Exception innerException)
			: base(message, innerException)
		{
		}
	}
}
