/*
 * Shows a list of projects for the user to pick one to open, on a Resco AdvancedList with a header
 * row template holding a sort button and two 120-pixel item templates that differ only in their
 * background image. Once a view model is attached, the list's DataSource follows its Projects
 * property, entering a row runs OpenProjectCommand with that row's ProjectInfo, the Cancel menu
 * item runs CancelCommand, and the sort button calls SortProjects. On resize, the form reloads the
 * list templates for the current resolution and orientation, and it resizes the scroll bar to
 * match the resolution.
 */
using System;
using System.Windows.Forms;
using SELVEREN.Aspect.Mobile.UI;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Logging;
using Resco.Controls.AdvancedList;
using Orientation = SELVEREN.Aspect.Mobile.UI.Views.Orientation;

namespace SELVEREN.Aspect.Mobile.Views
{
    public class OpenProjectForm : OrientationAwareForm
    {
        /// <summary>
        /// Template name passed to RescoTemplateLoader whenever the resolution or orientation
        /// changes.
        /// </summary>
        private const string TemplateName = "ProjectBrowserForm";

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.MainMenu mainMenu1;
        private Resco.Controls.AdvancedList.AdvancedList advancedList_Projects;
        private System.Windows.Forms.MenuItem menuItem_Close;
        private Resco.Controls.ImageListEx largeButtonVga;
        private Resco.Controls.AdvancedList.RowTemplate Header;
        private Resco.Controls.AdvancedList.ButtonCell ButtonCell1;
        private Resco.Controls.AdvancedList.ButtonCell ButtonCell2;
        private Resco.Controls.AdvancedList.TextCell textCell1;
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
        private Resco.Controls.ScrollBar.VScrollBar scrollBar;
        private Resco.Controls.ScrollBar.ScrollBarButton scrollDownVga;
        private Resco.Controls.ScrollBar.ScrollBarButton scrollDownVgaPressed;
        private Resco.Controls.ScrollBar.ScrollBarTrack scrollTrackVga;
        private Resco.Controls.ScrollBar.ScrollBarThumb scrollThumbVGA;
        private Resco.Controls.ScrollBar.ScrollBarButton scrollUpVga;
        private Resco.Controls.ScrollBar.ScrollBarButton scrollUpVgaPressed;
        private System.Windows.Forms.MenuItem menuItem1;

        /// <summary>
        /// Initializes a new instance of the <see cref="OpenProjectForm"/> class.
        /// </summary>
        public OpenProjectForm()
        {
            InitializeComponent();
            // Must run after InitializeComponent, because it adds the fields that method creates
            // to the container that Dispose releases.
            Componentize();
        }

        /// <summary>
        /// Called when the properties and commands of in this instance's <see cref="OrientationAwareForm.ViewModel"/> can be bound.
        /// </summary>
        protected override void OnViewModelAttached()
        {
            // Binding happens here and not in the constructor because the command and property
            // names are resolved against the attached ViewModel.
            menuItem_Close.BindCommand(this, "CancelCommand");
            advancedList_Projects.BindToProperty(this, "DataSource", "Projects");
            // The row's data is passed to OpenProjectCommand as a ProjectInfo.
            advancedList_Projects.BindToRowEnteredWithRow<ProjectInfo>(this, "OpenProjectCommand");
            base.OnViewModelAttached();
        }

