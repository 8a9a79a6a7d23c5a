/*
 * Event arguments carrying a single ProjectSyncChecked flag, fixed when the arguments are created.
 */
using System;

namespace SELVEREN.Aspect.Desktop
{
    public class ItemsListChangedEventArgs : EventArgs
    {
        public ItemsListChangedEventArgs(bool projectSyncChecked)
        {
            ProjectSyncChecked = projectSyncChecked;
        }

        public bool ProjectSyncChecked { get; private set; }
    }
}
