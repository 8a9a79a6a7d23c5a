/*
 * Shows a Windows Mobile form for naming a new part type and choosing its geometry. Add sends the
 * typed name and the combo box text to NewPartTypeController, while Cancel closes the form
 * directly; CloseForm lets the controller close it. The constructor builds the designer controls,
 * registers them in a component container so that Dispose releases them, and then fills the
 * geometry combo box.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Properties;
using MVCSharpCF.Core.Attributes;
using Resco.Controls.CommonControls;
using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    [Controller(typeof(NewPartTypeController))]
    public class NewPartTypeForm : MasterForm, INewPartTypeView
    {
        public NewPartTypeForm()
        {
            InitializeComponent();
            Componentize();

            // The list is already set even though it is declared further down, because field
            // initializers run before the constructor body.
            ItemComboBox_Geometry.DataSource = _geometryTypes;
        }

        public void CloseForm()
        {
            Close();
        }

        #region Event Handlers

        /// <summary>
        /// The selected string is what ItemComboBox_Geometry.Text passes to the controller as the
        /// geometry kind.
        /// </summary>
        private readonly List<string> _geometryTypes = new List<string> { "Point", "Line", "Polygon" };

        private void MenuItemAddClick(object sender, EventArgs e)
        {
            // With no controller attached, Add does nothing. Any other controller type makes the
            // cast throw, and neither value is checked here.
            if (Controller!=null)
            {
                ((NewPartTypeController)Controller).AddNewUserPartType(TextBox_name.Text, ItemComboBox_Geometry.Text);
            }
        }


        private void MenuItemCancelClick(object sender, EventArgs e)
        {
            Close();
        }

        #endregion

        #region Componentization Code

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// This must run after InitializeComponent, because it adds the control instances that
        /// InitializeComponent created.
        /// </summary>
        private void Componentize()
        {
            components = new System.ComponentModel.Container();
            components.Add(mainMenu1);
            components.Add(menuItem1);
            components.Add(menuItem2);
            components.Add(detailView_newPartType);
            components.Add(TextBox_name);
            components.Add(Item2);
            components.Add(ItemComboBox_Geometry);
            components.Add(headerBar);
            components.Add(toolbar_Header);
        }

        #endregion

        #region Designer Generated Code

        private Resco.Controls.DetailView.DetailView detailView_newPartType;
        private Resco.Controls.DetailView.ItemTextBox TextBox_name;
        private Resco.Controls.DetailView.Item Item2;
        private Resco.Controls.DetailView.ItemComboBox ItemComboBox_Geometry;
        private Resco.Controls.CommonControls.ToolbarControl headerBar;
        private Resco.Controls.CommonControls.ToolbarItem toolbar_Header;

        private System.ComponentModel.IContainer components;

        /// <summary>
        /// The header text combines a fixed "New" prefix with a resource string, and the form title
        /// comes from a resource too.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NewPartTypeForm));
            this.detailView_newPartType = new Resco.Controls.DetailView.DetailView();
            this.TextBox_name = new Resco.Controls.DetailView.ItemTextBox();
            this.Item2 = new Resco.Controls.DetailView.Item();
            this.ItemComboBox_Geometry = new Resco.Controls.DetailView.ItemComboBox();
            this.headerBar = new Resco.Controls.CommonControls.ToolbarControl();
            this.toolbar_Header = new Resco.Controls.CommonControls.ToolbarItem();
            this.mainMenu1 = new System.Windows.Forms.MainMenu();
            this.menuItem1 = new System.Windows.Forms.MenuItem();
            this.menuItem2 = new System.Windows.Forms.MenuItem();
            this.SuspendLayout();
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.Add(this.menuItem1);
            this.mainMenu1.MenuItems.Add(this.menuItem2);
            // 
            // menuItem1
            // 
            this.menuItem1.Text = "Add";
            this.menuItem1.Click += new EventHandler(this.MenuItemAddClick);
            // 
            // menuItem2
            // 
            this.menuItem2.Text = "Cancel";
            this.menuItem2.Click += new EventHandler(this.MenuItemCancelClick);
            // 
            // detailView_newPartType
            // 
            this.detailView_newPartType.BackColor = System.Drawing.SystemColors.Window;
            this.detailView_newPartType.Items.Add(this.TextBox_name);
            this.detailView_newPartType.Items.Add(this.Item2);
            this.detailView_newPartType.Items.Add(this.ItemComboBox_Geometry);
            this.detailView_newPartType.Location = new System.Drawing.Point(0, 40);
            this.detailView_newPartType.Name = "detailView_newPartType";
            this.detailView_newPartType.Size = new System.Drawing.Size(240, 225);
            this.detailView_newPartType.TabIndex = 0;
            this.detailView_newPartType.TabStop = false;
            // 
            // TextBox_name
            // 
            this.TextBox_name.Border = true;
            this.TextBox_name.Height = 20;
            this.TextBox_name.ItemBorder = Resco.Controls.DetailView.ItemBorder.Bottom;
            this.TextBox_name.Label = "Name:";
            this.TextBox_name.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.TextBox_name.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.TextBox_name.Name = "TextBox_name";
            this.TextBox_name.Style = Resco.Controls.DetailView.RescoItemStyle.Dark;
            // 
            // Item2
            // 
            this.Item2.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.Item2.Name = "Item2";
            // 
            // ItemComboBox_Geometry
            // 
            this.ItemComboBox_Geometry.DropDownStyle = Resco.Controls.DetailView.RescoComboBoxStyle.List;
            this.ItemComboBox_Geometry.Height = 20;
            this.ItemComboBox_Geometry.ItemBorder = Resco.Controls.DetailView.ItemBorder.Bottom;
            this.ItemComboBox_Geometry.Label = "Geometry:";
            this.ItemComboBox_Geometry.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.ItemComboBox_Geometry.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.ItemComboBox_Geometry.Name = "ItemComboBox_Geometry";
            this.ItemComboBox_Geometry.Style = Resco.Controls.DetailView.RescoItemStyle.Dark;
            // 
            // headerBar
            // 
            this.headerBar.BackgroundImage = ((System.Drawing.Bitmap)(resources.GetObject("headerBar.BackgroundImage")));
            this.headerBar.BackgroundImageVGA = ((System.Drawing.Bitmap)(resources.GetObject("headerBar.BackgroundImageVGA")));
            this.headerBar.Dock = System.Windows.Forms.DockStyle.Top;
            this.headerBar.Items.Add(this.toolbar_Header);
            this.headerBar.ItemsAlignment = Resco.Controls.CommonControls.Alignment.MiddleCenter;
            this.headerBar.Location = new System.Drawing.Point(0, 0);
            this.headerBar.MarginAtBegin = 25;
            this.headerBar.Name = "headerBar";
            this.headerBar.SelectedIndex = -1;
            this.headerBar.Size = new System.Drawing.Size(240, 34);
            this.headerBar.TabIndex = 4;
            // 
            // toolbar_Header
            // 
            this.toolbar_Header.AutoTransparent = true;
            this.toolbar_Header.BackColor = System.Drawing.Color.Transparent;
            this.toolbar_Header.CustomSize = new System.Drawing.Size(165, 34);
            this.toolbar_Header.Enabled = false;
            this.toolbar_Header.FocusedColor = System.Drawing.Color.Transparent;
            this.toolbar_Header.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.toolbar_Header.ImageAlignment = Resco.Controls.CommonControls.Alignment.MiddleCenter;
            this.toolbar_Header.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.Custom;
            this.toolbar_Header.Name = "toolbar_Header";
            this.toolbar_Header.Text = string.Format("New {0}", Resources.MapObjectClassDisplayIdentifier);
            this.toolbar_Header.TextAlignment = Resco.Controls.CommonControls.Alignment.MiddleCenter;
            this.toolbar_Header.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.Button;
            // 
            // NewPartTypeForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.ControlBox = false;
            this.Controls.Add(this.headerBar);
            this.Controls.Add(this.detailView_newPartType);
            this.Menu = this.mainMenu1;
            this.Name = "NewPartTypeForm";
            this.Text = Resources.ProductName;
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.MainMenu mainMenu1;
        private System.Windows.Forms.MenuItem menuItem1;
        private System.Windows.Forms.MenuItem menuItem2;
    }
}
