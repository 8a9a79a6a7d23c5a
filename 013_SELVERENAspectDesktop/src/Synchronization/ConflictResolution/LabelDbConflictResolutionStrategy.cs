using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.Text;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using Microsoft.Synchronization.Data;

namespace SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution
{
    /// <summary>
    /// Determines resolution action to take when a conflict occurs during synchronization of SQL CE project databases
    /// </summary>
    public class LabelDbConflictResolutionStrategy : PromptingDbConflictResolutionStrategy<SqlCeProjectStorage>
    {
        #region Overrides of PromptingDbConflictResolutionStrategy<SqlCeProjectStorage>

        /// <summary>
        /// Gets the conflict resolution action.
        /// </summary>
        /// <param name="localChange">Change being applied from the local project (note: localChange is read-only the desktop; read/write on mobile).</param>
        /// <param name="localProject">Local project to which the change will be applied if the DataChangedResolutionDesktopWins returned.</param>
        /// <param name="remoteChange">Remote change to be applied.</param>
        /// <param name="remoteProject">Remote project to which the change will be written </param>
        /// <param name="conflictType">Reason a conflict occurred.</param>
        public override ApplyAction? GetConflictResolutionAction(DataTable localChange, SqlCeProjectStorage localProject, DataTable remoteChange, SqlCeProjectStorage remoteProject, DbConflictType conflictType)
		{
            // Only update-versus-update conflicts can prompt the user; every other conflict type
            // continues with the default action.
            switch (conflictType)
            {
                case DbConflictType.LocalUpdateRemoteUpdate:
                    return GetConflictResolutionForLocalUpdateRemoteUpdate(localChange, remoteChange);
            }

            return ApplyAction.Continue;
		}

        /// <summary>
        /// Determines and gets the resolution for a local update conflicting with a remote update.
        /// </summary>
        /// <param name="localChange">The local change.</param>
        /// <param name="remoteChange">The remote change.</param>
        /// <returns>The apply action to take.</returns>
        private ApplyAction? GetConflictResolutionForLocalUpdateRemoteUpdate(DataTable localChange, DataTable remoteChange)
        {
            // Only the first row's Text column is compared, so each change table is expected to
            // hold one label row.
            var localText = localChange.Rows[0]["Text"];
            var remoteText = remoteChange.Rows[0]["Text"];

            // Equals on the boxed values treats two DBNull values as equal and compares strings by
            // value, so edits that leave the text identical never prompt.
            if (!Equals(localText, remoteText))
            {
	            string message = GetMessageForLocalUpdateRemoteUpdate(localChange, remoteChange);
	            return PromptForResolution(message);
            }

            return ApplyAction.Continue;
        }

        /// <summary>
        /// Builds the prompt text shown to the user, listing the mobile value before the desktop
        /// value.
        /// </summary>
        private string GetMessageForLocalUpdateRemoteUpdate(DataTable localChange, DataTable remoteChange)
        {
	        StringBuilder sb = new StringBuilder();
	        sb.AppendLine("A part label was changed on both the desktop and mobile device.");
	        sb.AppendLine();

	        sb.AppendLine(string.Format("Mobile Label Value: {0}", remoteChange.Rows[0]["Text"]));
	        sb.AppendLine(string.Format("Desktop Label Value: {0}", localChange.Rows[0]["Text"]));

	        return sb.ToString();
        }

        #endregion
	}
}
