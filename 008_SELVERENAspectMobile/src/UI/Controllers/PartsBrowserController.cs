using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Mobile.UI.Views;
using MVCSharpCF.Core;

namespace SELVEREN.Aspect.Mobile.UI.Controllers
{
    /// <summary>
    /// Represents the Controller for viewing a list of Catalog parts.
    /// </summary>
    public class PartsBrowserController : ControllerBase<IPartsBrowserView>, IDisposable
    {
        /// <summary>
        /// The PartBrowser model instance this controller acts on.
        /// </summary>
        public readonly ObjectBrowser Browser;

        /// <summary>
        /// Initializes a new instance of the PartBrowserController class
        /// </summary>
        /// <param name="partBrowser">The PartBrowser model instance this controller acts on.</param>
        public PartsBrowserController(ObjectBrowser partBrowser)
        {
            Browser = partBrowser;
            // Handlers are attached for the controller's whole life; Dispose must run to detach
            // them, or the Browser keeps this controller and its view reachable.
            SubscribeToBrowser();
        }

        /// <summary>
        /// Gets the meta data about the Catalog the selected Part came from, or null if nothing is selected.
        /// </summary>
        public CatalogInfo CurrentCatalog { get; private set; }

        /// <summary>
        /// Gets the type information about the Part that was selected, or null if no Part is selected.
        /// </summary>
        public CatalogFeatureType CurrentFeatureType { get; private set; }

        /// <summary>
        /// Gets the list of additional information attributes (or InFields), or null if no Part is selected.
        /// </summary>
        public IList<InFieldAttribute> CurrentPartTypeAdditionalInfoFields { get; private set; }

        /// <summary>
        /// Gets a flag to indicate whether we are selecting a Part for deletion or not.
        /// </summary>
        public bool DeleteMode
        {
            get { return Browser.DeleteMode; }
            // Delete mode lives on the Browser model, so it persists across views attached to the
            // same Browser.
            private set { Browser.DeleteMode = value; }
        }

        /// <summary>
        /// Gets or sets the View implementation.
        /// </summary>
        public override IPartsBrowserView View
        {
            get { return base.View; }
            set
            {
                if (value != null)
                {
                    // A null assignment is ignored, so the previous view stays attached rather
                    // than being cleared.
                    base.View = value;
                    // The view gets its controller back-reference before the reset, because the
                    // Browser's events are routed to this view as soon as Reset fires them.
                    base.View.Controller = this;

                    // HACK: Trigger the Reset event to force the view to load.
                    Browser.Reset();
                }
            }
        }

        /// <summary>
        /// Gets the list of category values of the Part that was selected, or null if no Part is selected.
        /// </summary>
        public IList<CatalogAttributeValue> SelectedPartCategoryValues { get; private set; }

        /// <summary>
        /// Gets the Part that was selected from the Part Browser.  If no Part is selected, will return null.
        /// </summary>
        public CatalogFeature SelectedFeature { get; private set; }

        #region PartBrowserController Members

        /// <summary>
        /// Clears the Part Browser selections and closes the browser.
        /// </summary>
        public void Cancel()
        {
            View.Close();
        }

        /// <summary>
        /// Navigates one level back in the Part Browser's navigation hierarchy.
        /// </summary>
        public void NavigateBack()
        {
            Browser.GoBack();
        }

        /// <summary>
        /// Selects the item at the specified index in the Part Browser.
        /// </summary>
        /// <param name="itemIndex">The index of the item to select.</param>
        public void SelectItem(int itemIndex)
        {
            Browser.SelectItem(itemIndex);
        }

        /// <summary>
        /// Sets whether the Part Browser should be selecting Parts for deleting or not.
        /// </summary>
        /// <param name="deleteMode"><c>True</c> if selected Parts should be queued for deletion; otherwise <c>False</c>.</param>
        public void SetDeleteMode(bool deleteMode)
        {
            DeleteMode = deleteMode;
        }

