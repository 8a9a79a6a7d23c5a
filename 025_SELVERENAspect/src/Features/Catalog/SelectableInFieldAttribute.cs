/*
 * A catalog field attribute whose string value is picked from a list kept in catalog storage under
 * the part type and field name. The list is held in memory and loaded by GetSelectableValues or
 * set by the Save overload that takes values. Saving and deleting first run the base field logic
 * and then update the stored list.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class SelectableInFieldAttribute : InFieldAttribute
    {
        /// <summary>
        /// Stays null until GetSelectableValues or Save(storage, values) has run.
        /// </summary>
        private IList<string> _selectableValues;

        public SelectableInFieldAttribute(string fieldName, string partTypeName)
            : base(fieldName, partTypeName, AttributeDataType.String, AttributeType.UserSelected)
        {
        }

        /// <summary>
        /// Wraps the current list without copying it; the ReadOnlyCollection constructor throws
        /// ArgumentNullException if the list has not yet been loaded or set.
        /// </summary>
        public ReadOnlyCollection<string> SelectableValues
        {
            get { return new ReadOnlyCollection<string>(_selectableValues); }
        }

        /// <summary>
        /// Saves the base field and then writes back whatever list is held in memory.
        /// </summary>
        public override void Save(ICatalogStorage storage)
        {
            base.Save(storage);
            storage.SetSelectableValues(PartTypeName, FieldName, _selectableValues);
        }

        /// <summary>
        /// Writes the new list to storage before keeping it in memory, so the cached list only
        /// changes once both storage calls have returned.
        /// </summary>
        public void Save(ICatalogStorage storage, IList<string> values)
        {
            if (storage == null)
                throw new ArgumentNullException("partCatalogStorage");
            base.Save(storage);
            storage.SetSelectableValues(PartTypeName, FieldName, values);
            _selectableValues = values;
        }

        public void GetSelectableValues(ICatalogStorage storage)
        {
            if (storage == null) throw new ArgumentNullException("storage");
            _selectableValues = storage.GetSelectableValues(PartTypeName,FieldName);
        }

        /// <summary>
        /// Removes the base field first and then its list of selectable values.
        /// </summary>
        public override void Delete(ICatalogStorage storage)
        {
            if (storage == null) throw new ArgumentNullException("storage");
            base.Delete(storage);
            storage.RemoveSelectableValues(PartTypeName, FieldName);
        }
    }
}
