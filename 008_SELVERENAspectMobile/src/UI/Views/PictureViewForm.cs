/*
 * Shows a feature's image attributes as checkable thumbnails and lets the user add a photo through
 * an external camera program or remove checked ones. LoadImages keeps the caller's list and fills
 * the list view through LoadImage, which sizes each image with GetScaledImageDimensions and
 * letterboxes it with ResizePicture. Capture and delete then add to and remove from that same
 * list, so the caller sees the changes through its own reference. Capture reads the list, so
 * LoadImages has to run first.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.Aspect.Properties;
using log4net;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    public class PictureViewForm : MasterForm, IPictureExistsView
    {
        private readonly List<System.Drawing.Image> _thumbnails = new List<System.Drawing.Image>();
        /// <summary>
        /// Holds the list passed to LoadImages by reference, so each tag added or removed here
        /// changes the caller's list.
        /// </summary>
        private List<ImageAttribute> _imageDataTags;
        private System.ComponentModel.IContainer components;
        private MainMenu mainMenu1;
        private MenuItem menuItemDelete;
        private MenuItem menuItemOk;
        private Panel panel1;
        private MenuItem menuItem2;
        private MenuItem menuItem3;
        private ListView listView1;
        private ImageList imageList1;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// This method is required to make the Form Designer work. 
        /// Do not remove or modify.
        /// </summary>
        private void InitializeComponent() {
			this.mainMenu1 = new System.Windows.Forms.MainMenu();
			this.menuItemDelete = new System.Windows.Forms.MenuItem();
			this.menuItemOk = new System.Windows.Forms.MenuItem();
			this.menuItem2 = new System.Windows.Forms.MenuItem();
			this.menuItem3 = new System.Windows.Forms.MenuItem();
			this.panel1 = new System.Windows.Forms.Panel();
			this.listView1 = new System.Windows.Forms.ListView();
			this.imageList1 = new System.Windows.Forms.ImageList();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// mainMenu1
			// 
			this.mainMenu1.MenuItems.Add(this.menuItemDelete);
			this.mainMenu1.MenuItems.Add(this.menuItemOk);
			// 
			// menuItemDelete
			// 
			this.menuItemDelete.Text = "Back";
            this.menuItemDelete.Click += OnBackButtonPressed;
			// 
			// menuItemOk
			// 
			this.menuItemOk.MenuItems.Add(this.menuItem2);
			this.menuItemOk.MenuItems.Add(this.menuItem3);
			this.menuItemOk.Text = "Menu";
            this.menuItemOk.Click += OnMenuButtonClick;
			// 
			// menuItem2
			// 
			this.menuItem2.Text = "Delete Selected";
            this.menuItem2.Click += OnDeleteSelectedPressed;
			// 
			// menuItem3
			// 
			this.menuItem3.Text = "Capture Image";
            this.menuItem3.Click += OnCaptureImageClick;
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.listView1);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel1.Location = new System.Drawing.Point(0, 0);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(240, 268);
			// 
			// listView1
			// 
			this.listView1.BackColor = System.Drawing.Color.FromArgb(147, 149, 152);
			this.listView1.CheckBoxes = true;
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.LargeImageList = this.imageList1;
			this.listView1.Location = new System.Drawing.Point(0, 0);
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(240, 268);
			this.listView1.SmallImageList = this.imageList1;
			this.listView1.TabIndex = 0;
            this.listView1.SelectedIndexChanged += OnSelectedChange;
			// 
			// imageList1
			// 
			this.imageList1.ImageSize = new System.Drawing.Size(160, 120);
			// 
			// PictureViewForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.AutoScroll = true;
			this.ClientSize = new System.Drawing.Size(240, 268);
			this.ControlBox = false;
			this.Controls.Add(this.panel1);
			this.Menu = this.mainMenu1;
			this.Name = "PictureViewForm";
			this.Text = "Contoso Aspect";
			this.Load += PictureExistsFormLoad;
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		public PictureViewForm()
		{
			InitializeComponent();
			// Runs after InitializeComponent so the designer controls already exist; it registers
			// them in the container that Dispose releases.
			Componentize();
            listView1.Click += OnItemClick;
            listView1.CheckBoxes = true;

            // Replaces the designer's 160x120 tile size with portrait tiles: 240x320 on VGA
            // screens and 120x160 otherwise.
            imageList1.ImageSize = Resolution == Resolution.VGA
                                       ? new System.Drawing.Size(240, 320)
                                       : new System.Drawing.Size(120, 160);
		    listView1.SmallImageList = imageList1;
		}

		public static System.Drawing.Image ResizePicture(System.Drawing.Image image, System.Drawing.Size maxSize, System.Drawing.Size imageContainer)
		{
		    // An image that already fits the container is returned as the same instance. A larger
		    // one is scaled into a new container-sized bitmap with black bars around it.
		    if ( image.Width > imageContainer.Width || image.Height > imageContainer.Height )
		    {
		        System.Drawing.Image newImageThumb = new System.Drawing.Bitmap( imageContainer.Width, imageContainer.Height );

                using ( System.Drawing.Graphics g = System.Drawing.Graphics.FromImage( newImageThumb ) )
                {
                    g.Clear( System.Drawing.Color.Black );

                    // The side with the larger ratio is recomputed with the smaller one. Example:
                    // maxSize 120x160 and a 240x160 image give xRatio 0.5 and yRatio 1.0, so the
                    // height becomes ceil(160*0.5)=80 and the width stays 120.
                    float xRatio = (float)maxSize.Width / (float)image.Width;
                    float yRatio = (float)maxSize.Height / (float)image.Height;
                    int newImageWidth = maxSize.Width;
                    int newImageHeight = maxSize.Height;
                    if ( xRatio > yRatio )
                    {
                        newImageWidth = ( int )Math.Ceiling( ( float )maxSize.Width * yRatio );
                    }
                    else if ( yRatio > xRatio )
                    {
                        newImageHeight = ( int )Math.Ceiling( ( float )maxSize.Height * xRatio );
                    }
		            // Centers the scaled image in the container. Continuing the example with a
		            // 120x160 container, excessHeight is (160-80)/2=40, so the picture is drawn at
		            // (0,40) with 40 black rows above and below.
		            int excessWidth = 0;
		            int newSizeWidthTotal = newImageWidth;
                    if (newSizeWidthTotal < imageContainer.Width)
                    {
                        excessWidth = (imageContainer.Width - newSizeWidthTotal) / 2;
                    }
                       
		            int excessHeight = 0;
		            int newSizeHeightTotal = newImageHeight;
                    if (newSizeHeightTotal < imageContainer.Height)
                    {
                        excessHeight = (imageContainer.Height - newSizeHeightTotal) / 2;
                    }
                    g.DrawImage(image, new System.Drawing.Rectangle(excessWidth, excessHeight, newImageWidth, newImageHeight), new System.Drawing.Rectangle(0, 0, image.Width, image.Height), System.Drawing.GraphicsUnit.Pixel);
                }

                return newImageThumb;
		    }
            return image;
		}
        
		public void LoadImage(ImageAttribute imageTag)
		{
            ForcePortrait();
            
            var parentSize = imageList1.ImageSize;
            var imageBounds = new System.Drawing.Size(parentSize.Width, imageList1.ImageSize.Height);
		    // The thumbnail is requested at the scaled size and then letterboxed to the tile size
		    // by ResizePicture.
		    var resizedBounds = GetScaledImageDimensions(imageTag.Width, imageTag.Height, imageBounds.Width, imageBounds.Height);
		    using (var thumbnail = imageTag.GetThumbnail(resizedBounds))
		    {
                using (var picture = ResizePicture(thumbnail, resizedBounds, imageBounds))
		        {
                    // The list item refers to this picture by its index, so images must be added
                    // in the same order as items. The list keeps a copy: it draws its images
                    // after this picture is disposed.
                    imageList1.Images.Add(new System.Drawing.Bitmap(picture));
                    
                    listView1.View = View.LargeIcon;
                    var imageItem = new ListViewItem
                    {
                        Text = imageTag.Name,
                        ImageIndex = imageList1.Images.Count - 1,
                        Tag = imageTag
                    };
                    listView1.Items.Add(imageItem);
		        }
		    }
		}

        public void LoadImages(List<ImageAttribute> images)
        {
			_imageDataTags = images;
			foreach (var image in images )
			{
				try
				{
					LoadImage(image);
				}
				catch (OutOfMemoryException)
				{
					// On running out of memory, waits for pending finalizers so released bitmaps
					// can free their memory, then tries once more. A second failure propagates and
					// stops loading the remaining images.
					GC.WaitForPendingFinalizers();
					LoadImage(image);
				}
			}
		}

        /// <summary>
        /// Scales both sides by a single ratio chosen from the two orientations. A portrait image
        /// into a portrait target, or a landscape or square image into a portrait or square target,
        /// is scaled by width; every other case is scaled by height. Example: a 640x480 image into
        /// 120x160 uses 120/640=0.1875 and gives 120x90, truncated to whole pixels.
        /// </summary>
        private static System.Drawing.Size
            GetScaledImageDimensions(int currentImageWidth, int currentImageHeight, int desiredImageWidth,
                                     int desiredImageHeight)
        {
            double imageRatioFloat;
            if (currentImageHeight > currentImageWidth)
            {
                if (desiredImageHeight > desiredImageWidth)
                {
                    imageRatioFloat = (desiredImageWidth / (double)currentImageWidth);
                }
                else
                {
                    imageRatioFloat = (desiredImageHeight / (double)currentImageHeight);
                }
            }
            else if (desiredImageHeight < desiredImageWidth)
            {
                imageRatioFloat = (desiredImageHeight / (double)currentImageHeight);
            }
            else
            {
                imageRatioFloat = (desiredImageWidth / (double)currentImageWidth);
            }
	
            return new System.Drawing.Size((int)(currentImageWidth * imageRatioFloat), (int)(currentImageHeight * imageRatioFloat));
		}

        /// <summary>
        /// Creates the container that Dispose releases and registers every designer control in it;
        /// InitializeComponent here never creates the container.
        /// </summary>
        private void Componentize()
        {
            this.components = new System.ComponentModel.Container();
            this.components.Add(this.mainMenu1);
            this.components.Add(this.menuItemDelete);
            this.components.Add(this.menuItemOk);
            this.components.Add(this.menuItem2);
            this.components.Add(this.menuItem3);
            this.components.Add(this.panel1);
            this.components.Add(this.listView1);
            this.components.Add(this.imageList1);
        }

        private void OnBackButtonPressed(object sender, EventArgs e)
        {
            Close();
        }

        private void OnCaptureImageClick(object sender, EventArgs e)
        {

	        // The limit counts the tags in the shared list, which must already have been supplied
	        // by LoadImages.
	        if ( _imageDataTags.Count >= 5 )
	        {
		        MessageBox.Show( "The 5 image limit has been reached.  Please delete an image before capturing a new image", "Image Limit Reached", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1 );
	        }
	        else
	        {
		        // The rotate key is enabled only while the camera program runs, and is disabled
		        // again after portrait is forced back.
		        Runner.EnableRotateHardwareKey( true );
                var workingDirectory = Path.Combine(Locations.RunningDirectory, "SELVEREN.Aspect.Camera.exe");
                using (var camera = new Process {StartInfo = new ProcessStartInfo(workingDirectory, string.Empty)})
		        {
		            camera.Start();
		            // Blocks the UI thread until the camera program exits, so the form neither
		            // repaints nor responds in the meantime.
		            camera.WaitForExit();    
		        }

		        ForcePortrait();
		        Runner.EnableRotateHardwareKey( false );
                // A tag is added only if a file exists at the snap path after the camera exits; if
                // the resolution check fails, nothing is added.
                if ( File.Exists( Locations.ImageSnapPath ) )
                {
			        if (!PartWorkflowViewModel.IsSnappedImageResolutionAllowed())
			        {
				        MessageBox.Show(SELVEREN.Aspect.Mobile.Properties.Resources.ImagResolutionTooBigError, "Image Resolution Error");
				        return;
			        }
			        DateTime now = DateTime.Now;

			        var newImageTag =
				        new JpegImageAttribute( now.ToString( "MM/dd/yy H:mm:ss.FF" ), Locations.ImageSnapPath );
			        newImageTag.AttributeType = AttributeType.Photo;
			        // The tag joins the shared list before loading, so it stays in the list even
			        // if both load attempts run out of memory.
			        _imageDataTags.Add( newImageTag );
			        try
			        {
				        LoadImage( newImageTag );
			        }
			        catch ( OutOfMemoryException )
			        {
				        GC.WaitForPendingFinalizers();
				        LoadImage( newImageTag );
			        }
                }
	        }
        }

        private void OnDeleteSelectedPressed( object sender, EventArgs e )
		{
			// Without a PictureViewController, nothing is removed and the form simply closes.
			var controller = Controller as PictureViewController;
			if ( controller != null )
			{
				var checkedItems =
					listView1.Items.OfType<ListViewItem>().Where( listViewItem => listViewItem.Checked ).Select(
						listViewItem => (ImageAttribute)listViewItem.Tag ).ToList();

				// The confirmation appears only when something is checked. Answering No leaves the
				// list untouched and keeps the form open.
				if (checkedItems.Count > 0)
				{
                    var itemsWording = " image?";
					if ( checkedItems.Count > 1 )
					{
                        itemsWording = " images?";
					}
					var result = MessageBox.Show("Delete " + checkedItems.Count + itemsWording, Resources.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
					if ((result == DialogResult.No))
					{
						return;
					}
				}
				// Only the shared tag list changes, not the list view, because the form closes
				// right after.
				foreach ( var checkedItem in checkedItems )
				{
					_imageDataTags.Remove( checkedItem );
				}
			}
			Close();
		}

		private void OnItemClick(object sender, EventArgs e)
		{
		    var itemView = sender as ListViewItem;
		    if (itemView != null)
		    {
                itemView.Checked = !itemView.Checked;
		        itemView.Selected = false;
                return;
		    }

		    // Click and SelectedIndexChanged both route here with the list view as sender, so a
		    // tap toggles the check of each selected item. Clearing the selection lets a later tap
		    // on the same item select it and toggle it again.
		    foreach (int index in listView1.SelectedIndices )
            {
		        var selectedItem = listView1.Items[index];
                selectedItem.Checked = !selectedItem.Checked;
                selectedItem.Selected = false;
		    }
		}

        private void OnMenuButtonClick(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Lets callers that hold the form as IPictureExistsView close it; it forwards to
        /// Form.Close.
        /// </summary>
        void IPictureExistsView.Close()
        {
            Close();
        }

        private void OnSelectedChange(object sender, EventArgs e)
        {
            OnItemClick(sender, e);
        }

        private void PictureExistsFormLoad(object sender, EventArgs e)
        {
            // Portrait is forced on load, as well as after each capture and each image load.
            ForcePortrait();
        }
    }
}
