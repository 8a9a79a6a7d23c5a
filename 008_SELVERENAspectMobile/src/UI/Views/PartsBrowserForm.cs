/*
 * Shows a drill-down browser (catalogs, categories, category values, part types and parts) in one
 * Resco AdvancedList, one screen at a time. A PartsBrowserController drives it through
 * IPartsBrowserView. Each Load method follows the same order: clear the rows, pick a normal and a
 * selected row template by name, set the header, add or bind rows, then focus the list. Row taps,
 * Back and Cancel go back to the controller. Part-type icons are cached in dictionaries and two
 * image lists that the designer file's Dispose also releases. Resize events reload the list
 * templates when resolution or orientation changes.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Forms;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using MVCSharpCF.Core.Views;
using SELVEREN.Aspect.Properties;
using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
	public partial class PartsBrowserForm : MasterForm, IPartsBrowserView
	{
		/// <summary>
		/// Used both as the form's Name and as the key passed to RescoTemplateLoader.LoadTemplate.
		/// </summary>
		private const string TemplateName = "PartsBrowserForm";

		private readonly IconPackReader _iconPack;
		/// <summary>
		/// Starts at VGA, so a first resize at VGA with an unchanged orientation does not trigger a
		/// template reload in OnFormResize.
		/// </summary>
		private Resolution _loadedResolution = Resolution.VGA;
    /// <summary>
    /// The up and down caches always gain an entry for the same key together, and
    /// _cachedIconsIndexes records that entry's position in both _upIcons and _downIcons, so one
    /// index serves both lists.
    /// </summary>
    private readonly Dictionary<IconIdentifier, System.Drawing.Bitmap> _cachedUpIcons = new Dictionary<IconIdentifier, System.Drawing.Bitmap>();
    private readonly Dictionary<IconIdentifier, int> _cachedIconsIndexes = new Dictionary<IconIdentifier, int>();
    private readonly Dictionary<IconIdentifier, System.Drawing.Bitmap> _cachedDownIcons = new Dictionary<IconIdentifier, System.Drawing.Bitmap>();

    public PartsBrowserForm(IconPackReader iconPack)
    {
      _iconPack = iconPack;
      // InitializeComponent must run before Componentize, which adds the created components to the
      // container so Dispose releases them.
      InitializeComponent();
      Componentize();
    }

		public void SetNoMatchesFound()
		{
			advancedList_Parts.SelectionMode = Resco.Controls.AdvancedList.SelectionMode.FullRowSelect;
			advancedList_Parts.DataRows.Clear();

			// The same template index is used for the normal and the selected state, so the single
			// row looks the same when tapped.
			var noMatchesTemplateIndex = GetTemplateIndex("NoMatchesTemplate");
			SetCurrentTemplateIndex(noMatchesTemplateIndex, noMatchesTemplateIndex);

			SetHeaderText(Resources.MapObjectIdentifierPlural);
			var noMatchesTemplate = new Resco.Controls.AdvancedList.Mapping(new[] { "value" });
      var data = new object[1];
      data[0] = "No Matches Found";
			var noMatchesRow = new Resco.Controls.AdvancedList.Row(noMatchesTemplateIndex, noMatchesTemplateIndex, data, noMatchesTemplate);
			advancedList_Parts.DataRows.Add(noMatchesRow);
			advancedList_Parts.Focus();
		}

		/// <summary>
		/// Rebuilds the icon lists for the given part types and binds the list to them, so each
		/// row's IconIndex column points into _upIcons (normal rows) or _downIcons (selected rows).
		/// </summary>
		public void LoadPartTypeList(IList<Features.Catalog.CatalogFeatureType> partTypes, Guid catalogId)
		{
			advancedList_Parts.SelectionMode = Resco.Controls.AdvancedList.SelectionMode.None;
			advancedList_Parts.DataRows.Clear();

			var partTypeItemIndex = GetTemplateIndex("PartTypeItem");
			var partTypeSelectedItemIndex = GetTemplateIndex("PartTypeSelectedItem");
			SetCurrentTemplateIndex(partTypeItemIndex, partTypeSelectedItemIndex);

			SetHeaderText(Resources.MapObjectClassDisplayIdentifierPlural);

			// The lists and bitmaps from the previous load are disposed and the caches are
			// cleared, so indexes restart at 0 for this call.
			if (_upIcons != null)
				_upIcons.Dispose();
			if (_downIcons != null)
				_downIcons.Dispose();

			_upIcons = new Resco.Controls.ImageListEx();
			_downIcons = new Resco.Controls.ImageListEx();

			foreach (var previouslyLoadedIconImage in _cachedDownIcons.Values)
			{
				previouslyLoadedIconImage.Dispose();
			}

			foreach (var previouslyLoadedIconImage in _cachedUpIcons.Values)
			{
				previouslyLoadedIconImage.Dispose();
			}

			_cachedDownIcons.Clear();
			_cachedIconsIndexes.Clear();
			_cachedUpIcons.Clear();

			foreach (var partType in partTypes)
			{
        var symbolSettings = Mobile.ArcGIS.LayerFactory.GetSymbolSettingsForCatalog(partType.Name, catalogId);

			  // The icon size follows the form's current resolution at load time.
			  var iconSize = (Resolution == Resolution.VGA) ? IconSize.VGA : IconSize.QVGA;
				var iconIndex = symbolSettings.IconIndex;
        IconIdentifier iconId = new IconIdentifier(IconType.PartBrowserIcon, iconSize, iconIndex);
        int iconListIndex = -1;
        // Only the first part type with a given icon loads it. For example, icon indexes 3, 5, 3
        // give list positions 0, 1, 0, and the second 3 reuses position 0 through the else branch.
        if (!_cachedUpIcons.ContainsKey(iconId) && !_cachedDownIcons.ContainsKey(iconId))
        {
          var iconImage = _iconPack.GetIcon(IconType.PartBrowserIcon, iconSize, iconIndex + "-up");
          _cachedUpIcons.Add(iconId, iconImage);
          _upIcons.Images.Add(iconImage);

          var downIconImage = _iconPack.GetIcon(IconType.PartBrowserIcon, iconSize, iconIndex + "-down");
          _cachedDownIcons.Add(iconId, downIconImage);
          _downIcons.Images.Add(downIconImage);

          // The up and down lists grow in step, so the last index of _upIcons is also the index of
          // the matching down image.
          iconListIndex = _upIcons.Images.Count - 1;
          _cachedIconsIndexes.Add(iconId, iconListIndex);
        }
        else if (_cachedIconsIndexes.ContainsKey(iconId))
        {
          iconListIndex = _cachedIconsIndexes[iconId];
        }

        // Written back onto the part type so the bound "IconIndex" column can select the image.
        // The value stays -1 if neither branch runs.
        partType.IconIndex = iconListIndex;
			}

      // Cell template 1 is the "IconIndex" image cell in the designer's PartTypeItem and
      // PartTypeSelectedItem layouts. The type check skips the assignment if a loaded template
      // puts some other cell there.
      if (advancedList_Parts.Templates[partTypeItemIndex].CellTemplates[1] is Resco.Controls.AdvancedList.ImageCell)
			  (advancedList_Parts.Templates[partTypeItemIndex].CellTemplates[1] as Resco.Controls.AdvancedList.ImageCell).ImageList = _upIcons;
      if (advancedList_Parts.Templates[partTypeSelectedItemIndex].CellTemplates[1] is Resco.Controls.AdvancedList.ImageCell)
			  (advancedList_Parts.Templates[partTypeSelectedItemIndex].CellTemplates[1] as Resco.Controls.AdvancedList.ImageCell).ImageList = _downIcons;

			// Binding through DataSource shows the Name and IconIndex properties of each part
			// type.
			advancedList_Parts.DataSource = partTypes;

			advancedList_Parts.Focus();
		}

		public void LoadPartDatabaseList(IList<string> partDatabases)
		{
			advancedList_Parts.SelectionMode = Resco.Controls.AdvancedList.SelectionMode.None;
			advancedList_Parts.DataRows.Clear();

			var smallItemIndex = GetTemplateIndex("SmallItem");
			var selectedSmallItemIndex = GetTemplateIndex("SelectedSmallItem");
			SetCurrentTemplateIndex(smallItemIndex, selectedSmallItemIndex);

			SetHeaderText(string.Format("{0} Catalog Selection", Resources.MapObjectIdentifier));

			var template = new Resco.Controls.AdvancedList.Mapping(new[] { "Name" });
			var data = new object[1];

			foreach (var partDatabase in partDatabases)
			{
        data[0] = partDatabase;
				advancedList_Parts.DataRows.Add(new Resco.Controls.AdvancedList.Row(smallItemIndex, selectedSmallItemIndex, data, template));
			}

			advancedList_Parts.Focus();
		}

	  /// <summary>
	  /// Each value gets its own one-element array, mapped to the "Name" column.
	  /// </summary>
	  public void LoadCategoryValueList(string category, IList<string> categoryValues)
		{
			advancedList_Parts.SelectionMode = Resco.Controls.AdvancedList.SelectionMode.None;
			advancedList_Parts.DataRows.Clear();

			var smallItemIndex = GetTemplateIndex("SmallItem");
			var selectedSmallItemIndex = GetTemplateIndex("SelectedSmallItem");
			SetCurrentTemplateIndex(smallItemIndex, selectedSmallItemIndex);

			SetHeaderText(category);

			var template = new Resco.Controls.AdvancedList.Mapping(new[] { "Name" });

			foreach (var categoryValue in categoryValues)
			{
				var row = new[] { categoryValue };
				advancedList_Parts.DataRows.Add(new Resco.Controls.AdvancedList.Row(smallItemIndex, selectedSmallItemIndex, row, template));
			}

			advancedList_Parts.Focus();
		}

		public void LoadCategoryList(IList<string> categories)
		{
			advancedList_Parts.SelectionMode = Resco.Controls.AdvancedList.SelectionMode.None;
			advancedList_Parts.DataRows.Clear();

			var smallItemIndex = GetTemplateIndex("SmallItem");
			var selectedSmallItemIndex = GetTemplateIndex("SelectedSmallItem");
			SetCurrentTemplateIndex(smallItemIndex, selectedSmallItemIndex);
			SetHeaderText("Remaining Categories");

			var template = new Resco.Controls.AdvancedList.Mapping(new[] { "Name" });
			var data = new object[1];
			foreach (var category in categories)
			{
        data[0] = category;
        advancedList_Parts.DataRows.Add(new Resco.Controls.AdvancedList.Row(smallItemIndex, selectedSmallItemIndex, data, template));
			}

			// The count suffix appears only when the browser reports more than zero matches, for
			// example 12 gives "Show Matching Objects (12)".
			var countString = string.Empty;
			if (Controller is PartsBrowserController && (Controller as PartsBrowserController).Browser.TotalMatchingParts > 0)
			{
				countString = " (" + (Controller as PartsBrowserController).Browser.TotalMatchingParts + ")";
			}

      // This row is added after every category, so its row index equals categories.Count.
      data[0] = "Show Matching Objects" + countString;
      advancedList_Parts.DataRows.Add(new Resco.Controls.AdvancedList.Row(smallItemIndex, selectedSmallItemIndex, data, template));

			advancedList_Parts.Focus();
		}

		public void SetBackEnabled(bool enabled)
		{
			mnuBack.Enabled = enabled;
			// When disabled, the menu text is blanked so the soft key shows nothing.
			mnuBack.Text = enabled ? "Back" : string.Empty;
		}

		public void SetAddNewEnabled(bool enabled)
		{
			// 0 and 7 are the positions of Header (with the New button) and HeaderNoNew, in the
			// order the designer adds the templates.
			advancedList_Parts.HeaderRow.TemplateIndex = enabled ? 0 : 7;
		}

	  /// <summary>
	  /// parts and categoryValues are parallel: row i reads categoryValues[i], so categoryValues
	  /// needs at least parts.Count entries.
	  /// </summary>
	  public void LoadPartList(ReadOnlyCollection<DataStorage.Key> parts, IList<Dictionary<string, string>> categoryValues)
		{
			advancedList_Parts.DataRows.Clear();

			var largeItemIndex = GetTemplateIndex("LargeItem");
      var largeItemSelectedIndex = GetTemplateIndex("LargeItemSelected");
      SetCurrentTemplateIndex(largeItemIndex, largeItemSelectedIndex);

			SetHeaderText(Resources.MapObjectIdentifierPlural);

			var template = new Resco.Controls.AdvancedList.Mapping(new[] { "Description", "PartNumber", "Cost" });

			for (var part = 0; part < parts.Count; part ++)
			{
				var displayValues = new[] { string.Empty, string.Empty, string.Empty };

				// Each of the first three categories takes a slot, in order, even when its value
				// is empty; that slot then stays blank. For example, {A:"", B:"x", C:"y", D:"z"}
				// gives ["", "B: x", "C: y"].
				var activeCategories = 0;
				foreach (var categoryValue in categoryValues[part])
				{
					if (activeCategories == 3)
						break;
					else if (string.IsNullOrEmpty(categoryValue.Value))
					{
						activeCategories++;
						continue;
					}

					displayValues[activeCategories] = categoryValue.Key + ": " + categoryValue.Value;
					activeCategories++;
				}

				// Slot 0 maps to the "Description" column, which the designer's LargeItem draws in
				// the middle line, below PartNumber (slot 1) and above Cost (slot 2).
				var row = new Resco.Controls.AdvancedList.Row(largeItemIndex, largeItemSelectedIndex, displayValues, template);
				advancedList_Parts.DataRows.Add(row);
			}

			advancedList_Parts.Focus();
		}
		#region Helper Methods

		private Resco.Controls.ImageListEx _downIcons;
		private Orientation _loadedOrientation;
		private Resco.Controls.ImageListEx _upIcons;

		private int GetTemplateIndex(string templateName)
		{
			// Looks up the template by name, then converts it to its position, because rows and
			// the list take template indexes.
			var template = advancedList_Parts.Templates[templateName];
			var templateIndex = advancedList_Parts.Templates.IndexOf(template);
			return templateIndex;
		}

		private void SetCurrentTemplateIndex(int primaryTemplateIndex, int selectedTemplateIndex)
		{
			advancedList_Parts.SelectedTemplateIndex = selectedTemplateIndex;
			advancedList_Parts.TemplateIndex = primaryTemplateIndex;
		}


		// Set the dynamic Header Text
		private void SetHeaderText(string text)
		{
			// Expects Controller to be a PartsBrowserController, since DeleteMode is read from the
			// cast result directly.
			var controller = Controller as PartsBrowserController;

			if (controller.DeleteMode)
			{
				advancedList_Parts.HeaderRow[0] = text + " (Delete Mode)";
				return;
			}

			// Outside delete mode, a leftover " (Delete Mode)" suffix is cut off, so "Parts
			// (Delete Mode)" becomes "Parts".
			if (text.Contains(" (Delete Mode)"))
				text = text.Substring(0, text.IndexOf(" (Delete Mode)"));

			advancedList_Parts.HeaderRow[0] = text;
		}
		#endregion

		#region Event Handlers

		private void OnRowButtonClick(object sender, Resco.Controls.AdvancedList.CellEventArgs e)
		{
			var controller = Controller as PartsBrowserController;

			if (controller != null)
				switch (e.Cell.Name)
				{
					case "AddUserPartButton":
						controller.ShowAddUserPartForm();
						break;
				}
		}

		private void OnRowEntered(object sender, Resco.Controls.AdvancedList.RowEnteredEventArgs e)
		{
		    var controller = Controller as PartsBrowserController;
		    if (controller != null)
            {
                // Repaints the list and pauses 100 ms so the row's selected template shows before
                // the controller starts work that may replace the rows.
                advancedList_Parts.Refresh();
                System.Threading.Thread.Sleep(100);

                try
                {
                    Cursor.Current = Cursors.WaitCursor;
                    controller.SelectItem(e.RowIndex);
                }
                finally
                {
                    // Restored in finally, so the wait cursor is cleared even if SelectItem
                    // throws.
                    Cursor.Current = Cursors.Default;
                }
		    }
		}

		private void OnBackClick(object sender, EventArgs e)
		{
			var controller = Controller as PartsBrowserController;
			if (controller != null)
			{
				try
				{
					Cursor.Current = Cursors.WaitCursor;
					controller.NavigateBack();
				}
				finally
				{
					Cursor.Current = Cursors.Default;
				}
			}
		}

		private void OnCancelClick(object sender, EventArgs e)
		{
			var controller = Controller as PartsBrowserController;
			if (controller != null)
				controller.Cancel();
		}

		private void OnFormResize(object sender, EventArgs e)
		{
			// Templates are reloaded only when the resolution or orientation differs from the last
			// successful load.
			if (this.Resolution != _loadedResolution || this.Orientation != _loadedOrientation)
			{
				try
				{
					ForcePortrait();

					RescoTemplateLoader.LoadTemplate(advancedList_Parts, TemplateName, this.Orientation, this.Resolution);

					// Updated only after LoadTemplate succeeds, so a failed load is tried again on
					// the next resize.
					_loadedOrientation = this.Orientation;
					_loadedResolution = this.Resolution;
				}
				catch (RescoTemplateLoadException ex)
				{
					ShowOkPrompt(ex.Message, SELVEREN.Aspect.Properties.Resources.ProductName);
				}
			}
		}

		private void OnScrollBarResize(object sender, EventArgs e)
		{
			var width = 0;
			var btnHeight = 0;
			var thumbHeight = 0;

			// VGA uses a 49-pixel width, 91-pixel thumb and 41-pixel buttons; other resolutions
			// use 25, 46 and 21.
			width = Resolution == Resolution.VGA ? 49 : 25;
			thumbHeight = Resolution == Resolution.VGA ? 91 : 46;
			btnHeight = Resolution == Resolution.VGA ? 41 : 21;

			scrollBar.Width = width;
			advancedList_Parts.ScrollbarWidth = width;

			scrollBar.MaximumThumbHeight = thumbHeight;
			// Equal minimum and maximum heights give the thumb a fixed size whatever the list
			// length.
			scrollBar.MinimumThumbHeight = thumbHeight;

			scrollBar.DownButtonHeight = btnHeight;
			scrollBar.UpButtonHeight = btnHeight;

			scrollBar.ThumbMargins = new Resco.Controls.ScrollBar.MarginPadding(0, 1, 0, 1);
		}

		private void PartsBrowserForm_Load(object sender, EventArgs e)
		{
			ForcePortrait();
		}


		#endregion

		#region IPartsBrowserView

		/// <summary>
		/// The explicit interface member forwards to Form.Close.
		/// </summary>
		void IPartsBrowserView.Close()
		{
			this.Close();
		}


		#endregion

    /// <summary>
    /// A value key for the icon caches. Two identifiers are equal only when the type, size and
    /// index all match, so separate instances built from the same numbers find the same dictionary
    /// entry.
    /// </summary>
    private struct IconIdentifier
    {
      public IconType IconType { get; private set; }
      public IconSize IconSize { get; private set; }
      public int IconIndex { get; private set; }

      public IconIdentifier(IconType iconType, IconSize iconSize, int iconIndex) : this()
      {
        IconType = iconType;
        IconSize = iconSize;
        IconIndex = iconIndex;
      }

      public bool Equals(IconIdentifier other)
      {
        return IconType == other.IconType && IconSize == other.IconSize && IconIndex == other.IconIndex;
      }

      public override bool Equals(object obj)
      {
        if (ReferenceEquals(null, obj)) return false;
        return obj is IconIdentifier && Equals((IconIdentifier)obj);
      }

      public override int GetHashCode()
      {
        // unchecked lets the multiply-and-XOR wrap on overflow instead of throwing, whatever the
        // project's overflow checking setting.
        unchecked
        {
          var result = (int)IconType;
          result = (result*397) ^ (int)IconSize;
          result = (result*397) ^ IconIndex;
          return result;
        }
      }
    }
  }
}
