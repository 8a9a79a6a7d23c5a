/*
 * DatabaseException subtype whose two constructors hand a message, and optionally an inner
 * exception, straight to the base class.
 */
using System;

namespace SELVEREN.Common.Data.SqlCe.Exceptions
{
	public class InvalidDatabasePathException : DatabaseException
	{
		public InvalidDatabasePathException(string message)
			: base(message)
		{

		}
        public InvalidDatabasePathException(string message, Exception innerException)
			: base(message, innerException)
		{

		}
	}
}
