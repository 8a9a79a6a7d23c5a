namespace C1.WPF.TreeView
{
	/// <summary>
	/// Provides data for the <see cref="C1TreeView.SelectionChanging" /> event.
	/// </summary>
	public class SelectionChangingEventArgs : System.Windows.Controls.SelectionChangedEventArgs
	{
		/// <summary>
		/// Reuses the routed event of Selector.SelectionChanged, so the args carry the pending
		/// removed and added items before they are applied.
		/// </summary>
		internal SelectionChangingEventArgs(System.Collections.IList removedItems, System.Collections.IList addedItems) :
			base(System.Windows.Controls.Primitives.Selector.SelectionChangedEvent, removedItems, addedItems)
		{
			// A pending change goes ahead unless a handler sets this to true.
			Cancel = false;
		}

		/// <summary>
		/// Gets or sets a value indicating whether to cancel the pending action.
		/// </summary>
		public bool Cancel
		{
			get;
			set;
		}
	}

	/// <summary>
	/// Provides data for the <see cref="FlexGridTree.AutoSearchBufferChanged"/> event.
	/// </summary>
	public class AutoSearchBufferChangedEventArgs: System.EventArgs
	{
		/// <summary>
		/// Starts null, but the constructor always fills it with an empty list, so handlers can add
		/// positions without a null check. The setter can still replace it with null.
		/// </summary>
		private System.Collections.Generic.List<int> _indexes;
		private string _searchBuffer;

		/// <summary>
		/// Gets or sets index list.
		/// </summary>
		public System.Collections.Generic.List<int> Indexes
		{
			get
			{
				return this._indexes;
			}
			set
			{
				this._indexes = value;
			}
		}

		/// <summary>
		/// Gets the search buffer.
		/// </summary>
		public string SearchBuffer
		{
			get
			{
				return this._searchBuffer;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="AutoSearchBufferChangedEventArgs" /> class.
		/// </summary>
		/// <param name="searchBuffer">Search key.</param>
		internal AutoSearchBufferChangedEventArgs(string searchBuffer)
		{
			// This check always passes, since no field initializer runs first.
			if (this._indexes == null)
			{
				this._indexes = new System.Collections.Generic.List<int>();
			}

			this._searchBuffer = searchBuffer;
		}
	}
}
