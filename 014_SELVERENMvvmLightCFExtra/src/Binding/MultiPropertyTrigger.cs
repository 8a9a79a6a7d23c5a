/*
 * Fires one of two actions depending on whether several bindings hold their expected values at the
 * same time. CreateTrigger hands the trigger and each expected value to its binding, then enables
 * the trigger. After that, every RunTriggerOnValue call records the latest value for that binding
 * id and re-evaluates. The equal action runs only when every registered id has a current value
 * equal to its target; otherwise the unequal action runs, if one was given.
 */
using System;
using System.Collections.Generic;

namespace SELVEREN.MvvmLight.CF.Extra.Binding {
    public class MultiPropertyTrigger {
        /// <summary>
        /// Latest value reported for each binding id; ids that have no registered target are stored
        /// but never compared.
        /// </summary>
        private readonly Dictionary<Guid, object> _currentValues;
        private readonly Action _equalAction;
        private readonly Dictionary<Guid, object> _targetValues;
        private readonly Action _unEqualAction;

        /// <summary>
        /// Until EnableTrigger is called, RunTriggerOnValue only records values, so calls made
        /// during setup cannot fire the actions on a partial picture.
        /// </summary>
        private bool _enabled;

        private MultiPropertyTrigger(Action equalAction, Action unEqualAction) {
            _equalAction = equalAction;
            _unEqualAction = unEqualAction;
            _currentValues = new Dictionary<Guid, object>();
            _targetValues = new Dictionary<Guid, object>();
        }

        public static void CreateTrigger(Action equalAction, Action unEqualAction, params TriggerMatch[] triggerMatches) {
            if (triggerMatches == null) {
                throw new ArgumentNullException("triggerMatches");
            }
            var trigger = new MultiPropertyTrigger(equalAction, unEqualAction);
            foreach (TriggerMatch tm in triggerMatches) {
                tm.Binding.AddTrigger(trigger, tm.Value);
            }
            // Evaluates once immediately, so the actions reflect the values already recorded.
            trigger.EnableTrigger();
        }

        public static void CreateTrigger(Action equalAction, params TriggerMatch[] triggerMatches) {
            CreateTrigger(equalAction, null, triggerMatches);
        }

        public void EnableTrigger() {
            _enabled = true;
            RunTrigger();
        }

        public void RegisterTrigger(Guid bindingId, object value) {
            // Each binding id may hold only one target per trigger; a second registration throws.
            if (_targetValues.ContainsKey(bindingId)) {
                throw new InvalidOperationException("The binding is already register with the multi trigger.");
            }
            _targetValues.Add(bindingId, value);
        }

        public void RunTriggerOnValue(Guid bindingId, object value) {
            if (_currentValues.ContainsKey(bindingId)) {
                _currentValues[bindingId] = value;
            } else {
                _currentValues.Add(bindingId, value);
            }

            if (_enabled) {
                RunTrigger();
            }
        }

        /// <summary>
        /// Comparison uses object.Equals, so boxed values of the same type compare by value: a
        /// target of 1 matches a current 1, but a long 1L does not match an int 1. With no targets
        /// registered the loop is empty and the equal action runs.
        /// </summary>
        private void RunTrigger() {
            foreach (Guid g in _targetValues.Keys) {
                if (!_currentValues.ContainsKey(g) || !Equals(_currentValues[g], _targetValues[g])) {
                    if (_unEqualAction != null) {
                        _unEqualAction();
                    }
                    return;
                }
            }
            if (_equalAction != null) {
                _equalAction();
            }
        }
    }
}
