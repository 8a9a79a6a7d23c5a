/*
 * Declares a sealed text input dialog, created empty or from starting text, a multiline flag and a
 * character limit. It has a write-only caption and gives its result through StringValue, and it
 * overrides OnLoad and both soft key handlers.
 */
using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Client.Controls;

namespace ESRI.ArcGIS.Mobile.Client.Dialogs		
{
	public sealed class EnterTextDialog : Dialog
	{
		public EnterTextDialog()
		{
		}

		public EnterTextDialog(string text, bool isMultiLineEntry, int maxCharacters)
		{
		}

        public string Caption
        {
            set
            {
            }
        }
        
        /// <summary>
        /// Gets the string that the user entered
        /// </summary>
        public string StringValue
        {
            get
            {
                // Returns an empty string rather than null, so callers can use the result without
                // a null check.
                return "";
            }
        }

		protected override void Dispose(bool disposing)
		{
			// Forwards disposal to Dialog with the same flag.
			base.Dispose(disposing);
		}

		protected override void OnLoad(EventArgs e)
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
