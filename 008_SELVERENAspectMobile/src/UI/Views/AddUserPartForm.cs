/*
 * Presents an entry form for a new user part and forwards every menu or link action to the
 * AddUserPartController held in the inherited Controller property. The constructor builds the
 * controls, then registers them in the shared components container so that Dispose releases them
 * together. PopulatePartTypes fills the type combo box from the controller and leaves nothing
 * selected. Add passes the selected type and the four raw text values to the controller, which
 * also decides when CloseForm runs. The detail view resizes itself when the soft input panel is
 * shown or hidden.
 */
using System.ComponentModel;
using System.Windows.Forms;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Properties;
using Microsoft.WindowsCE.Forms;
using Resco.Controls.DetailView;
using Item = Resco.Controls.DetailView.Item;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    ///    Form for adding a new user part.
    /// </summary>
    public class AddUserPartForm : MasterForm, IAddUserPartView
    {
        private IContainer components;
        private MainMenu mainMenu;
        private Resco.Controls.CommonControls.ToolbarControl headerBar_AddUserPart;
        private Resco.Controls.CommonControls.ToolbarItem toolbarItem1;
        private DetailView detailView_AddUserPartDetail;
        private ItemComboBox itemComboBox_PartType;
        private ItemTextBox itemTextBox_PartNumber;
        private Item item1;
        private Item item2;
        private ItemTextBox itemTextBox_Description;
        private Item item3;
        private ItemTextBox itemTextBox_Manufacturer;
        private ItemTextBox itemTextBox_Cost;
        private Item item4;
        private MenuItem menuItem_Add;
        private MenuItem menuItem_Cancel;
        private InputPanel inputPanel;
        private ItemLink itemLink1;
        
        /// <summary>
        /// Form constructor.
        /// </summary>
        public AddUserPartForm()
        {
            InitializeComponent();
            // Componentize must follow InitializeComponent, because the components container it
            // fills is created there; calling it first would dereference a null field.
            Componentize();
        }

        public void PopulatePartTypes()
        {
            // The list is fetched from the controller each time this runs, so calling it again
            // replaces the choices and clears any earlier selection.
            itemComboBox_PartType.DataSource = ((AddUserPartController)Controller).GetUserPartTypes();
            itemComboBox_PartType.DisplayMember = "Name";
            // Starting with no selection means the first part type is not chosen by default.
            itemComboBox_PartType.SelectedItem = null;
        }

        /// <summary>
        /// Close the form.
        /// </summary>
        public void CloseForm()
        {
            Close();
        }

        /// <summary>
        /// Add the new user part when the Add menu item is clicked.
        /// </summary>
        /// <param name="sender">The menu item sender.</param>
        /// <param name="e">The sent data.</param>
        private void OnMenuItemAddClick(object sender, System.EventArgs e)
        {
            ((AddUserPartController)Controller).AddNewUserPart((CatalogFeatureType)itemComboBox_PartType.SelectedItem, 
                                      itemTextBox_PartNumber.Text, 
                                      itemTextBox_Manufacturer.Text, 
                                      itemTextBox_Description.Text, 
                                      itemTextBox_Cost.Text);
        }

        /// <summary>
        /// Cancel adding the user part when the Cancel menu item is clicked.
        /// </summary>
        /// <param name="sender">The menu item sender.</param>
        /// <param name="e">The sent data.</param>
        private void OnMenuItemCancelClick(object sender, System.EventArgs e)
        {
            ((AddUserPartController)Controller).CancelAddUserPart();
        }

        private void OnInputPanelEnabledChanged(object sender, System.EventArgs e)
        {
            // When the panel is shown, the view is pinned to the top and shrunk to the desktop
            // area left above the panel, minus the header bar. For example, a visible desktop
            // height of 188 with the 34-pixel header gives a 154-pixel view. Docking back to Fill
            // restores the full area when the panel is hidden.
            if (inputPanel.Enabled)
            {
                detailView_AddUserPartDetail.Dock = DockStyle.Top;
                detailView_AddUserPartDetail.Height = inputPanel.VisibleDesktop.Height - headerBar_AddUserPart.Height;
            }
            else
            {
                detailView_AddUserPartDetail.Dock = DockStyle.Fill;
            }
        }

        private void OnDetailViewItemClick(object sender, ItemEventArgs e)
        {
            switch (e.Index)
            {
                // Index 1 is itemLink1, the "+" link added second to the detail view. Reordering
                // the Items.Add calls in InitializeComponent would change which item opens the new
                // part type dialog.
                case 1:
                    ((AddUserPartController)Controller).ShowNewPartTypeDialog();
                    break;
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">True if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Setups the form to remove unmanaged Resources
        /// </summary>
        private void Componentize()
        {
            // Each control added here is disposed with the container in Dispose. The input panel
            // is not listed because its constructor already receives the container.
            components.Add(mainMenu);
            components.Add(menuItem_Add);
            components.Add(menuItem_Cancel);
            components.Add(detailView_AddUserPartDetail);
            components.Add(itemComboBox_PartType);
            components.Add(itemLink1);
            components.Add(item1);
            components.Add(itemTextBox_PartNumber);
            components.Add(item2);
            components.Add(itemTextBox_Description);
            components.Add(item3);
            components.Add(itemTextBox_Manufacturer);
            components.Add(item4);
            components.Add(itemTextBox_Cost);
            components.Add(headerBar_AddUserPart);
            components.Add(toolbarItem1);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof (AddUserPartForm));
            mainMenu = new MainMenu();
            menuItem_Add = new MenuItem();
            menuItem_Cancel = new MenuItem();
            detailView_AddUserPartDetail = new DetailView();
            itemComboBox_PartType = new ItemComboBox();
            itemLink1 = new ItemLink();
            item1 = new Item();
            itemTextBox_PartNumber = new ItemTextBox();
            item2 = new Item();
            itemTextBox_Description = new ItemTextBox();
            item3 = new Item();
            itemTextBox_Manufacturer = new ItemTextBox();
            item4 = new Item();
            itemTextBox_Cost = new ItemTextBox();
            headerBar_AddUserPart = new Resco.Controls.CommonControls.ToolbarControl();
            toolbarItem1 = new Resco.Controls.CommonControls.ToolbarItem();
            inputPanel = new InputPanel(components);
            SuspendLayout();
            // 
            // mainMenu
            // 
            this.mainMenu.MenuItems.Add(this.menuItem_Add);
            this.mainMenu.MenuItems.Add(this.menuItem_Cancel);
            // 
            // menuItem_Add
            // 
            this.menuItem_Add.Text = "Add";
            this.menuItem_Add.Click += new System.EventHandler(OnMenuItemAddClick);
            // 
            // menuItem_Cancel
            // 
            this.menuItem_Cancel.Text = "Cancel";
            this.menuItem_Cancel.Click += new System.EventHandler(OnMenuItemCancelClick);
            // 
            // detailView_AddUserPartDetail
            // 
            this.detailView_AddUserPartDetail.Dock = System.Windows.Forms.DockStyle.Fill;
            this.detailView_AddUserPartDetail.Items.Add(this.itemComboBox_PartType);
            this.detailView_AddUserPartDetail.Items.Add(this.itemLink1);
            this.detailView_AddUserPartDetail.Items.Add(this.item1);
            this.detailView_AddUserPartDetail.Items.Add(this.itemTextBox_PartNumber);
            this.detailView_AddUserPartDetail.Items.Add(this.item2);
            this.detailView_AddUserPartDetail.Items.Add(this.itemTextBox_Description);
            this.detailView_AddUserPartDetail.Items.Add(this.item3);
            this.detailView_AddUserPartDetail.Items.Add(this.itemTextBox_Manufacturer);
            this.detailView_AddUserPartDetail.Items.Add(this.item4);
            this.detailView_AddUserPartDetail.Items.Add(this.itemTextBox_Cost);
            this.detailView_AddUserPartDetail.KeyNavigation = true;
            this.detailView_AddUserPartDetail.KeyTabNavigation = true;
            this.detailView_AddUserPartDetail.Location = new System.Drawing.Point(0, 34);
            this.detailView_AddUserPartDetail.Name = "detailView_AddUserPartDetail";
            this.detailView_AddUserPartDetail.SeparatorWidth = 2;
            this.detailView_AddUserPartDetail.Size = new System.Drawing.Size(240, 234);
            this.detailView_AddUserPartDetail.TabIndex = 4;
            this.detailView_AddUserPartDetail.TouchScrolling = true;
            this.detailView_AddUserPartDetail.ItemClick += new ItemEventHandler(OnDetailViewItemClick);
            // 
            // itemComboBox_PartType
            // 
            this.itemComboBox_PartType.DropDownStyle = Resco.Controls.DetailView.RescoComboBoxStyle.DropDownList;
            this.itemComboBox_PartType.Height = 20;
            this.itemComboBox_PartType.ItemBorder = Resco.Controls.DetailView.ItemBorder.Bottom;
            this.itemComboBox_PartType.Label = "*" + Resources.MapObjectClassDisplayIdentifier + ":";
            this.itemComboBox_PartType.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemComboBox_PartType.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemComboBox_PartType.Name = "itemComboBox_PartType";
            this.itemComboBox_PartType.Style = Resco.Controls.DetailView.RescoItemStyle.Custom;
            // 
            // itemLink1
            // 
            this.itemLink1.ButtonLike = true;
            this.itemLink1.Height = 20;
            this.itemLink1.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.itemLink1.ItemWidth = 35;
            this.itemLink1.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Center;
            this.itemLink1.Name = "itemLink1";
            this.itemLink1.NewLine = false;
            this.itemLink1.Style = Resco.Controls.DetailView.RescoItemStyle.Custom;
            this.itemLink1.Text = "+";
            this.itemLink1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // item1
            // 
            this.item1.Height = 10;
            this.item1.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item1.LabelFont = new System.Drawing.Font("Tahoma", 10F, System.Drawing.FontStyle.Regular);
            this.item1.Name = "item1";
            // 
            // itemTextBox_PartNumber
            // 
            this.itemTextBox_PartNumber.Height = 20;
            this.itemTextBox_PartNumber.ItemBorder = Resco.Controls.DetailView.ItemBorder.Bottom;
            this.itemTextBox_PartNumber.Label = Resources.MapObjectIdentifier + " Number" + ":";
            this.itemTextBox_PartNumber.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemTextBox_PartNumber.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemTextBox_PartNumber.Name = "itemTextBox_PartNumber";
            this.itemTextBox_PartNumber.Style = Resco.Controls.DetailView.RescoItemStyle.Custom;
            // 
            // item2
            // 
            this.item2.Height = 10;
            this.item2.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item2.Name = "item2";
            // 
            // itemTextBox_Description
            // 
            this.itemTextBox_Description.Height = 20;
            this.itemTextBox_Description.ItemBorder = Resco.Controls.DetailView.ItemBorder.Bottom;
            this.itemTextBox_Description.Label = "*Description:";
            this.itemTextBox_Description.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemTextBox_Description.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemTextBox_Description.Name = "itemTextBox_Description";
            this.itemTextBox_Description.Style = Resco.Controls.DetailView.RescoItemStyle.Custom;
            // 
            // item3
            // 
            this.item3.Height = 10;
            this.item3.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item3.Name = "item3";
            // 
            // itemTextBox_Manufacturer
            // 
            this.itemTextBox_Manufacturer.Height = 20;
            this.itemTextBox_Manufacturer.ItemBorder = Resco.Controls.DetailView.ItemBorder.Bottom;
            this.itemTextBox_Manufacturer.Label = "Manufacturer:";
            this.itemTextBox_Manufacturer.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemTextBox_Manufacturer.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemTextBox_Manufacturer.Name = "itemTextBox_Manufacturer";
            this.itemTextBox_Manufacturer.Style = Resco.Controls.DetailView.RescoItemStyle.Custom;
            this.itemTextBox_Manufacturer.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // item4
            // 
            this.item4.Height = 10;
            this.item4.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item4.Name = "item4";
            // 
            // itemTextBox_Cost
            // 
            this.itemTextBox_Cost.Height = 20;
            this.itemTextBox_Cost.ItemBorder = Resco.Controls.DetailView.ItemBorder.Bottom;
            this.itemTextBox_Cost.Label = "Cost:";
            this.itemTextBox_Cost.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemTextBox_Cost.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemTextBox_Cost.Name = "itemTextBox_Cost";
            this.itemTextBox_Cost.Style = Resco.Controls.DetailView.RescoItemStyle.Custom;
            this.itemTextBox_Cost.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // headerBar_AddUserPart
            // 
            this.headerBar_AddUserPart.BackgroundImage = ((System.Drawing.Bitmap)(resources.GetObject("headerBar_AddUserPart.BackgroundImage")));
            this.headerBar_AddUserPart.BackgroundImageVGA = ((System.Drawing.Bitmap)(resources.GetObject("headerBar_AddUserPart.BackgroundImageVGA")));
            this.headerBar_AddUserPart.Dock = System.Windows.Forms.DockStyle.Top;
            this.headerBar_AddUserPart.Items.Add(this.toolbarItem1);
            this.headerBar_AddUserPart.ItemsAlignment = Resco.Controls.CommonControls.Alignment.MiddleCenter;
            this.headerBar_AddUserPart.Location = new System.Drawing.Point(0, 0);
            this.headerBar_AddUserPart.MarginAtBegin = 25;
            this.headerBar_AddUserPart.Name = "headerBar_AddUserPart";
            this.headerBar_AddUserPart.Size = new System.Drawing.Size(240, 34);
            this.headerBar_AddUserPart.TabIndex = 3;
            // 
            // toolbarItem1
            // 
            this.toolbarItem1.BackColor = System.Drawing.Color.Transparent;
            this.toolbarItem1.CustomSize = new System.Drawing.Size(156, 34);
            this.toolbarItem1.Enabled = false;
            this.toolbarItem1.FocusedColor = System.Drawing.Color.Transparent;
            this.toolbarItem1.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.toolbarItem1.ImageAlignment = Resco.Controls.CommonControls.Alignment.MiddleCenter;
            this.toolbarItem1.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.Custom;
            this.toolbarItem1.Name = "toolbarItem1";
            this.toolbarItem1.Text = "New " + Resources.MapObjectIdentifier;
            this.toolbarItem1.TextAlignment = Resco.Controls.CommonControls.Alignment.MiddleCenter;
            this.toolbarItem1.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.ButtonClick;
            // 
            // inputPanel
            // 
            this.inputPanel.EnabledChanged += new System.EventHandler(OnInputPanelEnabledChanged);
            // 
            // AddUserPartForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.ControlBox = false;
            this.Controls.Add(this.detailView_AddUserPartDetail);
            this.Controls.Add(this.headerBar_AddUserPart);
            this.Menu = this.mainMenu;
            this.Name = "AddUserPartForm";
            this.ResumeLayout(false);
        }

        #endregion
    }
}