        private void OnFormResize(object sender, EventArgs e)
        {
            // Reloads only when something has changed. The form starts with VGA and the default
            // Orientation value, so a resize that keeps both of those keeps the designer layout.
            if ((Resolution != _loadedResolution) || (Orientation != _loadedOrientation))
            {
                try
                {
                    RescoTemplateLoader.LoadTemplate(advancedList_Projects, TemplateName, Orientation, Resolution);
                    _loadedOrientation = Orientation;
                    _loadedResolution = Resolution;
                }
                catch (RescoTemplateLoadException ex)
                {
                    // The loaded-state fields stay unchanged on failure, so the next resize tries
                    // the load again.
                    ErrorLogger.Error(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Starts as VGA because the designer sizes in InitializeComponent (for example the
        /// 49-pixel scroll bar) are the VGA ones.
        /// </summary>
        private Resolution _loadedResolution = Resolution.VGA;
        private Orientation _loadedOrientation;

        private void OnRowButtonClick(object sender, Resco.Controls.AdvancedList.CellEventArgs e)
        {
            // Matches the cell's Name and not its DesignName, so the header's ButtonCell2 arrives
            // as "SortButton". Background cells and any other names fall through and do nothing.
            switch (e.Cell.Name)
            {
                    case "SortButton":
                    ((OpenProjectViewModel)ViewModel).SortProjects();
                    break;
            }
        }

        private void WhenFormLoads(object sender, EventArgs e)
        {
            // Runs on Load, before the form is first shown.
            ForcePortrait();
        }

        protected override void Dispose(bool disposing)
        {
            // components is null if Componentize has not run.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void Componentize()
        {
            components = new System.ComponentModel.Container();
            components.Add(advancedList_Projects);
            components.Add(menuItem1);
            components.Add(menuItem_Close);
            components.Add(scrollBar);
            components.Add(scrollDownVga);
            components.Add(scrollDownVgaPressed);
            components.Add(scrollTrackVga);
            components.Add(scrollThumbVGA);
            components.Add(scrollUpVga);
            components.Add(scrollUpVgaPressed);
            components.Add(largeButtonVga);
            components.Add(ButtonCell1);
            components.Add(ButtonCell2);
            components.Add(textCell1);
            components.Add(LargeItem);
            components.Add(imageCell3);
            components.Add(TextCell4);
            components.Add(TextCell5);
            components.Add(TextCell6);
            components.Add(LargeItemSelected);
            components.Add(ImageCell4);
            components.Add(TextCell7);
            components.Add(TextCell8);
            components.Add(TextCell9);
        }

        private void InitializeComponent()
        {
            Resco.Controls.ScrollBar.MarginPadding marginPadding1 = new Resco.Controls.ScrollBar.MarginPadding(0, 1, 0, 1);
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(OpenProjectForm));
            mainMenu1 = new System.Windows.Forms.MainMenu();
            menuItem_Close = new System.Windows.Forms.MenuItem();
            menuItem1 = new System.Windows.Forms.MenuItem();
            advancedList_Projects = new Resco.Controls.AdvancedList.AdvancedList();
            scrollBar = new Resco.Controls.ScrollBar.VScrollBar();
            scrollDownVga = new Resco.Controls.ScrollBar.ScrollBarButton();
            scrollDownVgaPressed = new Resco.Controls.ScrollBar.ScrollBarButton();
            scrollTrackVga = new Resco.Controls.ScrollBar.ScrollBarTrack();
            scrollThumbVGA = new Resco.Controls.ScrollBar.ScrollBarThumb();
            scrollUpVga = new Resco.Controls.ScrollBar.ScrollBarButton();
            scrollUpVgaPressed = new Resco.Controls.ScrollBar.ScrollBarButton();
            Header = new Resco.Controls.AdvancedList.RowTemplate();
            ButtonCell1 = new Resco.Controls.AdvancedList.ButtonCell();
            ButtonCell2 = new Resco.Controls.AdvancedList.ButtonCell();
            textCell1 = new Resco.Controls.AdvancedList.TextCell();
            LargeItem = new Resco.Controls.AdvancedList.RowTemplate();
            imageCell3 = new Resco.Controls.AdvancedList.ImageCell();
            largeButtonVga = new Resco.Controls.ImageListEx();
            TextCell4 = new Resco.Controls.AdvancedList.TextCell();
            TextCell5 = new Resco.Controls.AdvancedList.TextCell();
            TextCell6 = new Resco.Controls.AdvancedList.TextCell();
            LargeItemSelected = new Resco.Controls.AdvancedList.RowTemplate();
            ImageCell4 = new Resco.Controls.AdvancedList.ImageCell();
            TextCell7 = new Resco.Controls.AdvancedList.TextCell();
            TextCell8 = new Resco.Controls.AdvancedList.TextCell();
            TextCell9 = new Resco.Controls.AdvancedList.TextCell();
            advancedList_Projects.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)largeButtonVga).BeginInit();
            SuspendLayout();

            // mainMenu1
            mainMenu1.MenuItems.Add(menuItem_Close);
            mainMenu1.MenuItems.Add(menuItem1);

            // menuItem_Close
            menuItem_Close.Text = "Cancel";

            // menuItem1
            menuItem1.Text = "Field Guide";

            // advancedList_Projects
            advancedList_Projects.AutoSelectRow = false;
            advancedList_Projects.BackColor = System.Drawing.Color.FromArgb(147, 149, 152);
            advancedList_Projects.Controls.Add(scrollBar);
            advancedList_Projects.DataRows.Clear();
            advancedList_Projects.Dock = System.Windows.Forms.DockStyle.Fill;
            advancedList_Projects.EnableHTCNavSensor = true;
            advancedList_Projects.GridColor = System.Drawing.Color.Transparent;
            advancedList_Projects.GridLines = false;
            advancedList_Projects.HeaderRow = new Resco.Controls.AdvancedList.HeaderRow(0, new string[] { resources.GetString("advancedList_Projects.HeaderRow") });
            advancedList_Projects.Location = new System.Drawing.Point(0, 0);
            advancedList_Projects.Name = "advancedList_Projects";
            advancedList_Projects.ScrollBar = scrollBar;
            advancedList_Projects.ScrollbarOverlap = false;
            advancedList_Projects.ScrollbarSmallChange = 32;
            advancedList_Projects.ScrollbarWidth = 49;
            advancedList_Projects.SelectedTemplateIndex = 2;
            advancedList_Projects.ShowHeader = true;
            advancedList_Projects.Size = new System.Drawing.Size(480, 536);
            advancedList_Projects.TabIndex = 0;
            advancedList_Projects.TemplateIndex = 1;
            advancedList_Projects.Templates.Add(Header);
            advancedList_Projects.Templates.Add(LargeItem);
            advancedList_Projects.Templates.Add(LargeItemSelected);
            advancedList_Projects.TouchScrolling = true;
            advancedList_Projects.ButtonClick += new Resco.Controls.AdvancedList.ButtonEventHandler(OnRowButtonClick);

            // scrollBar
            scrollBar.BackColor = System.Drawing.Color.FromArgb(147, 149, 152);
            scrollBar.DownButton = scrollDownVga;
            scrollBar.DownButtonDisabled = scrollDownVga;
            scrollBar.DownButtonHeight = 41;
            scrollBar.DownButtonHighlight = scrollDownVgaPressed;
            scrollBar.ExtensionWidth = 3;
            scrollBar.Font = new System.Drawing.Font("Tahoma", 18F, System.Drawing.FontStyle.Regular);
            scrollBar.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            scrollBar.HighTrack = scrollTrackVga;
            scrollBar.HighTrackDisabled = scrollTrackVga;
            scrollBar.HighTrackHighlight = scrollTrackVga;
            scrollBar.LargeChange = 1;
            scrollBar.Location = new System.Drawing.Point(431, 66);
            scrollBar.LowTrack = scrollTrackVga;
            scrollBar.LowTrackDisabled = scrollTrackVga;
            scrollBar.LowTrackHighlight = scrollTrackVga;
            scrollBar.Maximum = 0;
            scrollBar.MaximumThumbHeight = 91;
            scrollBar.MinimumThumbHeight = 91;
            scrollBar.Name = "scrollBar";
            scrollBar.Size = new System.Drawing.Size(49, 470);
            scrollBar.TabIndex = 3;
            scrollBar.Thumb = scrollThumbVGA;
            scrollBar.ThumbDisabled = scrollThumbVGA;
            scrollBar.ThumbHighlight = scrollThumbVGA;
            scrollBar.ThumbMargins = marginPadding1;
            scrollBar.UpButton = scrollUpVga;
            scrollBar.UpButtonDisabled = scrollUpVga;
            scrollBar.UpButtonHeight = 41;
            scrollBar.UpButtonHighlight = scrollUpVgaPressed;
            scrollBar.Resize += new System.EventHandler(OnScrollBarResize);

            // scrollDownVga
            scrollDownVga.ArrowColor = System.Drawing.Color.Transparent;
            scrollDownVga.BorderColor = System.Drawing.Color.Transparent;
            scrollDownVga.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
            scrollDownVga.Color = System.Drawing.Color.Transparent;
            scrollDownVga.Image = (System.Drawing.Image)resources.GetObject("scrollDownVga.Image");

            // scrollDownVgaPressed
            scrollDownVgaPressed.ArrowColor = System.Drawing.Color.Transparent;
            scrollDownVgaPressed.BorderColor = System.Drawing.Color.Transparent;
            scrollDownVgaPressed.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
            scrollDownVgaPressed.Color = System.Drawing.Color.Transparent;
            scrollDownVgaPressed.Image = (System.Drawing.Image)resources.GetObject("scrollDownVgaPressed.Image");

            // scrollTrackVga
            scrollTrackVga.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
            scrollTrackVga.Image = (System.Drawing.Image)resources.GetObject("scrollTrackVga.Image");

            // scrollThumbVGA
            scrollThumbVGA.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
            scrollThumbVGA.Color = System.Drawing.Color.Transparent;
            scrollThumbVGA.GripStyle = Resco.Controls.ScrollBar.ScrollBarThumb.ScrollBarThumbGripStyle.None;
            scrollThumbVGA.Image = (System.Drawing.Image)resources.GetObject("scrollThumbVGA.Image");

            // scrollUpVga
            scrollUpVga.ArrowColor = System.Drawing.Color.Transparent;
            scrollUpVga.BorderColor = System.Drawing.Color.Transparent;
            scrollUpVga.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
            scrollUpVga.Color = System.Drawing.Color.Transparent;
            scrollUpVga.Image = (System.Drawing.Image)resources.GetObject("scrollUpVga.Image");

            // scrollUpVgaPressed
            scrollUpVgaPressed.ArrowColor = System.Drawing.Color.Transparent;
            scrollUpVgaPressed.BorderColor = System.Drawing.Color.Transparent;
            scrollUpVgaPressed.BorderStyle = Resco.Controls.ScrollBar.ScrollBarBorderStyle.None;
            scrollUpVgaPressed.Color = System.Drawing.Color.Transparent;
            scrollUpVgaPressed.Image = (System.Drawing.Image)resources.GetObject("scrollUpVgaPressed.Image");

            // Header
            Header.CellTemplates.Add(ButtonCell1);
            Header.CellTemplates.Add(ButtonCell2);
            Header.CellTemplates.Add(textCell1);
            Header.Height = 67;
            Header.Name = "Header";

            // ButtonCell1
            ButtonCell1.BorderColor = System.Drawing.Color.Transparent;
            ButtonCell1.CellSource.ColumnIndex = 0;
            ButtonCell1.DesignName = "ButtonCell1";
            ButtonCell1.ImageDefault = (System.Drawing.Image)resources.GetObject("ButtonCell1.ImageDefault");
            ButtonCell1.ImagePosition = new System.Drawing.Point(0, 0);
            ButtonCell1.Location = new System.Drawing.Point(0, 0);
            ButtonCell1.Name = "Background";
            ButtonCell1.PressedBackColor = System.Drawing.Color.Transparent;
            ButtonCell1.PressedBorderColor = System.Drawing.Color.Transparent;
            ButtonCell1.PressedForeColor = System.Drawing.Color.Transparent;
            ButtonCell1.Selectable = true;
            ButtonCell1.Size = new System.Drawing.Size(360, 66);
            ButtonCell1.TextAlignment = Resco.Controls.AdvancedList.Alignment.MiddleLeft;
            ButtonCell1.TextFont = new System.Drawing.Font("Tahoma", 9.75F, System.Drawing.FontStyle.Regular);

            // ButtonCell2
            ButtonCell2.BorderColor = System.Drawing.Color.Transparent;
            ButtonCell2.CellSource.ColumnIndex = 1;
            ButtonCell2.DesignName = "ButtonCell2";
            ButtonCell2.ImageDefault = (System.Drawing.Image)resources.GetObject("ButtonCell2.ImageDefault");
            ButtonCell2.ImageDefaultVGA = (System.Drawing.Image)resources.GetObject("ButtonCell2.ImageDefaultVGA");
            ButtonCell2.ImagePosition = new System.Drawing.Point(0, 0);
            ButtonCell2.ImagePressed = (System.Drawing.Image)resources.GetObject("ButtonCell2.ImagePressed");
            ButtonCell2.ImagePressedVGA = (System.Drawing.Image)resources.GetObject("ButtonCell2.ImagePressedVGA");
            ButtonCell2.Location = new System.Drawing.Point(360, 0);
            ButtonCell2.Name = "SortButton";
            ButtonCell2.PressedBackColor = System.Drawing.Color.Transparent;
            ButtonCell2.PressedBorderColor = System.Drawing.Color.Transparent;
            ButtonCell2.PressedForeColor = System.Drawing.Color.Transparent;
            ButtonCell2.Selectable = true;
            ButtonCell2.Size = new System.Drawing.Size(-1, 66);
            ButtonCell2.Text = "Sort";
            ButtonCell2.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);

            // textCell1
            textCell1.Alignment = Resco.Controls.AdvancedList.Alignment.MiddleLeft;
            textCell1.CellSource.ColumnIndex = 0;
            textCell1.DesignName = "textCell1";
            textCell1.FormatString = "     {0}";
            textCell1.Location = new System.Drawing.Point(0, 0);
            textCell1.Name = "HeaderText";
            textCell1.Size = new System.Drawing.Size(360, 66);
            textCell1.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);

            // LargeItem
            LargeItem.BackColor = System.Drawing.Color.Transparent;
            LargeItem.CellTemplates.Add(imageCell3);
            LargeItem.CellTemplates.Add(TextCell4);
            LargeItem.CellTemplates.Add(TextCell5);
            LargeItem.CellTemplates.Add(TextCell6);
            LargeItem.Height = 120;
            LargeItem.Name = "LargeItem";

            // imageCell3
            imageCell3.CellSource.ConstantData = "0";
            imageCell3.DesignName = "imageCell3";
            imageCell3.ImageIndex = 0;
            imageCell3.ImageList = largeButtonVga;
            imageCell3.ImageListIndex = 0;
            imageCell3.Location = new System.Drawing.Point(0, 0);
            imageCell3.Name = "Background";
            imageCell3.Size = new System.Drawing.Size(430, 120);

            // largeButtonVga
            largeButtonVga.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            largeButtonVga.Images.Add((System.Drawing.Image)resources.GetObject("largeButtonVga.Images"));
            largeButtonVga.Images.Add((System.Drawing.Image)resources.GetObject("largeButtonVga.Images1"));

            // TextCell4
            TextCell4.Alignment = Resco.Controls.AdvancedList.Alignment.MiddleLeft;
            TextCell4.CellSource.ColumnName = "Name";
            TextCell4.DesignName = "TextCell4";
            TextCell4.FormatString = "Name: {0}";
            TextCell4.Location = new System.Drawing.Point(40, 8);
            TextCell4.Name = "Name";
            TextCell4.SelectedBackColor = System.Drawing.Color.Transparent;
            TextCell4.SelectedForeColor = System.Drawing.Color.Transparent;
            TextCell4.Size = new System.Drawing.Size(314, 30);
            TextCell4.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);

            // TextCell5
            TextCell5.Alignment = Resco.Controls.AdvancedList.Alignment.MiddleLeft;
            TextCell5.CellSource.ColumnName = "Location";
            TextCell5.DesignName = "TextCell5";
            TextCell5.FormatString = "Location: {0}";
            TextCell5.Location = new System.Drawing.Point(40, 40);
            TextCell5.Name = "Location";
            TextCell5.SelectedBackColor = System.Drawing.Color.Transparent;
            TextCell5.SelectedForeColor = System.Drawing.Color.Transparent;
            TextCell5.Size = new System.Drawing.Size(314, 30);
            TextCell5.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);

