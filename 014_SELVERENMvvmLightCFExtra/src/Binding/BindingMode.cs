namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// OneWay pushes source values to the control only; TwoWay also writes control changes back;
    /// OneWayToSource only writes control changes back.
    /// </summary>
    public enum BindingMode
    {
        OneWay,
        TwoWay,
        OneWayToSource
    }
}
