/*
 * Compares each reported value with a fixed target using object.Equals. It runs the equal action
 * on a match and the not-equal action otherwise; either action may be null, and then that outcome
 * does nothing.
 */
using System;

namespace SELVEREN.MvvmLight.CF.Extra.Binding {
    public class PropertyTrigger<T> {
        private readonly T _value;
        private readonly Action _equalAction;
        private readonly Action _notEqualAction;

        public PropertyTrigger(T value, Action equalAction) : this(value, equalAction, null) {}

        public PropertyTrigger(T value, Action equalAction, Action notEqualAction) {
            _value = value;
            _equalAction = equalAction;
            _notEqualAction = notEqualAction;
        }

        public void RunTriggerOnValue(T value) {
            // A match with no equal action falls through; the second test then fails, so nothing
            // runs.
            if (_equalAction != null && Equals(value, _value)) {
                _equalAction();
                return;
            }
            if (_notEqualAction != null && !Equals(value, _value)) {
                _notEqualAction();
            }
        }
    }
}