        /// <summary>
        /// Shows the Add User Part form for use in defining Parts on-the-fly.
        /// </summary>
        public void ShowAddUserPartForm()
        {
            try
            {
                // The wait cursor covers building the form, which can be slow on the device; it is
                // reset to default before the modal dialog so the user is not shown a busy cursor
                // while typing.
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

                AddUserPartController controller = new AddUserPartController();
                // The cast assumes the view is a Windows Forms Form; any other view implementation
                // throws here before the dialog opens.
                AddUserPartForm view = new AddUserPartForm { Owner = (System.Windows.Forms.Form)View };

                using (view)
                {
                    controller.View = view;
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;

                    // ShowDialog blocks until the user part form closes; the results are read only
                    // afterwards.
                    view.ShowDialog();


                    // A null key means the user cancelled or saved nothing, so the browser stays
                    // open and the current selection is left unchanged.
                    if (controller.NewPartKey != null)
                    {
                        SelectedFeature = new CatalogFeature(controller.NewFeatureType, controller.NewPartKey);
                        SelectedPartCategoryValues = controller.NewPartCategoryValues;
                        CurrentFeatureType = controller.NewFeatureType;
                        // A newly defined user part has no additional information fields, so an
                        // empty list is used instead of null to tell it apart from the
                        // no-selection state.
                        CurrentPartTypeAdditionalInfoFields = new List<InFieldAttribute>();
                        // The user part is tied to whatever catalog the browser is showing at the
                        // moment of adding.
                        CurrentCatalog = Browser.CurrentCatalog;

                        View.Close();
                    }
                }
            }
            finally
            {
                // The finally block restores the cursor even if creating the form or the dialog
                // throws.
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            }
        }

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The flag is always true from Dispose; no finalizer is declared, so only managed cleanup
        /// is done here.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                UnsubscribeFromBrowser();
            }
        }

        #endregion

        /// <summary>
        /// Retrieves the category attribute value from the list of category values.
        /// </summary>
        /// <param name="categoryValues">The list of category values from which to search.</param>
        /// <param name="attributeName">The name of the attribute that we want to retrieve the value for.</param>
        /// <returns>The category value of the attribute specified, if defined; otherwise <c>Null</c>.</returns>
        private static CatalogAttributeValue FindCategoryValue(IEnumerable<CatalogAttributeValue> categoryValues,
                                                               string attributeName)
        {
            // Null entries are skipped; with duplicate category names the first match wins, and
            // null is returned when nothing matches.
            return categoryValues.FirstOrDefault(
                value => value != null && value.CatalogAttributeKey.CategoryName == attributeName);
        }

        #region Event Handler Members

        /// <summary>
        /// Responds to the Part Broswer's CategoriesFound event by loading the found Categories into the View for display.
        /// </summary>
        /// <param name="sender">The Browser that raised the event.</param>
        /// <param name="e">Information about the event.</param>
        private void OnBrowserCategoriesFound(object sender, CategoriesFoundEventArgs e)
        {
            View.LoadCategoryList(e.Categories);
        }

        /// <summary>
        /// Responds to the Part Broswer's CategoryValuesFound event by loading the found values into the View for display.
        /// </summary>
        /// <param name="sender">The Browser that raised the event.</param>
        /// <param name="e">Information about the event.</param>
        private void OnBrowserCategoryValuesFound(object sender, CategoryValuesFoundEventArgs e)
        {
            View.LoadCategoryValueList(e.CatalogAttributeKey.CategoryName, e.CategoryValues);
        }

        /// <summary>
        /// Responds to the Part Broswer's NavigationStateChanged event by tell the View when a Navigate Back action is valid.
        /// </summary>
        /// <param name="sender">The Browser that raised the event.</param>
        /// <param name="e">Information about the event.</param>
        private void OnBrowserNavigationStateChanged(object sender, EventArgs e)
        {
            // Back is allowed only while the browser is inside a category; at every other
            // navigation state the button is hidden.
            View.SetBackEnabled(Browser.NavigationState == ObjectBrowserNavigationState.Back);
        }

        /// <summary>
        /// Responds to the Part Broswer's NoMatchesFound event by telling the View that there were no Parts found.
        /// </summary>
        /// <param name="sender">The Browser that raised the event.</param>
        /// <param name="e">Information about the event.</param>
        private void OnBrowserNoMatchesFound(object sender, EventArgs e)
        {
            View.SetNoMatchesFound();
        }

        /// <summary>
        /// Responds to the Part Broswer's PartSelected event by updating the view to show only the selected part.
        /// </summary>
        /// <param name="sender">The Browser that raised the event.</param>
        /// <param name="e">Information about the event.</param>
        private void OnBrowserPartSelected(object sender, CatalogFeatureSelectedEventArgs e)
        {
            // All selection fields are copied from the Browser before closing, so callers read a
            // consistent snapshot once the view is gone.
            CurrentFeatureType = Browser.CurrentFeatureType;
            CurrentPartTypeAdditionalInfoFields = Browser.CurrentPartTypeAdditionalInfoFields;
            SelectedPartCategoryValues = Browser.SelectedPartCategoryValues;
            // The feature is built from the type just copied, so CurrentFeatureType and
            // SelectedFeature always refer to the same type.
            SelectedFeature = new CatalogFeature(CurrentFeatureType, Browser.SelectedPartKey);
            CurrentCatalog = Browser.CurrentCatalog;

            View.Close();
        }

        /// <summary>
        /// Responds to the Part Broswer's PartsFound event by loading the found Parts into the View for display.
        /// </summary>
        /// <param name="sender">The Browser that raised the event.</param>
        /// <param name="e">Information about the event.</param>
        private void OnBrowserPartsFound(object sender, CatalogFeaturesFoundEventArgs e)
        {
            // Builds one dictionary per part, in the same order as e.CategoryValues, so the view
            // can pair each part with its entry by index.
            List<Dictionary<string, string>> nonTableCategoryListing =
                new List<Dictionary<string, string>>();

            foreach (ReadOnlyCollection<CatalogAttributeValue> categoryValues in e.CategoryValues)
            {
                /* Peel off Category attributes into dictionary for quick processing. */
                Dictionary<string, string> attributes = new Dictionary<string, string>();

                /* Determine which order to look for category values in */
                CatalogFeatureType catalogItemType = Browser.CurrentFeatureType;

                // Up to three browser categories are checked in order 1, 2, 3; an empty or null
                // category name is skipped. For example, if only categories 1 and 3 are set, each
                // dictionary holds at most two entries.
                if (!string.IsNullOrEmpty(catalogItemType.BrowserCategory1))
                {
                    CatalogAttributeValue attributeValue = FindCategoryValue(
                        categoryValues, catalogItemType.BrowserCategory1);

                    // The ContainsKey check stops Add from throwing when two browser categories
                    // name the same attribute; the value found first is kept.
                    if (attributeValue != null && !attributes.ContainsKey(
                        attributeValue.CatalogAttributeKey.CategoryName))
                    {
                        attributes.Add(attributeValue.CatalogAttributeKey.CategoryName, attributeValue.Value);
                    }
                }

                if (!string.IsNullOrEmpty(catalogItemType.BrowserCategory2))
                {
                    CatalogAttributeValue attributeValue = FindCategoryValue(
                        categoryValues, catalogItemType.BrowserCategory2);

                    if (attributeValue != null && !attributes.ContainsKey(
                        attributeValue.CatalogAttributeKey.CategoryName))
                    {
                        attributes.Add(attributeValue.CatalogAttributeKey.CategoryName, attributeValue.Value);
                    }
                }

                if (!string.IsNullOrEmpty(catalogItemType.BrowserCategory3))
                {
                    CatalogAttributeValue attributeValue = FindCategoryValue(
                        categoryValues, catalogItemType.BrowserCategory3);

                    if (attributeValue != null && !attributes.ContainsKey(
                        attributeValue.CatalogAttributeKey.CategoryName))
                    {
                        attributes.Add(attributeValue.CatalogAttributeKey.CategoryName, attributeValue.Value);
                    }
                }

                // The dictionary is added even when it is empty, which keeps the list aligned with
                // the parts.
                nonTableCategoryListing.Add(attributes);
            }

            View.LoadPartList(e.Parts, nonTableCategoryListing);
        }

        /// <summary>
        /// Responds to the Part Broswer's Reset event by reloading the top level list.
        /// </summary>
        /// <param name="sender">The Browser that raised the event.</param>
        /// <param name="e">Information about the event.</param>
        private void OnBrowserReset(object sender, EventArgs e)
        {
            // The part-type list is shown only when the browser is in its part type mode and has at
            // least one part type; an empty or null list falls through to the later checks.
            if (Browser.State == ObjectBrowserState.ObjectTypeMode && Browser.PartTypes != null &&
                Browser.PartTypes.Count > 0)
            {
                // Adding user parts is offered only for the reserved handheld parts catalog.
                View.SetAddNewEnabled(
                    Browser.CurrentCatalog.Id == ReservedGuids.HandheldPartsCatalog);
                View.LoadPartTypeList(Browser.PartTypes, Browser.CurrentCatalog.Id);
            }
            else if (Browser.State == ObjectBrowserState.DatabaseSelectionMode && Browser.AvailableCatalogs != null &&
                     Browser.AvailableCatalogs.Count != 0)
            {
                View.SetAddNewEnabled(false);
                List<string> catalogs = new List<string>();

                foreach (CatalogInfo catalog in Browser.AvailableCatalogs)
                {
                    catalogs.Add(catalog.Name);
                }

                View.LoadPartDatabaseList(catalogs);
            }
            else
            {
                // Any state that has nothing to list ends in the no-matches message with Add New
                // disabled.
                View.SetNoMatchesFound();
                View.SetAddNewEnabled(false);
            }

            // After any reset the browser is back at the top level, so Back is always hidden.
            View.SetBackEnabled(false);
        }

        /// <summary>
        /// Responds to the Part Broswer's PartTypesLoaded event by reloading the top level list.
        /// </summary>
        /// <param name="sender">The Browser that raised the event.</param>
        /// <param name="e">Information about the event.</param>
        private void OnPartTypesLoaded(object sender, EventArgs e)
        {
            // CurrentCatalog is dereferenced without a null check, so this event must be raised
            // only after a catalog is set.
            View.SetAddNewEnabled(Browser.CurrentCatalog.Id == ReservedGuids.HandheldPartsCatalog);
            View.LoadPartTypeList(Browser.PartTypes, Browser.CurrentCatalog.Id);
        }

        /// <summary>
        /// Attaches the event handlers to the Browser.
        /// </summary>
        private void SubscribeToBrowser()
        {
            // Each handler added here must be removed one-for-one in UnsubscribeFromBrowser, or a
            // detached controller still receives events.
            Browser.CategoryValuesFound += OnBrowserCategoryValuesFound;
            Browser.CategoriesFound += OnBrowserCategoriesFound;
            Browser.PartsFound += OnBrowserPartsFound;
            Browser.PartSelected += OnBrowserPartSelected;
            Browser.NoMatchesFound += OnBrowserNoMatchesFound;
            Browser.NavigationStateChanged += OnBrowserNavigationStateChanged;
            Browser.BrowserReset += OnBrowserReset;
            Browser.PartTypesLoaded += OnPartTypesLoaded;
        }

        /// <summary>
        /// Detaches the event handlers from the Browser.
        /// </summary>
        private void UnsubscribeFromBrowser()
        {
            Browser.CategoryValuesFound -= OnBrowserCategoryValuesFound;
            Browser.CategoriesFound -= OnBrowserCategoriesFound;
            Browser.PartsFound -= OnBrowserPartsFound;
            Browser.PartSelected -= OnBrowserPartSelected;
            Browser.NoMatchesFound -= OnBrowserNoMatchesFound;
            Browser.NavigationStateChanged -= OnBrowserNavigationStateChanged;
            Browser.BrowserReset -= OnBrowserReset;
            Browser.PartTypesLoaded -= OnPartTypesLoaded;
        }

        #endregion
    }
}
