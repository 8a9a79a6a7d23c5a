using System;

namespace SELVEREN.Aspect.Projects
{
    /// <summary>
    /// This class contains the result of after a <see cref="ProjectInfo"/> has been changed.
    /// </summary>
    public class ProjectInfoChangedEventArgs: EventArgs
    {
        /// <summary>
        /// Creates a new instance of <see cref="ProjectInfoChangedEventArgs"/>.
        /// </summary>
        /// <param name="projectInfo">The new infomation about this project.</param>
        public ProjectInfoChangedEventArgs( ProjectInfo projectInfo )
        {
            // Only the new info is kept; there is no previous value to compare with.
            ProjectInfo = projectInfo;
        }

        /// <summary>
        /// Gets the project info.
        /// </summary>
        /// <remarks>
        /// It is not possible to tell the difference between the old project info and the new one.
        /// </remarks>
        public ProjectInfo ProjectInfo { get; private set; }
    }
}
