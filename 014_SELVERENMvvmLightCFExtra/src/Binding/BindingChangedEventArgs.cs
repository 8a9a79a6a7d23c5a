using System;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
	/// <summary>
	/// Event arguments for the IBinding's BindingChanged event.
	/// </summary>
	public class BindingChangedEventArgs : EventArgs
	{
		/// <summary>
		/// Value is boxed and may be null.
		/// </summary>
		public BindingChangedEventArgs(object value)
		{
			this.Value = value;
		}

		public object Value { get; private set; }
	}
}
