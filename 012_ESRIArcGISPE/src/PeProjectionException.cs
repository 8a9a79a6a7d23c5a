using System;

namespace ESRI.ArcGIS.PE
{
	
	/// <summary> * Projection Engine Exception
	/// *
	/// * Use getErrorCode() to retrieve the error number, the generic constructor
	/// * to allow the use of a dynamic message
	/// * </summary>
	public class PeProjectionException:System.Exception
	{
		private int mErrorCode;
		private System.String mErrorMsg;
		private System.String mWhere;
		
		/// <summary>
		/// All constructors are internal, so only this assembly can raise the exception. Where and
		/// the message are optional, and null means absent.
		/// </summary>
		internal PeProjectionException()
		{
			mErrorCode = 0;
			mErrorMsg = null;
			mWhere = null;
		}
		
		internal PeProjectionException(int e)
		{
			mErrorCode = e;
			mErrorMsg = null;
			mWhere = null;
		}
		
		internal PeProjectionException(System.String where, int e)
		{
			mErrorCode = e;
			mErrorMsg = null;
			mWhere = where;
		}
		
		internal PeProjectionException(int e, System.String s)
		{
			mErrorCode = e;
			mErrorMsg = s;
			mWhere = null;
		}
		
		internal PeProjectionException(System.String where, int e, System.String s)
		{
			mErrorCode = e;
			mErrorMsg = s;
			mWhere = where;
		}
		
		/// <summary> Returns the error number of the exception.
		/// </summary>
		public int getErrorCode()
		{
			return mErrorCode;
		}
		
		/// <summary>* Returns exception message </summary>
		///
		public System.String getMessage()
		{
			// Builds the message as "where: table text: extra text". Each part is included only if
			// present, and separators go only between parts, so with nothing set the result is "".
			System.String message = "";
			
			if (mWhere != null && mWhere.Length > 0)
				message += mWhere;
			
			// The standard text is looked up from the error code. An unknown code contributes
			// nothing.
			System.String s = PeErrtbl_en.find(mErrorCode);
			if (s != null)
			{
				if (message.Length > 0)
					message += ": ";
				message += s;
			}
			
			if (mErrorMsg != null && mErrorMsg.Length > 0)
			{
				if (message.Length > 0)
					message += ": ";
				message += mErrorMsg;
			}
			return message;
		}
	}
}
