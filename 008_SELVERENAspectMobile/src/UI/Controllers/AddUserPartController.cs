/*
 * Collects a part entered on AddUserPartForm and writes it into the current catalog's storage.
 * Setting View links the form back to this controller and fills its part-type list, which
 * GetUserPartTypes supplies from the CatalogManager resolved through the Ninject kernel.
 * AddNewUserPart checks the input, saves a new CatalogFeature, then stores each non-empty field as
 * a string attribute value under a category keyed by category name and part type name, creating
 * the category on first use. On success the new key, feature type and stored values are left in
 * read-only properties for the caller to read once the form has closed.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Properties;
using MVCSharpCF.Core;
using Ninject;

namespace SELVEREN.Aspect.Mobile.UI.Controllers
{
    /// <summary>
    ///   Used to add user parts to the catalog.
    /// </summary>
    public class AddUserPartController : ControllerBase<AddUserPartForm>
    {
        public override AddUserPartForm View
        {
            get { return base.View; }
            set
            {
                // The base view is stored first and the back-reference set next, so anything the
                // form calls on its controller while PopulatePartTypes fills the list finds this
                // instance.
                base.View = value;
                View.Controller = this;
                View.PopulatePartTypes();
            }
        }

        #region Properties

        /// <summary>
        ///   Used to retrieve the feature type the user added.
        /// </summary>
        public CatalogFeatureType NewFeatureType { get; private set; }

        /// <summary>
        ///   Used to retrieve the category values the user added.
        /// </summary>
        public IList<CatalogAttributeValue> NewPartCategoryValues { get; private set; }

        /// <summary>
        ///   Used to retrieve the new part's key.
        /// </summary>
        public DataStorage.Key NewPartKey { get; private set; }

        #endregion

        #region Controller Actions

        /// <summary>
        ///   Action when the user presses cancel.
        /// </summary>
        public void CancelAddUserPart()
        {
            View.CloseForm();
        }

        /// <summary>
        ///   Retrieves the list of part types from the catalog.
        /// </summary>
        public IList<CatalogFeatureType> GetUserPartTypes()
        {
            var cm = Runner.NinjectKernel.Get<CatalogManager>();
            // With no catalog open the form gets an empty list rather than null, so it has no part
            // types to offer.
            if (cm.CurrentCatalog == null)
            {
                return new List<CatalogFeatureType>();
            }
            return cm.CurrentCatalog.Storage.GetListOfPartTypes();
        }

        public void AddNewUserPart(CatalogFeatureType partType, string partNumber, string manufacturer,
                                   string description, string cost)
        {
            // Each validation failure returns before anything is written and before CloseForm, so
            // the form stays open for the user to correct the entry.
            if (partType == null)
            {
                View.ShowOkPrompt(string.Format("Please select a {0}.",
                                                Resources.MapObjectClassDisplayIdentifierLower),
                                  string.Empty);
                return;
            }
            // Description is the only required text field; an empty part number, manufacturer or
            // cost is skipped by the helper and not stored.
            if (string.IsNullOrEmpty(description))
            {
                View.ShowOkPrompt(
                    string.Format("Please enter a description for the {0}.", Resources.MapObjectIdentifierLower),
                    string.Empty);
                return;
            }
            var cm = Runner.NinjectKernel.Get<CatalogManager>();
            var storage = cm.CurrentCatalog.Storage;
            try
            {
                // Add Part.
                var newPart = new CatalogFeature(partType, DataStorage.Key.Empty);

                // Save the feature to the database.
                newPart.Save(storage);

                // Add Category Values.
                var addedCategoryValues = new List<CatalogAttributeValue>();
                // The feature is saved before any values are added, and every value is attached
                // through newPart.Key as it stands after that save. The first category name is the
                // resource identifier followed by " Number".
                var addedPartNumber = AddCategoryValueToUserDatabase(newPart, partType,
                                                                     string.Format("{0} Number", Resources.MapObjectIdentifier),
                                                                     partNumber);
                // A null result means the field was empty and nothing was stored, so the list
                // holds only stored values in field order; with just description and cost filled
                // it holds two entries, description then cost.
                if (addedPartNumber != null)
                {
                    addedCategoryValues.Add(addedPartNumber);
                }
                var addedManufacturer = AddCategoryValueToUserDatabase(newPart, partType, "Manufacturer",
                                                                       manufacturer);
                if (addedManufacturer != null)
                {
                    addedCategoryValues.Add(addedManufacturer);
                }
                var addedDescription = AddCategoryValueToUserDatabase(newPart, partType, "Description", description);
                if (addedDescription != null)
                {
                    addedCategoryValues.Add(addedDescription);
                }
                var addedCost = AddCategoryValueToUserDatabase(newPart, partType, "Cost", cost);
                if (addedCost != null)
                {
                    addedCategoryValues.Add(addedCost);
                }

                // These results are set only when every step above succeeded; after an exception
                // they keep their previous values, which are null on a fresh controller.
                NewPartKey = newPart.Key;
                NewFeatureType = newPart.FeatureType;
                NewPartCategoryValues = addedCategoryValues;
            }
            catch (System.Exception ex)
            {
                // The error is only shown to the user; any feature or values saved before the
                // failure are not removed here.
                MessageBox.Show(ex.Message, Resources.ProductName);
            }
            // Reached on both success and failure, so the form closes either way.
            View.CloseForm();
        }

        /// <summary>
        ///   Shows the new part type dialog.
        /// </summary>
        public void ShowNewPartTypeDialog()
        {
            // The dialog is modal and its form is disposed by the using block; the part-type list
            // is reloaded after it closes so a newly created type can be picked.
            var newPartTypeController = new NewPartTypeController();
            using (var form = new NewPartTypeForm())
            {
                newPartTypeController.View = form;
                form.ShowDialog();
                View.PopulatePartTypes();
            }
        }

        #endregion

        #region Helpers

        /// <summary>
        ///   Adds a category value to the database where the feature is applicable.
        /// </summary>
        private static CatalogAttributeValue AddCategoryValueToUserDatabase(CatalogFeature feature,
                                                                            CatalogFeatureType featureType,
                                                                            string categoryName, string categoryValue)
        {
            var storage = Runner.NinjectKernel.Get<CatalogManager>().CurrentCatalog.Storage;

            // An empty name or value returns null and writes nothing to storage.
            if (string.IsNullOrEmpty(categoryName) || string.IsNullOrEmpty(categoryValue))
            {
                return null;
            }

            // Build category.
            var categoryKey = new CatalogAttributeKey(categoryName, featureType.Name);
            // Every category is created with the String data type, so cost is stored as the text
            // the user typed.
            var category = new CatalogAttribute(categoryKey, AttributeDataType.String);

            // Add the category to the catalog if it does not exist.
            if (!storage.DoesCategoryExist(categoryKey))
            {
                // Existence is checked by key, which combines the category name with the part type
                // name, so the same category name under another type is a separate category, while
                // later parts of the same type reuse it.
                storage.Add(category);
            }

            // Add the category value.
            var categoryValueObject = new CatalogAttributeValue(categoryKey, feature.Key, categoryValue);
            storage.Add(categoryValueObject);
            return categoryValueObject;
        }

        #endregion
    }
}
