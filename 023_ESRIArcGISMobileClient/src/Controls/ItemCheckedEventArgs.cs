/*
 * Declares event data for a checked-state change that exposes the affected CheckListItem, which is
 * null here.
 */
using System;

namespace ESRI.ArcGIS.Mobile.Client.Controls
{
    public class ItemCheckedEventArgs : EventArgs
    {
		public CheckListItem CheckListItem
		{
			get
			{
				return null;
			}
		}
    }
}
