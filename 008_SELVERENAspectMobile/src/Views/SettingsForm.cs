/*
 * Shows a settings screen: a list of setting options bound to a view model, with Close and Field
 * Guide menu items. The constructor builds the controls and then registers them in a container, so
 * that Dispose releases them. When the view model is attached, the menu items and row taps are
 * bound to commands and the list's data to SettingOptions. Each form resize reloads the list
 * templates for the current orientation and resolution, and each scrollbar resize sets its sizes
 * for the current resolution.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using SELVEREN.Common.Logging;
using SELVEREN.Aspect.Mobile.UI;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.Aspect.Properties;
using SELVEREN.MvvmLight.CF.Extra;
using SELVEREN.MvvmLight.CF.Extra.Binding;
using Resco.Controls.AdvancedList;
using Orientation = SELVEREN.Aspect.Mobile.UI.Views.Orientation;

namespace SELVEREN.Aspect.Mobile.Views
{
  public class SettingsForm : OrientationAwareForm
  {
    /// <summary>
    /// Together with _loadedResolution, records which template variant is loaded, so a resize
    /// reloads only on a real change. _loadedOrientation starts at the enum's default value.
    /// </summary>
    private Orientation _loadedOrientation;
    private Resolution _loadedResolution = Resolution.VGA;
    private const string TemplateName = "SettingsForm";

    public SettingsForm()
    {
      InitializeComponent();
      // Must follow InitializeComponent, because it adds the control fields that
      // InitializeComponent assigns.
      Componentize();
    }

    protected override void OnViewModelAttached()
    {
      menuItemClose.BindCommand(this, "CancelCommand");
      menuItemFieldGuide.BindCommand(this, "ShowFieldGuideCommand");
      advancedListSettings.BindToProperty(this, "DataSource", "SettingOptions");
      advancedListSettings.BindToRowEnteredWithRow<SimpleListItem>(this, "SelectSettingCommand");
      // The base call runs after this form's own bindings are in place.
      base.OnViewModelAttached();
    }

    private void WhenFormResizes(object sender, EventArgs e)
    {
      // Skips the reload when neither orientation nor resolution differs from the loaded variant.
      if (Resolution == _loadedResolution && Orientation == _loadedOrientation) return;

      try
      {
        // The tracking fields are updated only after a successful load, so a failed variant is
        // tried again on the next resize.
        RescoTemplateLoader.LoadTemplate(advancedListSettings, TemplateName, Orientation, Resolution);
        _loadedOrientation = Orientation;
        _loadedResolution = Resolution;
      }
      catch (RescoTemplateLoadException rtle)
      {
        // The exception is logged and not rethrown, so a failed load does not escape the Resize
        // event.
        ErrorLogger.Error(rtle.Message, rtle);
      }
    }

    private void WhenScrollBarResizes(object sender, EventArgs e)
    {
      int verticalMargin = 1;

      // VGA uses about twice the pixel sizes of other resolutions: width 49 vs 25, thumb 91 vs 46,
      // buttons 41 vs 21.
      int scrollBarWidth = Resolution.Equals(Resolution.VGA) ? 49 : 25;
      
      int scrollBarThumbHeight = Resolution.Equals(Resolution.VGA) ? 91 : 46;
      
      int scrollBarButtonHeight = Resolution.Equals(Resolution.VGA) ? 41 : 21;

      scrollBar.Width = scrollBarWidth;
      // Keeps the list's reserved scrollbar width equal to the actual scrollbar width.
      advancedListSettings.ScrollbarWidth = scrollBarWidth;
      
      scrollBar.MaximumThumbHeight = scrollBarThumbHeight;
      // Equal minimum and maximum give the thumb a fixed height whatever the list length.
      scrollBar.MinimumThumbHeight = scrollBarThumbHeight;
      scrollBar.DownButtonHeight = scrollBarButtonHeight;
      scrollBar.UpButtonHeight = scrollBarButtonHeight;
      scrollBar.ThumbMargins = new Resco.Controls.ScrollBar.MarginPadding(
          0, verticalMargin, 0, verticalMargin);
    }

    private void WhenFormIsLoaded(object sender, EventArgs e)
    {
      ForcePortrait();
    }

    protected override void Dispose(bool disposing)
    {
      // components stays null if disposal happens before Componentize has run.
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    /// <summary>
    /// Holds the form's controls so that Dispose(true) releases them all together.
    /// </summary>
    private IContainer components;

    private void Componentize()
    {
      components = new System.ComponentModel.Container();
      components.Add(mainMenu);
      components.Add(menuItemClose);
      components.Add(menuItemFieldGuide);
      components.Add(advancedListSettings);
      components.Add(scrollBar);
      components.Add(scrollDown);
      components.Add(scrollDownPressed);
      components.Add(scrollTrack);
      components.Add(scrollThumb);
      components.Add(scrollUp);
      components.Add(scrollUpPressed);
      components.Add(Header);
      components.Add(ButtonCell1);
      components.Add(textCell1);
      components.Add(Item);
      components.Add(imageCell3);
      components.Add(mediumButtons);
      components.Add(TextCell4);
      components.Add(ItemSelected);
      components.Add(ImageCell4);
      components.Add(TextCell7);
    }

    /// <summary>
    /// Row template 1 (Item) draws unselected rows and template 2 (ItemSelected) draws selected
    /// ones, with background images 0 and 1 of mediumButtons. The resize and load handlers are
    /// attached at the end.
    /// </summary>
    private void InitializeComponent()
    {
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SettingsForm));
      this.mainMenu = new System.Windows.Forms.MainMenu();
      this.menuItemClose = new System.Windows.Forms.MenuItem();
      this.menuItemFieldGuide = new System.Windows.Forms.MenuItem();
      this.advancedListSettings = new Resco.Controls.AdvancedList.AdvancedList();
      this.scrollBar = new Resco.Controls.ScrollBar.VScrollBar();
      this.scrollDown = new Resco.Controls.ScrollBar.ScrollBarButton();
      this.scrollDownPressed = new Resco.Controls.ScrollBar.ScrollBarButton();
      this.scrollTrack = new Resco.Controls.ScrollBar.ScrollBarTrack();
      this.scrollThumb = new Resco.Controls.ScrollBar.ScrollBarThumb();
      this.scrollUp = new Resco.Controls.ScrollBar.ScrollBarButton();
      this.scrollUpPressed = new Resco.Controls.ScrollBar.ScrollBarButton();
      this.Header = new Resco.Controls.AdvancedList.RowTemplate();
      this.ButtonCell1 = new Resco.Controls.AdvancedList.ButtonCell();
      this.textCell1 = new Resco.Controls.AdvancedList.TextCell();
      this.Item = new Resco.Controls.AdvancedList.RowTemplate();
      this.imageCell3 = new Resco.Controls.AdvancedList.ImageCell();
      this.mediumButtons = new Resco.Controls.ImageListEx();
      this.TextCell4 = new Resco.Controls.AdvancedList.TextCell();
      this.ItemSelected = new Resco.Controls.AdvancedList.RowTemplate();
      this.ImageCell4 = new Resco.Controls.AdvancedList.ImageCell();
      this.TextCell7 = new Resco.Controls.AdvancedList.TextCell();
      this.advancedListSettings.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.mediumButtons)).BeginInit();
      this.SuspendLayout();
      // 
      // mainMenu
      // 
      this.mainMenu.MenuItems.Add(this.menuItemClose);
      this.mainMenu.MenuItems.Add(this.menuItemFieldGuide);

      // 
      // menuItemClose
      // 
      this.menuItemClose.Text = "Close";
      // 
      // menuItemFieldGuide
      // 
      this.menuItemFieldGuide.Text = "Field Guide";
      // 
      // advancedListSettings
      // 
      this.advancedListSettings.AutoSelectRow = false;
      this.advancedListSettings.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(147)))), ((int)(((byte)(149)))), ((int)(((byte)(152)))));
      this.advancedListSettings.Controls.Add(this.scrollBar);
      this.advancedListSettings.DataRows.Clear();
      this.advancedListSettings.Dock = System.Windows.Forms.DockStyle.Fill;
      this.advancedListSettings.GridColor = System.Drawing.Color.Transparent;
      this.advancedListSettings.GridLines = false;
      this.advancedListSettings.HeaderRow = new Resco.Controls.AdvancedList.HeaderRow(0, new string[] {
            resources.GetString("advancedListSettings.HeaderRow")});
      this.advancedListSettings.Location = new System.Drawing.Point(0, 0);
      this.advancedListSettings.Name = "advancedListSettings";
      this.advancedListSettings.ScrollBar = this.scrollBar;
      this.advancedListSettings.ScrollbarOverlap = false;
      this.advancedListSettings.ScrollbarSmallChange = 32;
      this.advancedListSettings.ScrollbarWidth = 48;
      this.advancedListSettings.SelectedTemplateIndex = 2;
      this.advancedListSettings.ShowHeader = true;
      this.advancedListSettings.Size = new System.Drawing.Size(480, 536);
      this.advancedListSettings.TabIndex = 0;
      this.advancedListSettings.TemplateIndex = 1;
      this.advancedListSettings.Templates.Add(this.Header);
      this.advancedListSettings.Templates.Add(this.Item);
      this.advancedListSettings.Templates.Add(this.ItemSelected);
      this.advancedListSettings.TouchScrolling = true;
      // 
      // scrollBar
      // 
      this.scrollBar.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(147)))), ((int)(((byte)(149)))), ((int)(((byte)(152)))));
      this.scrollBar.DownButton = this.scrollDown;
      this.scrollBar.DownButtonDisabled = this.scrollDown;
      this.scrollBar.DownButtonHeight = 20;
      this.scrollBar.DownButtonHighlight = this.scrollDownPressed;
      this.scrollBar.ExtensionWidth = 1;
      this.scrollBar.Font = new System.Drawing.Font("Tahoma", 18F, System.Drawing.FontStyle.Regular);
      this.scrollBar.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
      this.scrollBar.HighTrack = this.scrollTrack;
      this.scrollBar.HighTrackDisabled = this.scrollTrack;
      this.scrollBar.HighTrackHighlight = this.scrollTrack;
      this.scrollBar.LargeChange = 306;
      this.scrollBar.Location = new System.Drawing.Point(432, 66);
      this.scrollBar.LowTrack = this.scrollTrack;
      this.scrollBar.LowTrackDisabled = this.scrollTrack;
      this.scrollBar.LowTrackHighlight = this.scrollTrack;
      this.scrollBar.Maximum = 305;
      this.scrollBar.MaximumThumbHeight = 45;
      this.scrollBar.MinimumThumbHeight = 45;
      this.scrollBar.Name = "scrollBar";
      this.scrollBar.Size = new System.Drawing.Size(48, 470);
      this.scrollBar.SmallChange = 32;
      this.scrollBar.TabIndex = 3;
      this.scrollBar.Thumb = this.scrollThumb;
      this.scrollBar.ThumbDisabled = this.scrollThumb;
      this.scrollBar.ThumbHighlight = this.scrollThumb;
      this.scrollBar.UpButton = this.scrollUp;
      this.scrollBar.UpButtonDisabled = this.scrollUp;
      this.scrollBar.UpButtonHeight = 20;
      this.scrollBar.UpButtonHighlight = this.scrollUpPressed;
      this.scrollBar.Resize += new System.EventHandler(this.WhenScrollBarResizes);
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
      // Header
      // 
      this.Header.CellTemplates.Add(this.ButtonCell1);
      this.Header.CellTemplates.Add(this.textCell1);
      this.Header.Height = 66;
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
      this.ButtonCell1.Size = new System.Drawing.Size(-1, 66);
      this.ButtonCell1.TextAlignment = Resco.Controls.AdvancedList.Alignment.MiddleCenter;
      this.ButtonCell1.TextFont = new System.Drawing.Font("Tahoma", 9.75F, System.Drawing.FontStyle.Regular);
      // 
      // textCell1
      // 
      this.textCell1.Alignment = Resco.Controls.AdvancedList.Alignment.MiddleCenter;
      this.textCell1.CellSource.ColumnIndex = 0;
      this.textCell1.DesignName = "textCell1";
      this.textCell1.FormatString = "     {0}";
      this.textCell1.Location = new System.Drawing.Point(0, 0);
      this.textCell1.Name = "HeaderText";
      this.textCell1.Size = new System.Drawing.Size(360, 66);
      this.textCell1.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
      // 
      // Item
      // 
      this.Item.BackColor = System.Drawing.Color.Transparent;
      this.Item.CellTemplates.Add(this.imageCell3);
      this.Item.CellTemplates.Add(this.TextCell4);
      this.Item.Height = 102;
      this.Item.Name = "Item";
      // 
      // imageCell3
      // 
      this.imageCell3.CellSource.ConstantData = "0";
      this.imageCell3.DesignName = "imageCell3";
      this.imageCell3.ImageIndex = 0;
      this.imageCell3.ImageList = this.mediumButtons;
      this.imageCell3.ImageListIndex = 0;
      this.imageCell3.Location = new System.Drawing.Point(0, 0);
      this.imageCell3.Name = "Background";
      this.imageCell3.Size = new System.Drawing.Size(430, 120);
      // 
      // mediumButtons
      // 
      this.mediumButtons.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
      this.mediumButtons.Images.Add(((System.Drawing.Image)(resources.GetObject("mediumButtons.Images"))));
      this.mediumButtons.Images.Add(((System.Drawing.Image)(resources.GetObject("mediumButtons.Images1"))));
      // 
      // TextCell4
      // 
      this.TextCell4.Alignment = Resco.Controls.AdvancedList.Alignment.MiddleCenter;
      this.TextCell4.CellSource.ColumnIndex = 0;
      this.TextCell4.DesignName = "TextCell4";
      this.TextCell4.Location = new System.Drawing.Point(40, 10);
      this.TextCell4.Name = "Name";
      this.TextCell4.SelectedBackColor = System.Drawing.Color.Transparent;
      this.TextCell4.SelectedForeColor = System.Drawing.Color.Transparent;
      this.TextCell4.Size = new System.Drawing.Size(314, 70);
      this.TextCell4.TextFont = new System.Drawing.Font("Tahoma", 10F, System.Drawing.FontStyle.Regular);
      // 
      // ItemSelected
      // 
      this.ItemSelected.BackColor = System.Drawing.Color.Transparent;
      this.ItemSelected.CellTemplates.Add(this.ImageCell4);
      this.ItemSelected.CellTemplates.Add(this.TextCell7);
      this.ItemSelected.Height = 102;
      this.ItemSelected.Name = "ItemSelected";
      // 
      // ImageCell4
      // 
      this.ImageCell4.CellSource.ConstantData = "1";
      this.ImageCell4.DesignName = "ImageCell4";
      this.ImageCell4.ImageIndex = 1;
      this.ImageCell4.ImageList = this.mediumButtons;
      this.ImageCell4.ImageListIndex = 1;
      this.ImageCell4.Location = new System.Drawing.Point(0, 0);
      this.ImageCell4.Name = "Background";
      this.ImageCell4.Size = new System.Drawing.Size(430, 120);
      // 
      // TextCell7
      // 
      this.TextCell7.Alignment = Resco.Controls.AdvancedList.Alignment.MiddleCenter;
      this.TextCell7.CellSource.ColumnIndex = 0;
      this.TextCell7.DesignName = "TextCell7";
      this.TextCell7.Location = new System.Drawing.Point(40, 10);
      this.TextCell7.Name = "Name";
      this.TextCell7.SelectedBackColor = System.Drawing.Color.Transparent;
      this.TextCell7.SelectedForeColor = System.Drawing.Color.Transparent;
      this.TextCell7.Size = new System.Drawing.Size(314, 70);
      this.TextCell7.TextFont = new System.Drawing.Font("Tahoma", 10F, System.Drawing.FontStyle.Regular);
      // 
      // SettingsForm
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
      this.AutoScroll = true;
      this.ClientSize = new System.Drawing.Size(480, 536);
      this.ControlBox = false;
      this.Controls.Add(this.advancedListSettings);
      this.Location = new System.Drawing.Point(0, 52);
      this.Menu = this.mainMenu;
      this.Name = TemplateName;
      this.Text = Resources.ProductName;
      this.Resize += new System.EventHandler(this.WhenFormResizes);
      this.Load += new System.EventHandler(this.WhenFormIsLoaded);
      this.advancedListSettings.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.mediumButtons)).EndInit();
      this.ResumeLayout(false);
    }

    private Resco.Controls.AdvancedList.AdvancedList advancedListSettings;
    private System.Windows.Forms.MenuItem menuItemClose;
    private Resco.Controls.ImageListEx mediumButtons;
    private Resco.Controls.ScrollBar.VScrollBar scrollBar;
    private Resco.Controls.ScrollBar.ScrollBarButton scrollDown;
    private Resco.Controls.ScrollBar.ScrollBarButton scrollDownPressed;
    private Resco.Controls.ScrollBar.ScrollBarTrack scrollTrack;
    private Resco.Controls.ScrollBar.ScrollBarThumb scrollThumb;
    private Resco.Controls.ScrollBar.ScrollBarButton scrollUp;
    private Resco.Controls.ScrollBar.ScrollBarButton scrollUpPressed;
    private System.Windows.Forms.MainMenu mainMenu;
    private Resco.Controls.AdvancedList.RowTemplate Header;
    private Resco.Controls.AdvancedList.ButtonCell ButtonCell1;
    private Resco.Controls.AdvancedList.TextCell textCell1;
    private Resco.Controls.AdvancedList.RowTemplate Item;
    private Resco.Controls.AdvancedList.ImageCell imageCell3;
    private Resco.Controls.AdvancedList.TextCell TextCell4;
    private Resco.Controls.AdvancedList.RowTemplate ItemSelected;
    private Resco.Controls.AdvancedList.ImageCell ImageCell4;
    private Resco.Controls.AdvancedList.TextCell TextCell7;
    private System.Windows.Forms.MenuItem menuItemFieldGuide;
  }
}
