using System;

namespace ESRI.ArcGIS.Mobile.Client.Controls		
{
	public sealed class CheckListView : ExtendedListView
	{
        /// <summary>
        /// Initializes this instance of CheckListView.
        /// </summary>
        public CheckListView()
        {
        }

		/// <summary>
		/// The accessors keep no handlers, so check changes are not reported.
		/// </summary>
		public event EventHandler<ItemCheckedEventArgs> ItemCheckedChanged
		{
			add
			{
			}
			remove
			{
			}
		}

		/// <summary>
		/// Does not toggle the item's check state.
		/// </summary>
		protected override void OnItemActivated(EventArgs e)
		{

		}

		/// <summary>
		/// Check all items.
		/// </summary>
		public void CheckAll()
		{

		}

		/// <summary>
		/// Uncheck all items.
		/// </summary>
		public void UncheckAll()
		{

		}
	}
}
