/*
 * Fills in a landscape page report whose controls InitializeComponent builds, so the constructor
 * must run before either loader. LoadReportInfo copies the ReportInfo values into the footer's
 * title-block labels and picture boxes. LoadImages first sizes the detail band from the report
 * width and the footer height. It then adds a picture box with a caption label beneath it for each
 * image, in a grid of two or three columns picked by imagesPerPage. Both methods write to the same
 * designer fields and do not depend on each other.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using DevExpress.XtraReports.UI;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Desktop.Views {
    /// <summary>
    /// 8 1/2 x 11 Landscape report containing images with layout similar to:
    ///
    ///    Image | Image\n
    ///    Image | Image\n
    ///    
    /// per page
    /// </summary>
    public partial class MapReport8by11pg3 : DevExpress.XtraReports.UI.XtraReport {
        public MapReport8by11pg3() {
            InitializeComponent();
        }

        /// <summary>
        /// Overwrites the designer's placeholder texts. Map name and address are shown bare, while
        /// most of the right-hand labels keep their caption as a "Caption: value" prefix.
        /// </summary>
        public void LoadReportInfo(ReportInfo reportInfo) {
            xrLabelMapName.Text = reportInfo.MapName;
            xrLabelMapAddress.Text = reportInfo.MapAddress;

            // A logo source replaces the image of the box beside the notes, which loads from
            // resources by default. It also shows the small top-right logo box, which keeps its
            // resource image.
            if (reportInfo.CompanyLogoSource != null) {
                xrPictureBox12.ImageUrl = reportInfo.CompanyLogoSource.ToString();
                xrPictureBoxLogoSM.Visible = true;
            }

            xrLabelMapAddress.Text = reportInfo.MapAddress;

            // The notes box keeps its designed height because CanGrow is false. An empty or null
            // Notes value hides the box instead of printing the bare caption.
            if (!string.IsNullOrEmpty(reportInfo.Notes)) {
                xrNotes.Text = "Notes:\n" + reportInfo.Notes;
            } else {
                xrNotes.Visible = false;
            }

            xrTitle.Text = reportInfo.Title;

            // Right hand Box Content
            string createdBy =  string.Format("Created by: {0}", reportInfo.CreatedBy);
            xrLabelCreatedBy.Text = createdBy;
            // Uses the current time in the current culture's default format, with no "Date Drawn:"
            // prefix, so the label shows only the date.
            xrLabelDateDrawn.Text = DateTime.Now.ToString();
            xrLabelSheetSize.Text = "8 1/2 x 11"; // landscape mode
            xrLabelRevision.Text = string.Format("Revision: {0}", reportInfo.Revision);
            xrLabelClientName.Text = string.Format("Client Name: {0}", reportInfo.Client);
            xrLabelApprovedBy.Text = string.Format("Approved by: {0}", reportInfo.ApprovedBy);


            xrLabelDisclaimer.Text = string.Format("Disclaimer: {0}", reportInfo.Disclaimer);
        }

        /// <summary>
        /// Each tuple supplies the caption text (Item1) and the image source (Item2), which yields
        /// an 800x600 thumbnail URL. Controls are only added, never cleared, so a second call
        /// stacks new boxes on top of the earlier ones.
        /// </summary>
        public void LoadImages(IList<Tuple<string, ImageAttribute>> images, int imagesPerPage) {
            // The factor equals PageHeight/PageWidth (850/1100), so the band fills a page-shaped
            // height minus the footer. For a width of 1064 this gives 1064 × 0.7727 ≈ 822.2, and
            // 822.2 − 198.75 ≈ 623.4. The band is resized even when the list turns out to be
            // empty.
            ImagesDetail.HeightF =  (RightF * 0.7727272727272727f) - PageFooter.HeightF;
            if (images == null || images.Count == 0) return;

            // Only 2, 4 and 6 are handled; any other value leaves the band empty. The whole list
            // is laid out in every case, so more images than imagesPerPage simply add further
            // rows.
            switch (imagesPerPage) {
                case 2: // ImagesDetail (2X1)
                    {
                        Point startPoint = new Point(10, 10);
                        // Dividing by 2.1 rather than 2 leaves room for the 10-unit gap between
                        // two columns. This case reads the report's RightF, while the other cases
                        // read the band's RightF. Each box is 0.8 of the band height, so one row
                        // nearly fills the band.
                        var pictureBoxSize = new Size((int)(RightF / 2.1), (int)(ImagesDetail.HeightF * 0.8));
                        var index = 0;

                        // Even indexes go in the left column and odd ones in the right, so images
                        // 0 and 1 form row one, images 2 and 3 row two, and so on.
                        foreach (var image in images) {
                            XRPictureBox pb;
                            XRLabel lbl;
                            // Every [row] divisible by 2
                            if (index % 2 == 1) {
                                pb = new XRPictureBox { ImageUrl = image.Item2.CreateThumbnail(new Size(800, 600)) };
                                pb.Size = pictureBoxSize;
                                pb.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
                                // The right column starts one box width plus a 10-unit gap after
                                // the left column.
                                pb.Location = new Point(startPoint.X + pictureBoxSize.Width + 10 , startPoint.Y);
                                // The caption sits directly under its picture, shifted 10 units
                                // right, with the same width as the picture.
                                lbl = new XRLabel {
                                                      Location = new Point(pb.Location.X + 10, pb.Location.Y + pb.Height),
                                                      Text = image.Item1,
                                                      WidthF = pb.WidthF,
                                                      TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter
                                                  };
                                // The row advances only after a right-column image. A trailing
                                // odd-count image therefore leaves startPoint unchanged, which is
                                // harmless because the loop ends.
                                startPoint.Y += pictureBoxSize.Height;
                                startPoint.Y += lbl.Height;
                            } else {
                                pb = new XRPictureBox { ImageUrl = image.Item2.CreateThumbnail(new Size(800, 600)) };
                                pb.Size = pictureBoxSize;
                                pb.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
                                pb.Location = new Point(startPoint.X, startPoint.Y);
                                lbl = new XRLabel {
                                                      Location = new Point(pb.Location.X + 10, pb.Location.Y + pb.Height),
                                                      Text = image.Item1,
                                                      WidthF = pb.WidthF,
                                                      TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter
                                                  };
                            }
                            // The picture and its caption are added as a pair, so the band's
                            // control list alternates picture, label.
                            ImagesDetail.Controls.Add(pb);
                            ImagesDetail.Controls.Add(lbl);

                            index++;
                        }
                    }
                    break;
                case 4: // ImagesDetail (2X2)
                    {
                        Point startPoint = new Point(10, 10);
                        // At 0.4 of the band height, two rows plus captions fit in one band. With
                        // the 623.4 band from the example above, each box is (int)249.4 = 249
                        // high.
                        var pictureBoxSize = new Size((int)(ImagesDetail.RightF / 2.1), (int)(ImagesDetail.HeightF * 0.4));
                        var index = 0;

                        foreach (var image in images) {
                            XRPictureBox pb;
                            XRLabel lbl;
                            // Every [row]  divisible by 2
                            if (index % 2 == 1) {
                                pb = new XRPictureBox { ImageUrl = image.Item2.CreateThumbnail(new Size(800, 600)) };
                                pb.Size = pictureBoxSize;
                                pb.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
                                pb.Location = new Point(startPoint.X + pictureBoxSize.Width + 10, startPoint.Y);
                                lbl = new XRLabel {
                                                      Location = new Point(pb.Location.X + 10, pb.Location.Y + pb.Height),
                                                      Text = image.Item1,
                                                      WidthF = pb.WidthF,
                                                      TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter
                                                  };
                                startPoint.Y += pictureBoxSize.Height;
                                startPoint.Y += lbl.Height;
                            } else {
                                pb = new XRPictureBox { ImageUrl = image.Item2.CreateThumbnail(new Size(800, 600)) };
                                pb.Size = pictureBoxSize;
                                pb.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
                                pb.Location = new Point(startPoint.X, startPoint.Y);
                                lbl = new XRLabel {
                                                      Location = new Point(pb.Location.X + 10, pb.Location.Y + pb.Height),
                                                      Text = image.Item1,
                                                      WidthF = pb.WidthF,
                                                      TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter
                                                  };
                            }
                            ImagesDetail.Controls.Add(pb);
                            ImagesDetail.Controls.Add(lbl);

                            index++;
                        }
                    }
                    break;
                case 6: // ImagesDetail (3x2)
                    {
                        Point startPoint = new Point(10, 10);
                        // Dividing by 3.1 leaves room for three columns and two 10-unit gaps.
                        var pictureBoxSize = new Size((int)(ImagesDetail.RightF / 3.1), (int)(ImagesDetail.HeightF * 0.4));
                        var index = 0;

                        foreach (var image in images) {
                            XRPictureBox pb;
                            XRLabel lbl;
                            // Every [row] is divisible by 3
                            if ((index + 1 ) % 3 == 0) {
                                pb = new XRPictureBox { ImageUrl = image.Item2.CreateThumbnail(new Size(800, 600)) };
                                pb.Size = pictureBoxSize;
                                pb.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
                                // The right column is offset by two box widths plus two 10-unit
                                // gaps.
                                pb.Location = new Point(startPoint.X + (pictureBoxSize.Width* 2) + 20, startPoint.Y);
                                lbl = new XRLabel {
                                                      Location = new Point(pb.Location.X, pb.Location.Y + pb.Height),
                                                      Text = image.Item1,
                                                      WidthF = pb.WidthF,
                                                      TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter
                                                  };
                                startPoint.Y += pictureBoxSize.Height;
                                startPoint.Y += lbl.Height;
                            } else {
                                if ((index + 1) % 3 == 1) {
                                    pb = new XRPictureBox { ImageUrl = image.Item2.CreateThumbnail(new Size(800, 600)) };
                                    pb.Size = pictureBoxSize;
                                    pb.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
                                    pb.Location = new Point(startPoint.X, startPoint.Y);
                                } else {
                                    pb = new XRPictureBox { ImageUrl = image.Item2.CreateThumbnail(new Size(800, 600)) };
                                    pb.Size = pictureBoxSize;
                                    pb.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
                                    pb.Location = new Point(startPoint.X + pictureBoxSize.Width + 10, startPoint.Y);
                                }
                                // Unlike the two-column cases, these captions are not shifted
                                // right and line up exactly with their picture's left edge.
                                lbl = new XRLabel {
                                                      Location = new Point(pb.Location.X, pb.Location.Y + pb.Height),
                                                      Text = image.Item1,
                                                      WidthF = pb.WidthF,
                                                      TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter
                                                  };

                            }
                            ImagesDetail.Controls.Add(pb);
                            ImagesDetail.Controls.Add(lbl);

                            index++;
                        }


                    }
                    break;
            }
        }
    }
}
