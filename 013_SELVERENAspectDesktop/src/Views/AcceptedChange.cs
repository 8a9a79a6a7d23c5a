namespace SELVEREN.Aspect.Desktop.Views
{
    /// <summary>
    /// The side whose change the user keeps in a synchronization conflict; None when the prompt
    /// was closed without a choice.
    /// </summary>
    public enum AcceptedChange
    {
        None,
        Desktop,
        Mobile,
    }
}
