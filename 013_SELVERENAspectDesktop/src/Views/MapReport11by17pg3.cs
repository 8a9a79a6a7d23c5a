/*
 * Defines a landscape 11x17 DevExpress report whose page footer holds a title block of logos,
 * notes and project labels, and whose detail band is filled with image thumbnails at run time. The
 * constructor builds the fixed layout with placeholder label text. LoadReportInfo then writes
 * ReportInfo values into the footer labels and moves or hides controls depending on which values
 * are present. LoadImages sets the detail band's height from the page proportions and adds one
 * picture box and one caption label per image, arranged in two or three columns according to
 * imagesPerPage.
 */
namespace SELVEREN.Aspect.Desktop.Views
{
  using System;
  using System.Collections.Generic;
  using System.ComponentModel;
  using System.Drawing;
  using System.Drawing.Printing;

  using DevExpress.Utils;
  using DevExpress.XtraPrinting;
  using DevExpress.XtraReports.UI;

  using SELVEREN.Aspect.Features;
  using SELVEREN.Aspect.Features.Attributes;

  public class MapReport11by17pg3 : XtraReport
  {
    private IContainer components;
    /// <summary>
    /// Detail band whose height and child controls are set only by LoadImages; its initial height
    /// of 104 is replaced there.
    /// </summary>
    private DetailBand ImagesDetail;
    private TopMarginBand TopMargin;
    private BottomMarginBand BottomMargin;
    private XRLabel xrLabelMapAddress;
    private XRLabel xrLabelMapName;
    private XRLabel xrLabelClientName;
    private XRLabel xrLabelRevision;
    private XRLabel xrLabelDateDrawn;
    private XRLabel xrLabelCreatedBy;
    private XRPageInfo xrPageInfo1;
    private XRPictureBox xrPictureBoxLogo;
    private XRLabel xrNotes;
    private XRLabel xrTitle;
    private XRLabel xrLabelDisclaimer;
    private XRLabel xrLabelSheetSize;
    private XRLabel xrLabelApprovedBy;
    /// <summary>
    /// Footer band, 180 tall, that contains every title-block control; its height is subtracted
    /// from the detail height in LoadImages.
    /// </summary>
    private PageFooterBand PageFooter;
    private XRPictureBox xrPictureBoxLogoSmall;

    public MapReport11by17pg3()
    {
      this.InitializeComponent();
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && this.components != null)
      {
        this.components.Dispose();
      }

      base.Dispose(disposing);
    }

