/*
 * Exception for a failed validation. The three-argument constructor also records the
 * ValidationAttribute and the value that failed; the standard constructors leave both properties
 * null.
 */
using System;

namespace SELVEREN.MvvmLight.CF.Extra.DataAnnotations {

	[Serializable]
	public class ValidationException : Exception {

	    public ValidationException(string errorMessage, ValidationAttribute validatingAttribute, object value)
	        : base(errorMessage) {
	        Value = value;
	        ValidationAttribute = validatingAttribute;
	    }

	    public ValidationAttribute ValidationAttribute { get; private set; }
	    public object Value { get; private set; }

		public ValidationException () {
		}

		public ValidationException (string message) : base (message) {
		}

		public ValidationException (string message, Exception innerException) : base (message, innerException) {
		}

	}

}
