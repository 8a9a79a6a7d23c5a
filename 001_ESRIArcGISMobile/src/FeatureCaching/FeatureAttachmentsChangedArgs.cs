using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Encapulates a set of attachements based on Attachement ID which are changed
    /// </summary>
    public class FeatureAttachmentsChangedArgs : EventArgs
    {
        /// <summary>
        /// The event args are immutable once built; neither field has a setter.
        /// </summary>
        private EditOperation _editOperation;
        private IList<int> _attachmentIds = new List<int>();

        /// <summary>
        /// Constructs an instance of FeatureAttachmentsChangedArgs
        /// </summary>
        /// <param name="attachmentIds">A list of attachment IDs that gets changed</param>
        /// <param name="editOperation">An edit operation on attachments</param>
        public FeatureAttachmentsChangedArgs(IList<int> attachmentIds, EditOperation editOperation)
        {
            // The caller's list is kept as given, not copied, so later changes to it show through
            // AttachmentIds.
            _attachmentIds = attachmentIds;
            _editOperation = editOperation;
        }
        /// <summary>
        /// Constructs an instance of FeatureAttachmentsChangedArgs
        /// </summary>
        /// <param name="fSource">The FeatureSource that the attachment changes pertain to</param>
        /// <param name="attachmentIds">A list of attachment IDs that gets changed</param>
        /// <param name="editOperation">An edit operation on attachments</param>
        public FeatureAttachmentsChangedArgs(FeatureSource fSource, IList<int> attachmentIds, EditOperation editOperation)
        {
            _attachmentIds = attachmentIds;
            _editOperation = editOperation;
            // Only this overload sets FeatureSource; the other constructor leaves it null.
            this.FeatureSource = fSource;
        }

        /// <summary>
        /// Gets the attachment IDs whose attachments have been changed
        /// </summary>
        public IList<int> AttachmentIds
        {
            get { return _attachmentIds; }
        }

        /// <summary>
        /// Gets an edit operation on attachments
        /// </summary>
        public EditOperation EditOperation
        {
            get { return _editOperation; }
        }

        /// <summary>
        /// Gets the FeatureSource that attachment changes are related to
        /// </summary>
        public FeatureSource FeatureSource { get; private set; }
    }
}
