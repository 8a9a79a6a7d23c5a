namespace SELVEREN.Aspect.Desktop.Views
{
    /// <summary>
    /// A view shown in a lightbox; the lightbox host reaches its view model through DataContext.
    /// </summary>
    public interface ILightboxView
    {
        object DataContext { get; }
    }
}
