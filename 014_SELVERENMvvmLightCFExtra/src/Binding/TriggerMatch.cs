/*
 * Immutable pair of a binding and the value that MultiPropertyTrigger.CreateTrigger registers as
 * that binding's target.
 */
namespace SELVEREN.MvvmLight.CF.Extra.Binding {
    public class TriggerMatch {
        public TriggerMatch(IBinding binding, object value) {
            Binding = binding;
            Value = value;
        }

        public IBinding Binding { get; private set; }
        public object Value { get; private set; }
    }
}