            // TextCell6
            TextCell6.Alignment = Resco.Controls.AdvancedList.Alignment.MiddleLeft;
            TextCell6.CellSource.ColumnName = "CreatedBy";
            TextCell6.DesignName = "TextCell6";
            TextCell6.FormatString = "Created By: {0}";
            TextCell6.Location = new System.Drawing.Point(40, 72);
            TextCell6.Name = "CreatedBy";
            TextCell6.SelectedBackColor = System.Drawing.Color.Transparent;
            TextCell6.SelectedForeColor = System.Drawing.Color.Transparent;
            TextCell6.Size = new System.Drawing.Size(314, 30);
            TextCell6.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);

            // LargeItemSelected
            LargeItemSelected.BackColor = System.Drawing.Color.Transparent;
            LargeItemSelected.CellTemplates.Add(ImageCell4);
            LargeItemSelected.CellTemplates.Add(TextCell7);
            LargeItemSelected.CellTemplates.Add(TextCell8);
            LargeItemSelected.CellTemplates.Add(TextCell9);
            LargeItemSelected.Height = 120;
            LargeItemSelected.Name = "LargeItemSelected";

            // ImageCell4
            ImageCell4.CellSource.ConstantData = "1";
            ImageCell4.DesignName = "ImageCell4";
            ImageCell4.ImageIndex = 1;
            ImageCell4.ImageList = largeButtonVga;
            ImageCell4.ImageListIndex = 1;
            ImageCell4.Location = new System.Drawing.Point(0, 0);
            ImageCell4.Name = "Background";
            ImageCell4.Size = new System.Drawing.Size(430, 120);

