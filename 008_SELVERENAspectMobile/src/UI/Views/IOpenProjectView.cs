using System.Collections.Generic;
using SELVEREN.Aspect.Projects;
using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the contract that must be fulfilled by the view.
    /// </summary>
    public interface IOpenProjectView : IUserNotifiable, IView
    {
        ///<summary>
        /// Closes the view.
        ///</summary>  
        void Close();

        ///<summary>
        /// Loads the list of projects found on the local device.
        ///</summary>  
        void LoadProjectFiles(IList<ProjectInfo> projectFiles);

        /// <summary>
        /// Clears all the UI for the currently selected project
        /// </summary>
        void ClearSelectedProject();
    }
}
