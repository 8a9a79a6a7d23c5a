using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Catalog;
using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the contract that must be fulfilled by the view.
    /// </summary>
    public interface IPartsBrowserView : IView
    {
        ///<summary>
        /// Closes the Part Browser form.
        ///</summary>  
        void Close();

        ///<summary>
        /// Shows the list of Grid or Hierarchical Catalog categories.
        ///</summary>  
        ///<param name="categories">List of Catalog Category names to display.</param>
        void LoadCategoryList(IList<string> categories);

        ///<summary>
        /// Loads a list of category values.
        ///</summary>  
        ///<param name="category">The Catalog Category name.</param>
        ///<param name="categoryValues">The list of category values for the specified Catalog Category.</param>
        void LoadCategoryValueList(string category, IList<string> categoryValues);

        ///<summary>
        /// Sets the list of available Part Database Catalogs to show to the user.
        ///</summary>  
        ///<param name="partDatabases">List of Catalog names.</param>
        void LoadPartDatabaseList(IList<string> partDatabases);

        /// <summary>
        /// Loads the Part List into the View.
        /// </summary>
        /// <param name="parts">The list of Parts loaded.</param>
        /// <param name="categoryValues">The list of category values for the specified Catalog.</param>
        void LoadPartList(ReadOnlyCollection<Key> parts, IList<Dictionary<string, string>> categoryValues);

        ///<summary>
        /// Loads the top level list with the specified Part Types.
        ///</summary>  
        ///<param name="partTypes">The list of Part Types.</param>
        /// <param name="catalogId">The id of the Catalog the Part Types came from.</param>
        void LoadPartTypeList(IList<CatalogFeatureType> partTypes, Guid catalogId);

        ///<summary>
        /// Sets whether or not the controls for entering a new part should be displayed.
        ///</summary>  
        ///<param name="enabled">True if the controls for entering a new part should 
        ///be displayed; otherwise false.</param>
        void SetAddNewEnabled(bool enabled);

        ///<summary>
        /// Sets whether the Back button is shown and enabled.
        ///</summary>  
        ///<param name="enabled">True will display the Back button and enable it for use. <c>False</c> will hide the button.</param>
        void SetBackEnabled(bool enabled);

        ///<summary>
        /// Shows the feedback in the listbox that no parts/features were found.
        ///</summary>  
        void SetNoMatchesFound();
    }
}
