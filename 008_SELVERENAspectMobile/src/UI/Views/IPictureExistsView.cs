using SELVEREN.Aspect.Features.Attributes;
using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the contract that must be fulfilled by the view.
    /// </summary>
    public interface IPictureExistsView : IUserNotifiable, IView
    {
        /// <summary>
        /// loads an image into the form.
        /// </summary>
        /// <param name="imageTag">The image tag data for the selected part.</param>
        void LoadImage(ImageAttribute imageTag);

        ///<summary>
        /// Closes the current view.
        ///</summary>  
        void Close();
    }
}
