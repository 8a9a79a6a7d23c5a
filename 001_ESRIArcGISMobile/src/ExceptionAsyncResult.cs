/*
 * Async result whose value is an Exception; waiting rethrows any non-null one wrapped, keeping the
 * original as inner.
 */
using System;

namespace ESRI.ArcGIS.Mobile
{
	internal class ExceptionAsyncResult : LazyAsyncResult<Exception>
	{
		public ExceptionAsyncResult(object state, AsyncCallback callback)
			: base(callback, state)
		{
		}

		public void WaitAndValidateCompletion()
		{
			Exception exception = WaitForCompletion();

			if (exception != null)
				throw new Exception(exception.Message, exception);
		}
	}
}
