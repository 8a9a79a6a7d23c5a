/*
 * Declares a sealed dialog, created empty or with a starting DateTime, that returns its value
 * through DateTimeValue and takes a write-only caption.
 */
using System;

namespace ESRI.ArcGIS.Mobile.Client.Dialogs		
{
    public sealed class EnterDateDialog : Dialog
    {
        public EnterDateDialog()
        {
        }

		public EnterDateDialog(DateTime dt)
        {
        }

        public DateTime DateTimeValue
        {
            get
            {
                // new DateTime() equals DateTime.MinValue, with Ticks 0 and Kind Unspecified.
                return new DateTime();
            }
        }

        public string Caption
        {
            set
            {
            }
        }

        protected override void Dispose(bool disposing)
        {
            // Forwards disposal to Dialog with the same flag.
            base.Dispose(disposing);
        }
    }
}
