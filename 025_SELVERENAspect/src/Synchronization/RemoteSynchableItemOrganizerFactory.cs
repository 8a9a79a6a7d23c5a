/*
 * Picks the remote organizer for a sync item type by matching the type exactly.
 */
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.MobileBridge.MobileDevice;

namespace SELVEREN.Aspect.Synchronization {
    public class RemoteSynchableItemOrganizerFactory {
        public static RemoteSynchableItemOrganizer<T> GetRemoteOrganizer<T>(IMobileDevice mobileDevice) where T : SynchableItemInfo {
            // Only ProjectInfo and CatalogInfo themselves are recognised; any other type,
            // including a subclass of either one, ends in NotSupportedException.
            if (typeof(T) == typeof(ProjectInfo))
                return new RemoteProjectOrganizer(mobileDevice) as RemoteSynchableItemOrganizer<T>;
            if (typeof(T) == typeof(CatalogInfo))
                return new RemoteCatalogOrganizer(mobileDevice) as RemoteSynchableItemOrganizer<T>;

            throw new System.NotSupportedException("The specified type is not supported.");
        }
    }
}
