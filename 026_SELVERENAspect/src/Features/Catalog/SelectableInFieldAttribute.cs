using System;
using System.Collections.Generic;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// Defines an InField attribute that can only have specific values
    /// </summary>
    public class SelectableInFieldAttribute : InFieldAttribute
    {
        //Contains the values that this selectableinfo field value can have
        private IList<string> _selectableValues;
        
        /// <summary>
        /// A selectable field is always stored as a string of the user-selected type.
        /// </summary>
        public SelectableInFieldAttribute(string fieldName, string partTypeName)
            : base(fieldName, partTypeName, AttributeDataType.String, AttributeType.UserSelected)
        {
        }

        /// <summary>
        /// A read-only collection of available values
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<string> SelectableValues
        {
            // Throws if the values were never loaded or saved, because the list is still null.
            get { return new System.Collections.ObjectModel.ReadOnlyCollection<string>(_selectableValues); }
        }

        /// <summary>
        /// Saves the <see cref="SelectableInFieldAttribute"/> to the specified <see cref="ICatalogStorage"/>.
        /// </summary>
        /// <param name="storage"></param>
        public override void Save(ICatalogStorage storage)
        {
            // Writes the values held in memory, so GetSelectableValues or the two-argument Save
            // must have run first.
            base.Save(storage);
            //store the available values
            storage.SetSelectableValues(this.PartTypeName, this.FieldName, _selectableValues);
        }

        /// <summary>
        /// The list is kept by reference after saving, so later changes to the caller's list show
        /// through SelectableValues.
        /// </summary>
        public void Save(ICatalogStorage storage, IList<string> values)
        {
            if (storage == null) throw new ArgumentNullException("partCatalogStorage");
            //we want to save alll the metadata
            base.Save(storage);
            //store the available values
            storage.SetSelectableValues(this.PartTypeName, this.FieldName, values);

            // Update info to reflect storage
            _selectableValues = values;
        }

        public void GetSelectableValues(ICatalogStorage storage)
        {
            if (storage == null) throw new ArgumentNullException("storage");

            // Replaces the cached list with whatever the storage now holds for this part type and
            // field.
            _selectableValues = storage.GetSelectableValues(this.PartTypeName, FieldName);
        }

        /// <summary>
        /// Deletes the <see cref="SelectableInFieldAttribute"/> from the specified <see cref="ICatalogStorage"/>.
        /// </summary>
        /// <param name="storage"></param>
        public override void Delete(ICatalogStorage storage)
        {
            // The base record is deleted before the values that belong to it.
            if (storage == null) throw new ArgumentNullException("storage");
            base.Delete(storage);
            //remove the associated string values
            storage.RemoveSelectableValues(this.PartTypeName, this.FieldName);
        }
    }
}
