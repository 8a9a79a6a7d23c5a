using System;
using SELVEREN.MvvmLight.CF.Extra.Binding;

// ReSharper disable CheckNamespace
namespace Resco.Controls.OutlookControls
// ReSharper restore CheckNamespace
{
	/// <summary>
	/// Extensions that bind Resco image button clicks to commands and tie the binding to a form
	/// property.
	/// </summary>
	public static class OutlookControlsExtensions
	{
		/// <summary>
		/// Binds the click event of an <see cref="OutlookControls.ImageButton"/> to a command
		/// and synchronizes its function by the given form.
		/// </summary>
		/// <param name="imageButton">The <see cref="ImageButton"/>.</param>
		/// <param name="form">The <see cref="BindingForm"/> to synchronize the function of the
		///     <see cref="OutlookControls.ImageButton"/> by.</param>
		/// <param name="property">The property to synchronize the function of the
		///     <see cref="OutlookControls.ImageButton"/> by.</param>
		/// <returns>An <see cref="EventToCommandBinding{T}"/> which handles the event logic with
		/// the command.</returns>
		public static CommandBinding BindClick(this ImageButton imageButton, BindingForm form, string property)
		{
			if(imageButton == null) throw new ArgumentNullException("imageButton");


			// The command action is wrapped in an EventHandler that ignores sender and args, so
			// this binding passes no parameter.
			Func<Action,EventHandler> transformHandler = action =>
			                                             	new EventHandler((sender, args) => action());

			// Subscribe and unsubscribe take the same handler instance from the binding, so -=
			// removes exactly what += added.
			Action<EventHandler> subscribeHandler = h => imageButton.Click += h;
			Action<EventHandler> unsubscribeHandler = h => imageButton.Click -= h;

			// The command's can-execute state drives Enabled, so the button is disabled while the
			// command cannot run.
			Action<bool> canExecuteHandler = can => imageButton.Enabled = can;

			var binding = new EventToCommandBinding<EventHandler>(transformHandler, subscribeHandler,
			                                                      unsubscribeHandler, canExecuteHandler);
			
			// Registers the binding with the form under the given property so the form controls
			// its lifetime and function.
			BindingForm.BindToForm(form, binding, property);

			return binding;
		}

		

		/// <summary>
		/// Binds the click event of an <see cref="OutlookControls.ImageButton"/> to a command
		/// and synchronizes its function by the given form.
		/// </summary>
		/// <typeparam name="T">The type of the parameter which is passed to the command.</typeparam>
		/// <param name="imageButton">The <see cref="ImageButton"/>.</param>
		/// <param name="parameterFunc">A function object which transforms the event arguments to
		///     the command.</param>
		/// <param name="form">The <see cref="BindingForm"/> to synchronize the function of the
		///     <see cref="OutlookControls.ImageButton"/> by.</param>
		/// <param name="property">The property to synchronize the function of the
		///     <see cref="OutlookControls.ImageButton"/> by.</param>
		/// <returns>An <see cref="EventToCommandBinding{T}"/> which handles the event logic with
		/// the command.</returns>
		public static CommandBinding<T> BindClickWithParameter<T>(this ImageButton imageButton,
		                                                          Func<T> parameterFunc,
		                                                          BindingForm form, string property)
		{
			if(imageButton == null) throw new ArgumentNullException("imageButton");

			// The event args are dropped. The parameter comes from parameterFunc at click time, so
			// it reflects state when clicked rather than when bound.
			Func<EventArgs, T> argsFunc = args => parameterFunc();
			// Unlike BindClick, the args are forwarded to the action so the binding can run them
			// through argsFunc.
			Func<Action<EventArgs>, EventHandler> transformHandler = action =>
				new EventHandler((sender, args) => action(args));

			Action<EventHandler> subscribeHandler = h => imageButton.Click += h;
			Action<EventHandler> unsubscribeHandler = h => imageButton.Click -= h;

			Action<bool> canExecuteHandler = can => imageButton.Enabled = can;

			var binding = new EventToCommandBinding<EventHandler, EventArgs, T>(transformHandler, subscribeHandler,
			                                                                    unsubscribeHandler, canExecuteHandler,
			                                                                    argsFunc);
			BindingForm.BindToForm(form, binding, property);

			return binding;
		}

		#region Private Methods

		private static EventHandler AsEventHandler<T>(Action<EventArgs> action)
		{
			return new EventHandler((sender, args) => action(args));
		}

		#endregion
	}
}
