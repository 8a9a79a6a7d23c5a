/*
 * Decides how to apply a sync conflict on one feature row, asking the user through the inherited
 * prompt when needed. The feature key comes from the conflicting row. The key looks up a label in
 * the local project first and the remote project second, and the label names the part in the
 * message. The conflict type chooses the message. Update-versus-update conflicts prompt only when
 * the geometries differ. Any other conflict type continues without asking.
 */
using System;
using System.Data;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Synchronization.ConflictResolution;
using Microsoft.Synchronization.Data;
using System.Text;
using ESRI.ArcGIS.Mobile.Geometries;
using Geometry = ESRI.ArcGIS.Mobile.Geometries.Geometry;

namespace SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution
{
    /// <summary>
    /// Prompts the user for a resolution on a per-part (i.e., per feature/attributes) basis.
    /// </summary>
    public class PartDbConflictResolutionStrategy : PromptingDbConflictResolutionStrategy<SqlCeProjectStorage>
    {
        public override ApplyAction? GetConflictResolutionAction(DataTable localChange, SqlCeProjectStorage localProject, DataTable remoteChange, SqlCeProjectStorage remoteProject, DbConflictType conflictType)
        {
            // Only the first row of each change table is read, and the Id and ClientId columns
            // must hold an int and a Guid or the casts throw.
            int localId = (int)localChange.Rows[0]["Id"];
            Guid localClientId = (Guid)localChange.Rows[0]["ClientId"];
            Key key = new Key(localId, localClientId);

            FeatureLabel label = localProject.GetFeatureLabel(key);
            // This stays empty when neither project has a non-empty label, so the message then
            // shows empty quotes.
            var fieldId = string.Empty;
            if (label != null && !string.IsNullOrEmpty(label.Text))
            {
                fieldId = label.Text;
            }
            else
            {
                // The remote project is consulted only when the local label is missing or has
                // empty text.
                label = remoteProject.GetFeatureLabel(key);
                if (label != null && !string.IsNullOrEmpty(label.Text))
                {
                    fieldId = label.Text;
                }
            }

            switch (conflictType)
            {
                case DbConflictType.LocalUpdateRemoteUpdate:
                    return GetConflictResolutionForLocalUpdateRemoteUpdate(fieldId, localChange, remoteChange);

                case DbConflictType.LocalDeleteRemoteUpdate:
                    return GetConflictResolutionForLocalDeleteRemoteUpdate(fieldId);

                case DbConflictType.LocalUpdateRemoteDelete:
                    return GetConflictResolutionForLocalUpdateRemoteDelete(fieldId);

                // Conflict types not listed above, such as LocalInsertRemoteInsert, are continued
                // without asking.
                default:
                    return ApplyAction.Continue;
            }
        }

        private ApplyAction? GetConflictResolutionForLocalDeleteRemoteUpdate(string partLabel)
        {
            StringBuilder sb = new StringBuilder();
            // Here local means the desktop and remote means the mobile device.
            sb.AppendLine(string.Format("The part with label \"{0}\" was deleted on the desktop and moved on the mobile device.", partLabel));
            sb.AppendLine();

            string message = sb.ToString();

            // The result is whatever the prompt gives: null when the user makes no choice,
            // RetryWithForceWrite for the mobile change, or Continue for the desktop one.
            return PromptForResolution(message);
        }

        private ApplyAction? GetConflictResolutionForLocalUpdateRemoteDelete(string partLabel)
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendLine(string.Format("The part with label \"{0}\" was deleted on the mobile device and moved on the desktop.", partLabel));
            sb.AppendLine();

            string message = sb.ToString();

            return PromptForResolution(message);
        }

        private ApplyAction? GetConflictResolutionForLocalUpdateRemoteUpdate(string partLabel, DataTable localChange, DataTable remoteChange)
        {
            // The "as" cast gives null when the column holds DBNull or anything other than a byte
            // array.
            var remoteGeometryAsByteArray = remoteChange.Rows[0]["Geometry"] as byte[];
            var localGeometryAsByteArray = localChange.Rows[0]["Geometry"] as byte[];

            bool geometriesAreNotEqual;
            // Both shapes must be present to compare them; if either is missing, they count as
            // different and the user is asked.
            if (remoteGeometryAsByteArray != null && localGeometryAsByteArray != null)
            {
                // Both byte arrays are parsed as Esri shapes, and EquivalentTo decides whether
                // they match.
                var remoteGeometry = Geometry.CreateFromEsriShape(remoteGeometryAsByteArray);
                var localGeometry = Geometry.CreateFromEsriShape(localGeometryAsByteArray);

                geometriesAreNotEqual = !remoteGeometry.EquivalentTo(localGeometry);
            }
            else
            {
                geometriesAreNotEqual = true;
            }
            if (geometriesAreNotEqual)
            {
                StringBuilder sb = new StringBuilder();
                sb.AppendLine(string.Format("The part with label \"{0}\" had its geometry changed on both the desktop and mobile device.", partLabel));
                sb.AppendLine();

                string message = sb.ToString();

                return PromptForResolution(message);
            }
            // Only the Geometry column is compared, so equal geometries continue with no prompt
            // even if other columns differ.
            return ApplyAction.Continue;
        }
    }
}