    /// <summary>
    /// Builds the footer as stacked rows about 18.17 units high on the right, with side borders
    /// that join into one boxed block, the large logo beside them, and the title, notes and hidden
    /// small logo on the left. Both logo images come from the class's resources.
    /// </summary>
    private void InitializeComponent()
    {
      var resources = new ComponentResourceManager(typeof(MapReport11by17pg3));
      this.ImagesDetail = new DetailBand();
      this.TopMargin = new TopMarginBand();
      this.BottomMargin = new BottomMarginBand();
      this.xrLabelMapAddress = new XRLabel();
      this.xrLabelMapName = new XRLabel();
      this.xrLabelClientName = new XRLabel();
      this.xrLabelRevision = new XRLabel();
      this.xrLabelDateDrawn = new XRLabel();
      this.xrLabelCreatedBy = new XRLabel();
      this.xrPageInfo1 = new XRPageInfo();
      this.xrPictureBoxLogo = new XRPictureBox();
      this.xrNotes = new XRLabel();
      this.xrTitle = new XRLabel();
      this.xrLabelDisclaimer = new XRLabel();
      this.xrLabelSheetSize = new XRLabel();
      this.xrLabelApprovedBy = new XRLabel();
      this.PageFooter = new PageFooterBand();
      this.xrPictureBoxLogoSmall = new XRPictureBox();
      ((ISupportInitialize)this).BeginInit();

      // ImagesDetail
      this.ImagesDetail.HeightF = 104F;
      this.ImagesDetail.Name = "ImagesDetail";

      // TopMargin
      this.TopMargin.HeightF = 20F;
      this.TopMargin.Name = "TopMargin";
      this.TopMargin.Padding = new PaddingInfo(0, 0, 0, 0, 100F);
      this.TopMargin.TextAlignment = TextAlignment.TopLeft;

      // BottomMargin
      this.BottomMargin.HeightF = 20F;
      this.BottomMargin.Name = "BottomMargin";
      this.BottomMargin.Padding = new PaddingInfo(0, 0, 0, 0, 100F);
      this.BottomMargin.TextAlignment = TextAlignment.TopLeft;

      // xrLabelMapAddress
      this.xrLabelMapAddress.Borders = BorderSide.Left | BorderSide.Top | BorderSide.Right;
      this.xrLabelMapAddress.LocationFloat = new PointFloat(1092.708F, 19.86888F);
      this.xrLabelMapAddress.Name = "xrLabelMapAddress";
      this.xrLabelMapAddress.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrLabelMapAddress.SizeF = new SizeF(510F, 18.17F);
      this.xrLabelMapAddress.StylePriority.UseBorders = false;
      this.xrLabelMapAddress.Text = "Map Address:";

      // xrLabelMapName
      this.xrLabelMapName.Borders = BorderSide.Left | BorderSide.Top | BorderSide.Right;
      this.xrLabelMapName.Font = new Font("Times New Roman", 12F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
      this.xrLabelMapName.LocationFloat = new PointFloat(1092.708F, 1.698875F);
      this.xrLabelMapName.Name = "xrLabelMapName";
      this.xrLabelMapName.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrLabelMapName.SizeF = new SizeF(510F, 18.17F);
      this.xrLabelMapName.StylePriority.UseBorders = false;
      this.xrLabelMapName.StylePriority.UseFont = false;
      this.xrLabelMapName.StylePriority.UseTextAlignment = false;
      this.xrLabelMapName.Text = "Project:";
      this.xrLabelMapName.TextAlignment = TextAlignment.BottomLeft;

      // xrLabelClientName
      this.xrLabelClientName.Borders = BorderSide.Left | BorderSide.Top | BorderSide.Right;
      this.xrLabelClientName.LocationFloat = new PointFloat(1092.708F, 38.03889F);
      this.xrLabelClientName.Name = "xrLabelClientName";
      this.xrLabelClientName.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrLabelClientName.SizeF = new SizeF(510F, 18.17F);
      this.xrLabelClientName.StylePriority.UseBorders = false;
      this.xrLabelClientName.Text = "Client name:";

      // xrLabelRevision
      this.xrLabelRevision.Borders = BorderSide.Left | BorderSide.Top | BorderSide.Right;
      this.xrLabelRevision.LocationFloat = new PointFloat(1336.136F, 56.2089F);
      this.xrLabelRevision.Name = "xrLabelRevision";
      this.xrLabelRevision.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrLabelRevision.SizeF = new SizeF(266.5728F, 18.17F);
      this.xrLabelRevision.StylePriority.UseBorders = false;
      this.xrLabelRevision.Text = "Revision:";

      // xrLabelDateDrawn
      this.xrLabelDateDrawn.Borders = BorderSide.Left | BorderSide.Top | BorderSide.Right;
      this.xrLabelDateDrawn.LocationFloat = new PointFloat(1092.708F, 56.2089F);
      this.xrLabelDateDrawn.Name = "xrLabelDateDrawn";
      this.xrLabelDateDrawn.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrLabelDateDrawn.SizeF = new SizeF(243.4272F, 18.16754F);
      this.xrLabelDateDrawn.StylePriority.UseBorders = false;
      this.xrLabelDateDrawn.Text = "Date Drawn:";

      // xrLabelCreatedBy
      this.xrLabelCreatedBy.Borders = BorderSide.Left | BorderSide.Top | BorderSide.Right;
      this.xrLabelCreatedBy.LocationFloat = new PointFloat(1092.709F, 74.37891F);
      this.xrLabelCreatedBy.Name = "xrLabelCreatedBy";
      this.xrLabelCreatedBy.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrLabelCreatedBy.SizeF = new SizeF(243.43F, 18.17F);
      this.xrLabelCreatedBy.StylePriority.UseBorders = false;
      this.xrLabelCreatedBy.Text = "Created by:";

      // xrPageInfo1
      this.xrPageInfo1.Borders = BorderSide.Left | BorderSide.Right | BorderSide.Bottom;
      this.xrPageInfo1.LocationFloat = new PointFloat(1336.139F, 110.719F);
      this.xrPageInfo1.Name = "xrPageInfo1";
      this.xrPageInfo1.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrPageInfo1.SizeF = new SizeF(266.5702F, 18.16748F);
      this.xrPageInfo1.StylePriority.UseBorders = false;

      // xrPictureBoxLogo
      this.xrPictureBoxLogo.Borders = BorderSide.None;
      this.xrPictureBoxLogo.Image = ((Image)(resources.GetObject("xrPictureBoxLogo.Image")));
      this.xrPictureBoxLogo.LocationFloat = new PointFloat(847.9167F, 1.698875F);
      this.xrPictureBoxLogo.Name = "xrPictureBoxLogo";
      this.xrPictureBoxLogo.SizeF = new SizeF(244.7917F, 127.1752F);
      this.xrPictureBoxLogo.Sizing = ImageSizeMode.Squeeze;
      this.xrPictureBoxLogo.StylePriority.UseBorders = false;

      // xrNotes
      this.xrNotes.Borders = BorderSide.All;
      this.xrNotes.LocationFloat = new PointFloat(152.7083F, 37.5F);
      this.xrNotes.Multiline = true;
      this.xrNotes.Name = "xrNotes";
      this.xrNotes.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrNotes.SizeF = new SizeF(683.8496F, 91.37408F);
      this.xrNotes.StylePriority.UseBorders = false;
      this.xrNotes.Text = "Notes:";

      // xrTitle
      this.xrTitle.Borders = BorderSide.None;
      this.xrTitle.Font = new Font("Times New Roman", 18F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
      this.xrTitle.LocationFloat = new PointFloat(9.999998F, 0F);
      this.xrTitle.Name = "xrTitle";
      this.xrTitle.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrTitle.SizeF = new SizeF(826.5579F, 28.58419F);
      this.xrTitle.StylePriority.UseBorders = false;
      this.xrTitle.StylePriority.UseFont = false;
      this.xrTitle.StylePriority.UseTextAlignment = false;
      this.xrTitle.Text = "Title";
      this.xrTitle.TextAlignment = TextAlignment.BottomLeft;

      // xrLabelDisclaimer
      this.xrLabelDisclaimer.Borders = BorderSide.All;
      this.xrLabelDisclaimer.LocationFloat = new PointFloat(1092.712F, 92.5489F);
      this.xrLabelDisclaimer.Name = "xrLabelDisclaimer";
      this.xrLabelDisclaimer.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrLabelDisclaimer.SizeF = new SizeF(509.9971F, 18.16755F);
      this.xrLabelDisclaimer.StylePriority.UseBorders = false;
      this.xrLabelDisclaimer.Text = "Disclaimer:";

      // xrLabelSheetSize
      this.xrLabelSheetSize.Borders = BorderSide.Left | BorderSide.Right | BorderSide.Bottom;
      this.xrLabelSheetSize.LocationFloat = new PointFloat(1092.708F, 110.7165F);
      this.xrLabelSheetSize.Name = "xrLabelSheetSize";
      this.xrLabelSheetSize.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrLabelSheetSize.SizeF = new SizeF(243.43F, 18.17F);
      this.xrLabelSheetSize.StylePriority.UseBorders = false;
      this.xrLabelSheetSize.Text = "Sheet Size:";

      // xrLabelApprovedBy
      this.xrLabelApprovedBy.Borders = BorderSide.Left | BorderSide.Top | BorderSide.Right;
      this.xrLabelApprovedBy.LocationFloat = new PointFloat(1336.139F, 74.37891F);
      this.xrLabelApprovedBy.Name = "xrLabelApprovedBy";
      this.xrLabelApprovedBy.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
      this.xrLabelApprovedBy.SizeF = new SizeF(266.57F, 18.17F);
      this.xrLabelApprovedBy.StylePriority.UseBorders = false;
      this.xrLabelApprovedBy.Text = "Approved by:";

      // PageFooter
      this.PageFooter.Controls.AddRange(new XRControl[]
      {
        this.xrPictureBoxLogoSmall,
        this.xrLabelApprovedBy,
        this.xrLabelSheetSize,
        this.xrLabelDisclaimer,
        this.xrTitle,
        this.xrNotes,
        this.xrPictureBoxLogo,
        this.xrPageInfo1,
        this.xrLabelCreatedBy,
        this.xrLabelDateDrawn,
        this.xrLabelRevision,
        this.xrLabelClientName,
        this.xrLabelMapName,
        this.xrLabelMapAddress
      });
      this.PageFooter.HeightF = 180F;
      this.PageFooter.Name = "PageFooter";

      // xrPictureBoxLogoSmall
      this.xrPictureBoxLogoSmall.Image = ((Image)(resources.GetObject("xrPictureBoxLogoSmall.Image")));
      this.xrPictureBoxLogoSmall.LocationFloat = new PointFloat(6.250008F, 37.51497F);
      this.xrPictureBoxLogoSmall.Name = "xrPictureBoxLogoSmall";
      this.xrPictureBoxLogoSmall.SizeF = new SizeF(146.4583F, 91.37154F);
      this.xrPictureBoxLogoSmall.Sizing = ImageSizeMode.ZoomImage;
      this.xrPictureBoxLogoSmall.Visible = false;

      // MapReport11by17pg3
      this.Bands.AddRange(new Band[]
      {
        this.ImagesDetail,
        this.TopMargin,
        this.BottomMargin,
        this.PageFooter
      });
      this.Landscape = true;
      this.Margins = new Margins(19, 17, 20, 20);
      this.PageWidth = 1700;
      this.PaperKind = PaperKind.Standard11x17;
      this.Version = "10.2";
      ((ISupportInitialize)this).EndInit();
    }

    public void LoadReportInfo(ReportInfo reportInfo)
    {
      this.xrLabelMapName.Text = reportInfo.MapName;
      // With a logo source, the large logo loads from that URL and the small logo at the notes'
      // left is shown. Without one, the notes box moves to the small logo's spot (6.25, 37.5) so
      // it fills the space that logo would use.
      if (reportInfo.CompanyLogoSource != null)
      {
        this.xrPictureBoxLogo.ImageUrl = reportInfo.CompanyLogoSource.ToString();
        this.xrPictureBoxLogoSmall.Visible = true;
      }
      else
      {
        this.xrNotes.Location = this.xrPictureBoxLogoSmall.Location;
      }
      this.xrLabelMapAddress.Text = reportInfo.MapAddress;
      // Empty or null notes hide the box instead of printing only the "Notes:" heading.
      if (!string.IsNullOrEmpty(reportInfo.Notes))
      {
        this.xrNotes.Text = "Notes:\n" + reportInfo.Notes;
      }
      else
      {
        this.xrNotes.Visible = false;
      }
      this.xrTitle.Text = reportInfo.Title;
      var createdText = string.Format("Created by: {0}", reportInfo.CreatedBy);
      this.xrLabelCreatedBy.Text = createdText;
      // Current local time in the current culture's default format, taken when this method runs.
      this.xrLabelDateDrawn.Text = System.DateTime.Now.ToString();
      this.xrLabelSheetSize.Text = "11 x 17";
      this.xrLabelRevision.Text = string.Format("Revision: {0}", reportInfo.Revision);
      this.xrLabelClientName.Text = string.Format("Client Name: {0}", reportInfo.Client);
      this.xrLabelApprovedBy.Text = string.Format("Approved by: {0}", reportInfo.ApprovedBy) ;
      this.xrLabelDisclaimer.Text = string.Format("Disclaimer: {0}", reportInfo.Disclaimer);
    }

    public void LoadImages(IList<Tuple<string, ImageAttribute>> images, int imagesPerPage)
    {
      // Sets the detail height to RightF scaled by the 11/17 page ratio minus the footer height;
      // for a RightF of 1664 that gives 1664 × 11 / 17 ≈ 1076.7, minus 180 ≈ 896.7. This happens
      // before the empty check, so the height is set even when there are no images.
      this.ImagesDetail.HeightF = (float)(RightF * (11.0 / 17)) - this.PageFooter.HeightF;

      if (images == null || images.Count == 0)
      {
        return;
      }

      XRPictureBox pictureControl;
      XRLabel labelControl;
      // Running top-left corner of the current row; X stays at 10 and only Y advances after a
      // row's last column is placed.
      var location = new Point(10, 10);

      Size imageSize;

      int i;

      // Any value other than 2, 4 or 6 adds no controls. Placement depends only on each image's
      // index, so every image in the list is laid out in further rows below.
      switch (imagesPerPage)
      {
        case 2:
          // Two columns, each a little under half of RightF wide, and 0.8 of the band height tall.
          imageSize = new Size(
            (int)(this.ImagesDetail.RightF / 2.1),
            (int)(this.ImagesDetail.HeightF * 0.8));

          i = 0;
          foreach (var img in images)
          {
            // Odd indexes go in the right column, one image width plus 10 to the right. After them
            // Y moves down by the image height plus the caption height, so index 2 starts a new
            // row.
            if (i % 2 == 1)
            {
              pictureControl = new XRPictureBox
              {
                ImageUrl = img.Item2.CreateThumbnail(new Size(800, 600)),
                Size = imageSize,
                Sizing = ImageSizeMode.ZoomImage,
                Location = new Point(location.X + imageSize.Width + 10, location.Y)
              };

              // Caption sits just below its picture, shifted 10 right, with the same width.
              labelControl = new XRLabel
              {
                Location = new Point(pictureControl.Location.X + 10, pictureControl.Location.Y + pictureControl.Height),
                Text = img.Item1,
                WidthF = pictureControl.WidthF,
                TextAlignment = TextAlignment.MiddleCenter
              };

              location.Y += imageSize.Height;
              location.Y += labelControl.Height;
            }
            else
            {
              pictureControl = new XRPictureBox
              {
                ImageUrl = img.Item2.CreateThumbnail(new Size(800, 600)),
                Size = imageSize,
                Sizing = ImageSizeMode.ZoomImage,
                Location = new Point(location.X, location.Y)
              };

              labelControl = new XRLabel
              {
                Location = new Point(pictureControl.Location.X + 10, pictureControl.Location.Y + pictureControl.Height),
                Text = img.Item1,
                WidthF = pictureControl.WidthF,
                TextAlignment = TextAlignment.MiddleCenter
              };
            }

            this.ImagesDetail.Controls.Add(pictureControl);
            this.ImagesDetail.Controls.Add(labelControl);

            ++i;
          }

          break;

        case 4:
          // Same two-column layout as the two-per-page case, but images are 0.4 of the band height
          // tall so two rows fit, and they are squeezed rather than zoomed.
          imageSize = new Size(
            (int)(this.ImagesDetail.RightF / 2.1),
            (int)(this.ImagesDetail.HeightF * 0.4));

          i = 0;
          foreach (var img in images)
          {
            if (i % 2 == 1)
            {
              pictureControl = new XRPictureBox
              {
                ImageUrl = img.Item2.CreateThumbnail(new Size(800, 600)),
                Size = imageSize,
                Sizing = ImageSizeMode.Squeeze,
                Location = new Point(location.X + imageSize.Width + 10, location.Y)
              };

              labelControl = new XRLabel
              {
                Location = new Point(pictureControl.Location.X + 10, pictureControl.Location.Y + pictureControl.Height),
                Text = img.Item1,
                WidthF = pictureControl.WidthF,
                TextAlignment = TextAlignment.MiddleCenter
              };

              location.Y += imageSize.Height;
              location.Y += labelControl.Height;
            }
            else
            {
              pictureControl = new XRPictureBox
              {
                ImageUrl = img.Item2.CreateThumbnail(new Size(800, 600)),
                Size = imageSize,
                Sizing = ImageSizeMode.Squeeze,
                Location = new Point(location.X, location.Y)
              };

              labelControl = new XRLabel
              {
                Location = new Point(pictureControl.Location.X + 10, pictureControl.Location.Y + pictureControl.Height),
                Text = img.Item1,
                WidthF = pictureControl.WidthF,
                TextAlignment = TextAlignment.MiddleCenter
              };
            }

            this.ImagesDetail.Controls.Add(pictureControl);
            this.ImagesDetail.Controls.Add(labelControl);

            ++i;
          }

          break;

        case 6:
          // Three columns, each a little under a third of RightF wide.
          imageSize = new Size(
            (int)(this.ImagesDetail.RightF / 3.1),
            (int)(this.ImagesDetail.HeightF * 0.4));

          i = 0;
          foreach (var img in images)
          {
            // The third image of each group of three, for example index 2 or 5, goes at two image
            // widths plus 20 and ends the row. Its caption is not shifted, unlike those in the
            // two-column cases.
            if ((i + 1) % 3 == 0)
            {
              pictureControl = new XRPictureBox
              {
                ImageUrl = img.Item2.CreateThumbnail(new Size(800, 600)),
                Size = imageSize,
                Sizing = ImageSizeMode.Squeeze,
                Location = new Point(location.X + (imageSize.Width * 2) + 20, location.Y)
              };

              labelControl = new XRLabel
              {
                Location = new Point(pictureControl.Location.X, pictureControl.Location.Y + pictureControl.Height),
                Text = img.Item1,
                WidthF = pictureControl.WidthF,
                TextAlignment = TextAlignment.MiddleCenter
              };

              location.Y += imageSize.Height;
              location.Y += labelControl.Height;
            }
            else
            {
              // Index 0, 3, … takes the first column; index 1, 4, … takes the middle column at one
              // image width plus 10.
              if ((i + 1) % 3 == 1)
              {
                pictureControl = new XRPictureBox
                {
                  ImageUrl = img.Item2.CreateThumbnail(new Size(800, 600)),
                  Size = imageSize,
                  Sizing = ImageSizeMode.Squeeze,
                  Location = new Point(location.X, location.Y)
                };
              }
              else
              {
                pictureControl = new XRPictureBox
                {
                  ImageUrl = img.Item2.CreateThumbnail(new Size(800, 600)),
                  Size = imageSize,
                  Sizing = ImageSizeMode.Squeeze,
                  Location = new Point(location.X + imageSize.Width + 10, location.Y)
                };
              }

              labelControl = new XRLabel
              {
                Location = new Point(pictureControl.Location.X, pictureControl.Location.Y + pictureControl.Height),
                Text = img.Item1,
                WidthF = pictureControl.WidthF,
                TextAlignment = TextAlignment.MiddleCenter
              };
            }

            this.ImagesDetail.Controls.Add(pictureControl);
            this.ImagesDetail.Controls.Add(labelControl);

            ++i;
          }

          break;
      }
    }
  }
}
