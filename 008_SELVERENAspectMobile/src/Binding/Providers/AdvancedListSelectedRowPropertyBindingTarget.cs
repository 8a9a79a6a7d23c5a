/*
 * Binds a value of type T to the selected row of a Resco AdvancedList, in one direction only, from
 * the bound value to the list. When the value changes, SyncTargetValue finds the value's position
 * in the list's DataSource and selects the data row at that position on the control's thread.
 * Reading back always gives default(T). The constructor subscribes to RowSelect and DetachBinding
 * unsubscribes that handler.
 */
using System;
using System.Collections;
using SELVEREN.MvvmLight.CF.Extra.Binding;
using Resco.Controls.AdvancedList;

namespace SELVEREN.Aspect.Mobile.Binding.Providers
{
    public class AdvancedListSelectedRowPropertyBindingTarget<T> : PropertyBindingTarget<T>
    {
        #region Instance Fields

        private readonly AdvancedList _advancedList;
        private bool _internallySettingValue;

        #endregion

        #region Constructors

        /// <summary>
        /// A null list throws ArgumentNullException before any handler is attached.
        /// </summary>
        public AdvancedListSelectedRowPropertyBindingTarget(AdvancedList advancedList, BindingMode bindingMode) : base(bindingMode, false)
        {
            if (advancedList == null)
            {
                throw new ArgumentNullException("advancedList");
            }

            _advancedList = advancedList;
            AttachBinding();
        }

        #endregion

        #region Overrides of PropertyBindingTarget<T>

        public override void DetachBinding()
        {
            _advancedList.RowSelect -= WhenRowIsSelected;
        }

        /// <summary>
        /// Validation errors are ignored; the list shows nothing for them.
        /// </summary>
        public override void HandleValidationError(string validationError)
        {
        }

        protected override void SyncTargetValue(T value)
        {
            // BeginInvoke queues the work on the control's thread, so this method returns before
            // the selection actually changes.
            _advancedList.BeginInvoke((Action)(() =>
                                                   {
                                                       // DataSource must implement IList or the cast
                                                       // throws; the row at the same index in DataRows is
                                                       // assumed to match, e.g. a value at DataSource index
                                                       // 3 selects DataRows[3].
                                                       var index = ((IList)_advancedList.DataSource).IndexOf(value);
                                                       // A value not in the list gives index -1, which
                                                       // clears the selection instead of indexing out of
                                                       // range.
                                                       _advancedList.SelectedRow = index < 0
                                                                                       ? null
                                                                                       : _advancedList.DataRows[index];
                                                   }));
        }

        protected override T GetCurrentTargetValue()
        {
            // We don't allow backward syncing.
            return default(T);
        }

        #endregion

        #region Instance Methods

        private void AttachBinding()
        {
            _advancedList.RowSelect += WhenRowIsSelected;
        }

        private void WhenRowIsSelected(object sender, RowEventArgs e)
        {
            if (_internallySettingValue)
            {
                _internallySettingValue = false;
                return;
            }
        }

        #endregion
    }
}
