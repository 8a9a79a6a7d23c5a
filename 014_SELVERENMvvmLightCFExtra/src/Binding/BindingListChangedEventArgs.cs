using System;
using System.ComponentModel;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
	/// <summary>
	/// Event arguments for indicating what property has changed for a bound 
	/// binding list.
	/// </summary>
	public class BindingListChangedEventArgs : EventArgs
	{
        /// <summary>
        /// Initializes a new instance of <see cref="BindingListChangedEventArgs"/>.
        /// </summary>
        /// <param name="list">The list in question</param>
        /// <param name="args">Specifics about the change.</param>
		public BindingListChangedEventArgs(IBindingList list, ListChangedEventArgs args)
		{
			// Both arguments are required; null throws even for the synthetic Reset raised at
			// registration.
			if (list == null)
				throw new ArgumentNullException("list");

			if (args == null)
				throw new ArgumentNullException("args");

		    this.List = list;
		    this.ListChangedArgs = args;
		}
        
        /// <summary>
        /// Gets the specific information about how the list has changed.
        /// </summary>
        public ListChangedEventArgs ListChangedArgs { get; private set; }
        
        /// <summary>
        /// Gets the list that is changed.
        /// </summary>
        public IBindingList List { get; private set; }
	}
}
