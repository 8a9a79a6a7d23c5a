/*
 * Contract shared by bindings: a change event, an identifier, validation and trigger registration.
 * BindingForm calls Validate from ValidateBindings and treats BindingChanged as a requery signal.
 */
using System;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
	/// <summary>
	/// Interface for all binding types.
	/// </summary>
	public interface IBinding : IDetachableBinding
	{
        event EventHandler<BindingChangedEventArgs> BindingChanged;

		Guid BindingId { get; }
        void AddTrigger(MultiPropertyTrigger multiTrigger, object value);
		void Validate();
	}
	
	public interface IBinding<T> : IBinding
	{
		void AddTrigger(PropertyTrigger<T> trigger);
	}
}