            // TextCell7
            TextCell7.Alignment = Resco.Controls.AdvancedList.Alignment.MiddleLeft;
            TextCell7.CellSource.ColumnName = "Name";
            TextCell7.DesignName = "TextCell7";
            TextCell7.FormatString = "Name: {0}";
            TextCell7.Location = new System.Drawing.Point(40, 8);
            TextCell7.Name = "Name";
            TextCell7.SelectedBackColor = System.Drawing.Color.Transparent;
            TextCell7.SelectedForeColor = System.Drawing.Color.Transparent;
            TextCell7.Size = new System.Drawing.Size(314, 30);
            TextCell7.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);

            // TextCell8
            TextCell8.Alignment = Resco.Controls.AdvancedList.Alignment.MiddleLeft;
            TextCell8.CellSource.ColumnName = "Location";
            TextCell8.DesignName = "TextCell8";
            TextCell8.FormatString = "Location: {0}";
            TextCell8.Location = new System.Drawing.Point(40, 40);
            TextCell8.Name = "Location";
            TextCell8.SelectedBackColor = System.Drawing.Color.Transparent;
            TextCell8.SelectedForeColor = System.Drawing.Color.Transparent;
            TextCell8.Size = new System.Drawing.Size(314, 30);
            TextCell8.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);

            // TextCell9
            TextCell9.Alignment = Resco.Controls.AdvancedList.Alignment.MiddleLeft;
            TextCell9.CellSource.ColumnName = "CreatedBy";
            TextCell9.DesignName = "TextCell9";
            TextCell9.FormatString = "Created By: {0}";
            TextCell9.Location = new System.Drawing.Point(40, 72);
            TextCell9.Name = "CreatedBy";
            TextCell9.SelectedBackColor = System.Drawing.Color.Transparent;
            TextCell9.SelectedForeColor = System.Drawing.Color.Transparent;
            TextCell9.Size = new System.Drawing.Size(314, 30);
            TextCell9.TextFont = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular);

            // OpenProjectForm
            AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            AutoScroll = true;
            ClientSize = new System.Drawing.Size(480, 536);
            ControlBox = false;
            Controls.Add(advancedList_Projects);
            Location = new System.Drawing.Point(0, 52);
            Menu = mainMenu1;
            Name = "OpenProjectForm";
            Text = SELVEREN.Aspect.Properties.Resources.ProductName;
            Resize += new System.EventHandler(OnFormResize);
            Load += new System.EventHandler(WhenFormLoads);
            advancedList_Projects.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)largeButtonVga).EndInit();
            ResumeLayout(false);
        }

        /// <summary>
        /// Runs on every scroll bar resize. Setting Width here can raise Resize again, but the
        /// second pass writes the same values.
        /// </summary>
        private void OnScrollBarResize(object sender, EventArgs e)
        {
            // VGA gives width 49, thumb 91 and buttons 41, matching the designer. Any other
            // resolution uses about half of each, for example 25 for the width. The list's
            // ScrollbarWidth is kept equal to the bar's width.
            int width = Resolution == Resolution.VGA ? 49 : 25;
            int thumbHeight = Resolution == Resolution.VGA ? 91 : 46;
            int buttonHeight = Resolution == Resolution.VGA ? 41 : 21;

            scrollBar.Width = width;
            advancedList_Projects.ScrollbarWidth = width;
            scrollBar.MaximumThumbHeight = thumbHeight;
            scrollBar.MinimumThumbHeight = thumbHeight;
            scrollBar.DownButtonHeight = buttonHeight;
            scrollBar.UpButtonHeight = buttonHeight;
            // A new MarginPadding is assigned each time, with the same values as the designer's
            // marginPadding1.
            scrollBar.ThumbMargins = new Resco.Controls.ScrollBar.MarginPadding(0, 1, 0, 1);
        }
    }
}
