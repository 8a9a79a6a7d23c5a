namespace SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution
{
  using System;
  using System.Data;
  using System.Text;

  using SELVEREN.Aspect.DataStorage;
  using SELVEREN.Aspect.DataStorage.SqlCe.Project;

  using Microsoft.Synchronization.Data;

  /// <summary>
  /// Resolves DataTag table conflicts
  /// </summary>
  public class DataTagDbConflictResolutionStrategy : PromptingDbConflictResolutionStrategy<SqlCeProjectStorage>
  {
    #region Methods

    /// <summary>
    /// Only the first row of each table is looked at, and it must have PartId and PartClientId, or
    /// the casts throw. Conflicts other than update-on-both-sides go ahead without asking the user.
    /// </summary>
    public override ApplyAction? GetConflictResolutionAction(DataTable localChange, SqlCeProjectStorage localProject,
                                                             DataTable remoteChange, SqlCeProjectStorage remoteProject,
                                                             DbConflictType conflictType)
    {
      // Get the part for which this attribute is associated with
      var partId = (int) localChange.Rows[0]["PartId"];
      var clientId = (Guid) localChange.Rows[0]["PartClientId"];
      var partKey = new Key(partId, clientId);
      var partLabel = localProject.GetFeatureLabel(partKey);
      // A part with no label is shown in the messages as an empty label.
      string partLabelName = (partLabel != null) ? partLabel.Text : string.Empty;

      // Get the appropriate resolution action based on the type of conflict
      switch (conflictType)
      {
        case DbConflictType.LocalUpdateRemoteUpdate:
          return GetConflictResolutionForLocalUpdateRemoteUpdate(partLabelName, localChange, remoteChange);
      }

      // Otherwise return the default resolution action
      return ApplyAction.Continue;
    }

    /// <summary>
    /// Image and Label Position conflicts always go ahead without a prompt. For other attributes
    /// the user is asked only when the two values differ, and Equals compares the boxed cell
    /// values.
    /// </summary>
    private ApplyAction? GetConflictResolutionForLocalUpdateRemoteUpdate(string partLabel, DataTable localChange,
                                                                         DataTable remoteChange)
    {
      string attributeName = (string) localChange.Rows[0]["Name"];

      if (attributeName.Equals("Image") || attributeName.Equals("Label Position"))
      {
        return ApplyAction.Continue;
      }

      // Check if the two rows have different values
      if (!Equals(localChange.Rows[0]["Value"], remoteChange.Rows[0]["Value"]))
      {
        string message;
        if (attributeName == "Coverage")
        {
          message = GetMessageForLocalUpdateRemoteUpdateCoverage(partLabel);
        }
        else
        {
          // Rows from the BinaryDataTags table hold geometry, so that message leaves the values
          // out instead of printing raw data.
          message = localChange.TableName == "BinaryDataTags" ?
                                                                GetMessageForLocalUpdateRemoteUpdateGeometryDataTag(partLabel) : GetMessageForLocalUpdateRemoteUpdate(partLabel, localChange, remoteChange);
        }

        return PromptForResolution(message);
      }

      return ApplyAction.Continue;
    }

    /// <summary>
    /// Message to display to the user for a geometry attribute change on the desktop and mobile device
    /// </summary>
    /// <param name="partLabel">Label of the part to display message for</param>
    /// <returns>A geometry attribute change message</returns>
    private static string GetMessageForLocalUpdateRemoteUpdateGeometryDataTag(string partLabel)
    {
      var message = new StringBuilder();

      message.AppendLine(string.Format("The part with label \"{0}\" had a geometry attribute changed on both the desktop and mobile device.", partLabel));
      message.AppendLine();

      return message.ToString();
    }

    /// <summary>
    /// Message to display to the user for a coverage change on the desktop and mobile device
    /// </summary>
    /// <param name="partLabel">Label of the part to display message for</param>
    /// <returns>A coverage change message</returns>
    private static string GetMessageForLocalUpdateRemoteUpdateCoverage(string partLabel)
    {
      var message = new StringBuilder();

      message.AppendLine(string.Format("The part with label \"{0}\" had its coverage changed on both the desktop and mobile device.", partLabel));
      message.AppendLine();

      return message.ToString();
    }

    /// <summary>
    /// Message to display to the user for an attribute change on the desktop and mobile device
    /// </summary>
    /// <param name="partLabel">Label of the part to display message for</param>
    /// <param name="localChange">The changed attribute row locally</param>
    /// <param name="remoteChange">The changed attribute row on the server</param>
    /// <returns>An attribute change message</returns>
    private static string GetMessageForLocalUpdateRemoteUpdate(string partLabel, DataTable localChange, DataTable remoteChange)
    {
      var message = new StringBuilder();

      message.AppendLine(string.Format("The part with label \"{0}\" had an attribute changed on both the desktop and mobile device.", partLabel));
      message.AppendLine();

      message.AppendLine(string.Format("Mobile \"{0}\" Attribute Value: {1}", remoteChange.Rows[0]["Name"], remoteChange.Rows[0]["Value"]));
      message.AppendLine(string.Format("Desktop \"{0}\" Attribute Value: {1}", localChange.Rows[0]["Name"], localChange.Rows[0]["Value"]));
      return message.ToString();
    }
    #endregion
  }
}
