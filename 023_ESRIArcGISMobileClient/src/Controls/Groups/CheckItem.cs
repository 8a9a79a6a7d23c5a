/*
 * Declares a TextItem with a check state, a CheckedChanged event and an OnActivated override,
 * built from text, an optional TextItemStyle and an initial checked value.
 */
using System;

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
	public class CheckItem : TextItem
	{
        public CheckItem(string text, bool isChecked)
		{
		}

		public CheckItem(string text, TextItemStyle style, bool isChecked)
		{
        }
        
		public bool Checked
		{
			set
			{
			}
		}

		public event EventHandler CheckedChanged;

		protected override void OnActivated()
		{
		}
	}
}
