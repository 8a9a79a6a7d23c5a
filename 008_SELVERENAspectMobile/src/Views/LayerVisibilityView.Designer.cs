using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Resco.Controls.CommonControls;
using Resco.Controls.DetailView;

namespace SELVEREN.Aspect.Mobile.Views
{
	partial class LayerVisibilityView
	{
		private IContainer components;
		private MainMenu mainMenu1;
		private ToolbarControl toolbarControl1;
		private ToolbarItem Spacer;
		private ToolbarItem HeaderText;
		private MenuItem menuItemApply;
		private MenuItem menuItemCancel;
		private DetailView detailViewMapLayers;
		private TouchCheckBox checkBoxAllLayers;
		private TouchCheckBox checkBoxAllLabels;
		private Label label1;
		private Label label2;
		private Label label3;
		private Label label4;

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				foreach (Item item in detailViewMapLayers.Items)
				{
					item.Dispose();
				}

				detailViewMapLayers.Items.Clear();

				if (components != null)
				{
					components.Dispose();
				}
			}

			base.Dispose(disposing);
		}

		private void Componentize()
		{
			components = new Container();
			components.Add(mainMenu1);
			components.Add(menuItemApply);
			components.Add(menuItemCancel);
			components.Add(toolbarControl1);
			components.Add(Spacer);
			components.Add(HeaderText);
			components.Add(detailViewMapLayers);
			components.Add(checkBoxAllLayers);
			components.Add(checkBoxAllLabels);
			components.Add(label1);
			components.Add(label2);
			components.Add(label3);
			components.Add(label4);
		}

		private void InitializeComponent()
		{
			ComponentResourceManager resources = new ComponentResourceManager(typeof(LayerVisibilityView));
			this.mainMenu1 = new MainMenu();
			this.menuItemApply = new MenuItem();
			this.menuItemCancel = new MenuItem();
			this.toolbarControl1 = new ToolbarControl();
			this.Spacer = new ToolbarItem();
			this.HeaderText = new ToolbarItem();
			this.detailViewMapLayers = new DetailView();
			this.checkBoxAllLayers = new TouchCheckBox();
			this.checkBoxAllLabels = new TouchCheckBox();
			this.label1 = new Label();
			this.label2 = new Label();
			this.label3 = new Label();
			this.label4 = new Label();
			this.SuspendLayout();
			// 
			// mainMenu1
			// 
			this.mainMenu1.MenuItems.Add(this.menuItemApply);
			this.mainMenu1.MenuItems.Add(this.menuItemCancel);
			// 
			// menuItemApply
			// 
			this.menuItemApply.Text = "Apply";
			// 
			// menuItemCancel
			// 
			this.menuItemCancel.Text = "Cancel";
			// 
			// toolbarControl1
			// 
			this.toolbarControl1.BackColor = Color.Transparent;
			this.toolbarControl1.BackgroundImage = ((Bitmap)(resources.GetObject("toolbarControl1.BackgroundImage")));
			this.toolbarControl1.BackgroundImageVGA = ((Bitmap)(resources.GetObject("toolbarControl1.BackgroundImageVGA")));
			this.toolbarControl1.Dock = DockStyle.Top;
			this.toolbarControl1.Items.Add(this.Spacer);
			this.toolbarControl1.Items.Add(this.HeaderText);
			this.toolbarControl1.ItemsAlignment = Alignment.MiddleLeft;
			this.toolbarControl1.Location = new Point(0, 0);
			this.toolbarControl1.Name = "toolbarControl1";
			this.toolbarControl1.Size = new Size(240, 34);
			this.toolbarControl1.TabIndex = 4;
			// 
			// Spacer
			// 
			this.Spacer.BackColor = Color.Transparent;
			this.Spacer.CustomSize = new Size(30, 34);
			this.Spacer.Font = new Font("Tahoma", 10F, FontStyle.Regular);
			this.Spacer.ItemSizeType = ToolbarItemSizeType.ByCustomSize;
			this.Spacer.Name = "Spacer";
			this.Spacer.ToolbarItemBehavior = ToolbarItemBehaviorType.Button;
			// 
			// HeaderText
			// 
			this.HeaderText.BackColor = Color.Transparent;
			this.HeaderText.CustomSize = new Size(210, 34);
			this.HeaderText.Font = new Font("Tahoma", 10F, FontStyle.Bold);
			this.HeaderText.ItemSizeType = ToolbarItemSizeType.ByCustomSize;
			this.HeaderText.Name = "HeaderText";
			this.HeaderText.Text = "Map Layers";
			this.HeaderText.TextAlignment = Alignment.MiddleLeft;
			this.HeaderText.ToolbarItemBehavior = ToolbarItemBehaviorType.HyperLink;
			// 
			// detailViewMapLayers
			// 
			this.detailViewMapLayers.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Bottom) | AnchorStyles.Left)));
			this.detailViewMapLayers.AutoScroll = true;
			this.detailViewMapLayers.BorderStyle = BorderStyle.FixedSingle;
			this.detailViewMapLayers.KeyNavigation = true;
			this.detailViewMapLayers.KeyTabNavigation = true;
			this.detailViewMapLayers.LabelWidth = 4;
			this.detailViewMapLayers.Location = new Point(0, 78);
			this.detailViewMapLayers.Name = "detailViewMapLayers";
			this.detailViewMapLayers.Size = new Size(240, 190);
			this.detailViewMapLayers.TabIndex = 5;
			this.detailViewMapLayers.TouchScrolling = true;
			// 
			// checkBoxAllLayers
			// 
			this.checkBoxAllLayers.Font = new Font("Tahoma", 10F, FontStyle.Regular);
			this.checkBoxAllLayers.Location = new Point(16, 54);
			this.checkBoxAllLayers.Name = "checkBoxAllLayers";
			this.checkBoxAllLayers.Size = new Size(19, 20);
			this.checkBoxAllLayers.TabIndex = 6;
			// 
			// checkBoxAllLabels
			// 
			this.checkBoxAllLabels.Font = new Font("Tahoma", 10F, FontStyle.Regular);
			this.checkBoxAllLabels.Location = new Point(67, 54);
			this.checkBoxAllLabels.Name = "checkBoxAllLabels";
			this.checkBoxAllLabels.Size = new Size(19, 20);
			this.checkBoxAllLabels.TabIndex = 7;
			// 
			// label1
			// 
			this.label1.Font = new Font("Tahoma", 10F, ((FontStyle)((FontStyle.Bold | FontStyle.Underline))));
			this.label1.Location = new Point(1, 35);
			this.label1.Name = "label1";
			this.label1.Size = new Size(51, 20);
			this.label1.Text = "Visible";
			// 
			// label2
			// 
			this.label2.Font = new Font("Tahoma", 10F, ((FontStyle)((FontStyle.Bold | FontStyle.Underline))));
			this.label2.Location = new Point(53, 35);
			this.label2.Name = "label2";
			this.label2.Size = new Size(49, 20);
			this.label2.Text = "Labels";
			// 
			// label3
			// 
			this.label3.Font = new Font("Tahoma", 10F, ((FontStyle)((FontStyle.Bold | FontStyle.Underline))));
			this.label3.Location = new Point(103, 35);
			this.label3.Name = "label3";
			this.label3.Size = new Size(49, 20);
			this.label3.Text = "Name";
			// 
			// label4
			// 
			this.label4.Font = new Font("Tahoma", 10F, FontStyle.Regular);
			this.label4.Location = new Point(105, 56);
			this.label4.Name = "label4";
			this.label4.Size = new Size(100, 20);
			this.label4.Text = "All Layers";
			// 
			// LayerVisibilityView
			// 
			this.AutoScaleDimensions = new SizeF(96F, 96F);
			this.AutoScaleMode = AutoScaleMode.Dpi;
			this.AutoScroll = true;
			this.BackColor = Color.White;
			this.ClientSize = new Size(240, 268);
			this.ControlBox = false;
			this.Controls.Add(this.label4);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.checkBoxAllLabels);
			this.Controls.Add(this.checkBoxAllLayers);
			this.Controls.Add(this.detailViewMapLayers);
			this.Controls.Add(this.toolbarControl1);
			this.Menu = this.mainMenu1;
			this.Name = "LayerVisibilityView";
			this.Text = "Contoso Aspect";
			this.Load += new System.EventHandler(this.OnViewLoad);
			this.ResumeLayout(false);
		}
	}
}
