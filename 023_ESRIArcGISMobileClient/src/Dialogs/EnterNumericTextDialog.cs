using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Client.Controls;

namespace ESRI.ArcGIS.Mobile.Client.Dialogs		
{
	public sealed class EnterNumericTextDialog : Dialog
	{
		public EnterNumericTextDialog()
		{
		}

		/// <summary>
		/// The range, starting value and allowFloats are not kept, so no bounds are enforced.
		/// </summary>
		public EnterNumericTextDialog(double minVal, double maxVal, object startingValue, bool allowFloats)
		{
		}

		public EnterNumericTextDialog(object startingValue)
		{
		}

        public string Caption
        {
            set { }
        }
        
        /// <summary>
        /// Gets the double that the user entered
        /// </summary>
        public double DoubleValue
        {
            // The numeric getters all return 0 whatever was typed.
            get { return 0; }
        }
        
        /// <summary>
        /// Gets the int that the user entered
        /// </summary>
        public int IntValue
        {
            get { return 0; }
        }

        /// <summary>
        /// Gets the long that the user entered
        /// </summary>
        public long LongValue
        {
            get { return 0; }
        }
        
		/// <summary>
		/// Gets the text that the user entered
		/// </summary>
		public string StringValue
		{
			get
			{
				// Returns string.Empty, unlike the 0 from the numeric getters.
				return string.Empty;
            }
		}

		protected override void OnLoad(EventArgs e)
		{
		}

		protected override void LeftSoftKeyClick(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// Does not close the dialog.
		/// </summary>
		protected override void RightSoftKeyClick(object sender, EventArgs e)
		{
		}

		protected override void Dispose(bool disposing)
		{
			base.Dispose(disposing);
		}
	}
}
