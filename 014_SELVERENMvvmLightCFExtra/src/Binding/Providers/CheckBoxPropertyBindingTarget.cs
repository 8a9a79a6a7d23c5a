/*
 * Binds a bool value to a CheckBox's Checked state. CheckStateChanged pushes the new state into
 * the binding through SetValueFromTarget, and SyncTargetValue writes values back to the box.
 */
using System;
using System.Windows.Forms;

namespace SELVEREN.MvvmLight.CF.Extra.Binding.Providers
{
    public class CheckBoxPropertyBindingTarget : PropertyBindingTarget<bool>
    {
        private readonly CheckBox _checkBox;

        public CheckBoxPropertyBindingTarget(CheckBox checkBox, BindingMode bindingMode)
            : base(bindingMode, false)
        {
            if (checkBox == null)
                throw new ArgumentNullException("checkBox");

            _checkBox = checkBox;
            _checkBox.CheckStateChanged += OnCheckStateChanged;
        }

        public override void DetachBinding()
        {
            _checkBox.CheckStateChanged -= OnCheckStateChanged;
        }

        /// <summary>
        /// Validation errors are discarded for check boxes.
        /// </summary>
        public override void HandleValidationError(string validationError) { }

        /// <summary>
        /// Setting Checked to a different value raises CheckStateChanged, so a value pushed to the
        /// box also comes back through OnCheckStateChanged.
        /// </summary>
        protected override void SyncTargetValue(bool value)
        {
            _checkBox.Checked = value;
        }

        protected override bool GetCurrentTargetValue()
        {
            return _checkBox.Checked;
        }

        private void OnCheckStateChanged(object sender, EventArgs e)
        {
            SetValueFromTarget(_checkBox.Checked);
        }
    }
}
