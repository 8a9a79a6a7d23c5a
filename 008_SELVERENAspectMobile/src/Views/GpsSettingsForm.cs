/*
 * Shows a screen for choosing a GPS port name and baud rate, and calls ForcePortrait when it
 * loads. The constructor builds the controls, registers them in a component container for
 * disposal, and caches the two combo items. Once a view model is attached, the combo lists and
 * selections are bound to view-model properties, and the buttons and menu items are bound to its
 * commands.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SELVEREN.Aspect.Mobile.UI;
using SELVEREN.MvvmLight.CF.Extra.Binding;
using Resco.Controls.DetailView;
using SELVEREN.Aspect.Mobile.UI.Views;
using Resco.Controls.CommonControls;
using System.Resources;
using Orientation = SELVEREN.Aspect.Mobile.UI.Views.Orientation;
using Resolution = SELVEREN.Aspect.Mobile.UI.Views.Resolution;
using ToolbarItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType;
using ToolbarItemBehaviorType = Resco.Controls.CommonControls.ToolbarItemBehaviorType;
using ItemBorder = Resco.Controls.DetailView.ItemBorder;
using RescoItemStyle = Resco.Controls.DetailView.RescoItemStyle;
using RescoComboBoxStyle = Resco.Controls.DetailView.RescoComboBoxStyle;
using Alignment = Resco.Controls.CommonControls.Alignment;

namespace SELVEREN.Aspect.Mobile.Views
{
    public class GpsSettingsForm : OrientationAwareForm
    {
        #region formcontrols

        private System.ComponentModel.IContainer components;
        private MainMenu mainMenu1;
        private MenuItem mnuSave;
        private MenuItem menu;
        private ToolbarControl toolbarControlGpsSettingDetails;
        private ToolbarItem HeaderText;
        private ToolbarItem Spacer;
        private DetailView detailViewGpsSettings;
        private ItemComboBox comboBoxPort;
        private ItemComboBox comboBoxBaudRate;
        private Item itemSeperator1;
        private Item itemSeperator2;
        private MenuItem mnuCancel;
        private MenuItem mnuFieldGuide;
        private System.Windows.Forms.Button btnFindPort;
        private System.Windows.Forms.Button btnTestPort;

        #endregion

        /// <summary>
        /// Typed references to the detail view's combo items, looked up by name after the setup
        /// code has added them.
        /// </summary>
        private readonly ItemComboBox _portCombo;
        private readonly ItemComboBox _baudCombo;

        public GpsSettingsForm()
        {
            // This must come first, because Componentize registers the fields this creates and the
            // lookups below need the items already in the detail view.
            InitializeComponent();
            Componentize();

            //here we will grab the detailItem View and cast it
            _portCombo = (ItemComboBox)detailViewGpsSettings.Items["comboBoxPort"];
            _baudCombo = (ItemComboBox)detailViewGpsSettings.Items["comboBoxBaudRate"];
        }

        protected override void OnViewModelAttached()
        {
            // Each combo's list follows one view-model property, and its value follows another
            // two-way, so a choice made here writes back to the view model.
            _portCombo.BindProperty(this, "DataSource", "Ports");
            _baudCombo.BindProperty(this, "DataSource", "BaudRates");
            _portCombo.BindToValue(this, BindingMode.TwoWay, "Port");
            _baudCombo.BindToValue(this, BindingMode.TwoWay, "BaudRate");
            
            // Command names must match view-model members; the base call runs last, after every
            // binding is in place.
            btnFindPort.BindCommand(this, "FindPortCommand");
            btnTestPort.BindCommand(this, "TestPortCommand");
            mnuSave.BindCommand(this, "SaveSettingsCommand");
            mnuCancel.BindCommand(this, "CancelCommand");
            mnuFieldGuide.BindCommand( this, "ShowFieldGuideCommand" );

            base.OnViewModelAttached();
        }

        private void OnGpsSettingsFormLoad(object sender, EventArgs e)
        {
            ForcePortrait();
        }

        #region componentCode

        protected override void Dispose(bool disposing)
        {
            // The container holds everything Componentize added, so disposing it releases the
            // menus, detail view, items, toolbar and buttons together.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Needs InitializeComponent to have run first, or every field added here would still be
        /// null.
        /// </summary>
        private void Componentize()
        {
            components = new System.ComponentModel.Container();
            this.components.Add(this.mainMenu1);
            this.components.Add(this.mnuSave);
            this.components.Add(this.menu);
            this.components.Add(this.mnuCancel);
            this.components.Add(this.mnuFieldGuide);
            this.components.Add(this.detailViewGpsSettings);
            this.components.Add(this.itemSeperator1);
            this.components.Add(this.comboBoxPort);
            this.components.Add(this.itemSeperator2);
            this.components.Add(this.comboBoxBaudRate);
            this.components.Add(this.toolbarControlGpsSettingDetails);
            this.components.Add(this.Spacer);
            this.components.Add(this.HeaderText);
            this.components.Add(this.btnFindPort);
            this.components.Add(this.btnTestPort);
        }

        #endregion

        #region initializecomponents

        /// <summary>
        /// The item Names set here are the keys the constructor uses. The toolbar docks at the top
        /// with a height of 35, the detail view fills the rest, the two buttons sit over it at y
        /// 151, and the Load handler is attached last.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources =
                new System.ComponentModel.ComponentResourceManager(typeof (GpsSettingsForm));
            this.mainMenu1 = new MainMenu();
            this.mnuSave = new MenuItem();
            this.menu = new MenuItem();
            this.mnuCancel = new MenuItem();
            this.mnuFieldGuide = new MenuItem();
            this.detailViewGpsSettings = new Resco.Controls.DetailView.DetailView();
            this.itemSeperator1 = new Resco.Controls.DetailView.Item();
            this.comboBoxPort = new Resco.Controls.DetailView.ItemComboBox();
            this.itemSeperator2 = new Resco.Controls.DetailView.Item();
            this.comboBoxBaudRate = new Resco.Controls.DetailView.ItemComboBox();
            this.toolbarControlGpsSettingDetails = new Resco.Controls.CommonControls.ToolbarControl();
            this.Spacer = new Resco.Controls.CommonControls.ToolbarItem();
            this.HeaderText = new Resco.Controls.CommonControls.ToolbarItem();
            this.btnFindPort = new System.Windows.Forms.Button();
            this.btnTestPort = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.Add(this.mnuSave);
            this.mainMenu1.MenuItems.Add(this.menu);
            // 
            // mnuSave
            // 
            this.mnuSave.Text = "Save";
            // 
            // menu
            // 
            this.menu.MenuItems.Add(this.mnuCancel);
            this.menu.MenuItems.Add(this.mnuFieldGuide);
            this.menu.Text = "Menu";
            // 
            // mnuCancel
            // 
            this.mnuCancel.Text = "Cancel";
            // 
            // mnuFieldGuide
            // 
            this.mnuFieldGuide.Text = "Field Guide";
            // 
            // detailViewGpsSettings
            // 
            this.detailViewGpsSettings.BackColor = System.Drawing.SystemColors.Window;
            this.detailViewGpsSettings.Dock = System.Windows.Forms.DockStyle.Fill;
            this.detailViewGpsSettings.Items.Add(this.itemSeperator1);
            this.detailViewGpsSettings.Items.Add(this.comboBoxPort);
            this.detailViewGpsSettings.Items.Add(this.itemSeperator2);
            this.detailViewGpsSettings.Items.Add(this.comboBoxBaudRate);
            this.detailViewGpsSettings.LabelWidth = 69;
            this.detailViewGpsSettings.Location = new System.Drawing.Point(0, 35);
            this.detailViewGpsSettings.Name = "detailViewGpsSettings";
            this.detailViewGpsSettings.Size = new System.Drawing.Size(240, 233);
            this.detailViewGpsSettings.TabIndex = 2;
            this.detailViewGpsSettings.TabStop = false;
            // 
            // itemSeperator1
            // 
            this.itemSeperator1.Height = 10;
            this.itemSeperator1.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.itemSeperator1.LabelWidth = 90;
            this.itemSeperator1.Name = "itemSeperator1";
            // 
            // comboBoxPort
            // 
            this.comboBoxPort.AutoHeight = true;
            this.comboBoxPort.DropDownStyle = Resco.Controls.DetailView.RescoComboBoxStyle.DropDownList;
            this.comboBoxPort.Height = 19;
            this.comboBoxPort.Label = "Port Name";
            this.comboBoxPort.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.comboBoxPort.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.comboBoxPort.Name = "comboBoxPort";
            this.comboBoxPort.Style = Resco.Controls.DetailView.RescoItemStyle.LabelAndValue;
            this.comboBoxPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.comboBoxPort.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // itemSeperator2
            // 
            this.itemSeperator2.Height = 10;
            this.itemSeperator2.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.itemSeperator2.Name = "itemSeperator2";
            // 
            // comboBoxBaudRate
            // 
            this.comboBoxBaudRate.AutoHeight = true;
            this.comboBoxBaudRate.DropDownStyle = Resco.Controls.DetailView.RescoComboBoxStyle.DropDownList;
            this.comboBoxBaudRate.Height = 19;
            this.comboBoxBaudRate.Label = "Baud Rate";
            this.comboBoxBaudRate.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.comboBoxBaudRate.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.comboBoxBaudRate.Name = "comboBoxBaudRate";
            this.comboBoxBaudRate.Style = Resco.Controls.DetailView.RescoItemStyle.LabelAndValue;
            this.comboBoxBaudRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.comboBoxBaudRate.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // toolbarControlGpsSettingDetails
            // 
            this.toolbarControlGpsSettingDetails.BackgroundImage = ((System.Drawing.Bitmap)(resources.GetObject("toolbarControlGpsSettingDetails.BackgroundImage")));
            this.toolbarControlGpsSettingDetails.BackgroundImageVGA = ((System.Drawing.Bitmap)(resources.GetObject("toolbarControlGpsSettingDetails.BackgroundImageVGA")));
            this.toolbarControlGpsSettingDetails.Dock = System.Windows.Forms.DockStyle.Top;
            this.toolbarControlGpsSettingDetails.Items.Add(this.Spacer);
            this.toolbarControlGpsSettingDetails.Items.Add(this.HeaderText);
            this.toolbarControlGpsSettingDetails.ItemsAlignment = Resco.Controls.CommonControls.Alignment.MiddleCenter;
            this.toolbarControlGpsSettingDetails.Location = new System.Drawing.Point(0, 0);
            this.toolbarControlGpsSettingDetails.Name = "toolbarControlGpsSettingDetails";
            this.toolbarControlGpsSettingDetails.Size = new System.Drawing.Size(240, 35);
            this.toolbarControlGpsSettingDetails.TabIndex = 1;
            // 
            // Spacer
            // 
            this.Spacer.BackColor = System.Drawing.Color.Transparent;
            this.Spacer.CustomSize = new System.Drawing.Size(30, 35);
            this.Spacer.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.Custom;
            this.Spacer.Name = "Spacer";
            this.Spacer.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.Button;
            // 
            // HeaderText
            // 
            this.HeaderText.BackColor = System.Drawing.Color.Transparent;
            this.HeaderText.CustomSize = new System.Drawing.Size(210, 35);
            this.HeaderText.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.HeaderText.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.Custom;
            this.HeaderText.Name = "HeaderText";
            this.HeaderText.Text = "GPS Settings";
            this.HeaderText.TextAlignment = Resco.Controls.CommonControls.Alignment.MiddleLeft;
            this.HeaderText.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.Button;
            // 
            // btnFindPort
            // 
            this.btnFindPort.Location = new System.Drawing.Point(39, 151);
            this.btnFindPort.Name = "btnFindPort";
            this.btnFindPort.Size = new System.Drawing.Size(72, 20);
            this.btnFindPort.TabIndex = 3;
            this.btnFindPort.Text = "Find Port";
            // 
            // btnTestPort
            // 
            this.btnTestPort.Location = new System.Drawing.Point(130, 151);
            this.btnTestPort.Name = "btnTestPort";
            this.btnTestPort.Size = new System.Drawing.Size(72, 20);
            this.btnTestPort.TabIndex = 4;
            this.btnTestPort.Text = "Test Port";
            // 
            // GpsSettingsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.ControlBox = false;
            this.Controls.Add(this.btnTestPort);
            this.Controls.Add(this.btnFindPort);
            this.Controls.Add(this.detailViewGpsSettings);
            this.Controls.Add(this.toolbarControlGpsSettingDetails);
            this.Menu = this.mainMenu1;
            this.Name = "GpsSettingsForm";
            this.Text = "Contoso Aspect";
            this.Load += new System.EventHandler( this.OnGpsSettingsFormLoad );
            this.ResumeLayout(false);
        }

        #endregion
    }
}
