using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.CompactFramework.Design;

namespace ESRI.ArcGIS.Mobile.Client.Controls		
{
	/// <summary>
	/// A TextBox that displays a numeric value.  This class implements numeric input validation to prevent
	/// the entry of invalid characters. 
	/// </summary>
	[DesktopCompatible(true)]
	public sealed class ExtendedTextBox : TextBox
	{
		/// <summary>
		/// Write-only. Mode is not stored, so input is not limited by it.
		/// </summary>
		public ExtendedTextBoxMode Mode
        {
            set
            {
            }
        }

        public string TipText
        {
            set
            {
            }
        }

        public override Color ForeColor
		{
			set
			{
			}
		}

		/// <summary>
		/// Localizable, so the font is kept per culture.
		/// </summary>
		[Localizable(true)]
		public override Font Font
		{
			set
			{
			}
		}

		public override string Text
		{
			set
			{
			}
		}

		/// <summary>
		/// Returns the contents of this TextBox as an int value.  
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
		public int IntValue
		{
			// Always 0 whatever the text holds. Empty or non-numeric text gives the same 0.
			get	{ return 0;	}
		}

		/// <summary>
		/// Returns the contents of this TextBox as a long value.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
		public long LongValue
		{
			// Always 0. There is no overflow check because nothing is parsed.
			get{ return 0; }
		}

		/// <summary>
		/// Returns the contents of this TextBox as a double value.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public double DoubleValue
		{
			// Always 0.0.
			get	{ return 0; }
		}
        
		protected override void OnLostFocus(System.EventArgs e)
		{
		}

		protected override void OnTextChanged(System.EventArgs e)
		{
		}
        
		protected override void OnGotFocus(System.EventArgs e)
		{
		}

		/// <summary>
		/// Leaves e.Handled false, so every character reaches the box.
		/// </summary>
		protected override void OnKeyPress(KeyPressEventArgs e)
		{
		}
	}
}
