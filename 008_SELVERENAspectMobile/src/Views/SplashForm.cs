#region

using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SELVEREN.Aspect.Mobile.Properties;
using SELVEREN.Aspect.Mobile.UI.Views;
using Microsoft.WindowsCE.Forms;

#endregion

namespace SELVEREN.Aspect.Mobile.Views
{
	/// <summary>
	/// Splash form that shows a portrait image matching the screen resolution.
	/// </summary>
	public class SplashForm : MasterForm
	{
		private IContainer components;
		private PictureBox splashImage;

		#region Constructors

		public SplashForm()
		{
			InitializeComponent();
			// Adds the picture box to components so Dispose frees it.
			Componentize();
		}

		#endregion

		#region Protected Methods

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if(disposing && (this.components != null))
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}

		#endregion

		#region Public Methods

		public void ForceDrawing()
		{
			Refresh();
		}

		#endregion

		#region Private Methods

		private void Componentize()
		{
			this.components = new Container();
			this.components.Add(this.splashImage);
		}

		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.splashImage = new PictureBox();
			SuspendLayout();
			//
			// splashImage
			//
			this.splashImage.BackColor = Color.White;
			this.splashImage.Dock = DockStyle.Bottom;
			this.splashImage.Location = new Point(0, 0);
			this.splashImage.Name = "splashImage";
			this.splashImage.Size = new Size(480, 588);
			//
			// SplashForm
			//
			AutoScaleDimensions = new SizeF(192F, 192F);
			AutoScaleMode = AutoScaleMode.Dpi;
			AutoScroll = true;
			BackColor = Color.White;
			ClientSize = new Size(480, 588);
			ControlBox = false;
			Controls.Add(this.splashImage);
			Location = new Point(0, 52);
			Name = "SplashForm";
			Text = "Velviza Aspect";
			Load += OnSplashFormLoad;
			Resize += OnResize;
			ResumeLayout(false);
		}

		#endregion

		private void OnResize(object sender, EventArgs e)
		{
			Image splashImage = null;
			// An image is chosen only in portrait, so other orientations leave the box
			// empty. QVGA gets the QVGA image and every other resolution gets VGA.
			if(Resolution == Resolution.QVGA)
			{
				if(Orientation == UI.Views.Orientation.Portrait)
				{
					splashImage = Resources.SplashPortraitQVGA;
				}
			}
			else if(Orientation == UI.Views.Orientation.Portrait)
			{
				splashImage = Resources.SplashPortraitVGA;
			}
			// The previous image is disposed on every resize before it is replaced.
			if(this.splashImage.Image != null)
			{
				this.splashImage.Image.Dispose();
				this.splashImage.Image = null;
			}

			if(splashImage != null)
			{
				this.splashImage.Image = splashImage;
			}
		}

		private void OnSplashFormLoad(object sender, EventArgs e)
		{
			// Forces portrait on load. The resize that follows then sets the image.
			ForcePortrait();
		}

		#endregion
	}
}
