/*
 * Edits the geometry collection settings of an attached view model through two-way bindings:
 * collection mode, interval, maximum PDOP, points to average and measure unit. After the view
 * model attaches, binding triggers show or hide the interval field and change its label and
 * display format as the mode and unit change. Two converter pairs translate between combo box
 * strings and enum values. When the on-screen keyboard is enabled, the detail view shrinks to sit
 * above it; otherwise it fills the form.
 */
using System;
using System.Windows.Forms;
using SELVEREN.Aspect.Mobile.ViewModels;
using Microsoft.WindowsCE.Forms;
using SELVEREN.MvvmLight.CF.Extra.Binding;
using Resco.Controls.DetailView;

namespace SELVEREN.Aspect.Mobile.Views
{
    public class CollectionSettingsForm : OrientationAwareForm
    {
        /// <summary>
        /// These constants are both the combo box entries (StringData) and the keys the converters
        /// match on, so editing one changes the displayed text and the parsing together.
        /// </summary>
        const string Time = "Time";
        const string Distance = "Distance";
        const string Manual = "Manual";
        const string Feet = "Feet";
        const string Meters = "Meters";
        
        public CollectionSettingsForm()
        {
            InitializeComponent();
            // Must run after InitializeComponent, which creates the container and every field it
            // adds; adding them lets Dispose release them with the container.
            Componentize();

            inputPanel.Enabled = false;
        }

        protected override void OnViewModelAttached()
        {
            mnuCancel.BindCommand(this, "CancelCommand");
            mnuOk.BindCommand(this, "SaveSettingsCommand");
            mnuFieldGuide.BindCommand(this, "ShowFieldGuideCommand");

            intervalValue.BindToDoubleValue(this, BindingMode.TwoWay, "Interval");
            maxPdop.BindToIntegerValue(this, BindingMode.TwoWay, "MaxPdop");
            numPointsToAverage.BindToIntegerValue(this, BindingMode.TwoWay, "NumberOfPointsToAverage");

            // Every visibility, label and format change is routed through Invoke on the detail
            // view, so it runs on that control's thread wherever the trigger fires.
            Action show = () => detailViewGpsSettings.Invoke(new Action(() => intervalValue.Visible = true));
            Action hide = () => detailViewGpsSettings.Invoke(new Action(() => intervalValue.Visible = false));

            Action<string> setIntervalLabel = (string label) => detailViewGpsSettings.Invoke(new Action(() => intervalValue.Label = label));
            Action<string> setIntervalFormat = (string format) => detailViewGpsSettings.Invoke(new Action(() => intervalValue.DisplayFormat = format));


            var valueConverter = new FuncValueConverter<string, GeometryCollectionStyle>
                (GetStringFromCollectionStyle, GetCollectionStyleFromString);

            // Manual hides the interval and any other mode shows it. Time sets both label and
            // format here, while Distance sets only the label and leaves the format to the two
            // multi-property triggers below.
            var distanceInterval = collectionModeCombo.BindToValue(this, BindingMode.TwoWay, "CurrentCollectionMode", valueConverter)
                .WithTrigger(GeometryCollectionStyle.Manual, hide, show)
                .WithEqualTrigger(GeometryCollectionStyle.Time, 
                    () => setIntervalLabel(Time), 
                    () => setIntervalFormat("{0} seconds"))
                .WithEqualTrigger(GeometryCollectionStyle.Distance, 
                    () => setIntervalLabel(Distance));

            var feetInterval = measureUnitCombo.BindToValue(this, BindingMode.TwoWay, "CurrentMeasureUnit", new FuncValueConverter<string, MeasureUnit>
                (GetStringFromMeasureUnit, GetMeasureUnitFromString));

            // Fires only when both matches hold. For example, Distance with Meters gives the label
            // "Distance" and the format "{0} m", while Time with Meters matches neither trigger
            // and keeps "{0} seconds".
            MultiPropertyTrigger.CreateTrigger(() => setIntervalFormat("{0} m"),
                new TriggerMatch(distanceInterval, GeometryCollectionStyle.Distance),
                new TriggerMatch(feetInterval, MeasureUnit.Meters));

            MultiPropertyTrigger.CreateTrigger(() => setIntervalFormat("{0} ft"),
                new TriggerMatch(distanceInterval, GeometryCollectionStyle.Distance),
                new TriggerMatch(feetInterval, MeasureUnit.Feet));


            base.OnViewModelAttached();            
        }

