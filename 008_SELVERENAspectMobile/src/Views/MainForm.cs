/*
 * Shows the main menu: four image buttons bound by name to view-model commands, laid over a
 * full-size background picture. The constructor builds the controls and then places them in a
 * components container so that Dispose releases them along with the button images. Each resize
 * tries to load a background suited to the resolution and orientation until one has loaded. Load
 * forces portrait orientation, and every activation re-enables power notification.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using SELVEREN.Aspect.Mobile.Properties;
using Resco.Controls.OutlookControls;

namespace SELVEREN.Aspect.Mobile.Views
{
    /// <summary>
    ///   Represents the main form of the application.
    /// </summary>
    public class MainForm : OrientationAwareForm
    {
        /// <summary>
        ///   Tracks whether or not the form has a background image loaded.
        /// </summary>
        private bool _backgroundLoaded;

        #region Constructor(s)

        /// <summary>
        ///   Constructor.
        /// </summary>
        public MainForm()
        {
            // InitializeComponent must run first because Componentize adds the controls it
            // creates; InitializeComponent does not create the container itself.
            InitializeComponent();
            Componentize();
        }

        #endregion

        #region Overrides

        /// <summary>
        ///   Makes sure the power notification is running.
        /// </summary>
        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);
            Runner.EnablePowerNotification();
        }

        /// <summary>
        ///   Binds the buttons to the commands of the attached view model.
        /// </summary>
        protected override void OnViewModelAttached()
        {
            // The command names must match command properties on the attached view model; the
            // bindings are made before the base class finishes attaching.
            btnOpenProject.BindClick(this, "OpenProjectCommand");
            btnNewProject.BindClick(this, "CreateProjectCommand");
            btnSettings.BindClick(this, "ShowSettingsCommand");
            btnExit.BindClick(this, "CancelCommand");

            base.OnViewModelAttached();
        }

        /// <summary>
        ///   Overrides the base Dispose method. First disposes the button images and the components, then calls base.Dispose.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Managed resources are released only on an explicit dispose; button images are freed
            // before the container disposes the controls.
            if (disposing)
            {
                // Dispose resources
                btnSettings.DisposeImages();
                btnExit.DisposeImages();
                btnNewProject.DisposeImages();
                btnOpenProject.DisposeImages();
                // The check covers a dispose that happens before Componentize has created the
                // container.
                if (components != null)
                {
                    components.Dispose();
                }
            }

            base.Dispose(disposing);
        }

        #endregion

        #region Event Handlers

        /// <summary>
        ///   Loads the background image that fits the resolution and orientation of the form.
        /// </summary>
        private void OnResize(object sender, EventArgs e)
        {
            // Once a background has loaded, later resizes skip all of this; in landscape no image
            // is chosen, the flag stays false, and the next resize tries again.
            if (!_backgroundLoaded)
            {
                // Any current image is disposed before it is replaced, so its resources are not
                // left held.
                if (backgroundImage.Image != null)
                {
                    backgroundImage.Image.Dispose();
                    backgroundImage.Image = null;
                }
                Image background = null;
                // A QVGA portrait screen gets the QVGA image and any other portrait screen gets
                // the VGA image; landscape gets none.
                if (Resolution == UI.Views.Resolution.QVGA && Orientation == UI.Views.Orientation.Portrait)
                {
                    background = Resources.MainBackgroundQVGA;
                }
                else if (Orientation == UI.Views.Orientation.Portrait)
                {
                    background = Resources.MainBackgroundVGA;
                }

                if (background != null)
                {
                    backgroundImage.Image = background;
                    _backgroundLoaded = true;
                }
                // Called on every pass while no background is loaded, including the pass that
                // loads one.
                ResizeAttempt();
            }
        }

        /// <summary>
        ///   Used to perform any actions before the form loads.
        /// </summary>
        private void WhenFormLoads(object sender, EventArgs e)
        {
            // Forces portrait before the form is first shown, which is the only orientation for
            // which OnResize picks a background.
            ForcePortrait();
        }

        #endregion

        #region Windows Forms Designer

        /// <summary>
        ///   Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        private Resco.Controls.OutlookControls.ImageButton btnSettings;
        private Resco.Controls.OutlookControls.ImageButton btnExit;
        private Resco.Controls.OutlookControls.ImageButton btnNewProject;
        private Resco.Controls.OutlookControls.ImageButton btnOpenProject;
        /// <summary>
        /// Docked to fill the form behind the buttons, with black showing wherever no image is
        /// loaded.
        /// </summary>
        private PictureBox backgroundImage;

        /// <summary>
        ///   Adds all controls to the components container.
        /// </summary>
        private void Componentize()
        {
            // Build the container
            components = new System.ComponentModel.Container();

            // Add components
            components.Add(btnSettings);
            components.Add(btnExit);
            components.Add(btnNewProject);
            components.Add(btnOpenProject);
            components.Add(backgroundImage);
        }

        /// <summary>
        ///   Required function for Windows Forms. Use the Windows Forms Designer or do not modify with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            var resources = new System.ComponentModel.ComponentResourceManager(typeof (MainForm));
            Resco.Controls.OutlookControls.ImageMargin imageMargin25 = new Resco.Controls.OutlookControls.ImageMargin(0, 0, 0, 10);
            Resco.Controls.OutlookControls.ImageMargin imageMargin26 = new Resco.Controls.OutlookControls.ImageMargin(0, 0, 0, 10);
            Resco.Controls.OutlookControls.ImageMargin imageMargin27 = new Resco.Controls.OutlookControls.ImageMargin(0, 0, 0, 10);
            Resco.Controls.OutlookControls.ImageMargin imageMargin29 = new Resco.Controls.OutlookControls.ImageMargin(0, 0, 0, 10);
            btnSettings = new Resco.Controls.OutlookControls.ImageButton();
            btnExit = new Resco.Controls.OutlookControls.ImageButton();
            btnNewProject = new Resco.Controls.OutlookControls.ImageButton();
            btnOpenProject = new Resco.Controls.OutlookControls.ImageButton();
            backgroundImage = new PictureBox();
            ((System.ComponentModel.ISupportInitialize)(btnSettings)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(btnExit)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(btnNewProject)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(btnOpenProject)).BeginInit();
            SuspendLayout();
            // 
            // btnSettings
            // 
            btnSettings.AutoTransparent = false;
            btnSettings.BorderColor = Color.Transparent;
            btnSettings.FocusedBorderColor = Color.Transparent;
            btnSettings.ForeColor = Color.White;
            btnSettings.ImageDefault = ((Image)(resources.GetObject("btnSettings.ImageDefault")));
            btnSettings.ImageMargin = imageMargin25;
            btnSettings.ImagePressed = ((Image)(resources.GetObject("btnSettings.ImagePressed")));
            btnSettings.ImageVgaDefault = ((Image)(resources.GetObject("btnSettings.ImageVgaDefault")));
            btnSettings.ImageVgaPressed = ((Image)(resources.GetObject("btnSettings.ImageVgaPressed")));
            btnSettings.Location = new Point(0, 174);
            btnSettings.Name = "btnSettings";
            btnSettings.PressedBackColor = Color.Transparent;
            btnSettings.PressedBorderColor = Color.Transparent;
            btnSettings.PressedForeColor = Color.White;
            btnSettings.Size = new Size(120, 120);
            btnSettings.TabIndex = 6;
            btnSettings.TabStop = false;
            btnSettings.Text = "Settings";
            btnSettings.TextAlignment = Resco.Controls.OutlookControls.Alignment.BottomCenter;
            // 
            // btnExit
            // 
            btnExit.AutoTransparent = false;
            btnExit.BorderColor = Color.Transparent;
            btnExit.FocusedBorderColor = Color.Transparent;
            btnExit.ForeColor = Color.White;
            btnExit.ImageDefault = ((Image)(resources.GetObject("btnExit.ImageDefault")));
            btnExit.ImageMargin = imageMargin26;
            btnExit.ImagePressed = ((Image)(resources.GetObject("btnExit.ImagePressed")));
            btnExit.ImageVgaDefault = ((Image)(resources.GetObject("btnExit.ImageVgaDefault")));
            btnExit.ImageVgaPressed = ((Image)(resources.GetObject("btnExit.ImageVgaPressed")));
            btnExit.Location = new Point(120, 174);
            btnExit.Name = "btnExit";
            btnExit.PressedBackColor = Color.Transparent;
            btnExit.PressedBorderColor = Color.Transparent;
            btnExit.PressedForeColor = Color.White;
            btnExit.Size = new Size(120, 120);
            btnExit.TabIndex = 7;
            btnExit.TabStop = false;
            btnExit.Text = "Exit";
            btnExit.TextAlignment = Resco.Controls.OutlookControls.Alignment.BottomCenter;
            // 
            // btnNewProject
            // 
            btnNewProject.AutoTransparent = false;
            btnNewProject.BorderColor = Color.Transparent;
            btnNewProject.FocusedBorderColor = Color.Transparent;
            btnNewProject.ForeColor = Color.White;
            btnNewProject.ImageDefault = ((Image)(resources.GetObject("btnNewProject.ImageDefault")));
            btnNewProject.ImageMargin = imageMargin27;
            btnNewProject.ImagePressed = ((Image)(resources.GetObject("btnNewProject.ImagePressed")));
            btnNewProject.ImageVgaDefault = ((Image)(resources.GetObject("btnNewProject.ImageVgaDefault")));
            btnNewProject.ImageVgaPressed = ((Image)(resources.GetObject("btnNewProject.ImageVgaPressed")));
            btnNewProject.Location = new Point(0, 54);
            btnNewProject.Name = "btnNewProject";
            btnNewProject.PressedBackColor = Color.Transparent;
            btnNewProject.PressedBorderColor = Color.Transparent;
            btnNewProject.PressedForeColor = Color.White;
            btnNewProject.Size = new Size(120, 120);
            btnNewProject.TabIndex = 5;
            btnNewProject.TabStop = false;
            btnNewProject.Text = "New Project";
            btnNewProject.TextAlignment = Resco.Controls.OutlookControls.Alignment.BottomCenter;
            // 
            // btnOpenProject
            // 
            btnOpenProject.AutoTransparent = false;
            btnOpenProject.BorderColor = Color.Transparent;
            btnOpenProject.FocusedBorderColor = Color.Transparent;
            btnOpenProject.ForeColor = Color.White;
            btnOpenProject.ImageDefault = ((Image)(resources.GetObject("btnOpenProject.ImageDefault")));
            btnOpenProject.ImageMargin = imageMargin29;
            btnOpenProject.ImagePressed = ((Image)(resources.GetObject("btnOpenProject.ImagePressed")));
            btnOpenProject.ImageVgaDefault = ((Image)(resources.GetObject("btnOpenProject.ImageVgaDefault")));
            btnOpenProject.ImageVgaPressed = ((Image)(resources.GetObject("btnOpenProject.ImageVgaPressed")));
            btnOpenProject.Location = new Point(120, 54);
            btnOpenProject.Name = "btnOpenProject";
            btnOpenProject.PressedBackColor = Color.Transparent;
            btnOpenProject.PressedBorderColor = Color.Transparent;
            btnOpenProject.PressedForeColor = Color.White;
            btnOpenProject.Size = new Size(120, 120);
            btnOpenProject.TabIndex = 4;
            btnOpenProject.TabStop = false;
            btnOpenProject.Text = "Open Project";
            btnOpenProject.TextAlignment = Resco.Controls.OutlookControls.Alignment.BottomCenter;
            // 
            // backgroundImage
            // 
            backgroundImage.BackColor = Color.Black;
            backgroundImage.Dock = DockStyle.Fill;
            backgroundImage.Location = new Point(0, 0);
            backgroundImage.Name = "backgroundImage";
            backgroundImage.Size = new Size(240, 294);
            // 
            // MainForm
            // 
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            AutoScroll = true;
            BackColor = Color.White;
            ClientSize = new Size(240, 294);
            ControlBox = false;
            Controls.Add(btnSettings);
            Controls.Add(btnExit);
            Controls.Add(btnNewProject);
            Controls.Add(btnOpenProject);
            Controls.Add(backgroundImage);
            Name = "MainForm";
            Text = "Fieldwise Aspect";
            Resize += OnResize;
            Load += WhenFormLoads;
            ((System.ComponentModel.ISupportInitialize)(btnSettings)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(btnExit)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(btnNewProject)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(btnOpenProject)).EndInit();
            ResumeLayout(false);
        }

        #endregion
    }
}
