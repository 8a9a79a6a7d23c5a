using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
  /// <summary>
  /// What a synchronization of a feature source's attachments did: attachments taken into the
  /// cache or left on the server, and the uploads that succeeded or failed.
  /// </summary>
  public class FeatureAttachmentSyncResults : SyncResults
  {
    public FeatureAttachmentSyncResults()
    {
      // Every collection is created here, so none of these properties is ever null.
      AttachmentsAddedToCache = new List<Attachment>();
      NonDownloadedAttachments = new List<Attachment>();
      AttachmentsFailedUpload = new List<int>();
      // Keyed by attachment id, with the upload error message as the value.
      UploadedAttachmentsErrors = new Dictionary<int, string>();
      // Keyed by the new attachment id, with the id of its feature as the value.
      NewAttachmentsUploaded = new Dictionary<int, int>();
      DeletedAttachmentsUploaded = new List<int>();
    }

    public IList<Attachment> AttachmentsAddedToCache { get; private set; }

    public IList<Attachment> NonDownloadedAttachments { get; private set; }

    public IList<int> AttachmentsFailedUpload { get; private set; }

    public IDictionary<int, string> UploadedAttachmentsErrors { get; private set; }

    public IDictionary<int, int> NewAttachmentsUploaded { get; private set; }

    public IList<int> DeletedAttachmentsUploaded { get; private set; }
  }
}
