/*
 * Picks the organizer that matches a synchable item info type and passes the same file and
 * directory providers to it; any other type raises NotSupportedException.
 */
using System;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect
{
    public class SynchableItemOrganizerFactory
    {
        public static SynchableItemOrganizer<T> GetItemOrganizer<T>(SELVEREN.Common.Storage.IFile fileProvider, SELVEREN.Common.Storage.IDirectory directoryProvider) where T : SynchableItemInfo
        {
            // The type test is an exact match, so a subclass of ProjectInfo or CatalogInfo is not
            // supported.
            if (typeof(T) == typeof(ProjectInfo))
            {
                return new ProjectOrganizer(fileProvider, directoryProvider) as SynchableItemOrganizer<T>;
            }

            if (typeof(T) == typeof(CatalogInfo))
            {
                return new CatalogOrganizer(fileProvider, directoryProvider) as SynchableItemOrganizer<T>;
            }

            throw new NotSupportedException("The specified type is not supported.");
        }
    }
}
