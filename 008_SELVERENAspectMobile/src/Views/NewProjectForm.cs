/*
 * Collects name, location, creator, notes and job number for a new project. The constructor builds
 * the controls, registers them with the component container and picks the text boxes out of the
 * detail view by position. Once a view model is attached, the menu items are bound to its commands
 * and each text box is bound two-way to a view model property. Showing or hiding the soft input
 * panel resizes the detail view so the fields stay above it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.MvvmLight.CF.Extra;
using SELVEREN.MvvmLight.CF.Extra.Binding;
using GalaSoft.MvvmLight.Command;
using Resco.Controls.OutlookControls;
using Resco.Controls.DetailView;
using Resco.Controls.CommonControls;
using Resco.Controls.AdvancedList;

namespace SELVEREN.Aspect.Mobile.Views
{
    public class NewProjectForm : OrientationAwareForm
    {
        #region "JavaScript-MVVM-Inspired Data Binding Properties"

        private readonly ItemTextBox _creator;
        private readonly ItemTextBox _jobNumber;
        private readonly ItemTextBox _location;
        private readonly ItemTextBox _name;
        private readonly ItemTextBox _notes;

        #endregion

        public NewProjectForm()
        {
            InitializeComponent();
            // Must run after InitializeComponent, which creates the container and every control it
            // adds. It registers the controls so that disposing the container disposes them.
            Componentize();

            /***************
             * 
             * Setup Data Binding Properties
             * 
             * ************/

            _name = (ItemTextBox)detailView_NewProjectDetail.Items[0];
                // The cast above reads Items[0]. The text boxes sit at even indices 0, 2, 4, 6 and
                // 8 because each is followed by a spacer Item. Reordering the Items.Add calls in
                // InitializeComponent therefore breaks these casts.
                _name.ErrorBackground = ErrorBackground.FullControl;
                _name.ErrorColor = Color.Red;

            _location = (ItemTextBox)detailView_NewProjectDetail.Items[2];
                _location.ErrorBackground = ErrorBackground.FullControl;
                _location.ErrorColor = Color.Red;
            
            _creator = (ItemTextBox)detailView_NewProjectDetail.Items[4];
                _creator.ErrorBackground = ErrorBackground.FullControl;
                _creator.ErrorColor = Color.Red;

            _notes = (ItemTextBox)detailView_NewProjectDetail.Items[6];
                _notes.ErrorBackground = ErrorBackground.FullControl;
                _notes.ErrorColor = Color.Red;
            _jobNumber = (ItemTextBox)detailView_NewProjectDetail.Items[8];
                _jobNumber.ErrorBackground = ErrorBackground.FullControl;
                _jobNumber.ErrorColor = Color.Red;

        }

        protected override void OnViewModelAttached()
        {
            // Commands and properties are named by string, so they must match property names on
            // the attached view model exactly.
            menuItem_Cancel.BindCommand(this, "CancelCommand");
            menuItem_Create.BindCommand(this, "CreateProjectCommand");

            // The last BindToText argument is true for the three fields whose labels start with an
            // asterisk and false for Notes and JobNumber. All five bindings use the same Throttle
            // value.
            _name
                .BindToText(this, BindingMode.TwoWay, "Name", true)
                .Throttle(200);

            _location
                .BindToText(this, BindingMode.TwoWay, "Location", true)
                .Throttle(200);

            _creator
                .BindToText(this, BindingMode.TwoWay, "Creator", true)
                .Throttle(200);

            _notes
                .BindToText(this, BindingMode.TwoWay, "Notes", false)
                .Throttle(200);

            _jobNumber
                .BindToText(this, BindingMode.TwoWay, "JobNumber", false)
                .Throttle(200);

            base.OnViewModelAttached();
        }

        #region "Events"

        void OnFormClosing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Disabling the input panel on close hides the soft keyboard this form opened.
            if (inputPanel.Enabled)
            {
                inputPanel.Enabled = false;
            }
        }



        private void OnFormLoad(object sender, EventArgs e)
        {
            ForcePortrait();
            itemTextBox_ProjectName.SetFocus();
            // InitializeComponent sets the panel to Enabled before the form loads, and
            // EnabledChanged only fires on later changes. This call therefore applies the initial
            // layout.
            UpdatePanelHeight();
        }

        private void OnInputPanelEnabledChanged(object sender, EventArgs e)
        {
            UpdatePanelHeight();
        }

        #endregion
        #region "Private Methods"

        /// <summary>
        /// With the keyboard up, the detail view docks to the top and takes the visible desktop
        /// height minus the header. For example, 188 minus 34 gives 154. Otherwise it fills the
        /// form.
        /// </summary>
        private void UpdatePanelHeight()
        {
            if (inputPanel.Enabled)
            {
                detailView_NewProjectDetail.Dock = DockStyle.Top;
                detailView_NewProjectDetail.Height =
                    inputPanel.VisibleDesktop.Height - headerBar.Height;
            }
            else
            {
                detailView_NewProjectDetail.Dock = DockStyle.Fill;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                // The container holds the controls registered by Componentize and the input panel
                // created with it.
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion
        #region Control Creation and Drawing Methods
        private System.ComponentModel.IContainer components;
        private MainMenu mainMenu;
        private MenuItem menuItem_Create;
        private MenuItem menuItem;
        private DetailView detailView_NewProjectDetail;
        private Microsoft.WindowsCE.Forms.InputPanel inputPanel;
        private ToolbarControl headerBar;
        private ToolbarItem toolbarItem1;
        private MenuItem menuItem_Cancel;
        private MenuItem menuItem2;
        private ItemTextBox itemTextBox_ProjectName;
        private Item item1;
        private ItemTextBox itemTextBox_ProjectLocation;
        private Item item2;
        private ItemTextBox itemTextBox_CreatedBy;
        private Item item3;
        private ItemTextBox itemTextBox_Notes;
        private Item item4;
        private ItemTextBox itemTextBox_JobNumber;


        /// <summary>
        /// The input panel is not added here because its constructor already received the
        /// container.
        /// </summary>
        private void Componentize()
        {
            this.components.Add(this.mainMenu);
            this.components.Add(this.menuItem_Create);
            this.components.Add(this.menuItem);

            this.components.Add(this.menuItem_Cancel);
            this.components.Add(this.menuItem2);

            this.components.Add(this.detailView_NewProjectDetail);
            
            this.components.Add(this.itemTextBox_ProjectName);
            this.components.Add(this.item1);
            this.components.Add(this.itemTextBox_ProjectLocation);
            this.components.Add(this.item2);
            this.components.Add(this.itemTextBox_CreatedBy);
            this.components.Add(this.item3);
            this.components.Add(this.itemTextBox_Notes);
            this.components.Add(this.item4);
            this.components.Add(this.itemTextBox_JobNumber);

            this.components.Add(this.headerBar);
            this.components.Add(this.toolbarItem1);
        }

        /// <summary>
        /// Creates and lays out the controls. The detail view sits below the 34-pixel header, the
        /// input panel starts enabled with its EnabledChanged handler attached, and Load and
        /// Closing are wired to the handlers above.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NewProjectForm));
            this.mainMenu = new System.Windows.Forms.MainMenu();
            this.menuItem_Create = new System.Windows.Forms.MenuItem();
            this.menuItem = new System.Windows.Forms.MenuItem();
            this.menuItem_Cancel = new System.Windows.Forms.MenuItem();
            this.menuItem2 = new System.Windows.Forms.MenuItem();
            this.detailView_NewProjectDetail = new Resco.Controls.DetailView.DetailView();
            this.itemTextBox_ProjectName = new Resco.Controls.DetailView.ItemTextBox();
            this.item1 = new Resco.Controls.DetailView.Item();
            this.itemTextBox_ProjectLocation = new Resco.Controls.DetailView.ItemTextBox();
            this.item2 = new Resco.Controls.DetailView.Item();
            this.itemTextBox_CreatedBy = new Resco.Controls.DetailView.ItemTextBox();
            this.item3 = new Resco.Controls.DetailView.Item();
            this.itemTextBox_Notes = new Resco.Controls.DetailView.ItemTextBox();
            this.item4 = new Resco.Controls.DetailView.Item();
            this.itemTextBox_JobNumber = new Resco.Controls.DetailView.ItemTextBox();
            this.inputPanel = new Microsoft.WindowsCE.Forms.InputPanel(this.components);
            this.headerBar = new Resco.Controls.CommonControls.ToolbarControl();
            this.toolbarItem1 = new Resco.Controls.CommonControls.ToolbarItem();
            this.SuspendLayout();
            // 
            // mainMenu
            // 
            this.mainMenu.MenuItems.Add(this.menuItem_Create);
            this.mainMenu.MenuItems.Add(this.menuItem);
            // 
            // menuItem_Create
            // 
            this.menuItem_Create.Text = "Create";
            // 
            // menuItem
            // 
            this.menuItem.MenuItems.Add(this.menuItem_Cancel);
            this.menuItem.MenuItems.Add(this.menuItem2);
            this.menuItem.Text = "Menu";

            // 
            // menuItem_Cancel
            // 
            this.menuItem_Cancel.Text = "Cancel";
            // 
            // menuItem2
            // 
            this.menuItem2.Text = "Field Guide";
            // 
            // detailView_NewProjectDetail
            // 
            this.detailView_NewProjectDetail.BackColor = System.Drawing.SystemColors.Window;
            this.detailView_NewProjectDetail.Dock = System.Windows.Forms.DockStyle.Fill;
            this.detailView_NewProjectDetail.Items.Add(this.itemTextBox_ProjectName);
            this.detailView_NewProjectDetail.Items.Add(this.item1);
            this.detailView_NewProjectDetail.Items.Add(this.itemTextBox_ProjectLocation);
            this.detailView_NewProjectDetail.Items.Add(this.item2);
            this.detailView_NewProjectDetail.Items.Add(this.itemTextBox_CreatedBy);
            this.detailView_NewProjectDetail.Items.Add(this.item3);
            this.detailView_NewProjectDetail.Items.Add(this.itemTextBox_Notes);
            this.detailView_NewProjectDetail.Items.Add(this.item4);
            this.detailView_NewProjectDetail.Items.Add(this.itemTextBox_JobNumber);
            
            this.detailView_NewProjectDetail.KeyNavigation = true;
            this.detailView_NewProjectDetail.KeyTabNavigation = true;
            this.detailView_NewProjectDetail.Location = new System.Drawing.Point(0, 34);
            this.detailView_NewProjectDetail.Name = "detailView_NewProjectDetail";
            this.detailView_NewProjectDetail.SeparatorWidth = 15;
            this.detailView_NewProjectDetail.Size = new System.Drawing.Size(240, 234);
            this.detailView_NewProjectDetail.TabIndex = 1;
            this.detailView_NewProjectDetail.TabStop = false;
            // 
            // itemTextBox_ProjectName
            // 
            this.itemTextBox_ProjectName.Height = 20;
            this.itemTextBox_ProjectName.ItemBorder = Resco.Controls.DetailView.ItemBorder.Line;
            this.itemTextBox_ProjectName.Label = "*Project Name:";
            this.itemTextBox_ProjectName.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemTextBox_ProjectName.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemTextBox_ProjectName.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Bottom;
            this.itemTextBox_ProjectName.MaxLength = 50;
            this.itemTextBox_ProjectName.Name = "itemTextBox_ProjectName";
            this.itemTextBox_ProjectName.NewLine = false;
            this.itemTextBox_ProjectName.Style = Resco.Controls.DetailView.RescoItemStyle.Office2007;
            this.itemTextBox_ProjectName.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // item1
            // 
            this.item1.Height = 5;
            this.item1.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item1.Name = "item1";
            // 
            // itemTextBox_ProjectLocation
            // 
            this.itemTextBox_ProjectLocation.Height = 20;
            this.itemTextBox_ProjectLocation.ItemBorder = Resco.Controls.DetailView.ItemBorder.Line;
            this.itemTextBox_ProjectLocation.Label = "*Location:";
            this.itemTextBox_ProjectLocation.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemTextBox_ProjectLocation.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemTextBox_ProjectLocation.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Bottom;
            this.itemTextBox_ProjectLocation.MaxLength = 100;
            this.itemTextBox_ProjectLocation.Name = "itemTextBox_ProjectLocation";
            this.itemTextBox_ProjectLocation.Style = Resco.Controls.DetailView.RescoItemStyle.Office2007;
            this.itemTextBox_ProjectLocation.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // item2
            // 
            this.item2.Height = 5;
            this.item2.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item2.Name = "item2";
            // 
            // itemTextBox_CreatedBy
            // 
            this.itemTextBox_CreatedBy.Height = 20;
            this.itemTextBox_CreatedBy.ItemBorder = Resco.Controls.DetailView.ItemBorder.Line;
            this.itemTextBox_CreatedBy.Label = "*Created By:";
            this.itemTextBox_CreatedBy.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemTextBox_CreatedBy.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemTextBox_CreatedBy.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Bottom;
            this.itemTextBox_CreatedBy.MaxLength = 50;
            this.itemTextBox_CreatedBy.Name = "itemTextBox_CreatedBy";
            this.itemTextBox_CreatedBy.Style = Resco.Controls.DetailView.RescoItemStyle.Office2007;
            this.itemTextBox_CreatedBy.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // item3
            // 
            this.item3.Height = 5;
            this.item3.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item3.Name = "item3";
            // 
            // itemTextBox_Notes
            // 
            this.itemTextBox_Notes.Height = 35;
            this.itemTextBox_Notes.ItemBorder = Resco.Controls.DetailView.ItemBorder.Line;
            this.itemTextBox_Notes.Label = "Notes:";
            this.itemTextBox_Notes.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemTextBox_Notes.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemTextBox_Notes.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Bottom;
            this.itemTextBox_Notes.MaxLength = 1000;
            this.itemTextBox_Notes.MultiLine = true;
            this.itemTextBox_Notes.Name = "itemTextBox_Notes";
            this.itemTextBox_Notes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.itemTextBox_Notes.Style = Resco.Controls.DetailView.RescoItemStyle.Office2007;
            this.itemTextBox_Notes.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemTextBox_Notes.WordWrap = true;
            // 
            // item4
            // 
            this.item4.Height = 5;
            this.item4.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item4.Name = "item4";
            // 
            // itemTextBox_JobNumber
            // 
            this.itemTextBox_JobNumber.Height = 20;
            this.itemTextBox_JobNumber.ItemBorder = Resco.Controls.DetailView.ItemBorder.Line;
            this.itemTextBox_JobNumber.Label = "Job Number:";
            this.itemTextBox_JobNumber.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemTextBox_JobNumber.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemTextBox_JobNumber.MaxLength = 10;
            this.itemTextBox_JobNumber.Name = "itemTextBox_JobNumber";
            this.itemTextBox_JobNumber.Style = Resco.Controls.DetailView.RescoItemStyle.Office2007;
            // 
            // inputPanel
            // 
            this.inputPanel.Enabled = true;
            this.inputPanel.EnabledChanged += new System.EventHandler(this.OnInputPanelEnabledChanged);
            // 
            // headerBar
            // 
            this.headerBar.BackgroundImage = ((System.Drawing.Bitmap)(resources.GetObject("headerBar.BackgroundImage")));
            this.headerBar.BackgroundImageVGA = ((System.Drawing.Bitmap)(resources.GetObject("headerBar.BackgroundImageVGA")));
            this.headerBar.Dock = System.Windows.Forms.DockStyle.Top;
            this.headerBar.Items.Add(this.toolbarItem1);
            this.headerBar.ItemsAlignment = Resco.Controls.CommonControls.Alignment.MiddleRight;
            this.headerBar.Location = new System.Drawing.Point(0, 0);
            this.headerBar.MarginAtBegin = 25;
            this.headerBar.Name = "headerBar";
            this.headerBar.SelectedIndex = -1;
            this.headerBar.Size = new System.Drawing.Size(240, 34);
            this.headerBar.TabIndex = 2;
            // 
            // toolbarItem1
            // 
            this.toolbarItem1.BackColor = System.Drawing.Color.Transparent;
            this.toolbarItem1.CustomSize = new System.Drawing.Size(240, 34);
            this.toolbarItem1.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.toolbarItem1.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.Normal;
            this.toolbarItem1.Name = "toolbarItem1";
            this.toolbarItem1.Text = "New Project Details";
            this.toolbarItem1.TextAlignment = Resco.Controls.CommonControls.Alignment.MiddleRight;
            this.toolbarItem1.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.CheckOnClick;
            // 
            // NewProjectForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.ControlBox = false;
            this.Controls.Add(this.detailView_NewProjectDetail);
            this.Controls.Add(this.headerBar);
            this.Menu = this.mainMenu;
            this.Name = "NewProjectForm";
            this.Text = Properties.Resources.ProductName;
            this.Load += new System.EventHandler(this.OnFormLoad);
            this.Closing += new System.ComponentModel.CancelEventHandler(this.OnFormClosing);
            this.ResumeLayout(false);

        }
        #endregion
    }
}
