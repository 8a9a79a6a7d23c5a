/*
 * Declares a sealed dialog that overrides load, closing, closed, both soft key handlers and
 * disposal.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Client.Dialogs		
{
	public sealed class MessageDialog : Dialog
	{
		protected override void Dispose(bool disposing)
		{
			base.Dispose(disposing);
		}

		protected override void OnLoad(EventArgs e)
		{
		}

		/// <summary>
		/// A CancelEventArgs lets an OnClosing override stop the close by setting Cancel to true;
		/// this body leaves it unchanged.
		/// </summary>
		protected override void OnClosing(CancelEventArgs e)
		{
		}

		protected override void OnClosed(EventArgs e)
		{
		}

		protected override void LeftSoftKeyClick(object sender, EventArgs e)
		{
		}

		protected override void RightSoftKeyClick(object sender, EventArgs e)
		{
		}
	}
}
