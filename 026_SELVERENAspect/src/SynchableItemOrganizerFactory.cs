namespace SELVEREN.Aspect
{
    using System;
    using Common.Storage;
    using Features.Catalog;
    using Projects;

    /// <summary>
    /// Gets the corresponding SynchableOrganizer for the given type.
    /// </summary>
    public class SynchableItemOrganizerFactory
    {
        /// <summary>
        /// Gets a SynchableItemOrganizer given the type.
        /// </summary>
        /// <param name="fileProvider">The File provider for the ItemOrganizer to use.</param>
        /// <param name="directoryProvider">The File provider for the ItemOrganizer to use.</param>
        /// <returns>A SynchableItemOrganizer</returns>
        /// <exception cref="NotSupportedException">The type specified isn't currently supported.</exception>
        public static SynchableItemOrganizer<T> GetItemOrganizer<T>(IFile fileProvider, IDirectory directoryProvider) 
            where T : SynchableItemInfo
        {
            if (typeof(T) == typeof(ProjectInfo))
            {
                // The 'as' cast cannot fail here because T was just checked to be the exact type
                // the organizer serves.
                return new ProjectOrganizer(fileProvider, directoryProvider) as SynchableItemOrganizer<T>;
            }

            if (typeof(T) == typeof(CatalogInfo))
            {
                return new CatalogOrganizer(fileProvider, directoryProvider) as SynchableItemOrganizer<T>;
            }

            // Only ProjectInfo and CatalogInfo are matched by exact type; a subclass of either
            // still throws.
            throw new NotSupportedException("The specified type is not supported.");
        }
    }
}
