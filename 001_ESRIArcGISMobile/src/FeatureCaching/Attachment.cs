using System;
using System.IO;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    using System.Runtime.InteropServices;
    using Microsoft.Win32;

    /// <summary>
    /// Represents an attachment which is a file of some type that is associated 
    /// with a row in the AttachmentTable.
    /// </summary>
    public class Attachment
    {
        internal Attachment(AttachmentManager attachmentManager, IntPtr handle)
        {
            if (attachmentManager == null)
                throw new ArgumentNullException("attachmentManager");

            // A zero handle cannot be read by the native calls, so it is rejected before any value
            // is fetched.
            if (handle == IntPtr.Zero)
                throw new ArgumentNullException("handle");
            
            FeatureSource = attachmentManager.FeatureSource;

            Id = NativeMethods.Attachment_GetID(handle);
            FeatureId = NativeMethods.Attachment_GetFeatureID(handle);
            Name = GetAttachmentName(attachmentManager, handle);
            ContentType = GetAttachmentType(attachmentManager, handle);
            Size = GetAttachmentSize(attachmentManager, handle);
            // The global id is read only when the table has that column; otherwise it keeps its
            // default.
            if (attachmentManager.GlobalIdColumnIndex >= 0)
            {
                GlobalId = GetGlobalID(attachmentManager, handle);
            }
        }

        /// <summary>
        /// Construct a new Attachment.
        /// </summary>
        /// <param name="featureSource">The FeatureSource, which owns this attachment.</param>
        /// <param name="featureId">This attachments feature's ID. </param>
        /// <param name="name">The filename of this attchment.</param>
        public Attachment(FeatureSource featureSource, int featureId, string name)
        {
            // A feature source without an attachment manager cannot hold attachments, so
            // construction fails.
            AttachmentManager attachmentTable = featureSource.AttachmentManager;
            if (attachmentTable == null)
            {
                throw new InvalidOperationException();
            }
            FeatureSource = featureSource;
            FeatureId = featureId;
            Name = name;
            // A fresh global id is created only for editable tables; Id and Size keep their
            // defaults until set elsewhere.
            if (attachmentTable.AllowEdits)
            {
                GlobalId = GlobalId.NewGlobalId();
            }
        }

        internal static string GetAttachmentName(AttachmentManager attachmentManager, IntPtr handle)
        {
            return NativeMethods.Attachment_GetValue(handle, attachmentManager.NameColumnIndex) as string;
        }

        internal static string GetAttachmentType(AttachmentManager attachmentManager, IntPtr handle)
        {
            return NativeMethods.Attachment_GetValue(handle, attachmentManager.ContentTypeColumnIndex) as string;
        }

        internal static int GetAttachmentSize(AttachmentManager attachmentManager, IntPtr handle)
        {
            // Convert.ToInt32 turns a null value into zero and throws when the value exceeds the
            // int range.
            return Convert.ToInt32(NativeMethods.Attachment_GetValue(handle, attachmentManager.SizeColumnIndex));
        }

        internal static GlobalId GetGlobalID(AttachmentManager attachmentManager, IntPtr handle)
        {
            return (GlobalId) NativeMethods.Attachment_GetValue(handle, attachmentManager.GlobalIdColumnIndex);
        }

        internal FeatureSource FeatureSource { get; set; }

        /// <summary>
        /// Represents the primary key of the AttachmentTable.
        /// </summary>
        public int Id { get; internal set; }

        /// <summary>
        /// Represents the foreign key of the associated row in the selected GeoData.
        /// </summary>
        public int FeatureId { get; private set; }

        /// <summary>
        /// The name of the file attached to the row indicated by the FeatureID.
        /// </summary>
        public string Name { get; internal set; }

        /// <summary>
        /// The content type of the file.  Used when adding the file to the attach table.
        /// </summary>
        /// <Example>
        ///     png - image/png
        ///     pdf - application/pdf
        /// </Example>
        public string ContentType
        {
            get
            {
                // A stored type wins; otherwise it is derived from the storage path's extension,
                // and a successful registry lookup caches it for later reads.
                if (_contentType != null) return _contentType;
                return GetContentType(Path.GetExtension(FilePath));
            }
            internal set
            {
                _contentType = value;
            }
        }

        /// <summary>
        /// Size of the Attachment in bytes.
        /// </summary>
        public int Size { get; internal set; }

#pragma warning disable IDE1006 // Naming Styles
        internal GlobalId GlobalId { get; private set; }
#pragma warning restore IDE1006 // Naming Styles

        /// <summary>
        /// Determines whether or not the file exists.
        /// </summary>
        public bool FileExist
        {
            // Null when the feature source has no attachment manager, which counts as a missing
            // file.
            get { return FilePath != null && File.Exists(FilePath); }
        }

        /// <summary>
        /// The full path to the file.
        /// </summary>
        public string FilePath
        {
            get
            {
                if (FeatureSource.AttachmentManager == null)
                    return null;

                if (FeatureSource.AttachmentManager.GlobalIdColumnIndex >= 0)
                {
                    string attachmentStoragePath = FeatureSource.AttachmentManager.AttachmentsStoragePath;
                    GlobalId globalId = GlobalId;
                    // With a global id column the file is named by the global id plus the original
                    // extension, so two attachments with the same name never share a file.
                    return Path.Combine(attachmentStoragePath, Path.ChangeExtension(globalId.ToString(), Path.GetExtension(Name)));
                }

                // Without a global id the file name is the part of Name before the first dot, then
                // the feature id and attachment id, then Name's extension; "photo.jpg" on feature
                // 12 with id 3 becomes "photo_12_3.jpg".
                return Path.Combine(FeatureSource.AttachmentManager.AttachmentsStoragePath, Path.ChangeExtension(((Name.Split('.')[0] + "_") + this.FeatureId) + "_" + this.Id.ToString(), Path.GetExtension(this.Name)));
            }
        }

        private string _contentType;

        /// <summary>
        /// Looks up the MIME type in the classes root of the registry and falls back to
        /// application/octet-stream when nothing matches.
        /// </summary>
        internal string GetContentType(string fileextension)
        {
            RegistryKey objRegistryKey = Registry.ClassesRoot;
            // These extensions are swapped for the registry key that is looked up instead, so the
            // match is exact and case sensitive.
            if (fileextension == ".docx")
            {
                fileextension = ".doc";
            }
            if (fileextension == ".dotx" || fileextension == ".dot")
            {
                fileextension = ".doc";
            }
            if (fileextension == ".xlt")
            {
                fileextension = ".xltx";
            }
            if (fileextension == ".wmv")
            {
                fileextension = ".wmwebasf";
            }
            RegistryKey objFileRegKey = objRegistryKey.OpenSubKey(fileextension);
            if (objFileRegKey == null)
            {
                return "application/octet-stream";
            }
            // The extension key's own Content Type value is preferred over a search of the MIME
            // database.
            _contentType = (string)objFileRegKey.GetValue("Content Type");
            if (_contentType != null)
            {
                return _contentType;
            }
            RegistryKey objMimeRegKey = objRegistryKey.OpenSubKey(@"MIME\Database\Content Type");
            string[] arr = objMimeRegKey.GetSubKeyNames();

            // Scans every registered content type for one whose Extension value equals the
            // extension; the first match in subkey order wins.
            for (int i = 0; i < objMimeRegKey.SubKeyCount; i++)
            {
                if (objMimeRegKey.OpenSubKey(arr[i]).GetValue("Extension") != null)
                {
                    string b = objMimeRegKey.OpenSubKey(arr[i]).GetValue("Extension").ToString();
                    if (b == fileextension)
                    {
                        _contentType = arr[i];
                        return _contentType;
                    }
                }
            }
            return "application/octet-stream";
        }
    }
}