        /// <summary>
        /// Any string other than the three constants throws; the combo's StringData holds only
        /// those three.
        /// </summary>
        static GeometryCollectionStyle GetCollectionStyleFromString(string value)
        {
            switch (value)
            {
                case Manual:
                    return GeometryCollectionStyle.Manual;
                case Distance:
                    return GeometryCollectionStyle.Distance;
                case Time:
                    return GeometryCollectionStyle.Time;
            }
            
            throw new ArgumentOutOfRangeException();
        }
        /// <summary>
        /// Returns null for any enum value other than the three handled.
        /// </summary>
        static string GetStringFromCollectionStyle(GeometryCollectionStyle style)
        {
            switch (style)
            {
                case GeometryCollectionStyle.Manual:
                    return Manual;
                case GeometryCollectionStyle.Distance:
                    return Distance;
                case GeometryCollectionStyle.Time:
                    return Time;          
            }

            return null;
        }
        /// <summary>
        /// Any string other than Meters or Feet throws; the combo offers only these two.
        /// </summary>
        static MeasureUnit GetMeasureUnitFromString(string value)
        {
            switch (value)
            {
                case Meters:
                    return MeasureUnit.Meters;
                case Feet:
                    return MeasureUnit.Feet;
            }

            throw new ArgumentOutOfRangeException();
        }
        /// <summary>
        /// Returns null for any unit other than Meters or Feet.
        /// </summary>
        static string GetStringFromMeasureUnit(MeasureUnit measureUnit)
        {
            switch (measureUnit)
            {
                case MeasureUnit.Meters:
                    return Meters;
                case MeasureUnit.Feet:
                    return Feet;
            }

            return null;
        }



		void WhenFormLoads(object sender, EventArgs e)
		{
			ForcePortrait();
		}
        /// <summary>
        /// With the keyboard up, the view docks to the top and its height is the visible desktop
        /// minus the toolbar. For example, 188 visible minus 35 gives 153, so the items stay above
        /// the keyboard.
        /// </summary>
        void WhenInputPanelEnabledStateChanges(object sender, EventArgs e)
        {
            if (inputPanel.Enabled)
            {
                detailViewGpsSettings.Dock = DockStyle.Top;
                detailViewGpsSettings.Height = inputPanel.VisibleDesktop.Height - toolbarControlGpsSettingDetails.Height;
            }
            else
                detailViewGpsSettings.Dock = DockStyle.Fill;
        }

        #region Controls

        System.ComponentModel.IContainer components;
        private MainMenu mainMenu1;
        private Resco.Controls.CommonControls.ToolbarControl toolbarControlGpsSettingDetails;
        private Resco.Controls.CommonControls.ToolbarItem Spacer;
        private Resco.Controls.CommonControls.ToolbarItem HeaderText;
        private MenuItem mnuOk;
        private Resco.Controls.DetailView.DetailView detailViewGpsSettings;
        private MenuItem menu;
        private MenuItem mnuCancel;
        private MenuItem mnuFieldGuide;
        private InputPanel inputPanel;
        private Resco.Controls.DetailView.Item header;
        private Resco.Controls.DetailView.ItemComboBox collectionModeCombo;
        private Resco.Controls.DetailView.Item seperator1;
        private Resco.Controls.DetailView.ItemNumeric intervalValue;
        private Resco.Controls.DetailView.Item seperator2;
        private Resco.Controls.DetailView.ItemNumeric maxPdop;
        private Resco.Controls.DetailView.Item seperator3;
        private Resco.Controls.DetailView.ItemNumeric numPointsToAverage;
        private Resco.Controls.DetailView.Item seperator4;
        private Resco.Controls.DetailView.ItemComboBox measureUnitCombo;
        /// <summary>
        /// Disposing the container also releases every component added in Componentize and the
        /// input panel, which was built with the container.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        void Componentize()
        {
            components.Add(mainMenu1);
            components.Add(mnuOk);
            components.Add(menu);
            components.Add(mnuCancel);
            components.Add(mnuFieldGuide);
            components.Add(toolbarControlGpsSettingDetails);
            components.Add(Spacer);
            components.Add(HeaderText);
            components.Add(detailViewGpsSettings);
            components.Add(header);
            components.Add(collectionModeCombo);
            components.Add(seperator1);
            components.Add(intervalValue);
            components.Add(seperator2);
            components.Add(maxPdop);
            components.Add(seperator3);
            components.Add(numPointsToAverage);
            components.Add(seperator4);
            components.Add(measureUnitCombo);
        }

