namespace Resco.Controls.AdvancedList
{
	using System;
	using System.Collections;
	using System.Windows.Forms;

	using SELVEREN.MvvmLight.CF.Extra.Binding;
	using SELVEREN.Aspect.Mobile.Binding.Providers;

	/// <summary>
	/// Contains <see cref="AdvancedList"/> extension methods.
	/// </summary>
	/// <seealso cref="AdvancedList"/>
	public static class AdvancedListExtensions
	{
		/// <summary>
		/// Specifies a <see cref="AdvancedList"/> property to bind to.
		/// </summary>
		/// <param name="advancedList">The target <see cref="AdvancedList"/> to bind to.</param>
		/// <param name="bindingForm">The <see cref="BindingForm"/> to open.</param>
		/// <param name="target">The target name of the property to bind to.</param>
		/// <param name="property">The name of the property to bind to.</param>
		/// <returns>A new <see cref="PropertyBinding{T}"/> for the property on the <see cref="AdvancedList"/>.</returns>
		/// <exception cref="ArgumentNullException">If <paramref name="advancedList"/> is <c>null</c>.</exception>
		public static PropertyBinding<object> BindToProperty(this AdvancedList advancedList, BindingForm bindingForm, string target, string property)
		{
			if (advancedList == null)
			{
				throw new ArgumentNullException("advancedList");
			}

			OneWayPropertyBindingTarget<object> bindingTarget = new OneWayPropertyBindingTarget<object>(advancedList, target);
			return bindingForm.BindToForm(bindingTarget, property);
		}

		/// <summary>
		/// Specifies a <see cref="AdvancedList"/> <see cref="AdvancedList.RowEntered"/> event to bind to.
		/// </summary>
		/// <param name="advancedList">The target <see cref="AdvancedList"/> to bind to.</param>
		/// <param name="bindingForm">The <see cref="BindingForm"/> to open.</param>
		/// <param name="property">The name of the property to bind to.</param>
		/// <returns>A new <see cref="CommandBinding"/> for the event on the <see cref="AdvancedList"/>.</returns>
		/// <exception cref="ArgumentNullException">If <paramref name="advancedList"/> is <c>null</c>.</exception>
		public static CommandBinding BindToRowEntered(this AdvancedList advancedList, BindingForm bindingForm, string property)
		{
			if (advancedList == null)
			{
				throw new ArgumentNullException("advancedList");
			}

			// The handler refreshes the list before running the command, then clears SelectedRow
			// afterwards so the same row can raise RowEntered again on the next tap.
			Func<Action, RowEnteredEventHandler> uiHandler = delegate(Action action)
			{
				return (sender, args) =>
						{
							advancedList.Refresh();
							action();

							advancedList.SelectedRow = null;
						};
			};

			// Subscription is passed as add and remove delegates so the binding owns attaching and
			// detaching the handler on the list.
			Action<RowEnteredEventHandler> addHandler = handler => advancedList.RowEntered += handler;
			Action<RowEnteredEventHandler> removeHandler = handler => advancedList.RowEntered -= handler;

			EventToCommandBinding<RowEnteredEventHandler> eventBinding = new EventToCommandBinding<RowEnteredEventHandler>(uiHandler, addHandler, removeHandler);

			// The binding is registered with the form before it is returned, so the caller
			// receives an already attached binding.
			bindingForm.BindToForm(eventBinding, property);

			return eventBinding;
		}

		/// <summary>
		/// Specifies a <see cref="AdvancedList"/> <see cref="AdvancedList.RowEntered"/> event to bind to.
		/// </summary>
		/// <typeparam name="T">The parameter type for event's handler.</typeparam>
		/// <param name="advancedList">The target <see cref="AdvancedList"/> to bind to.</param>
		/// <param name="bindingForm">The <see cref="BindingForm"/> to open.</param>
		/// <param name="property">The name of the property to bind to.</param>
		/// <returns>A new <see cref="CommandBinding{T}"/> for the event on the <see cref="AdvancedList"/>.</returns>
		/// <exception cref="ArgumentNullException">If <paramref name="advancedList"/> is <c>null</c>.</exception>
		public static CommandBinding<T> BindToRowEnteredWithRow<T>(this AdvancedList advancedList, BindingForm bindingForm, string property)
		{
			if (advancedList == null)
			{
				throw new ArgumentNullException("advancedList");
			}

			// Same refresh, run, deselect order as the parameterless RowEntered binding, but the
			// event arguments are forwarded so they can be converted into a row.
			Func<Action<RowEnteredEventArgs>, RowEnteredEventHandler> uiHandler = delegate(Action<RowEnteredEventArgs> handler)
			{
				return (sender, args) =>
						{
							advancedList.Refresh();
							handler(args);

							advancedList.SelectedRow = null;
						};
			};

			// Maps the event arguments to the row object by index into DataSource; a null argument
			// or a DataSource that is not an IList yields default(T).
			Func<RowEnteredEventArgs, T> convert = (args =>
			{
				if (args == null)
				{
					return default(T);
				}

				IList rows = advancedList.DataSource as IList;
				// RowIndex is used directly as an index into the list, so it must be within the
				// bounds of DataSource; the cast throws if the row is not a T.
				return (T)(rows != null ? rows[args.RowIndex] : default(T));
			});

			Action<RowEnteredEventHandler> addHandler = delegate(RowEnteredEventHandler h)
			{
				advancedList.RowEntered += h;
			};

			Action<RowEnteredEventHandler> removeHandler = delegate(RowEnteredEventHandler h)
			{
				advancedList.RowEntered -= h;
			};

			EventToCommandBinding<RowEnteredEventHandler, RowEnteredEventArgs, T> eventBinding = new EventToCommandBinding<RowEnteredEventHandler, RowEnteredEventArgs, T>(uiHandler, addHandler, removeHandler, convert);

			bindingForm.BindToForm(eventBinding, property);

			return eventBinding;
		}

		/// <summary>
		/// Specifies a <see cref="AdvancedList"/> <see cref="AdvancedList.SelectedRow"/> property to bind to.
		/// </summary>
		/// <typeparam name="T">The type of row being selected/deselected.</typeparam>
		/// <param name="advancedList">The target <see cref="AdvancedList"/> to bind to.</param>
		/// <param name="bindingForm">The <see cref="BindingForm"/> to open.</param>
		/// <param name="bindingMode">The <see cref="BindingMode"/> to use.</param>
		/// <param name="property">The name of the property to bind to.</param>
		/// <returns>A new <see cref="PropertyBinding{T}"/> for the property on the <see cref="AdvancedList"/>.</returns>
		/// <exception cref="ArgumentNullException">If <paramref name="advancedList"/> is <c>null</c>.</exception>
		public static PropertyBinding<T> BindToSelectedRow<T>(this AdvancedList advancedList, BindingForm bindingForm, BindingMode bindingMode, string property)
		{
			if (advancedList == null)
			{
				throw new ArgumentNullException("advancedList");
			}

			// The selected row target carries the binding mode, so two-way binding can write
			// selection changes back to the view model.
			AdvancedListSelectedRowPropertyBindingTarget<T> bindingTarget = new AdvancedListSelectedRowPropertyBindingTarget<T>(advancedList, bindingMode);
			return bindingForm.BindToForm(bindingTarget, property);
		}
	}
}
