namespace SELVEREN.Aspect.Projects {
    using System;
    using SELVEREN.Aspect.DataStorage;
    using SELVEREN.Aspect.Features;

    /// <summary>
    /// EventArgs that represent local project information.
    /// </summary>
    public class ProjectPartChangedEventArgs : EventArgs {
        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectPartChangedEventArgs"/> class.
        /// </summary>
        /// <param name="part">
        /// The part.
        /// </param>
        /// <param name="dataChangeType">
        /// Type of the data change.
        /// </param>
        public ProjectPartChangedEventArgs(SpatialFeature part, DataChangeType dataChangeType) {
            // Carries the changed feature and the kind of change to event handlers.
            Part = part;
            DataChangeType = dataChangeType;
        }

        /// <summary>
        /// Gets the type of the data change.
        /// </summary>
        /// <value>
        /// The type of the data change.
        /// </value>
        public DataChangeType DataChangeType { get; private set; }

        /// <summary>
        /// Gets the part.
        /// </summary>
        /// <value>
        /// The part.
        /// </value>
        public SpatialFeature Part { get; private set; }
    }
}
