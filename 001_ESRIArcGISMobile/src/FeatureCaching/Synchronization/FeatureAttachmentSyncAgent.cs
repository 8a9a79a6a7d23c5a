using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
	#region FeatureAttachmentSyncAgent
	/// <summary>
	/// Synchronization agent for mobile attachments
	/// </summary>
	public class FeatureAttachmentSyncAgent : SyncAgent
	{
		#region Fields
		FeatureAttachmentSyncResults results;
		#endregion
	
		#region Constructors

		/// <summary>
		///  Creates a new instance of FeatureAttachmentSyncAgent with a specified feature source
		/// </summary>
		/// <param name="featureSource">The feature source to synchronize</param>
		public FeatureAttachmentSyncAgent(FeatureSource featureSource)
			: base(featureSource.MobileCache)
		{
			this.FeatureSource = featureSource;
			this.SynchronizationDirection = SyncDirection.Bidirectional;
			this.AttachmentsToDownload = new List<Attachment>();
			this.AttachmentsToUpload = new List<Attachment>();
		}

        /// <summary>
        ///  Creates a new instance of FeatureAttachmentSyncAgent with a specified feature source
        /// </summary>
        /// <param name="featureSource">The feature source to synchronize</param>
        /// <param name="connection">Map document connection to use</param>
        public FeatureAttachmentSyncAgent(FeatureSource featureSource, MapDocumentConnection connection)
            : this(featureSource)
        {
            this.MapDocumentConnection = connection;
        }

		#endregion

		#region ISyncAgent Methods

        /// <summary>
        /// Initiates attachment cache synchronization
        /// </summary>
        public override SyncResults Synchronize()
		{
			if (!IsValid)
				throw new InvalidOperationException();

			bool stateSet = false;

			results = new FeatureAttachmentSyncResults();
			try
			{
				if ((MapDocumentConnection == null) || (!MapDocumentConnection.IsValid))
					throw new InvalidOperationException("RemoteConnection not defined or invalid.");
			
                if (State == SyncState.Synchronizing)
					throw new InvalidOperationException("Already Synchronizing.");

                if (SynchronizationDirection == SyncDirection.None)
                    return results;
				
                if (!AttachmentManager.HasAttachments)
					return results;

				State = SyncState.Synchronizing;
				stateSet = true;

                //Upload attachments first to avoid duplicate adds in case of two way sync
                UploadAttachments(results);
				DownloadAttachments(results);

				results.Exception = null;
			}
			catch (Exception e)
			{
				results.Exception = e;
			}
			finally
			{
				results.StopSession(Canceled);
				if (stateSet)
					State = SyncState.Ready;
			}
			return results;
        }
        #endregion

		#region Download Attachments

		/// <summary>
		/// Downloads attachments from server
		/// </summary>
		/// <param name="results">Results to update</param>
		private void DownloadAttachments(FeatureAttachmentSyncResults results)
		{
			if (SynchronizationDirection != SyncDirection.Bidirectional && SynchronizationDirection != SyncDirection.DownloadOnly)
				return;

			//If attachments to download property is not populated, download all attachments, else download attachments as per spec
			IList<Attachment> attachmentsToDownload = AttachmentsToDownload;
			if (attachmentsToDownload == null || attachmentsToDownload.Count == 0)
			{
				IList<int> fids = new List<int>();
				using (FeatureDataReader rowEnumerator = new FeatureDataReader(FeatureSource, null, true, FeatureSource.Schema.FidColumnName))
				{
					while (rowEnumerator.Read())
						fids.Add(rowEnumerator.GetFid());
				}

				attachmentsToDownload = AttachmentManager.GetAttachments(fids);	
			}

			if (attachmentsToDownload.Count == 0)
				return;

			//Delete those attachments from AttachmentsToDownload which already exist on client and those that do not satisfy the filter criteria.
			IList<Attachment> attachments = new List<Attachment>(attachmentsToDownload);
			foreach (Attachment attachment in attachmentsToDownload )
			{
				if (attachment.FileExist)
				{
					attachments.Remove(attachment);
					continue;
				}

				if (DownloadContentType == null && MaxAttachmentDownloadSize == 0)
					continue;

				if (DownloadContentType != null && DownloadContentType != attachment.ContentType)
				{
					attachments.Remove(attachment);
					continue;
				}

				if ((MaxAttachmentDownloadSize != 0) && (attachment.Size > MaxAttachmentDownloadSize))
				{
					attachments.Remove(attachment);
					continue;
				}
			}

			//If the attachmentsToDownload after filtering the attachments is 0 then just return
			if (attachments.Count == 0)
				return;

			if (Canceled)
				return;

			IDictionary<int, Attachment> aidAttachmentDictionary = new Dictionary<int, Attachment>(attachments.Count);
				
			foreach (Attachment attachment in attachments )
			{
				aidAttachmentDictionary.Add(attachment.Id, attachment);
			}

			string attachmentFolder = AttachmentManager.AttachmentsStoragePath;
			if(!Directory.Exists(attachmentFolder))
				Directory.CreateDirectory(attachmentFolder);

			//Download the attachments
			IDictionary<int, string> attachmentUrlDictionary = DownloadAttachmentsUrl(attachments);
			if (Canceled)
				return;

			foreach (KeyValuePair<int, string> pair in attachmentUrlDictionary)
			{
				if (Canceled)
					return;

				Attachment attachment = aidAttachmentDictionary[pair.Key];
				aidAttachmentDictionary.Remove(pair.Key);

				//Could not download attachment
				if(string.IsNullOrEmpty(pair.Value))
				{
					results.NonDownloadedAttachments.Add(attachment);
					continue;
				}

				//attachments are on the disk
				Uri uri = new Uri(pair.Value);
				if (uri.IsFile && File.Exists(pair.Value))
				{
					File.Move(pair.Value, attachment.FilePath);
					results.AttachmentsAddedToCache.Add(attachment);
					continue;
				}

				//download the attachment from the server
				if (DownloadAttachmentFile(attachment, pair.Value))
				{
					results.AttachmentsAddedToCache.Add(attachment);
					continue;
				}
				if(File.Exists(attachment.FilePath))
				  File.Delete(attachment.FilePath);
				results.NonDownloadedAttachments.Add(attachment);
			}

			// add all left over to non-downloaded 
			foreach (Attachment attachment in aidAttachmentDictionary.Values)
			{
				results.NonDownloadedAttachments.Add(attachment);
			}
		}

		/// <summary>
		/// Sends the get attachment url request to server, processes the response and returns a dictionary of attachment id and attachment url.
		/// </summary>
		/// <param name="attachments">Attachments whose url are to be downloaded from the server</param>
		/// <returns>Dictionary of attachment id and attachment url</returns>
		private IDictionary<int, string> DownloadAttachmentsUrl(IList<Attachment> attachments)
		{
			//create the request and send it to the server
			using (MemoryStream stream = new MemoryStream())
			{
				ServerBinaryWriter binaryWriter = new ServerBinaryWriter(stream, this.CacheVersion);

				binaryWriter.BaseStream.Seek(0, SeekOrigin.Begin);
				binaryWriter.BaseStream.SetLength(0);

				MobileCache.Schema.WriteRequestHeader(ServerRequestCode.DownloadAttachments, binaryWriter);
				binaryWriter.Write(FeatureSource.VersionName);
				FeatureSource.Workspace.WriteBinary(binaryWriter);
				binaryWriter.Write(FeatureSource.Schema.ServerFeatureClassName);
				binaryWriter.Write(attachments.Count);
				foreach (Attachment attachment in attachments)
					binaryWriter.Write(attachment.Id);
				results.DataSizeSent += Convert.ToInt32(binaryWriter.BaseStream.Length);
				RequestResponse response = null;
				try
				{
					response = MapDocumentConnection.Execute(stream);
				}
				catch (Exception ex)
				{
					results.Exception = ex;
				}

				if (response == null)
					return new Dictionary<int, string>();
							
				results.DataSizeReceived += response.DataSize;
				using (ServerBinaryReader reader = response.CreateCurrentPositionReader(CacheVersion))
				{
					// now read them from the disk from server site
					int numAttachments = reader.ReadInt32();


					Dictionary<int, string> attachmentUrlDictionary = new Dictionary<int, string>(numAttachments);

					for (int i = 0; i < numAttachments; i++)
					{
						int attachmentId = reader.ReadInt32();
						string attachmentUrl = reader.ReadString();
						attachmentUrlDictionary.Add(attachmentId, attachmentUrl);
					}

					return attachmentUrlDictionary;
				}
			}
		}

		/// <summary>
		/// Downloads the attachment from the specified url 
		/// </summary>
		/// <param name="attachmentInfo">Attachment info for the attachment to be downloaded</param>
		/// <param name="attachmentUrl">Url of the attachment file to be downloaded.</param>
		/// <returns>bool indicating success or failure to download</returns>
		private bool DownloadAttachmentFile(Attachment attachmentInfo, string attachmentUrl)
		{
			try
			{
				MapDocumentConnection.DownloadFile(attachmentUrl, attachmentInfo.FilePath);
			}
			catch (WebException webException)
			{
				results.Exception = webException;
				return false;
			}
			catch (Exception ex)
			{
				results.Exception = ex;
				return false;
			}
			
			return true;
		}

		#endregion

		# region Upload Attachments

        /// <summary>
        /// Writes the binary header required by the request for uploading attachments
        /// </summary>
        /// <param name="binaryWriter"></param>
        internal void WriteUploadRequestHeader(BinaryWriter binaryWriter)
        {
            binaryWriter.BaseStream.Seek(0, SeekOrigin.Begin);
            binaryWriter.BaseStream.SetLength(0);

            MobileCache.Schema.WriteRequestHeader(ServerRequestCode.UploadAttachmnets, binaryWriter);
            binaryWriter.Write(FeatureSource.VersionName);
            FeatureSource.Workspace.WriteBinary(binaryWriter);
            binaryWriter.Write(FeatureSource.Schema.ServerFeatureClassName);

            //send the field count
            int fieldCount = AttachmentManager.AttachmentFieldCount;
            binaryWriter.Write((short)fieldCount);

            //send the field names
            System.Collections.IEnumerator enumerator = AttachmentManager.FieldNames.GetEnumerator();
            int i = 0;
            while (enumerator.MoveNext())
            {
                binaryWriter.Write(enumerator.Current.ToString());
                if (i == AttachmentManager.AttachmentIdColumnIndex)
                {
                    //attachment id column
                    binaryWriter.Write((byte)esriFieldType.esriFieldTypeOID);
                    i++;
                }
                else
                    if (i == AttachmentManager.GlobalIdColumnIndex)
                    {
                        //globalid of the attachments table
                        binaryWriter.Write((byte)esriFieldType.esriFieldTypeGlobalID);
                        i++;
                    }
                    else
                        if (i == AttachmentManager.SizeColumnIndex || i == AttachmentManager.FidColumnIndex)
                        {
                            //filesize or fid coumn
                            binaryWriter.Write((byte)esriFieldType.esriFieldTypeInteger);
                            i++;
                        }
                        else
                        {
                            //must be a string. if there is a field type mismatch the upload will fail with error. 
                            binaryWriter.Write((byte)esriFieldType.esriFieldTypeString);
                            i++;
                        }
            }
        }

		/// <summary>
		/// Method that determines whether to upload deleted attachments and new attachments, and call the methods to do it.
		/// </summary>
		/// <param name="results"></param>
		private void UploadAttachments(FeatureAttachmentSyncResults results)
		{
			if (SynchronizationDirection != SyncDirection.Bidirectional && SynchronizationDirection != SyncDirection.UploadOnly)
				return;

			if (AttachmentManager.GlobalIdColumnIndex < 0)
				return;

			// upload the attachment id and the global id of the attachment
			using (TemporaryFile tempFile = new TemporaryFile(CacheVersion))
			{
				BinaryWriter editBinaryWriter = tempFile.BinaryWriter;
				FileStream editFileStream = tempFile.FileStream;

				// write the attachments edit request header
				WriteUploadRequestHeader(editBinaryWriter);
				Dictionary<GlobalId, int> eidAidDictionary = new Dictionary<GlobalId, int>();
				WriteDeletedAttachments(editBinaryWriter, eidAidDictionary, results);
				WriteAddedAttachments(editBinaryWriter, eidAidDictionary, results);
				UploadEditStream(editFileStream, eidAidDictionary, results);
			}
		}

		/// <summary>
		/// Where required writes out data for deleted attachments request and uploads the data
		/// </summary>
		/// <param name="binaryWriter">BinaryWriter to use</param>
		/// <param name="eidAidDictionary">Dictionary of eid and aid to use</param>
		/// <param name="results">Results to update</param>
		private void WriteDeletedAttachments(BinaryWriter binaryWriter, Dictionary<GlobalId, int> eidAidDictionary, FeatureAttachmentSyncResults results)
		{
			IList<Attachment> attachments = new List<Attachment>();

			if (AttachmentsToUpload == null || AttachmentsToUpload.Count == 0)
			{
				attachments = AttachmentManager.GetAttachments(null, EditState.Deleted);
			}
			else
			{
				for (int i = 0; i < AttachmentsToUpload.Count; i++)
				{
					if((AttachmentsToUpload[i] != null) && (AttachmentManager.GetAttachmentUsingAttachmentId(AttachmentsToUpload[i].Id, EditState.Deleted) != null))
						attachments.Add(AttachmentsToUpload[i]);
				}
			}

			if (attachments.Count == 0)
			{
				binaryWriter.Write(attachments.Count);
				return;
			}

			binaryWriter.Write(attachments.Count);
			for (int i = 0; i < attachments.Count; i++)
			{
				binaryWriter.Write(attachments[i].GlobalId.ToString("B").ToUpper());
				eidAidDictionary.Add(attachments[i].GlobalId, attachments[i].Id);
			}

			// since we don't know whether the write buffer was overrun in the write operation, then perform
			// check now and perform the edit operation before any new attachments operations are performed.
			if (ShouldUploadStream(binaryWriter))
			{
				binaryWriter.Write((int)0);
				UploadEditStream(binaryWriter.BaseStream, eidAidDictionary, results);

				WriteUploadRequestHeader(binaryWriter);
				binaryWriter.Write(0);
			}
		}

		/// <summary>
		/// Where required writes out data for added attachments request and uploads the data
		/// </summary>
		/// <param name="binaryWriter">Binary writer to use</param>
		/// <param name="eidAidDictionary">Dictionary of eid and aid to use</param>
		/// <param name="results">Results to use</param>
		private void WriteAddedAttachments(BinaryWriter binaryWriter, Dictionary<GlobalId, int> eidAidDictionary, FeatureAttachmentSyncResults results)
		{
			IList<Attachment> attachments= new List<Attachment>();

			if (AttachmentsToUpload == null || AttachmentsToUpload.Count == 0)
			{
				attachments = AttachmentManager.GetAttachments(null, EditState.Added);
			}
			else
			{
				for (int i = 0; i < AttachmentsToUpload.Count; i++)
				{
					if ((AttachmentsToUpload[i] != null) && (AttachmentManager.GetAttachmentUsingAttachmentId(AttachmentsToUpload[i].Id, EditState.Added) != null))
						attachments.Add(AttachmentsToUpload[i]);
				}
			}

			IList<Attachment> atl = new List<Attachment>(attachments);
			
			foreach (Attachment attachment in attachments )
			{
				//Do not upload attachments whose feature id is not there yet
				if (attachment.FeatureId < 0 )
					atl.Remove(attachment);
			}

			attachments = atl;

			if (attachments.Count == 0)
			{
				binaryWriter.Write(0);
				return;
			}

			long attachmentCountPosition = binaryWriter.BaseStream.Position;
			binaryWriter.Write(0);
			binaryWriter.Write(0L);

			Dictionary<GlobalId, long> attachmentDictionary = new Dictionary<GlobalId, long>();

			for (int i = 0; i < attachments.Count; i++)
			{
				if ((MapDocumentConnection.AttachmentSizeSkipLimit > 0) && (attachments[i].Size >= MapDocumentConnection.AttachmentSizeSkipLimit))
				{
					if (!results.AttachmentsFailedUpload.Contains(attachments[i].Id))
						results.AttachmentsFailedUpload.Add(attachments[i].Id);
					if (!FeatureSource.AttachmentsFailedUpload.Contains(attachments[i].Id))
						FeatureSource.AttachmentsFailedUpload.Add(attachments[i].Id);
				}
				else
					if (FeatureSource.AttachmentsFailedUpload.Contains(attachments[i].Id))
					{
						if (!results.AttachmentsFailedUpload.Contains(attachments[i].Id))
							results.AttachmentsFailedUpload.Add(attachments[i].Id);
					}
					else
					{
						//check to see if there is enough diskspace to write the attachment out.
						//Not really taking any risk here as we will enough space for the attachment and the attachment header,
						//which is definitely more then what we need for making the request.

						ulong freeBytes = NativeMethods.GetDriveFreeBytes("\\");

						if ((long)freeBytes <= attachments[i].Size)
						{
							results.AttachmentsFailedUpload.Add(attachments[i].Id);
							continue;
						}

						attachmentDictionary.Add(attachments[i].GlobalId, binaryWriter.BaseStream.Position);
						// prepare attachment for shipping, including writing off the attachment.
						for (int j = 0; j < AttachmentManager.AttachmentFieldCount; j++)
						{
							if (j == AttachmentManager.AttachmentIdColumnIndex)
							{
								binaryWriter.Write(Convert.ToInt32(attachments[i].Id));
							}
							else
								if (j == AttachmentManager.RelatedGlobalIdIndex)
								{
									FeatureDataTable table = FeatureSource.GetDataTable(new QueryFilter(string.Format("objectid = {0}", attachments[i].FeatureId)));
									binaryWriter.Write((((GlobalId)table.Rows[0][table.GlobalIdColumnIndex])).ToString("B").ToUpper());
								}
								else
									if (j == AttachmentManager.GlobalIdColumnIndex)
									{
										binaryWriter.Write(attachments[i].GlobalId.ToString("B").ToUpper());
									}
									else
										if (j == AttachmentManager.FidColumnIndex)
										{
											binaryWriter.Write(Convert.ToInt32(attachments[i].FeatureId));
										}
										else
											if (j == AttachmentManager.NameColumnIndex)
											{
												binaryWriter.Write(Convert.ToString(attachments[i].Name));
											}
											else
												if (j == AttachmentManager.ContentTypeColumnIndex)
												{
													binaryWriter.Write(Convert.ToString(attachments[i].ContentType));
												}
												else
													//attachment filesize column
													binaryWriter.Write(Convert.ToInt32(attachments[i].Size));
						}

						// upload the actual attachment
						using (FileStream attachmentStream = new FileStream(attachments[i].FilePath, FileMode.Open, FileAccess.Read))
						{
							byte[] buffer = new byte[512000];

							int count = 0;
							attachmentStream.Seek(0, SeekOrigin.Begin);
							// write the attachment stream size, encountered by the stream header.  Server expects this.
							binaryWriter.Write((uint)attachmentStream.Length);
							while ((count = attachmentStream.Read(buffer, 0, buffer.Length)) != 0)
							{
								binaryWriter.Write(buffer, 0, count);
								binaryWriter.Flush();
							}
						}
						eidAidDictionary.Add(attachments[i].GlobalId, attachments[i].Id);
						//Lets say the attachment is about 2 MB, and we specify a recommended upload buffer size of 10 MB. continuing to add attachments to buffer when the stream is 512K less than the recommended buffer size
						//could mean the request length exceeds the recommended buffer size. thus check the length of next attachment and if it exceeds recommended buffer size,
						//upload the current stream
						bool shouldUpload = false;
						if (i < attachments.Count - 1)
							shouldUpload = attachments[i + 1].Size > MapDocumentConnection.RecommendedUploadBufferSize;
						//only upload when required, to batch up request and minumize communication with server.  Do not send the attachment stream position dictionary
						//until we are finished
						if (ShouldUploadStream(binaryWriter) || shouldUpload)
						{
							//we need to send the attachment connection before we upload the stream.  It allows checking of the attachment stream position dictionary for
							//inconsistency
							AttachmentCountAndPostionsDictionary(binaryWriter, attachmentCountPosition, attachmentDictionary);
							UploadEditStream(binaryWriter.BaseStream, eidAidDictionary, results);

							WriteUploadRequestHeader(binaryWriter);
							binaryWriter.Write(0);
							attachmentCountPosition= binaryWriter.BaseStream.Position;
							binaryWriter.Write(0);
							binaryWriter.Write(0L);
						}
					}
			}

			AttachmentCountAndPostionsDictionary(binaryWriter, attachmentCountPosition, attachmentDictionary);
		}

		/// <summary>
		/// Writes out the attachment global id and the attachment stream position in the upload stream in the binaryWriter where they belong
		/// </summary>
		/// <param name="binaryWriter">The binary writer to use</param>
		/// <param name="attachmentCountPosition">The position in the the upload stream where attachment count and the attachment stream position needs to be written out</param>
		/// <param name="attachmentDictionary">Dictionary of attachment Guid and attachment stream position.</param>
		private void AttachmentCountAndPostionsDictionary(BinaryWriter binaryWriter, long attachmentCountPosition, Dictionary<GlobalId, long> attachmentDictionary)
		{
			long currentPosition = binaryWriter.BaseStream.Position;

			// need this so that we can determine the number of attachments to process in case the write
			// buffer gets overrun while writing the attachment connections.
			binaryWriter.Seek((int)attachmentCountPosition, SeekOrigin.Begin);

			// write the number of attachments and the location of the attachment member in the stream.
			binaryWriter.Write(attachmentDictionary.Count);
			binaryWriter.Write(currentPosition);

			binaryWriter.BaseStream.Seek(0, SeekOrigin.End);
			foreach (KeyValuePair<GlobalId, long> pair in attachmentDictionary)
			{
				binaryWriter.Write(pair.Key.ToString("B").ToUpper());
				binaryWriter.Write(pair.Value);
			}
			attachmentDictionary.Clear();
		}

		/// <summary>
		/// Tells whether the attachment upload stream is ripe enough to be uploaded.
		/// </summary>
		/// <param name="binaryWriter">BinaryWriter to use</param>
		/// <returns>Bool indicating whether to upload or not</returns>
		private bool ShouldUploadStream(BinaryWriter binaryWriter)
		{
            return binaryWriter.BaseStream.Length >= MapDocumentConnection.RecommendedUploadBufferSize;
		}

		/// <summary>
		/// Uploads the attachment stream to the server and updates eid and aid associations
		/// </summary>
		/// <param name="stream">Upload stream to use</param>
		/// <param name="eidAidDictionary">Dictionary of eid and aid associations</param>
		/// <param name="results">Results to use</param>
		private void UploadEditStream(Stream stream, Dictionary<GlobalId, int> eidAidDictionary, FeatureAttachmentSyncResults results)
		{
			if (eidAidDictionary.Count == 0)
				return;

			try
			{
				RequestResponse uploadResponse = MapDocumentConnection.Execute(stream);
				results.DataSizeSent += Convert.ToInt32(stream.Length);
				results.DataSizeReceived += uploadResponse.DataSize;

				// process the results for adds and deletes
				ProcessUploadResponse(eidAidDictionary, uploadResponse, results);
			}
			catch (OutOfMemoryException)
			{
				foreach (KeyValuePair<GlobalId, int> pair in eidAidDictionary)
				{
					if (!results.AttachmentsFailedUpload.Contains(pair.Value))
						results.AttachmentsFailedUpload.Add(pair.Value);

					Attachment failedAttachment = AttachmentManager.GetAttachmentUsingAttachmentId(pair.Value,EditState.Current);

					if (failedAttachment != null && MapDocumentConnection.AttachmentSizeSkipLimit < failedAttachment.Size)
					{
						MapDocumentConnection.AttachmentSizeSkipLimit = failedAttachment.Size;
					}

					if (!FeatureSource.AttachmentsFailedUpload.Contains(pair.Value))
						FeatureSource.AttachmentsFailedUpload.Add(pair.Value);
				}
			}
			finally
			{
				eidAidDictionary.Clear();
			}
		}

		/// <summary>
		/// Processes the upload request. It adds the edit (add, delete) to the cache map and updates the eid and aid association based on the server response
		/// </summary>
		/// <param name="eidAidDictionary">Dictionary of eid and aid association</param>
		/// <param name="uploadResponse">The response from the server</param>
		/// <param name="results">The result to use</param>
		private void ProcessUploadResponse(Dictionary<GlobalId, int> eidAidDictionary, RequestResponse uploadResponse, FeatureAttachmentSyncResults results)
		{
			using (ServerBinaryReader reader = uploadResponse.CreateCurrentPositionReader(CacheVersion))
			{
				int numUploadErrors = reader.ReadInt32();
				//get the errors
				if (numUploadErrors != 0)
				{
					for (int i = 0; i < numUploadErrors; i++)
					{
						GlobalId attachmentEid = new GlobalId(reader.ReadString());
						string error = reader.ReadString();
						int attachmentAid;
                        eidAidDictionary.TryGetValue(attachmentEid, out attachmentAid);
						results.UploadedAttachmentsErrors.Add(attachmentAid, error);
					}
				}

				// find the attachments that were deleted at the server, commitEdit and delete the dirty attachments
				int numberOfDeleteEdits = reader.ReadInt32();
				int[] deleteAidArray = new int[numberOfDeleteEdits];
				for (int i = 0; i < numberOfDeleteEdits; i++)
				{
					GlobalId attachmentEid = new GlobalId(reader.ReadString());
					int aid;
					eidAidDictionary.TryGetValue(attachmentEid, out aid);
					deleteAidArray[i] = aid;
					results.DeletedAttachmentsUploaded.Add(aid);
				}
				if (numberOfDeleteEdits > 0)
				{
					if (!NativeMethods.FeatureSource_RemoveAttachments(FeatureSource.NativeHandle, deleteAidArray, numberOfDeleteEdits))
						throw new InvalidOperationException(Properties.Resources.InvalidOperationException_FailedToSynchronizeAttachments);

					FeatureSource.AttachmentManager.OnFeatureAttachmentsChanged(deleteAidArray, EditOperation.DeletedAttachmentsUploaded);
				}

				// process the added attachments
				int numberOfAttachmentsAdded = reader.ReadInt32();
				int[] attachmentFidArray = new int[numberOfAttachmentsAdded];
				int[] attachmentAidArray = new int[numberOfAttachmentsAdded];
				for (int i = 0; i < numberOfAttachmentsAdded; i++)
				{
					GlobalId attachmentEid = new GlobalId(reader.ReadString());
					int fid = reader.ReadInt32();
					int aid;
					eidAidDictionary.TryGetValue(attachmentEid, out aid);

					attachmentAidArray[i] = aid;
					attachmentFidArray[i] = fid;
					results.NewAttachmentsUploaded.Add(aid, fid);
				}
				if (numberOfAttachmentsAdded > 0)
				{
					if (!NativeMethods.FeatureSource_CommitAttachments(FeatureSource.NativeHandle, attachmentAidArray, attachmentFidArray, numberOfAttachmentsAdded))
						throw new InvalidOperationException(Properties.Resources.InvalidOperationException_FailedToSynchronizeAttachments);

					FeatureSource.AttachmentManager.OnFeatureAttachmentsChanged(attachmentFidArray, EditOperation.NewAttachmentsUploaded);
				}
			}
		}

		#endregion

		#region Properties

		/// <summary>
		/// Gets the feature source associated with the agent
		/// </summary>
		public FeatureSource FeatureSource { get; private set; }

		/// <summary>
		/// Gets the attachment manager of the feature source.
		/// </summary>
		public AttachmentManager AttachmentManager
		{
			get
			{
				return FeatureSource.AttachmentManager;
			}
		}

		/// <summary>
		/// Gets or sets the synchronization direction.
		/// </summary>
		public SyncDirection SynchronizationDirection { get; set; }
	
		#region IAttachmentSyncAgent Members

        /// <summary>
        /// Overrides SyncAgent.IsValid
        /// </summary>
        public override bool IsValid 
		{
			get
			{
				return base.IsValid && FeatureSource != null;
			}
		}

		/// <summary>
		/// Gets/Sets the list of attachments to download. If not set, downloads all the attachments for the FeatureSource.
		/// Setting it to null or empty list will have the same effect i.e. it will downlaod all the attachments. 
		/// </summary>
		public IList<Attachment> AttachmentsToDownload { get; set; }

		/// <summary>
		/// Gets or sets the attachment content type to download. Default is null indicating all content types should be downloaded.
        /// If the DownloadContentType options is specified, attachments only of that content type will be downloaded, whether
        /// or not an attachments to download list is specified.
		/// If both AttachmentsToDownload and DownloadContentType options are specified, attachment filtering based on content type
		/// will be completed first then filtering on the list of desired attachments will be carried out.
		/// </summary>
		public string DownloadContentType { get; set; }

		/// <summary>
		/// Gets or sets the maximum size for attachments to download. Default is zero, meaning no limit.
        /// If the MaxAttachmentDownloadSize attribute is set to non-zero value, attachments of that size or smaller
        /// will be downloaded, whether or not an attachments to download list is specified.
		/// If both AttachmentsToDownload and MaxAttachmentDownloadSize options are specified, attachment filtering based on size
		/// will be completed first then filtering on the list of desired attachments will be carried out.
		/// </summary>
		public int MaxAttachmentDownloadSize { get; set; }

        /// <summary>
        /// Get/Sets the list of attachments to upload, whose edits can be a combination of delete/add. 
        /// If not specified will upload all delete and add edits.
        /// </summary>
        public IList<Attachment> AttachmentsToUpload { get; set; }

        #endregion
        #endregion
	}

	#endregion
}
