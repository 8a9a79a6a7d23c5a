using System;
using System.Windows.Forms;
using Resco.Controls.DetailView;
using Resco.Controls.OutlookControls;
using SELVEREN.MvvmLight.CF.Extra.Binding;
namespace SELVEREN.Aspect.Mobile.Views {
    public class PartWorkflowForm : OrientationAwareForm {

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
		{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PartWorkflowForm));
            this.mainMenu1 = new System.Windows.Forms.MainMenu();
            this.mnuSave = new System.Windows.Forms.MenuItem();
            this.menuItem = new System.Windows.Forms.MenuItem();
            this.mnuCancel = new System.Windows.Forms.MenuItem();
            this.mnuFieldGuide = new System.Windows.Forms.MenuItem();
            this.panelPartsDetailInfo = new System.Windows.Forms.Panel();
            this.detailView1 = new Resco.Controls.DetailView.DetailView();
            this.item1 = new Resco.Controls.DetailView.Item();
            this.labelTextBox = new Resco.Controls.DetailView.ItemTextBox();
            this.imageButtonMapIt = new Resco.Controls.OutlookControls.ImageButton();
            this.imageButtonAttributes = new Resco.Controls.OutlookControls.ImageButton();
            this.imageButtonPics = new Resco.Controls.OutlookControls.ImageButton();
            this.imageButtonCoverage = new Resco.Controls.OutlookControls.ImageButton();
            this.toolbarControl1 = new Resco.Controls.CommonControls.ToolbarControl();
            this.Spacer = new Resco.Controls.CommonControls.ToolbarItem();
            this.HeaderText = new Resco.Controls.CommonControls.ToolbarItem();
            this.panelPartsDetailInfo.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.imageButtonMapIt)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.imageButtonAttributes)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.imageButtonPics)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.imageButtonCoverage)).BeginInit();
            this.SuspendLayout();
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.Add(this.mnuSave);
            this.mainMenu1.MenuItems.Add(this.menuItem);
            // 
            // mnuSave
            // 
            this.mnuSave.Text = "Save";
            // 
            // menuItem
            // 
            this.menuItem.MenuItems.Add(this.mnuCancel);
            this.menuItem.MenuItems.Add(this.mnuFieldGuide);
            this.menuItem.Text = "Menu";
            // 
            // mnuCancel
            // 
            this.mnuCancel.Text = "Cancel";
            // 
            // mnuFieldGuide
            // 
            this.mnuFieldGuide.Text = "Field Guide";
            // 
            // panelPartsDetailInfo
            // 
            this.panelPartsDetailInfo.BackColor = System.Drawing.Color.Transparent;
            this.panelPartsDetailInfo.Controls.Add(this.detailView1);
            this.panelPartsDetailInfo.Location = new System.Drawing.Point(0, 36);
            this.panelPartsDetailInfo.Name = "panelPartsDetailInfo";
            this.panelPartsDetailInfo.Size = new System.Drawing.Size(240, 42);
            // 
            // detailView1
            // 
            this.detailView1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.detailView1.Items.Add(this.item1);
            this.detailView1.Items.Add(this.labelTextBox);
            this.detailView1.Location = new System.Drawing.Point(0, 0);
            this.detailView1.Name = "detailView1";
            this.detailView1.Size = new System.Drawing.Size(240, 42);
            this.detailView1.TabIndex = 0;
            // item1
            this.item1.Enabled = false;
            this.item1.Height = 10;
            this.item1.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item1.Name = "item1";
            // 
            // labelTextBox
            // 
            this.labelTextBox.Border = true;
            this.labelTextBox.ErrorBackground = Resco.Controls.DetailView.ErrorBackground.Red;
            this.labelTextBox.Height = 23;
            this.labelTextBox.ItemBorder = Resco.Controls.DetailView.ItemBorder.Underlined;
            this.labelTextBox.Label = "*Label:";
            this.labelTextBox.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.labelTextBox.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.labelTextBox.LabelWidth = 46;
            this.labelTextBox.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Bottom;
            this.labelTextBox.Name = "labelTextBox";
            this.labelTextBox.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // imageButtonMapIt
            // 
            this.imageButtonMapIt.BorderColor = System.Drawing.Color.Transparent;
            this.imageButtonMapIt.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.imageButtonMapIt.ForeColor = System.Drawing.Color.Black;
            this.imageButtonMapIt.ImageDefault = Images.GetImage("QVGA.SmallButton"); 
            this.imageButtonMapIt.ImageIndexDefault = 0;
            this.imageButtonMapIt.ImageIndexPressed = 1;
            this.imageButtonMapIt.ImagePressed = Images.GetImage("QVGA.SmallButtonPressed"); 
            this.imageButtonMapIt.ImageVgaDefault = Images.GetImage("VGA.SmallButton"); 
            this.imageButtonMapIt.ImageVgaPressed = Images.GetImage("VGA.SmallButtonPressed");
            this.imageButtonMapIt.Location = new System.Drawing.Point(10, 96);
            this.imageButtonMapIt.Name = "imageButtonMapIt";
            this.imageButtonMapIt.PressedBackColor = System.Drawing.Color.Transparent;
            this.imageButtonMapIt.PressedBorderColor = System.Drawing.Color.Transparent;
            this.imageButtonMapIt.Size = new System.Drawing.Size(215, 39);
            this.imageButtonMapIt.TabIndex = 5;
            this.imageButtonMapIt.Text = "Map It";
            this.imageButtonMapIt.TextAlignment = Resco.Controls.OutlookControls.Alignment.Middle;
            this.imageButtonMapIt.TextLocation = new System.Drawing.Point(30, -1);
            // 
            // imageButtonAttributes
            // 
            this.imageButtonAttributes.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.imageButtonAttributes.ForeColor = System.Drawing.Color.Black;
            this.imageButtonAttributes.ImageDefault = Images.GetImage("QVGA.SmallButton"); 
            this.imageButtonAttributes.ImageIndexDefault = 0;
            this.imageButtonAttributes.ImageIndexPressed = 1;
            this.imageButtonAttributes.ImagePressed = Images.GetImage("QVGA.SmallButtonPressed"); 
            this.imageButtonAttributes.ImageVgaDefault = Images.GetImage("VGA.SmallButton"); 
            this.imageButtonAttributes.ImageVgaPressed = Images.GetImage("VGA.SmallButtonPressed"); 
            this.imageButtonAttributes.Location = new System.Drawing.Point(10, 134);
            this.imageButtonAttributes.Name = "imageButtonAttributes";
            this.imageButtonAttributes.Size = new System.Drawing.Size(215, 39);
            this.imageButtonAttributes.TabIndex = 6;
            this.imageButtonAttributes.Text = "Attributes";
            this.imageButtonAttributes.TextAlignment = Resco.Controls.OutlookControls.Alignment.Middle;
            this.imageButtonAttributes.TextLocation = new System.Drawing.Point(30, -1);
            // 
            // imageButtonPics
            // 
            this.imageButtonPics.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.imageButtonPics.ForeColor = System.Drawing.Color.Black;
            this.imageButtonPics.ImageDefault = Images.GetImage("QVGA.SmallButton"); 
            this.imageButtonPics.ImageIndexDefault = 0;
            this.imageButtonPics.ImageIndexPressed = 1;
            this.imageButtonPics.ImagePressed = Images.GetImage("QVGA.SmallButtonPressed"); 
            this.imageButtonPics.ImageVgaDefault = Images.GetImage("VGA.SmallButton"); 
            this.imageButtonPics.ImageVgaPressed = Images.GetImage("VGA.SmallButtonPressed"); 
            this.imageButtonPics.Location = new System.Drawing.Point(10, 172);
            this.imageButtonPics.Name = "imageButtonPics";
            this.imageButtonPics.Size = new System.Drawing.Size(215, 39);
            this.imageButtonPics.TabIndex = 7;
            this.imageButtonPics.Text = "Capture Image";
            this.imageButtonPics.TextAlignment = Resco.Controls.OutlookControls.Alignment.Middle;
            this.imageButtonPics.TextLocation = new System.Drawing.Point(30, -1);
            // 
            // imageButtonCoverage
            // 
            this.imageButtonCoverage.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.imageButtonCoverage.ForeColor = System.Drawing.Color.Black;
            this.imageButtonCoverage.ImageDefault = Images.GetImage("QVGA.SmallButton"); 
            this.imageButtonCoverage.ImageIndexDefault = 0;
            this.imageButtonCoverage.ImageIndexPressed = 1;
            this.imageButtonCoverage.ImagePressed = Images.GetImage("QVGA.SmallButtonPressed"); 
            this.imageButtonCoverage.ImageVgaDisabled = Images.GetImage("VGA.SmallButton"); 
            this.imageButtonCoverage.ImageVgaPressed = Images.GetImage("VGA.SmallButtonPressed"); 
            this.imageButtonCoverage.Location = new System.Drawing.Point(10, 210);
            this.imageButtonCoverage.Name = "imageButtonCoverage";
            this.imageButtonCoverage.Size = new System.Drawing.Size(215, 39);
            this.imageButtonCoverage.TabIndex = 8;
            this.imageButtonCoverage.Text = "Capture Coverage";
            this.imageButtonCoverage.TextAlignment = Resco.Controls.OutlookControls.Alignment.Middle;
            this.imageButtonCoverage.TextLocation = new System.Drawing.Point(30, -1);
            // 
            // toolbarControl1
            // 
            this.toolbarControl1.BackColor = System.Drawing.Color.Transparent;
            this.toolbarControl1.BackgroundImage = ((System.Drawing.Bitmap)(resources.GetObject("toolbarControl1.BackgroundImage"))); 
            this.toolbarControl1.BackgroundImageVGA = ((System.Drawing.Bitmap)(resources.GetObject("toolbarControl1.BackgroundImageVGA")));  
            this.toolbarControl1.Items.Add(this.Spacer);
            this.toolbarControl1.Items.Add(this.HeaderText);
            this.toolbarControl1.ItemsAlignment = Resco.Controls.CommonControls.Alignment.Middle;
            this.toolbarControl1.Location = new System.Drawing.Point(0, 0);
            this.toolbarControl1.Name = "toolbarControl1";
            this.toolbarControl1.Size = new System.Drawing.Size(240, 34);
            this.toolbarControl1.TabIndex = 3;
            // 
            // Spacer
            this.Spacer.BackColor = System.Drawing.Color.Transparent;
            this.Spacer.CustomSize = new System.Drawing.Size(30, 34);
            this.Spacer.Font = new System.Drawing.Font("Tahoma", 10F, System.Drawing.FontStyle.Regular);
            this.Spacer.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.Custom;
            this.Spacer.Name = "Spacer";
            this.Spacer.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.Static;
            // 
            // HeaderText
            // 
            this.HeaderText.BackColor = System.Drawing.Color.Transparent;
            this.HeaderText.CustomSize = new System.Drawing.Size(210, 34);
            this.HeaderText.Font = new System.Drawing.Font("Tahoma", 10F, System.Drawing.FontStyle.Bold);
            this.HeaderText.ItemSizeType = Resco.Controls.CommonControls.ToolbarItemSizeType.Custom;
            this.HeaderText.Name = "HeaderText";
            this.HeaderText.Text = "Object Details";
            this.HeaderText.TextAlignment = Resco.Controls.CommonControls.Alignment.Middle;
            this.HeaderText.ToolbarItemBehavior = Resco.Controls.CommonControls.ToolbarItemBehaviorType.None;
            // 
            // PartWorkflowForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.AutoScroll = true;
            this.BackColor = System.Drawing.Color.FromArgb(((System.Byte)(147)), ((System.Byte)(149)), ((System.Byte)(152)));
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.ControlBox = false;
            this.Controls.Add(this.imageButtonCoverage);
            this.Controls.Add(this.imageButtonPics);
            this.Controls.Add(this.imageButtonAttributes);
            this.Controls.Add(this.imageButtonMapIt);
            this.Controls.Add(this.toolbarControl1);
            this.Controls.Add(this.panelPartsDetailInfo);
            this.Menu = this.mainMenu1;
            this.Name = "PartWorkflowForm";
            this.Text = "Contoso Field";
            this.Closing += new System.ComponentModel.CancelEventHandler(this.OnFormClosing);
            this.panelPartsDetailInfo.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.imageButtonMapIt)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.imageButtonAttributes)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.imageButtonPics)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.imageButtonCoverage)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.MainMenu mainMenu1;
        private System.Windows.Forms.Panel panelPartsDetailInfo;
        private Resco.Controls.CommonControls.ToolbarControl toolbarControl1;
        private System.Windows.Forms.MenuItem mnuSave;
        private System.Windows.Forms.MenuItem menuItem;
        private ImageButton imageButtonMapIt;
        private ImageButton imageButtonAttributes;
        private ImageButton imageButtonPics;
        private ImageButton imageButtonCoverage;
        private Resco.Controls.CommonControls.ToolbarItem Spacer;
        private Resco.Controls.CommonControls.ToolbarItem HeaderText;
        private System.Windows.Forms.MenuItem mnuCancel;
        private System.Windows.Forms.MenuItem mnuFieldGuide;
        private DetailView detailView1;
        private ItemTextBox labelTextBox;
        private Resco.Controls.DetailView.Item item1;
        
        protected override void Dispose( bool disposing )
		{
			if(disposing)
			{
				DisposeHelper.DisposeImages(imageButtonAttributes);
				DisposeHelper.DisposeImages(imageButtonCoverage);
				DisposeHelper.DisposeImages(imageButtonMapIt);
				DisposeHelper.DisposeImages(imageButtonPics);

				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#region Data binding
		private void Componentize()
		{
			components = new System.ComponentModel.Container();
			components.Add(mainMenu1);
			components.Add(mnuSave);
			components.Add(menuItem);
			//
			// commands
			//
			components.Add(mnuCancel);
			components.Add(mnuFieldGuide);
			//
			// panels
			//
			components.Add(panelPartsDetailInfo);
			//
			// controls
			//
			components.Add(detailView1);
			//
			// image buttons
			//
			components.Add(imageButtonMapIt);
			components.Add(imageButtonAttributes);
			components.Add(imageButtonPics);
			components.Add(imageButtonCoverage);
			
			components.Add(toolbarControl1);
		}

		protected override void OnViewModelAttached()
		{
			//
			// commmands
			//
			mnuCancel.BindCommand(this, "CancelCommand");
			mnuFieldGuide.BindCommand(this, "OpenFieldGuideCommand");
			mnuSave.BindCommand(this, "SaveCommand");
            //
            // controls
            //
            labelTextBox.BindToText(this, BindingMode.TwoWay, "Label", true);
			//
            // images
            //
            imageButtonMapIt.BindClick(this, "MapItCommand").WithCanExecuteTrigger(() => Show(imageButtonMapIt), () => Hide(imageButtonMapIt));
			imageButtonAttributes.BindClick(this, "EditAttributesCommand").WithCanExecuteTrigger(() => Show(imageButtonAttributes), () => Hide(imageButtonAttributes));
			imageButtonPics.BindClick(this, "CaptureImageCommand").WithCanExecuteTrigger(() => Show(imageButtonPics), () => Hide(imageButtonPics));
            imageButtonCoverage.BindClick(this, "CaptureCoverageCommand").WithCanExecuteTrigger(() => Show(imageButtonCoverage), () => Hide(imageButtonCoverage));

			RegisterPropertyBinding<ESRI.ArcGIS.Mobile.Geometries.Geometry>("Geometry")
				.WithTrigger(null,
					() => { imageButtonMapIt.Text = "Map It"; SetUnsatisfiedState(imageButtonMapIt); },
					() => { imageButtonMapIt.Text = "Edit Geometry"; SetSatisfiedState(imageButtonMapIt); });

			RegisterPropertyBinding<ESRI.ArcGIS.Mobile.Geometries.Geometry>("Coverage")
				.WithTrigger(null,
					() => { imageButtonCoverage.Text = "Capture Coverage"; SetUnsatisfiedState(imageButtonCoverage); },
					() => { imageButtonCoverage.Text = "Edit Coverage"; SetSatisfiedState(imageButtonCoverage); });

			RegisterPropertyBinding<bool>("HasImages")
				.WithTrigger(true,
                    () => { imageButtonPics.Text = "Manage Images"; SetSatisfiedState(imageButtonPics); },
                    () => { imageButtonPics.Text = "Capture Image"; SetUnsatisfiedState(imageButtonPics); }
				);
            RegisterPropertyBinding<bool>("AllAttributesHaveValue")
                .WithTrigger(true, () => SetSatisfiedState(imageButtonAttributes), () => SetUnsatisfiedState(imageButtonAttributes));

            base.OnViewModelAttached();
		}

		private static void Hide(ImageButton imageButton) { imageButton.Visible = false; }

		private static void SetSatisfiedState(ImageButton imageButton)
		{
			imageButton.ForeColor = System.Drawing.Color.Green;
			imageButton.PressedForeColor = System.Drawing.Color.Green;
		}

		private static void SetUnsatisfiedState(ImageButton imageButton)
		{
			imageButton.ForeColor = System.Drawing.Color.Black;
			imageButton.PressedForeColor = System.Drawing.Color.Black;
		}

		private static void Show(ImageButton imageButton) { imageButton.Visible = true; }
		#endregion

		public PartWorkflowForm() { InitializeComponent(); Componentize(); }
		
		void OnFormClosing(object sender, System.ComponentModel.CancelEventArgs e) { HideSip(); }
    }
    
}
