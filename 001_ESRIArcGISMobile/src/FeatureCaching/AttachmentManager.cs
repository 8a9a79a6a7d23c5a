using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// The attachments of one feature source: the layout of its attachment table, reading the
    /// attachments of given features in a given edit state, and where their files are stored.
    /// </summary>
    public class AttachmentManager
    {
        private IList<string> _fieldNames;

        internal AttachmentManager(FeatureSource featureSource)
        {
            if (featureSource == null)
            {
                throw new ArgumentNullException("featureSource");
            }
            FeatureSource = featureSource;
        }

        /// <summary>
        /// Raised when uploads have changed attachments of the feature source.
        /// </summary>
        public event EventHandler<FeatureAttachmentsChangedArgs> FeatureAttachmentsChanged;

        public FeatureSource FeatureSource { get; private set; }

        public bool HasAttachments
        {
            get { return NativeMethods.FeatureSource_HasAttachments(FeatureSource.NativeHandle); }
        }

        /// <summary>
        /// Attachments can be added and deleted where the features can be added or changed.
        /// </summary>
        public bool AllowEdits
        {
            get { return HasAttachments && (FeatureSource.AllowNew || FeatureSource.AllowModify); }
        }

        /// <summary>
        /// The folder that holds this source's attachment files, inside the cache folder.
        /// </summary>
        public string AttachmentsStoragePath
        {
            get
            {
                string path = Path.Combine(Path.Combine(FeatureSource.MobileCache.StoragePath, "Attachments"), FeatureSource.Id.ToString(System.Globalization.CultureInfo.InvariantCulture));
                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                }
                return path;
            }
        }

        public int AttachmentFieldCount
        {
            get { return FieldNames.Count; }
        }

        /// <summary>
        /// The attachment table's field names, in field order.
        /// </summary>
        public IList<string> FieldNames
        {
            get
            {
                if (_fieldNames == null)
                {
                    int count = NativeMethods.FeatureSource_GetAttachmentFieldCount(FeatureSource.NativeHandle);
                    List<string> names = new List<string>(count);
                    for (int i = 0; i < count; i++)
                    {
                        names.Add(NativeMethods.FeatureSource_GetAttachmentFieldName(FeatureSource.NativeHandle, i));
                    }
                    _fieldNames = new ReadOnlyCollection<string>(names);
                }
                return _fieldNames;
            }
        }

        public int AttachmentIdColumnIndex
        {
            get { return NativeMethods.FeatureSource_GetAttachmentIDFieldIndex(FeatureSource.NativeHandle); }
        }

        public int FidColumnIndex
        {
            get { return NativeMethods.FeatureSource_GetAttachmentFeatureIDFieldIndex(FeatureSource.NativeHandle); }
        }

        public int NameColumnIndex
        {
            get { return IndexOfField("ATT_NAME"); }
        }

        public int ContentTypeColumnIndex
        {
            get { return IndexOfField("CONTENT_TYPE"); }
        }

        public int SizeColumnIndex
        {
            get { return IndexOfField("DATA_SIZE"); }
        }

        /// <summary>
        /// -1 when the attachment table has no global id.
        /// </summary>
        public int GlobalIdColumnIndex
        {
            get { return IndexOfField("GLOBALID"); }
        }

        /// <summary>
        /// The field holding the global id of the feature an attachment belongs to; -1 when none.
        /// </summary>
        public int RelatedGlobalIdIndex
        {
            get { return IndexOfField("REL_GLOBALID"); }
        }

        private int IndexOfField(string name)
        {
            IList<string> names = FieldNames;
            for (int i = 0; i < names.Count; i++)
            {
                if (string.Equals(names[i], name, StringComparison.OrdinalIgnoreCase))
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// The current attachments of the features; all features when fids is null.
        /// </summary>
        public IList<Attachment> GetAttachments(IList<int> fids)
        {
            return GetAttachments(fids, EditState.Current);
        }

        /// <summary>
        /// The attachments of the features in the edit state; all features when fids is null.
        /// </summary>
        public IList<Attachment> GetAttachments(IList<int> fids, EditState editState)
        {
            List<Attachment> attachments = new List<Attachment>();
            if (!HasAttachments)
            {
                return attachments;
            }
            int[] fidArray = fids == null ? null : new List<int>(fids).ToArray();
            IntPtr reader = NativeMethods.FeatureSource_CreateAttachmentReader(FeatureSource.NativeHandle, (int)editState, fidArray, fidArray == null ? 0 : fidArray.Length);
            if (reader == IntPtr.Zero)
            {
                return attachments;
            }
            try
            {
                while (NativeMethods.AttachmentReader_MoveNext(reader))
                {
                    IntPtr attachment = NativeMethods.AttachmentReader_GetCurrentAttachment(reader);
                    try
                    {
                        attachments.Add(new Attachment(this, attachment));
                    }
                    finally
                    {
                        NativeMethods.Attachment_Release(attachment);
                    }
                }
            }
            finally
            {
                NativeMethods.AttachmentReader_Release(reader);
            }
            return attachments;
        }

        /// <summary>
        /// The attachment with the id in the edit state; null when there is none.
        /// </summary>
        public Attachment GetAttachmentUsingAttachmentId(int attachmentId, EditState editState)
        {
            foreach (Attachment attachment in GetAttachments(null, editState))
            {
                if (attachment.Id == attachmentId)
                {
                    return attachment;
                }
            }
            return null;
        }

        internal void OnFeatureAttachmentsChanged(IList<int> attachmentIds, EditOperation editOperation)
        {
            EventHandler<FeatureAttachmentsChangedArgs> handler = FeatureAttachmentsChanged;
            if (handler != null)
            {
                handler(this, new FeatureAttachmentsChangedArgs(FeatureSource, attachmentIds, editOperation));
            }
        }
    }
}
