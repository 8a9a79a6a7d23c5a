using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the contract that must be fulfilled by the view.
    /// </summary>
    public interface IAddUserPartView : IUserNotifiable, IView
    {
        /// <summary>
        /// Closes the current form.
        /// </summary>
        void CloseForm();

        /// <summary>
        /// Populates the part types list.
        /// </summary>
        void PopulatePartTypes();
    }
}
