/*
 * Builds a mobile form that shows a spatial feature's attributes as a list of labelled detail
 * items and reads the edited values back. LoadPartDetails records the feature, clears the detail
 * view and adds one control per attribute, chosen by data type, followed by a spacer row. Category
 * strings become drop-downs filled from the feature type's catalog, which comes from the
 * CatalogManager in the Ninject kernel. FillDictionaryFromInputControls later turns each editable
 * control into a name-to-value entry. Save and Cancel set DialogResult and close the form, and the
 * input panel's state decides how the detail view docks.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Mobile.Properties;
using SELVEREN.Common.Logging;
using MVCSharpCF.Core.Views;
using Ninject;
using Resco.Controls.CommonControls;
using Resco.Controls.DetailView;
using ToolbarItem = Resco.Controls.CommonControls.ToolbarItem;
using ToolbarItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType;
using System.Collections.ObjectModel;
using ComboBox = Resco.Controls.DetailView.ItemComboBox;
using ComboBoxStyle = Resco.Controls.DetailView.RescoComboBoxStyle;
using DateTimePickerStyle = Resco.Controls.DetailView.RescoDateTimePickerStyle;
using DateTimePicker = Resco.Controls.DetailView.ItemDateTime;
using DetailViewStyle = Resco.Controls.DetailView.RescoItemStyle;


namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// A form designed for editing part properties.
    /// </summary>
    public class PartPropertiesForm : MasterForm, IPartPropertiesView
    {
        #region Fields

        /// <summary>
        /// Makes sure the out-of-date catalog message appears at most once for this form instance;
        /// nothing shown here resets it, so later loads on the same form stay silent.
        /// </summary>
        private bool _errorMessageDisplayed = false;
        /// <summary>
        /// Set by LoadPartDetails; category attributes read its FeatureType.CatalogId and Name, so
        /// it must be assigned before any item is built.
        /// </summary>
        private SpatialFeature _feature;

        #endregion Fields

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="PartPropertiesForm"/> class.
        /// </summary>
        public PartPropertiesForm()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            Componentize();
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Keys come from the item labels with colons removed, so "Depth:" becomes "Depth".
        /// Dictionary.Add throws if two items share a label. Spacer rows are plain Items that match
        /// no branch, so they are skipped, and so is any disabled or read-only control.
        /// </summary>
        public Dictionary<string, object> FillDictionaryFromInputControls()
        {
            // Hold new values in a temporary dictionary. We will not actually update the
            // feature until the user select "Save".
            var attributes = new Dictionary<string, object>();

            foreach (Item item in detailViewReqInfo.Items)
            {
                // Text boxes use ReadOnly while the other controls use Enabled, which matches how
                // AddDetailItemForDataTag marks editability for each kind.
                if (item is Resco.Controls.DetailView.ItemTextBox) // includes multiline
                {
                    var itemTextBox = item as Resco.Controls.DetailView.ItemTextBox;
                    if (!itemTextBox.ReadOnly) // can't change read only attributes
                        attributes.Add(itemTextBox.Label.Replace(":", ""), itemTextBox.Text);
                }
                else if (item is Resco.Controls.DetailView.ItemDateTime)
                {
                    var itemDateTime = item as Resco.Controls.DetailView.ItemDateTime;
                    if (itemDateTime.Enabled) // only add the editable ones
                        attributes.Add(itemDateTime.Label.Replace(":", ""), itemDateTime.DateTime);
                }
                else if (item is Resco.Controls.DetailView.ItemNumeric)
                {
                    var itemNumeric = item as Resco.Controls.DetailView.ItemNumeric;
                    if (!itemNumeric.Enabled)
                        continue;
                    // The Tag is set to "Int" or "Double" when the numeric item is created; any
                    // other tag adds no entry.
                    switch (itemNumeric.Tag.ToString())
                    {
                        case "Double":
                            attributes.Add(itemNumeric.Label.Replace(":", ""), 
                                Convert.ToDouble(itemNumeric.NumericValue));
                            break;
                        case "Int":
                            // The control's bounds are set to the int range, so this
                            // decimal-to-int cast stays in range.
                            attributes.Add(itemNumeric.Label.Replace(":", ""), 
                                (int)itemNumeric.NumericValue);
                            break;
                    }
                }
                else if (item is Resco.Controls.DetailView.ItemComboBox)
                {
                    var itemCombo = item as Resco.Controls.DetailView.ItemComboBox;
                    if (!itemCombo.Enabled)
                        continue;
                    // The value is stored as the selected object, which is either a catalog entry
                    // or the attribute's current value.
                    attributes.Add(itemCombo.Label.Replace(":", ""), itemCombo.SelectedItem);
                }
            }

            return attributes;
        }

        /// <summary>
        /// Editable attributes come first, then read-only ones, then geometry. Only the first group
        /// is built with allowEdit true, so only those values come back from
        /// FillDictionaryFromInputControls.
        /// </summary>
        public void LoadPartDetails(IEnumerable<FeatureAttribute> editableDataTags, IEnumerable<FeatureAttribute> readOnlyDataTags, 
                IEnumerable<FeatureAttribute> geometryInfo, SpatialFeature feature)
        {
            _feature = feature;
            // Clearing also removes the designer-created PSI item, so the view holds only the
            // items added below.
            detailViewReqInfo.Items.Clear();
            detailViewReqInfo.SuspendLayout();
            detailViewReqInfo.SuspendRedraw();

            Cursor.Current = Cursors.WaitCursor;

            foreach (FeatureAttribute tag in editableDataTags)
                AddDetailItemForDataTag(tag, true);

            foreach (FeatureAttribute tag in readOnlyDataTags)
                AddDetailItemForDataTag(tag, false);

            foreach (FeatureAttribute tag in geometryInfo)
                AddDetailItemForDataTag(tag, false);

            detailViewReqInfo.ResumeLayout();
            detailViewReqInfo.ResumeRedraw();

            Cursor.Current = Cursors.Default;
        }

        private void AddDetailItemForDataTag(FeatureAttribute tag, bool allowEdit)
        {
            Item item = null;
            // These limits are the decimal range expressed as doubles, used to clamp double values
            // so they fit the numeric control's decimal-based bounds.
            double minValue = (double)Decimal.MinValue;
            double maxValue = (double)Decimal.MaxValue;

            switch (tag.DataType)
            {
                case AttributeDataType.String: 
                    if (tag.AttributeType == AttributeType.Category)
                    {
                        // get the catalog from the CatalogManager
                        var catalogMgr = Runner.NinjectKernel.Get<CatalogManager>(); //gets configured singleton catalog manager

                        // Without a catalog, the control is a disabled one-entry drop-down showing
                        // the current value or a notice. Because it is disabled, the fill method
                        // leaves it out.
                        if (!catalogMgr.HasExistingCatalog(_feature.FeatureType.CatalogId)) // no catalog so show current value only
                        {
                            object currentValue = (tag.GetValue() == null)
                                                      ? "Unknown: Could not find catalog."
                                                      : tag.GetValue();

                            List<object> values = new List<object>() { currentValue };
                            item = new ComboBox(tag.Name, ComboBoxStyle.DropDownList)
                                       {
                                           DataSource = values,
                                           SelectedItem = values[0],
                                           Enabled = false
                                       };
                            break;
                        }
                            
                        // Load The Catalog for this feature type.                       
                        catalogMgr.LoadPartCatalog(_feature.FeatureType.CatalogId);
                        CatalogStorage storage = catalogMgr.CurrentCatalog.Storage;

                        // now get the fields for this part type
                        var inFieldAttributes = storage.GetAdditionalInfoFields(_feature.FeatureType.Name);

                        // When the part type has no fields, the loop below matches nothing and
                        // item stays null. The attribute is then not shown at all, and the user is
                        // told once.
                        if ((inFieldAttributes.Count == 0) && !_errorMessageDisplayed)
                        {
                            _errorMessageDisplayed = true;

                            //find which catalog this is
                            foreach (var ci in catalogMgr.UsableCatalogs)
                            {
                                if (ci.Id == _feature.FeatureType.CatalogId)
                                {
                                    MessageBox.Show(@"The " + ci.Name +
                                        " database is out of date. Some attributes may not display correctly.",
                                        Properties.Resources.Aspect);
                                }
                            }
                        }
                            
                        // find our field

                        foreach (var att in inFieldAttributes)
                        {
                            
                            // Only a selectable field whose name equals the attribute name
                            // produces a drop-down. If several match, the last one wins.
                            if (att is SelectableInFieldAttribute
                                && att.FieldName == tag.Name)
                            {
                                var att1 = (SelectableInFieldAttribute) att;
                                att1.GetSelectableValues(storage);
                                var values = att1.SelectableValues;
                                // If the catalog returns no choices, a fixed three-entry list is
                                // used so the drop-down is never empty.
                                if (values == null || values.Count == 0)
                                    values = new ReadOnlyCollection<string>(new List<string>() {"1", "2", "3"});

                                // A null current value selects the first entry, so saving an
                                // untouched drop-down stores that entry.
                                Object currentValue = (tag.GetValue() == null) ? values[0] : tag.GetValue();
                                item = new ComboBox(att1.FieldName, ComboBoxStyle.DropDownList)
                                           {
                                               DataSource = values,
                                               SelectedItem = currentValue,
                                               Enabled = allowEdit
                                           };
                            }
                        }
                    }
                    else
                    {
                        // Non-category strings are assumed to be StringAttribute; any other
                        // subtype would throw InvalidCastException here.
                        var stringTag = (StringAttribute)tag;
                        // Both text variants allow 1000 characters. The multi-line one is taller,
                        // wraps and scrolls vertically, and is tagged "MultiLine".
                        if (stringTag.IsMultiLine) // We will not validate max string length for long strings
                            item = new Resco.Controls.DetailView.ItemTextBox(string.Format("{0}:", tag.Name))
                                       {
                                           MaxLength = 1000,
                                           ScrollBars = ScrollBars.Vertical,
                                           Height = 45,
                                           MultiLine = true,
                                           WordWrap = true,
                                           Tag = "MultiLine",
                                           ReadOnly = !allowEdit,
                                           Text = ((StringAttribute) tag).Value
                                       };

                        else
                            item = new Resco.Controls.DetailView.ItemTextBox(string.Format("{0}:", tag.Name))
                                       {
                                           MaxLength = 1000,
                                           Text = ((StringAttribute) tag).Value,
                                           ReadOnly = !allowEdit
                                       };
                    }
                    break;
                case AttributeDataType.Int:

                    item = new ItemNumeric
                               {
                                   Maximum = new decimal(int.MaxValue),
                                   Minimum = new decimal(int.MinValue),
                                   DecimalPlaces = 0,
                                   Tag = "Int",
                                   Enabled = allowEdit
                               };
                    
                    // A null value shows as 0. A non-null value must be a boxed int, or the
                    // unboxing cast throws.
                    int lg = (tag.GetValue() != null) ? (int)tag.GetValue() : 0;
                    if (lg > int.MaxValue)
                        lg = int.MaxValue;
                    if (lg < int.MinValue)
                        lg = int.MinValue;
                    item.Value = lg;
                    break;
                case AttributeDataType.Double:
                    // Each bound is built with all 96 mantissa bits set, so the control accepts
                    // the full decimal range, the same range used by the clamp below.
                    item = new ItemNumeric
                               {
                                   // In begin state we have attributes written in file with value Double.MaxValue
                                   Minimum =  new decimal(-1, -1, -1, true, 0),
                                   Maximum = new decimal(-1, -1, -1, false, 0),
                                   DecimalPlaces = 2,
                                   Tag = "Double",
                                   Enabled = allowEdit
                               };
                    
                    // A null value shows as 0. A stored Double.MaxValue is clamped down to
                    // (double)Decimal.MaxValue, roughly 7.9e28, so it fits the decimal range.
                    double lh = (tag.GetValue() != null) ? (double)tag.GetValue() : 0;
                    if (lh > maxValue)
                        lh = maxValue;
                    if (lh < minValue)
                        lh = minValue;
                    item.Value = lh;
                    break;
                case AttributeDataType.DateTime:
                    // A missing date shows today's date, and because blank dates are disallowed,
                    // saving an editable item stores that date.
                    item = new DateTimePicker(string.Format("{0}:", tag.Name), DateTimePickerStyle.Date)
                               {
                                   AllowNoneDate = false,
                                   DateTime = (tag.GetValue() != null) ? (DateTime)tag.GetValue() : DateTime.Now,
                                   Enabled = allowEdit
                               };
                    break;
            }
            // Item is null for an unmatched category field or an unhandled data type. Nothing is
            // added then, not even the spacer.
            if (item != null)
            {
                item.Style = DetailViewStyle.LabelBox;
                item.LabelAlignment = HorizontalAlignment.Left;
                item.LabelFont = new Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold);
                // Every label is rewritten as "Name:", including combo boxes whose constructor got
                // the bare name. The fill method strips this colon to get its keys.
                item.Label = string.Format("{0}:", tag.Name);
                detailViewReqInfo.Items.Add(item);

                // If the feature has a Comments attribute, its item receives the initial focus.
                if(item.Label == string.Format("{0}:", "Comments"))
                {
                    item.SetFocus();
                }

                // A 10-pixel borderless spacer follows each attribute item. The fill method
                // ignores it because it is a plain Item.
                item = new Resco.Controls.DetailView.Item
                           {
                               Height = 10,
                               ItemBorder = Resco.Controls.DetailView.ItemBorder.None
                           };
                detailViewReqInfo.Items.Add(item);
            }

        }

        #endregion Methods

        #region Event Handlers

        private void OnSaveMenuItemClicked(object sender, EventArgs e)
        {
            detailViewReqInfo.Focus(); // force focus to lose so we get proper value changed events
            DialogResult = DialogResult.OK;
            Close();
        }

        private void OnCancelMenuItemClicked(object sender, EventArgs e)
        {
            detailViewReqInfo.Focus(); // force focus to lose so we get proper value changed events
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void OnFormLoad(object sender, EventArgs e)
        {
            // The initial docking is applied by calling the EnabledChanged handler directly, since
            // no change event fires for the input panel's starting state.
            ForcePortrait();
            inputPanel_EnabledChanged(sender, e);
        }

        private void OnFormClosing(object sender, CancelEventArgs e)
        {
            // Turns the soft input panel off when the form closes, whether through Save, Cancel or
            // otherwise.
            if (inputPanel.Enabled)
                inputPanel.Enabled = false;
        }

        private void OnFieldGuideClick(object sender, EventArgs e)
        {
            Runner.OpenFieldGuide();
        }

        private void inputPanel_EnabledChanged(object sender, EventArgs e)
        {
            if (inputPanel.Enabled)
            {
                detailViewReqInfo.Dock = DockStyle.Top;

                // The detail view takes the space above the soft keyboard, less the toolbar. For
                // example, a visible desktop of 188 pixels with a 30-pixel toolbar gives a height
                // of 158.
                detailViewReqInfo.Height = inputPanel.VisibleDesktop.Size.Height - toolbarControl1.Height;
            }
            else
                detailViewReqInfo.Dock = DockStyle.Fill;
        }
        #endregion Event Handlers

        #region Windows Form Designer generated code

        /// <summary>
        /// Container created in InitializeComponent; the input panel is constructed with it, and
        /// Componentize adds the other controls so that Dispose(true) disposes them together.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.MainMenu mainMenu1;
        private System.Windows.Forms.MenuItem menuItem_Done;
        private Resco.Controls.CommonControls.ToolbarControl toolbarControl1;
        private Resco.Controls.CommonControls.ToolbarItem HeaderText;
        private Microsoft.WindowsCE.Forms.InputPanel inputPanel;
        private Resco.Controls.DetailView.DetailView detailViewReqInfo;
        private Resco.Controls.DetailView.ItemTextBox itemTextBox_PSI;
        private Resco.Controls.CommonControls.ToolbarItem Spacer;
        private System.Windows.Forms.MenuItem menuButton;
        private System.Windows.Forms.MenuItem menuItemCancel;
        private System.Windows.Forms.MenuItem menuItem2;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Must run after InitializeComponent, because it adds the controls that method creates to
        /// the container. It does not add inputPanel, which is already in the container.
        /// </summary>
        private void Componentize()
        {
            components.Add(mainMenu1);
            components.Add(menuItem_Done);
            components.Add(menuButton);
            components.Add(menuItemCancel);
            components.Add(menuItem2);
            components.Add(toolbarControl1);
            components.Add(detailViewReqInfo);
            components.Add(itemTextBox_PSI);
            components.Add(Spacer);
            components.Add(HeaderText);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PartPropertiesForm));
            this.mainMenu1 = new System.Windows.Forms.MainMenu();
            this.menuItem_Done = new System.Windows.Forms.MenuItem();
            this.menuButton = new System.Windows.Forms.MenuItem();
            this.menuItemCancel = new System.Windows.Forms.MenuItem();
            this.menuItem2 = new System.Windows.Forms.MenuItem();
            this.toolbarControl1 = new Resco.Controls.CommonControls.ToolbarControl();
            this.Spacer = new Resco.Controls.CommonControls.ToolbarItem();
            this.HeaderText = new Resco.Controls.CommonControls.ToolbarItem();
            this.inputPanel = new Microsoft.WindowsCE.Forms.InputPanel(this.components);
            this.detailViewReqInfo = new Resco.Controls.DetailView.DetailView();
            this.itemTextBox_PSI = new Resco.Controls.DetailView.ItemTextBox();
            this.SuspendLayout();
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.Add(this.menuItem_Done);
            this.mainMenu1.MenuItems.Add(this.menuButton);
            // 
            // menuItem_Done
            // 
            this.menuItem_Done.Text = "Save";
            this.menuItem_Done.Click += new System.EventHandler(this.OnSaveMenuItemClicked);
            // 
            // menuButton
            // 
            this.menuButton.MenuItems.Add(this.menuItemCancel);
            this.menuButton.MenuItems.Add(this.menuItem2);
            this.menuButton.Text = "Menu";
            // 
            // menuItemCancel
            // 
            this.menuItemCancel.Text = "Cancel";
            this.menuItemCancel.Click += new System.EventHandler(this.OnCancelMenuItemClicked);
            // 
            // menuItem2
            // 
            this.menuItem2.Text = "Field Guide";
            this.menuItem2.Click += new System.EventHandler(this.OnFieldGuideClick);
            // 
            // toolbarControl1
            // 
            this.toolbarControl1.BackgroundImage = ((System.Drawing.Bitmap)(resources.GetObject("toolbarControl1.BackgroundImage")));
            this.toolbarControl1.BackgroundImageVGA = ((System.Drawing.Bitmap)(resources.GetObject("toolbarControl1.BackgroundImageVGA")));
            this.toolbarControl1.Dock = System.Windows.Forms.DockStyle.Top;
            this.toolbarControl1.Items.Add(this.Spacer);
            this.toolbarControl1.Items.Add(this.HeaderText);
            this.toolbarControl1.Location = new System.Drawing.Point(0, 0);
            this.toolbarControl1.Name = "toolbarControl1";
            this.toolbarControl1.SelectedIndex = -1;
            this.toolbarControl1.Size = new System.Drawing.Size(240, 30);
            this.toolbarControl1.TabIndex = 1;
            // 
            // Spacer
            // 
            this.Spacer.BackColor = System.Drawing.Color.Transparent;
            this.Spacer.CustomSize = new System.Drawing.Size(30, 35);
            this.Spacer.ItemSizeType = ToolbarItemSizeType.Custom;
            this.Spacer.Name = "Spacer";
            this.Spacer.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.Normal;
            // 
            // HeaderText
            // 
            this.HeaderText.BackColor = System.Drawing.Color.Transparent;
            this.HeaderText.CustomSize = new System.Drawing.Size(210, 35);
            this.HeaderText.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.HeaderText.ItemSizeType = ToolbarItemSizeType.Custom;
            this.HeaderText.Name = "HeaderText";
            this.HeaderText.Text = string.Format("{0} Attributes", SELVEREN.Aspect.Properties.Resources.MapObjectIdentifier);
            this.HeaderText.TextAlignment = Resco.Controls.CommonControls.Alignment.MiddleLeft;
            this.HeaderText.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.Normal;
            // 
            // inputPanel
            // 
            this.inputPanel.Enabled = true;
            this.inputPanel.EnabledChanged += new System.EventHandler(this.inputPanel_EnabledChanged);
            // 
            // detailViewReqInfo
            // 
            this.detailViewReqInfo.Dock = System.Windows.Forms.DockStyle.Fill;
            this.detailViewReqInfo.Items.Add(this.itemTextBox_PSI);
            this.detailViewReqInfo.LabelWidth = 29;
            this.detailViewReqInfo.Location = new System.Drawing.Point(0, 30);
            this.detailViewReqInfo.Name = "detailViewReqInfo";
            this.detailViewReqInfo.Size = new System.Drawing.Size(240, 238);
            this.detailViewReqInfo.TabIndex = 2;
            // 
            // itemTextBox_PSI
            // 
            this.itemTextBox_PSI.Height = 20;
            this.itemTextBox_PSI.ItemBorder = Resco.Controls.DetailView.ItemBorder.Underline;
            this.itemTextBox_PSI.Label = "PSI:";
            this.itemTextBox_PSI.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemTextBox_PSI.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.itemTextBox_PSI.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Bottom;
            this.itemTextBox_PSI.Name = "itemTextBox_PSI";
            this.itemTextBox_PSI.Style = DetailViewStyle.LabelBox;
            this.itemTextBox_PSI.Text = "85";
            this.itemTextBox_PSI.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // PartPropertiesForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.ControlBox = false;
            this.Controls.Add(this.detailViewReqInfo);
            this.Controls.Add(this.toolbarControl1);
            this.Menu = this.mainMenu1;
            this.Name = "PartPropertiesForm";
            this.Text = SELVEREN.Aspect.Properties.Resources.ProductName;
            this.Load += new System.EventHandler(this.OnFormLoad);
            this.Closing += new System.ComponentModel.CancelEventHandler(this.OnFormClosing);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
