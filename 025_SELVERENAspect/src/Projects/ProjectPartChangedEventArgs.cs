namespace SELVEREN.Aspect.Projects
{
    using System;
    using SELVEREN.Aspect.DataStorage;
    using SELVEREN.Aspect.Features;

    /// <summary>
    /// Provides data for the <see cref="ProjectStorage.ProjectPartChanged" /> event.
    /// </summary>
    public class ProjectPartChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Part is the feature that was changed, and dataChangeType says what kind of change it
        /// was.
        /// </summary>
        public ProjectPartChangedEventArgs(SpatialFeature part, DataChangeType dataChangeType)
        {
            // Both values are set only here and cannot be changed afterwards.
            this.Part = part;
            this.DataChangeType = dataChangeType;
        }

        #region Properties

        /// <summary>
        /// Gets the <see cref="DataChangeType" /> of the change that occurred.
        /// </summary>
        public DataChangeType DataChangeType { get; private set; }

        /// <summary>
        /// Gets the <see cref="ISpatialFeature" /> that was changed.
        /// </summary>
        public SpatialFeature Part { get; private set; }

        #endregion
    }
}
