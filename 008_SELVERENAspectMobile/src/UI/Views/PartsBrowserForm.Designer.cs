using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
	partial class PartsBrowserForm
	{
		/// <summary> 
		///  Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}

			// Dispose images
			if (disposing)
			{
				foreach (var previouslyLoadedIconImage in _cachedDownIcons.Values)
				{
					previouslyLoadedIconImage.Dispose();
				}

				foreach (var previouslyLoadedIconImage in _cachedUpIcons.Values)
				{
					previouslyLoadedIconImage.Dispose();
				}

				if (_upIcons != null)
				{
					_upIcons.Dispose();
				}

				if (_downIcons != null)
				{
					_downIcons.Dispose();
				}
			}

			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code

		private void Componentize()
		{
			this.components = new System.ComponentModel.Container();
			this.components.Add(this.mainMenu);
			this.components.Add(this.mnuBack);
			this.components.Add(this.mnuMenu);
			this.components.Add(this.scrollDown);
			this.components.Add(this.scrollDownPressed);
			this.components.Add(this.scrollTrack);
			this.components.Add(this.scrollThumb);
			this.components.Add(this.scrollUp);
			this.components.Add(this.scrollUpPressed);
			this.components.Add(this.smallButtonVga);
			this.components.Add(this.largeButtonVga);
			this.components.Add(this.scrollBar);
			this.components.Add(this.advancedList_Parts);
			this.components.Add(this.ButtonCell1);
			this.components.Add(this.ButtonCell2);
			this.components.Add(this.textCell1);
			this.components.Add(this.imageCell1);
			this.components.Add(this.imageCell2);
			this.components.Add(this.textCell3);
			this.components.Add(this.imageCell3);
			this.components.Add(this.TextCell4);
			this.components.Add(this.TextCell5);
			this.components.Add(this.TextCell6);
			this.components.Add(this.ImageCell4);
			this.components.Add(this.TextCell7);
			this.components.Add(this.TextCell8);
			this.components.Add(this.TextCell9);
			this.components.Add(this.mediumButton);
			this.components.Add(this.imageCell6);
			this.components.Add(this.TextCell10);
			this.components.Add(this.imageCell7);
			this.components.Add(this.imageCell8);
			this.components.Add(this.TextCell11);
			this.components.Add(this.buttonCell3);
			this.components.Add(this.textCell12);
			this.components.Add(this.smallButton);
			this.components.Add(this.largeButtons);
			this.components.Add(this.medumButtons);
		}


		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PartsBrowserForm));
			this.mainMenu = new System.Windows.Forms.MainMenu();
			this.mnuBack = new System.Windows.Forms.MenuItem();
			this.mnuMenu = new System.Windows.Forms.MenuItem();
			this.scrollDown = new Resco.Controls.ScrollBar.ScrollBarButton();
			this.scrollDownPressed = new Resco.Controls.ScrollBar.ScrollBarButton();
			this.scrollTrack = new Resco.Controls.ScrollBar.ScrollBarTrack();
			this.scrollThumb = new Resco.Controls.ScrollBar.ScrollBarThumb();
			this.scrollUp = new Resco.Controls.ScrollBar.ScrollBarButton();
			this.scrollUpPressed = new Resco.Controls.ScrollBar.ScrollBarButton();
			this.smallButtonVga = new Resco.Controls.ImageListEx();
			this.largeButtonVga = new Resco.Controls.ImageListEx();
			this.scrollBar = new Resco.Controls.ScrollBar.VScrollBar();
			this.advancedList_Parts = new Resco.Controls.AdvancedList.AdvancedList();
			this.Header = new Resco.Controls.AdvancedList.RowTemplate();
			this.ButtonCell1 = new Resco.Controls.AdvancedList.ButtonCell();
			this.ButtonCell2 = new Resco.Controls.AdvancedList.ButtonCell();
			this.textCell1 = new Resco.Controls.AdvancedList.TextCell();
			this.SmallItem = new Resco.Controls.AdvancedList.RowTemplate();
			this.imageCell1 = new Resco.Controls.AdvancedList.ImageCell();
			this.textCell2 = new Resco.Controls.AdvancedList.TextCell();
			this.SelectedSmallItem = new Resco.Controls.AdvancedList.RowTemplate();
			this.imageCell2 = new Resco.Controls.AdvancedList.ImageCell();
			this.textCell3 = new Resco.Controls.AdvancedList.TextCell();
			this.LargeItem = new Resco.Controls.AdvancedList.RowTemplate();
			this.imageCell3 = new Resco.Controls.AdvancedList.ImageCell();
			this.TextCell4 = new Resco.Controls.AdvancedList.TextCell();
			this.TextCell5 = new Resco.Controls.AdvancedList.TextCell();
			this.TextCell6 = new Resco.Controls.AdvancedList.TextCell();
			this.LargeItemSelected = new Resco.Controls.AdvancedList.RowTemplate();
			this.ImageCell4 = new Resco.Controls.AdvancedList.ImageCell();
			this.TextCell7 = new Resco.Controls.AdvancedList.TextCell();
			this.TextCell8 = new Resco.Controls.AdvancedList.TextCell();
			this.TextCell9 = new Resco.Controls.AdvancedList.TextCell();
			this.PartTypeItem = new Resco.Controls.AdvancedList.RowTemplate();
			this.ImageCell5 = new Resco.Controls.AdvancedList.ImageCell();
			this.mediumButton = new Resco.Controls.ImageListEx();
			this.imageCell6 = new Resco.Controls.AdvancedList.ImageCell();
			this.TextCell10 = new Resco.Controls.AdvancedList.TextCell();
			this.PartTypeSelectedItem = new Resco.Controls.AdvancedList.RowTemplate();
			this.imageCell7 = new Resco.Controls.AdvancedList.ImageCell();
			this.imageCell8 = new Resco.Controls.AdvancedList.ImageCell();
			this.TextCell11 = new Resco.Controls.AdvancedList.TextCell();
			this.HeaderNoNew = new Resco.Controls.AdvancedList.RowTemplate();
			this.buttonCell3 = new Resco.Controls.AdvancedList.ButtonCell();
			this.textCell12 = new Resco.Controls.AdvancedList.TextCell();
			this.smallButton = new Resco.Controls.ImageListEx();
			this.largeButtons = new Resco.Controls.ImageListEx();
			this.medumButtons = new System.Windows.Forms.ImageList();
			((System.ComponentModel.ISupportInitialize)(this.smallButtonVga)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.largeButtonVga)).BeginInit();
			this.advancedList_Parts.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.mediumButton)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.smallButton)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.largeButtons)).BeginInit();
			this.SuspendLayout();
			//
			// mainMenu
			//
			this.mainMenu.MenuItems.Add(this.mnuBack);
			this.mainMenu.MenuItems.Add(this.mnuMenu);
			//
			// mnuBack
			//
			this.mnuBack.Text = "Back";
			this.mnuBack.Click += new System.EventHandler(this.OnBackClick);
			//
			// mnuMenu
			//
			this.mnuMenu.Text = "Cancel";
			this.mnuMenu.Click += new System.EventHandler(this.OnCancelClick);
			//
			// scrollDown
			//
			this.scrollDown.ArrowColor = System.Drawing.Color.Transparent;
			this.scrollDown.BorderColor = System.Drawing.Color.Transparent;
			this.scrollDown.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
			this.scrollDown.Color = System.Drawing.Color.Transparent;
			this.scrollDown.Image = ((System.Drawing.Image)(resources.GetObject("scrollDown.Image")));
			//
			// scrollDownPressed
			//
			this.scrollDownPressed.ArrowColor = System.Drawing.Color.Transparent;
			this.scrollDownPressed.BorderColor = System.Drawing.Color.Transparent;
			this.scrollDownPressed.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
			this.scrollDownPressed.Color = System.Drawing.Color.Transparent;
			this.scrollDownPressed.Image = ((System.Drawing.Image)(resources.GetObject("scrollDownPressed.Image")));
			//
			// scrollTrack
			//
			this.scrollTrack.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
			this.scrollTrack.Image = ((System.Drawing.Image)(resources.GetObject("scrollTrack.Image")));
			//
			// scrollThumb
			//
			this.scrollThumb.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
			this.scrollThumb.Color = System.Drawing.Color.Transparent;
			this.scrollThumb.GripStyle = Resco.Controls.ScrollBar.ScrollBarThumb.ScrollBarThumbGripStyle.None;
			this.scrollThumb.Image = ((System.Drawing.Image)(resources.GetObject("scrollThumb.Image")));
			//
			// scrollUp
			//
			this.scrollUp.ArrowColor = System.Drawing.Color.Transparent;
			this.scrollUp.BorderColor = System.Drawing.Color.Transparent;
			this.scrollUp.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
			this.scrollUp.Color = System.Drawing.Color.Transparent;
			this.scrollUp.Image = ((System.Drawing.Image)(resources.GetObject("scrollUp.Image")));
			//
			// scrollUpPressed
			//
			this.scrollUpPressed.ArrowColor = System.Drawing.Color.Transparent;
			this.scrollUpPressed.BorderColor = System.Drawing.Color.Transparent;
			this.scrollUpPressed.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
			this.scrollUpPressed.Color = System.Drawing.Color.Transparent;
			this.scrollUpPressed.Image = ((System.Drawing.Image)(resources.GetObject("scrollUpPressed.Image")));
			//
			// smallButtonVga
			//
			this.smallButtonVga.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
			this.smallButtonVga.Images.Add(((System.Drawing.Image)(resources.GetObject("smallButtonVga.Images"))));
			this.smallButtonVga.Images.Add(((System.Drawing.Image)(resources.GetObject("smallButtonVga.Images1"))));
			//
			// largeButtonVga
			// 
			this.largeButtonVga.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
			this.largeButtonVga.Images.Add(((System.Drawing.Image)(resources.GetObject("largeButtonVga.Images"))));
			this.largeButtonVga.Images.Add(((System.Drawing.Image)(resources.GetObject("largeButtonVga.Images1"))));
			//
			// scrollBar
			//
			this.scrollBar.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(147)))), ((int)(((byte)(149)))), ((int)(((byte)(152)))));
			this.scrollBar.DownButton = this.scrollDown;
			this.scrollBar.DownButtonDisabled = this.scrollDown;
			this.scrollBar.DownButtonHeight = 5;
			this.scrollBar.DownButtonHighlight = this.scrollDownPressed;
			this.scrollBar.ExtensionWidth = 1;
			this.scrollBar.Font = new System.Drawing.Font("Tahoma", 18F, System.Drawing.FontStyle.Regular);
			this.scrollBar.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
			this.scrollBar.HighTrack = this.scrollTrack;
			this.scrollBar.HighTrackDisabled = this.scrollTrack;
			this.scrollBar.HighTrackHighlight = this.scrollTrack;
			this.scrollBar.LargeChange = 1;
			this.scrollBar.Location = new System.Drawing.Point(431, 67);
			this.scrollBar.LowTrack = this.scrollTrack;
			this.scrollBar.LowTrackDisabled = this.scrollTrack;
			this.scrollBar.LowTrackHighlight = this.scrollTrack;
			this.scrollBar.Maximum = 0;
			this.scrollBar.MaximumThumbHeight = 22;
			this.scrollBar.Name = "scrollBar";
			this.scrollBar.Size = new System.Drawing.Size(49, 469);
			this.scrollBar.TabIndex = 2;
			this.scrollBar.Thumb = this.scrollThumb;
			this.scrollBar.ThumbDisabled = this.scrollThumb;
			this.scrollBar.ThumbHighlight = this.scrollThumb;
			this.scrollBar.UpButton = this.scrollUp;
			this.scrollBar.UpButtonDisabled = this.scrollUp;
			this.scrollBar.UpButtonHeight = 5;
			this.scrollBar.UpButtonHighlight = this.scrollUpPressed;
			this.scrollBar.Resize += new System.EventHandler(this.OnScrollBarResize);
			//
			// advancedList_Parts
			// 
			this.advancedList_Parts.AutoSelectRow = false;
			this.advancedList_Parts.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(147)))), ((int)(((byte)(149)))), ((int)(((byte)(152)))));
			this.advancedList_Parts.Controls.Add(this.scrollBar);
			this.advancedList_Parts.DataRows.Clear();
			this.advancedList_Parts.Dock = System.Windows.Forms.DockStyle.Fill;
			this.advancedList_Parts.GridColor = System.Drawing.Color.Transparent;
			this.advancedList_Parts.GridLines = false;
			this.advancedList_Parts.HeaderRow = new Resco.Controls.AdvancedList.HeaderRow(0, new string[] { resources.GetString("advancedList_Parts.HeaderRow") });
			this.advancedList_Parts.Location = new System.Drawing.Point(0, 0);
			this.advancedList_Parts.Name = "advancedList_Parts";
			this.advancedList_Parts.ScrollBar = this.scrollBar;
			this.advancedList_Parts.ScrollbarOverlap = false;
			this.advancedList_Parts.ScrollbarSmallChange = 32;
			this.advancedList_Parts.ScrollbarWidth = 49;
			this.advancedList_Parts.ShowHeader = true;
			this.advancedList_Parts.Size = new System.Drawing.Size(480, 536);
			this.advancedList_Parts.TabIndex = 0;
			this.advancedList_Parts.Templates.Add(this.Header);
			this.advancedList_Parts.Templates.Add(this.SmallItem);
			this.advancedList_Parts.Templates.Add(this.SelectedSmallItem);
			this.advancedList_Parts.Templates.Add(this.LargeItem);
			this.advancedList_Parts.Templates.Add(this.LargeItemSelected);
			this.advancedList_Parts.Templates.Add(this.PartTypeItem);
			this.advancedList_Parts.Templates.Add(this.PartTypeSelectedItem);
			this.advancedList_Parts.Templates.Add(this.HeaderNoNew);
			this.advancedList_Parts.TouchScrolling = true;
			this.advancedList_Parts.ButtonClick += new Resco.Controls.AdvancedList.ButtonEventHandler(this.OnRowButtonClick);
			this.advancedList_Parts.RowEntered += new Resco.Controls.AdvancedList.RowEnteredEventHandler(this.OnRowEntered);
			//
			// Header
			//
			this.Header.CellTemplates.Add(this.ButtonCell1);
			this.Header.CellTemplates.Add(this.ButtonCell2);
			this.Header.CellTemplates.Add(this.textCell1);
			this.Header.Height = 67;
			this.Header.Name = "Header";
			//
			// ButtonCell1
			//
			this.ButtonCell1.BorderColor = System.Drawing.Color.Transparent;
			this.ButtonCell1.CellSource.ColumnIndex = 0;
			this.ButtonCell1.DesignName = "ButtonCell1";
			this.ButtonCell1.ImageDefault = ((System.Drawing.Image)(resources.GetObject("ButtonCell1.ImageDefault")));
			this.ButtonCell1.ImagePosition = new System.Drawing.Point(0, 0);
			this.ButtonCell1.Location = new System.Drawing.Point(0, 0);
			this.ButtonCell1.Name = "Background";
			this.ButtonCell1.PressedBackColor = System.Drawing.Color.Transparent;
			this.ButtonCell1.PressedBorderColor = System.Drawing.Color.Transparent;
			this.ButtonCell1.PressedForeColor = System.Drawing.Color.Transparent;
			this.ButtonCell1.Selectable = true;
			this.ButtonCell1.Size = new System.Drawing.Size(361, 67);
			this.ButtonCell1.TextAlignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.ButtonCell1.TextFont = new System.Drawing.Font("Tahoma", 10F, System.Drawing.FontStyle.Regular);
			//
			// ButtonCell2
			//
			this.ButtonCell2.BorderColor = System.Drawing.Color.Transparent;
			this.ButtonCell2.CellSource.ColumnIndex = 1;
			this.ButtonCell2.DesignName = "ButtonCell2";
			this.ButtonCell2.ImageDefault = ((System.Drawing.Image)(resources.GetObject("ButtonCell2.ImageDefault")));
			this.ButtonCell2.ImageDefaultVGA = ((System.Drawing.Image)(resources.GetObject("ButtonCell2.ImageDefaultVGA")));
			this.ButtonCell2.ImagePosition = new System.Drawing.Point(0, 0);
			this.ButtonCell2.ImagePressed = ((System.Drawing.Image)(resources.GetObject("ButtonCell2.ImagePressed")));
			this.ButtonCell2.ImagePressedVGA = ((System.Drawing.Image)(resources.GetObject("ButtonCell2.ImagePressedVGA")));
			this.ButtonCell2.Location = new System.Drawing.Point(361, 0);
			this.ButtonCell2.Name = "AddUserPartButton";
			this.ButtonCell2.PressedBackColor = System.Drawing.Color.Transparent;
			this.ButtonCell2.PressedBorderColor = System.Drawing.Color.Transparent;
			this.ButtonCell2.PressedForeColor = System.Drawing.Color.Transparent;
			this.ButtonCell2.Selectable = true;
			this.ButtonCell2.Size = new System.Drawing.Size(-1, 67);
			this.ButtonCell2.Text = "New";
			this.ButtonCell2.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
			//
			// textCell1
			//
			this.textCell1.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.textCell1.CellSource.ColumnIndex = 0;
			this.textCell1.DesignName = "textCell1";
			this.textCell1.FormatString = "     {0}";
			this.textCell1.Location = new System.Drawing.Point(0, 0);
			this.textCell1.Name = "HeaderText";
			this.textCell1.Size = new System.Drawing.Size(361, 67);
			this.textCell1.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
			//
			// SmallItem
			//
			this.SmallItem.BackColor = System.Drawing.Color.Transparent;
			this.SmallItem.CellTemplates.Add(this.imageCell1);
			this.SmallItem.CellTemplates.Add(this.textCell2);
			this.SmallItem.Height = 78;
			this.SmallItem.Name = "SmallItem";
			//
			// imageCell1
			//
			this.imageCell1.CellSource.ConstantData = "0";
			this.imageCell1.DesignName = "imageCell1";
			this.imageCell1.ImageIndex = 0;
			this.imageCell1.ImageList = this.smallButtonVga;
			this.imageCell1.ImageListIndex = 0;
			this.imageCell1.Location = new System.Drawing.Point(0, 0);
			this.imageCell1.Name = "Background";
			this.imageCell1.Size = new System.Drawing.Size(431, 78);
			//
			// textCell2
			//
			this.textCell2.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.textCell2.CellSource.ColumnName = "Name";
			this.textCell2.DesignName = "textCell2";
			this.textCell2.Location = new System.Drawing.Point(40, 17);
			this.textCell2.Name = "Text";
			this.textCell2.SelectedBackColor = System.Drawing.Color.Transparent;
			this.textCell2.SelectedForeColor = System.Drawing.Color.Transparent;
			this.textCell2.Size = new System.Drawing.Size(315, 35);
			this.textCell2.TextFont = new System.Drawing.Font("Tahoma", 6.75F, System.Drawing.FontStyle.Regular);
			//
			// SelectedSmallItem
			// 
			this.SelectedSmallItem.BackColor = System.Drawing.Color.Transparent;
			this.SelectedSmallItem.CellTemplates.Add(this.imageCell2);
			this.SelectedSmallItem.CellTemplates.Add(this.textCell3);
			this.SelectedSmallItem.Height = 78;
			this.SelectedSmallItem.Name = "SelectedSmallItem";
			//
			// imageCell2
			//
			this.imageCell2.CellSource.ConstantData = "1";
			this.imageCell2.DesignName = "imageCell2";
			this.imageCell2.ImageIndex = 1;
			this.imageCell2.ImageList = this.smallButtonVga;
			this.imageCell2.ImageListIndex = 1;
			this.imageCell2.Location = new System.Drawing.Point(0, 0);
			this.imageCell2.Name = "Background";
			this.imageCell2.Size = new System.Drawing.Size(431, 78);
			//
			// textCell3
			//
			this.textCell3.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.textCell3.CellSource.ColumnName = "Name";
			this.textCell3.DesignName = "textCell3";
			this.textCell3.Location = new System.Drawing.Point(40, 17);
			this.textCell3.Name = "Text";
			this.textCell3.SelectedBackColor = System.Drawing.Color.Transparent;
			this.textCell3.SelectedForeColor = System.Drawing.Color.Transparent;
			this.textCell3.Size = new System.Drawing.Size(315, 35);
			this.textCell3.TextFont = new System.Drawing.Font("Tahoma", 6.75F, System.Drawing.FontStyle.Regular);
			//
			// LargeItem
			//
			this.LargeItem.BackColor = System.Drawing.Color.Transparent;
			this.LargeItem.CellTemplates.Add(this.imageCell3);
			this.LargeItem.CellTemplates.Add(this.TextCell4);
			this.LargeItem.CellTemplates.Add(this.TextCell5);
			this.LargeItem.CellTemplates.Add(this.TextCell6);
			this.LargeItem.Height = 120;
			this.LargeItem.Name = "LargeItem";
			//
			// imageCell3
			//
			this.imageCell3.CellSource.ConstantData = "0";
			this.imageCell3.DesignName = "imageCell3";
			this.imageCell3.ImageIndex = 0;
			this.imageCell3.ImageList = this.largeButtonVga;
			this.imageCell3.ImageListIndex = 0;
			this.imageCell3.Location = new System.Drawing.Point(0, 0);
			this.imageCell3.Name = "Background";
			this.imageCell3.Size = new System.Drawing.Size(431, 120);
			//
			// TextCell4
			//
			this.TextCell4.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.TextCell4.CellSource.ColumnName = "PartNumber";
			this.TextCell4.DesignName = "TextCell4";
			this.TextCell4.Location = new System.Drawing.Point(40, 8);
			this.TextCell4.Name = "PartNumber";
			this.TextCell4.SelectedBackColor = System.Drawing.Color.Transparent;
			this.TextCell4.SelectedForeColor = System.Drawing.Color.Transparent;
			this.TextCell4.Size = new System.Drawing.Size(315, 30);
			this.TextCell4.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);
			//
			// TextCell5
			//
			this.TextCell5.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.TextCell5.CellSource.ColumnName = "Description";
			this.TextCell5.DesignName = "TextCell5";
			this.TextCell5.Location = new System.Drawing.Point(40, 40);
			this.TextCell5.Name = "Description";
			this.TextCell5.SelectedBackColor = System.Drawing.Color.Transparent;
			this.TextCell5.SelectedForeColor = System.Drawing.Color.Transparent;
			this.TextCell5.Size = new System.Drawing.Size(315, 30);
			this.TextCell5.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);
			//
			// TextCell6
			//
			this.TextCell6.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.TextCell6.CellSource.ColumnName = "Cost";
			this.TextCell6.DesignName = "TextCell6";
			this.TextCell6.Location = new System.Drawing.Point(40, 72);
			this.TextCell6.Name = "Cost";
			this.TextCell6.SelectedBackColor = System.Drawing.Color.Transparent;
			this.TextCell6.SelectedForeColor = System.Drawing.Color.Transparent;
			this.TextCell6.Size = new System.Drawing.Size(315, 30);
			this.TextCell6.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);
			//
			// LargeItemSelected
			//
			this.LargeItemSelected.BackColor = System.Drawing.Color.Transparent;
			this.LargeItemSelected.CellTemplates.Add(this.ImageCell4);
			this.LargeItemSelected.CellTemplates.Add(this.TextCell7);
			this.LargeItemSelected.CellTemplates.Add(this.TextCell8);
			this.LargeItemSelected.CellTemplates.Add(this.TextCell9);
			this.LargeItemSelected.Height = 120;
			this.LargeItemSelected.Name = "LargeItemSelected";
			//
			// ImageCell4
			//
			this.ImageCell4.CellSource.ConstantData = "1";
			this.ImageCell4.DesignName = "ImageCell4";
			this.ImageCell4.ImageIndex = 1;
			this.ImageCell4.ImageList = this.largeButtonVga;
			this.ImageCell4.ImageListIndex = 1;
			this.ImageCell4.Location = new System.Drawing.Point(0, 0);
			this.ImageCell4.Name = "Background";
			this.ImageCell4.Size = new System.Drawing.Size(431, 120);
			//
			// TextCell7
			//
			this.TextCell7.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.TextCell7.CellSource.ColumnName = "PartNumber";
			this.TextCell7.DesignName = "TextCell7";
			this.TextCell7.Location = new System.Drawing.Point(40, 8);
			this.TextCell7.Name = "PartNumber";
			this.TextCell7.SelectedBackColor = System.Drawing.Color.Transparent;
			this.TextCell7.SelectedForeColor = System.Drawing.Color.Transparent;
			this.TextCell7.Size = new System.Drawing.Size(315, 30);
			this.TextCell7.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);
			//
			// TextCell8
			//
			this.TextCell8.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.TextCell8.CellSource.ColumnName = "Description";
			this.TextCell8.DesignName = "TextCell8";
			this.TextCell8.Location = new System.Drawing.Point(40, 40);
			this.TextCell8.Name = "Description";
			this.TextCell8.SelectedBackColor = System.Drawing.Color.Transparent;
			this.TextCell8.SelectedForeColor = System.Drawing.Color.Transparent;
			this.TextCell8.Size = new System.Drawing.Size(315, 30);
			this.TextCell8.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);
			//
			// TextCell9
			//
			this.TextCell9.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.TextCell9.CellSource.ColumnName = "Cost";
			this.TextCell9.DesignName = "TextCell9";
			this.TextCell9.Location = new System.Drawing.Point(40, 72);
			this.TextCell9.Name = "Cost";
			this.TextCell9.SelectedBackColor = System.Drawing.Color.Transparent;
			this.TextCell9.SelectedForeColor = System.Drawing.Color.Transparent;
			this.TextCell9.Size = new System.Drawing.Size(315, 30);
			this.TextCell9.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);
			//
			// PartTypeItem
			// 
			this.PartTypeItem.BackColor = System.Drawing.Color.Transparent;
			this.PartTypeItem.CellTemplates.Add(this.ImageCell5);
			this.PartTypeItem.CellTemplates.Add(this.imageCell6);
			this.PartTypeItem.CellTemplates.Add(this.TextCell10);
			this.PartTypeItem.Height = 102;
			this.PartTypeItem.Name = "PartTypeItem";
			//
			// ImageCell5
			//
			this.ImageCell5.CellSource.ConstantData = "0";
			this.ImageCell5.DesignName = "ImageCell5";
			this.ImageCell5.ImageIndex = 0;
			this.ImageCell5.ImageList = this.mediumButton;
			this.ImageCell5.ImageListIndex = 0;
			this.ImageCell5.Location = new System.Drawing.Point(0, 0);
			this.ImageCell5.Name = "Background";
			this.ImageCell5.Size = new System.Drawing.Size(431, 102);
			//
			// mediumButton
			//
			this.mediumButton.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
			this.mediumButton.Images.Add(((System.Drawing.Image)(resources.GetObject("mediumButton.Images"))));
			this.mediumButton.Images.Add(((System.Drawing.Image)(resources.GetObject("mediumButton.Images1"))));
			//
			// imageCell6
			//
			this.imageCell6.CellSource.ColumnName = "IconIndex";
			this.imageCell6.DesignName = "imageCell6";
			this.imageCell6.Location = new System.Drawing.Point(0, 0);
			this.imageCell6.Name = "PartTypeImage";
			this.imageCell6.Size = new System.Drawing.Size(102, 102);
			//
			// TextCell10
			//
			this.TextCell10.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.TextCell10.CellSource.ColumnName = "Name";
			this.TextCell10.DesignName = "TextCell10";
			this.TextCell10.Location = new System.Drawing.Point(104, 17);
			this.TextCell10.Name = "Text";
			this.TextCell10.SelectedBackColor = System.Drawing.Color.Transparent;
			this.TextCell10.SelectedForeColor = System.Drawing.Color.Transparent;
			this.TextCell10.Size = new System.Drawing.Size(250, 60);
			this.TextCell10.TextFont = new System.Drawing.Font("Tahoma", 6.75F, System.Drawing.FontStyle.Regular);
			//
			// PartTypeSelectedItem
			//
			this.PartTypeSelectedItem.BackColor = System.Drawing.Color.Transparent;
			this.PartTypeSelectedItem.CellTemplates.Add(this.imageCell7);
			this.PartTypeSelectedItem.CellTemplates.Add(this.imageCell8);
			this.PartTypeSelectedItem.CellTemplates.Add(this.TextCell11);
			this.PartTypeSelectedItem.Height = 102;
			this.PartTypeSelectedItem.Name = "PartTypeSelectedItem";
			//
			// imageCell7
			//
			this.imageCell7.CellSource.ConstantData = "1";
			this.imageCell7.DesignName = "imageCell7";
			this.imageCell7.ImageIndex = 1;
			this.imageCell7.ImageList = this.mediumButton;
			this.imageCell7.ImageListIndex = 0;
			this.imageCell7.Location = new System.Drawing.Point(0, 0);
			this.imageCell7.Name = "Background";
			this.imageCell7.Size = new System.Drawing.Size(431, 102);
			//
			// imageCell8
			//
			this.imageCell8.CellSource.ColumnName = "IconIndex";
			this.imageCell8.DesignName = "imageCell8";
			this.imageCell8.Location = new System.Drawing.Point(0, 0);
			this.imageCell8.Name = "PartTypeImage";
			this.imageCell8.Size = new System.Drawing.Size(102, 102);
			//
			// TextCell11
			//
			this.TextCell11.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.TextCell11.CellSource.ColumnName = "Name";
			this.TextCell11.DesignName = "TextCell11";
			this.TextCell11.Location = new System.Drawing.Point(104, 17);
			this.TextCell11.Name = "Text";
			this.TextCell11.SelectedBackColor = System.Drawing.Color.Transparent;
			this.TextCell11.SelectedForeColor = System.Drawing.Color.Transparent;
			this.TextCell11.Size = new System.Drawing.Size(250, 60);
			this.TextCell11.TextFont = new System.Drawing.Font("Tahoma", 6.75F, System.Drawing.FontStyle.Regular);
			//
			// HeaderNoNew
			//
			this.HeaderNoNew.CellTemplates.Add(this.buttonCell3);
			this.HeaderNoNew.CellTemplates.Add(this.textCell12);
			this.HeaderNoNew.Height = 67;
			this.HeaderNoNew.Name = "HeaderNoNew";
			//
			// buttonCell3
			//
			this.buttonCell3.BorderColor = System.Drawing.Color.Transparent;
			this.buttonCell3.DesignName = "buttonCell3";
			this.buttonCell3.ImageDefault = ((System.Drawing.Image)(resources.GetObject("buttonCell3.ImageDefault")));
			this.buttonCell3.Location = new System.Drawing.Point(0, 0);
			this.buttonCell3.PressedBackColor = System.Drawing.Color.Transparent;
			this.buttonCell3.PressedBorderColor = System.Drawing.Color.Transparent;
			this.buttonCell3.PressedForeColor = System.Drawing.Color.Transparent;
			this.buttonCell3.Selectable = true;
			this.buttonCell3.Size = new System.Drawing.Size(-1, 67);
			//
			// textCell12
			//
			this.textCell12.Alignment = Resco.Controls.AdvancedList.Alignment.TopCenter;
			this.textCell12.CellSource.ColumnIndex = 0;
			this.textCell12.DesignName = "textCell12";
			this.textCell12.FormatString = "     {0}";
			this.textCell12.Location = new System.Drawing.Point(0, 0);
			this.textCell12.Name = "HeaderText";
			this.textCell12.Size = new System.Drawing.Size(-1, 67);
			this.textCell12.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
			//
			// smallButton
			//
			this.smallButton.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
			this.smallButton.Images.Add(((System.Drawing.Image)(resources.GetObject("smallButton.Images"))));
			this.smallButton.Images.Add(((System.Drawing.Image)(resources.GetObject("smallButton.Images1"))));
			this.smallButton.ImageSize = new System.Drawing.Size(108, 20);
			this.largeButtons.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
			this.largeButtons.Images.Add(((System.Drawing.Image)(resources.GetObject("largeButtons.Images"))));
			this.largeButtons.Images.Add(((System.Drawing.Image)(resources.GetObject("largeButtons.Images1"))));
			this.largeButtons.ImageSize = new System.Drawing.Size(108, 30);
			this.medumButtons.ImageSize = new System.Drawing.Size(215, 50);
			this.medumButtons.Images.Clear();
			this.medumButtons.Images.Add(((System.Drawing.Image)(resources.GetObject("resource"))));
			this.medumButtons.Images.Add(((System.Drawing.Image)(resources.GetObject("resource1"))));
			//
			// PartsBrowserForm
			//
			this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.ClientSize = new System.Drawing.Size(480, 536);
			this.ControlBox = false;
			this.Controls.Add(this.advancedList_Parts);
			this.Location = new System.Drawing.Point(0, 52);
			this.Menu = this.mainMenu;
			this.Name = TemplateName;
			this.Text = SELVEREN.Aspect.Properties.Resources.ProductName;
			this.Resize += new System.EventHandler(this.OnFormResize);
			this.Load += new System.EventHandler(this.PartsBrowserForm_Load);
			((System.ComponentModel.ISupportInitialize)(this.smallButtonVga)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.largeButtonVga)).EndInit();
			this.advancedList_Parts.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.mediumButton)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.smallButton)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.largeButtons)).EndInit();
			this.ResumeLayout(false);
		}

		#endregion

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.MainMenu mainMenu;
		private System.Windows.Forms.MenuItem mnuBack;
		private System.Windows.Forms.MenuItem mnuMenu;
		private Resco.Controls.ImageListEx smallButtonVga;
		private Resco.Controls.ImageListEx largeButtonVga;
		private Resco.Controls.ScrollBar.ScrollBarTrack scrollTrack;
		private Resco.Controls.ScrollBar.ScrollBarThumb scrollThumb;
		private Resco.Controls.ScrollBar.ScrollBarButton scrollUp;
		private Resco.Controls.ScrollBar.ScrollBarButton scrollUpPressed;
		private Resco.Controls.ScrollBar.ScrollBarButton scrollDown;
		private Resco.Controls.ScrollBar.ScrollBarButton scrollDownPressed;
		private Resco.Controls.ScrollBar.VScrollBar scrollBar;
		private Resco.Controls.AdvancedList.AdvancedList advancedList_Parts;
		private Resco.Controls.ImageListEx mediumButton;
		private Resco.Controls.AdvancedList.RowTemplate Header;
		private Resco.Controls.AdvancedList.ButtonCell ButtonCell1;
		private Resco.Controls.AdvancedList.ButtonCell ButtonCell2;
		private Resco.Controls.AdvancedList.TextCell textCell1;
		private Resco.Controls.AdvancedList.RowTemplate SmallItem;
		private Resco.Controls.AdvancedList.ImageCell imageCell1;
		private Resco.Controls.AdvancedList.TextCell textCell2;
		private Resco.Controls.AdvancedList.RowTemplate SelectedSmallItem;
		private Resco.Controls.AdvancedList.ImageCell imageCell2;
		private Resco.Controls.AdvancedList.TextCell textCell3;
		private Resco.Controls.AdvancedList.RowTemplate LargeItem;
		private Resco.Controls.AdvancedList.ImageCell imageCell3;
		private Resco.Controls.AdvancedList.TextCell TextCell4;
		private Resco.Controls.AdvancedList.TextCell TextCell5;
		private Resco.Controls.AdvancedList.TextCell TextCell6;
		private Resco.Controls.AdvancedList.RowTemplate LargeItemSelected;
		private Resco.Controls.AdvancedList.ImageCell ImageCell4;
		private Resco.Controls.AdvancedList.TextCell TextCell7;
		private Resco.Controls.AdvancedList.TextCell TextCell8;
		private Resco.Controls.AdvancedList.TextCell TextCell9;
		private Resco.Controls.AdvancedList.RowTemplate PartTypeItem;
		private Resco.Controls.AdvancedList.ImageCell ImageCell5;
		private Resco.Controls.AdvancedList.ImageCell imageCell6;
		private Resco.Controls.AdvancedList.TextCell TextCell10;
		private Resco.Controls.AdvancedList.RowTemplate PartTypeSelectedItem;
		private Resco.Controls.AdvancedList.ImageCell imageCell7;
		private Resco.Controls.AdvancedList.ImageCell imageCell8;
		private Resco.Controls.AdvancedList.TextCell TextCell11;
    private Resco.Controls.ImageListEx smallButton;
    private Resco.Controls.ImageListEx largeButtons;
    private System.Windows.Forms.ImageList medumButtons;
    private Resco.Controls.AdvancedList.RowTemplate HeaderNoNew;
    private Resco.Controls.AdvancedList.ButtonCell buttonCell3;
    private Resco.Controls.AdvancedList.TextCell textCell12;
	}
}
