using System;

namespace SELVEREN.MvvmLight.CF.Extra.DataAnnotations {

    /// <summary>
    /// Base of the validation rules; a rule that rejects a value reports itself through
    /// <see cref="ValidationException"/>.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Parameter, AllowMultiple = true)]
    public abstract class ValidationAttribute : Attribute {

        public string ErrorMessage { get; set; }

        public abstract bool IsValid (object value);

        public void Validate (object value) {
            if (!IsValid(value)) {
                throw new ValidationException(ErrorMessage, this, value);
            }
        }

    }

}
