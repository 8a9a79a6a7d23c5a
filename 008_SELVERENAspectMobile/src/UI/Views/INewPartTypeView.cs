using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the contract that must be fulfilled by the view.
    /// </summary>
    public interface INewPartTypeView : IUserNotifiable, IView
    {
        ///<summary>
        /// Close the form.
        ///</summary>  
        void CloseForm();
    }
}