        /// <summary>
        /// Sets the initial ranges: interval 1 to 1000, maximum PDOP 1 to 20, points to average 1
        /// to 1000, each starting at 1. The interval item starts hidden until the collection mode
        /// trigger shows it.
        /// </summary>
        void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CollectionSettingsForm));
            this.mainMenu1 = new MainMenu();
            this.mnuOk = new MenuItem();
            this.menu = new MenuItem();
            this.mnuCancel = new MenuItem();
            this.mnuFieldGuide = new MenuItem();
            this.toolbarControlGpsSettingDetails = new Resco.Controls.CommonControls.ToolbarControl();
            this.Spacer = new Resco.Controls.CommonControls.ToolbarItem();
            this.HeaderText = new Resco.Controls.CommonControls.ToolbarItem();
            this.detailViewGpsSettings = new Resco.Controls.DetailView.DetailView();
            this.header = new Resco.Controls.DetailView.Item();
            this.collectionModeCombo = new Resco.Controls.DetailView.ItemComboBox();
            this.seperator1 = new Resco.Controls.DetailView.Item();
            this.intervalValue = new Resco.Controls.DetailView.ItemNumeric();
            this.seperator2 = new Resco.Controls.DetailView.Item();
            this.maxPdop = new Resco.Controls.DetailView.ItemNumeric();
            this.seperator3 = new Resco.Controls.DetailView.Item();
            this.numPointsToAverage = new Resco.Controls.DetailView.ItemNumeric();
            this.seperator4 = new Resco.Controls.DetailView.Item();
            this.measureUnitCombo = new Resco.Controls.DetailView.ItemComboBox();
            this.inputPanel = new Microsoft.WindowsCE.Forms.InputPanel(this.components);
            this.SuspendLayout();
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.Add(this.mnuOk);
            this.mainMenu1.MenuItems.Add(this.menu);
            // 
            // mnuOk
            // 
            this.mnuOk.Text = "Save";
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
            this.toolbarControlGpsSettingDetails.TabIndex = 2;
            // 
            // Spacer
            // 
            this.Spacer.BackColor = System.Drawing.Color.Transparent;
            this.Spacer.CustomSize = new System.Drawing.Size(30, 35);
            this.Spacer.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.PixelFixed;
            this.Spacer.Name = "Spacer";
            this.Spacer.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.OnClick;
            // 
            // HeaderText
            // 
            this.HeaderText.BackColor = System.Drawing.Color.Transparent;
            this.HeaderText.CustomSize = new System.Drawing.Size(210, 35);
            this.HeaderText.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.HeaderText.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.PixelFixed;
            this.HeaderText.Name = "HeaderText";
            this.HeaderText.Text = "Geometry Collection Settings";
            this.HeaderText.TextAlignment = Resco.Controls.CommonControls.Alignment.MiddleLeft;
            this.HeaderText.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.OnClick;
            // 
            // detailViewGpsSettings
            // 
            this.detailViewGpsSettings.BackColor = System.Drawing.SystemColors.Window;
            this.detailViewGpsSettings.Dock = System.Windows.Forms.DockStyle.Fill;
            this.detailViewGpsSettings.Items.Add(this.header);
            this.detailViewGpsSettings.Items.Add(this.collectionModeCombo);
            this.detailViewGpsSettings.Items.Add(this.seperator1);
            this.detailViewGpsSettings.Items.Add(this.intervalValue);
            this.detailViewGpsSettings.Items.Add(this.seperator2);
            this.detailViewGpsSettings.Items.Add(this.maxPdop);
            this.detailViewGpsSettings.Items.Add(this.seperator3);
            this.detailViewGpsSettings.Items.Add(this.numPointsToAverage);
            this.detailViewGpsSettings.Items.Add(this.seperator4);
            this.detailViewGpsSettings.Items.Add(this.measureUnitCombo);
            this.detailViewGpsSettings.LabelWidth = 69;
            this.detailViewGpsSettings.Location = new System.Drawing.Point(0, 35);
            this.detailViewGpsSettings.Name = "detailViewGpsSettings";
            this.detailViewGpsSettings.Size = new System.Drawing.Size(240, 233);
            this.detailViewGpsSettings.TabIndex = 3;
            this.detailViewGpsSettings.TabStop = false;
            // 
            // header
            // 
            this.header.Height = 6;
            this.header.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.header.Name = "header";
            // 
            // collectionModeCombo
            // 
            this.collectionModeCombo.AutoHeight = true;
            this.collectionModeCombo.DropDownStyle = Resco.Controls.DetailView.RescoComboBoxStyle.DropDownList;
            this.collectionModeCombo.Height = 19;
            this.collectionModeCombo.Label = "Collection Mode";
            this.collectionModeCombo.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.collectionModeCombo.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.collectionModeCombo.Name = "collectionMode";
            this.collectionModeCombo.Style = Resco.Controls.DetailView.RescoItemStyle.Line;
            this.collectionModeCombo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.collectionModeCombo.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.collectionModeCombo.StringData = new string[] {
                Manual,
                Time,
                Distance};
            // 
            // seperator1
            // 
            this.seperator1.Height = 6;
            this.seperator1.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.seperator1.Name = "seperator1";
            // 
            // intervalValue
            // 
            this.intervalValue.AutoHeight = true;
            this.intervalValue.Height = 19;
            this.intervalValue.Label = "Seconds";
            this.intervalValue.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.intervalValue.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.intervalValue.Maximum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.intervalValue.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.intervalValue.Name = "intervalValue";
            this.intervalValue.NumericValue = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.intervalValue.Style = Resco.Controls.DetailView.RescoItemStyle.Line;
            this.intervalValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.intervalValue.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.intervalValue.Visible = false;
            // 
            // seperator2
            // 
            this.seperator2.Height = 6;
            this.seperator2.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.seperator2.LabelWidth = 90;
            this.seperator2.Name = "seperator2";
            // 
            // maxPdop
            // 
            this.maxPdop.AutoHeight = true;
            this.maxPdop.Height = 19;
            this.maxPdop.Label = "Max PDOP";
            this.maxPdop.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.maxPdop.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.maxPdop.Maximum = new decimal(new int[] {
            20,
            0,
            0,
            0});
            this.maxPdop.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.maxPdop.Name = "maxPdop";
            this.maxPdop.NumericValue = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.maxPdop.Style = Resco.Controls.DetailView.RescoItemStyle.Line;
            this.maxPdop.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.maxPdop.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.maxPdop.UpDownWidth = 14;
            // 
            // seperator3
            // 
            this.seperator3.Height = 6;
            this.seperator3.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.seperator3.Name = "seperator3";
            // 
            // numPointsToAverage
            // 
            this.numPointsToAverage.AutoHeight = true;
            this.numPointsToAverage.Height = 19;
            this.numPointsToAverage.Label = "Number of Points to Average";
            this.numPointsToAverage.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.numPointsToAverage.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.numPointsToAverage.Maximum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.numPointsToAverage.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numPointsToAverage.Name = "numPointsToAverage";
            this.numPointsToAverage.NumericValue = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numPointsToAverage.Style = Resco.Controls.DetailView.RescoItemStyle.Line;
            this.numPointsToAverage.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.numPointsToAverage.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.numPointsToAverage.UpDownWidth = 14;
            // 
            // seperator4
            // 
            this.seperator4.Height = 6;
            this.seperator4.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.seperator4.Name = "seperator4";
            // 
            // measureUnitCombo
            // 
            this.measureUnitCombo.AutoHeight = true;
            this.measureUnitCombo.DropDownStyle = Resco.Controls.DetailView.RescoComboBoxStyle.DropDownList;
            this.measureUnitCombo.Height = 19;
            this.measureUnitCombo.Label = "Measure Unit";
            this.measureUnitCombo.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.measureUnitCombo.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.measureUnitCombo.Name = "measureUnit";
            this.measureUnitCombo.Style = Resco.Controls.DetailView.RescoItemStyle.Line;
            this.measureUnitCombo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.measureUnitCombo.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.measureUnitCombo.StringData = new string[] {
                Feet,
                Meters};
            // 
            // inputPanel
            // 
            this.inputPanel.EnabledChanged += new System.EventHandler(WhenInputPanelEnabledStateChanges);
            // 
            // CollectionSettingsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.ControlBox = false;
            this.Controls.Add(this.detailViewGpsSettings);
            this.Controls.Add(this.toolbarControlGpsSettingDetails);
            this.Menu = this.mainMenu1;
            this.Name = "CollectionSettingsForm";
            this.Text = "Aspect";
            this.Load += new System.EventHandler(this.WhenFormLoads);
            this.ResumeLayout(false);

        }
        #endregion
    }
}
