namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// Implementers must remove every event handler they attached, so a detached form or view model
    /// is no longer kept alive by those handlers.
    /// </summary>
    public interface IDetachableBinding
    {
        /// <summary>
        /// Detachs/removes any event handling code.
        /// </summary>
        void DetachBinding();
    }
}
