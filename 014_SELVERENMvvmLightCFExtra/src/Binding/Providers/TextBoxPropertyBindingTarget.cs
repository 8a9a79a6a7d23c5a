/*
 * Binds a string value to a TextBox's Text. Every TextChanged pushes the full text into the
 * binding, SyncTargetValue writes values back, and validation errors go to an optional callback.
 */
using System;
using System.Windows.Forms;

namespace SELVEREN.MvvmLight.CF.Extra.Binding.Providers
{
    public class TextBoxPropertyBindingTarget : PropertyBindingTarget<string>
    {
        private readonly TextBox _textBox;
        private readonly Action<string> _validationErrorAction;

        public TextBoxPropertyBindingTarget(TextBox textBox, BindingMode bindingMode)
            : this(textBox, null, bindingMode) { }

        /// <summary>
        /// The base receives true only when a validation callback is supplied. The two-argument
        /// constructor passes null, so that path gives false.
        /// </summary>
        public TextBoxPropertyBindingTarget(TextBox textBox, Action<string> validationErrorAction, BindingMode bindingMode)
            : base(bindingMode, validationErrorAction != null)
        {
            if (textBox == null)
                throw new ArgumentNullException("textBox");

            _textBox = textBox;
            _validationErrorAction = validationErrorAction;
            _textBox.TextChanged += OnTextBoxTextChanged;
        }

        private void OnTextBoxTextChanged(object sender, EventArgs e)
        {
            SetValueFromTarget(_textBox.Text);
        }

        /// <summary>
        /// Without a callback, validation errors are dropped.
        /// </summary>
        public override void HandleValidationError(string validationError)
        {
            if (_validationErrorAction != null)
            {
                _validationErrorAction(validationError);
            }
        }

        /// <summary>
        /// BindingForm.DetachViewModel calls this for each registered target, which removes the
        /// TextChanged handler.
        /// </summary>
        public override void DetachBinding()
        {
            _textBox.TextChanged -= OnTextBoxTextChanged;
        }

        protected override void SyncTargetValue(string value)
        {
            _textBox.Text = value;
        }

        protected override string GetCurrentTargetValue()
        {
            return _textBox.Text;
        }
    }
}
