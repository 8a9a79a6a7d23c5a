/*
 * Fills a landscape map report page from a ReportInfo: the map image, the title block labels and a
 * legend built by copying one designer template row per part. The constructor stores a ReportMode,
 * and LoadReportInfo later uses it to pick which loader runs, so the mode has to be set before
 * loading. LoadMapAndLegend fills the labels, then calls FillInLegend and uses the point it
 * returns to move the north arrow and the scale bar below the legend rows. AddBoundLabel adds
 * extra data-bound labels to the detail band on its own.
 */
using System;
using System.Drawing;
using System.Drawing.Printing;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.UI;
using DevExpress.XtraReports;

namespace SELVEREN.Aspect.Desktop.Views
{
    public partial class MapReport8by11 : DevExpress.XtraReports.UI.XtraReport
    {
        /// <summary>
        /// Picks the loader in LoadReportInfo; Default has no branch there, so loading in that mode
        /// fills nothing.
        /// </summary>
        public enum ReportMode
        {
            MapMode,
            ScheduleMode,
            MapAndSchedule,
            Default
        }

        /// <summary>
        /// Read by LoadReportInfo; the parameterless constructor leaves it at the enum's zero
        /// value, MapMode.
        /// </summary>
        public ReportMode reportMode;


        public enum PageOrientation
        {
            Landscape,
            Portrait
        }

        //default is landscape.
        PageOrientation pageOrientation = PageOrientation.Landscape;


        private void PrintingSystem_PageSettingsChanged(object sender, EventArgs e)
        {
        }

        private void PrintingSystem_AfterMarginsChange(object sender, MarginsChangeEventArgs e)
        {
        }


        /// <summary>
        /// The only change it makes is Landscape to Portrait, when the printing system's page
        /// settings are no longer landscape; in every other case the field stays as it is.
        /// </summary>
        private void ChangeReportLayout(object sender)
        {
            if (pageOrientation == PageOrientation.Portrait)
            {
                if (PrintingSystem.PageSettings.Landscape == true)
                    return;
            }
            else
            {//landscape.
                if (PrintingSystem.PageSettings.Landscape == true)
                    return;
                else
                {
                    pageOrientation = PageOrientation.Portrait;
                }
            }




        }


        public MapReport8by11()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The mode is only stored here; the page content is chosen later, when LoadReportInfo
        /// runs.
        /// </summary>
        public MapReport8by11(ReportMode modeName)
        {
            reportMode = modeName;
            pageOrientation = PageOrientation.Landscape;
            InitializeComponent();

            switch (reportMode)
            {
                case ReportMode.MapMode:
                    break;
                case ReportMode.ScheduleMode:
                    break;
                case ReportMode.MapAndSchedule:
                    break;
                case ReportMode.Default:
                    break;
            }
        }

        /// <summary>
        /// ScheduleMode calls LoadSchedule, whose body is empty, and MapAndSchedule ends up in the
        /// same LoadMapAndLegend path as MapMode.
        /// </summary>
        public void LoadReportInfo(ReportInfo reportInfo)
        {
            switch (reportMode)
            {
                case ReportMode.MapMode:
                    {

                        this.LoadMapAndLegend(reportInfo);
                    }
                    break;

                case ReportMode.ScheduleMode:
                    {
                        this.LoadSchedule(reportInfo);
                        return;
                    }
                case ReportMode.MapAndSchedule:
                    {
                        this.LoadMapLegendSchedule(reportInfo);
                    }
                    break;
            }
        }
        private void LoadMapLegendSchedule(ReportInfo reportInfo)
        {
            this.LoadMapAndLegend(reportInfo);

        }
        private void LoadMapAndLegend(ReportInfo reportInfo)
        {
            this.xrPictureBoxMap.Image = reportInfo.ReportMap;
            if (reportInfo.CompanyLogoSource != null)
            {
                // A logo source loads the large footer logo from that URL and also shows the small
                // logo, which the designer keeps hidden.
                xrPictureBoxLogo.ImageUrl = reportInfo.CompanyLogoSource.ToString();
                xrPictureBoxLogoSM.Visible = true;
            }

            xrLabelMapName.Text = reportInfo.MapName;
            this.xrTitle.Text = reportInfo.Title;
            if (!string.IsNullOrEmpty(reportInfo.Notes))
            {
                // Appends after the designer's "Notes:" line, so that heading stays on the first
                // line of the box.
                this.xrNotes.Text += reportInfo.Notes;
            }
            else
            {
                xrNotes.Visible = false;
            }
            this.xrLabelMapAddress.Text = reportInfo.MapAddress;
            string creatorName= string.Format("Created by: {0}", reportInfo.CreatedBy);
            this.xrLabelCreatedBy.Text = creatorName;
            this.xrLabelLegendHeader.Text = reportInfo.MapLegendHeader;
            // Uses the local time at load with the current culture's default format, not a date
            // taken from reportInfo.
            this.xrLabelDateDrawn.Text = DateTime.Now.ToString();
            this.xrLabelSheetSize.Text = "8 1/2 x 11";
            this.xrLabelRevision.Text = string.Format("Revision: {0}", reportInfo.Revision);
            this.xrLabelClientName.Text = string.Format("Client Name: {0}", reportInfo.Client);
            this.xrLabelApprovedBy.Text = string.Format("Approved by: {0}", reportInfo.ApprovedBy);
            this.xrLabelDisclaimer.Text = string.Format("Disclaimer: {0}", reportInfo.Disclaimer);
            Point leftMostPoint = FillInLegend(reportInfo);
            // Example: with 27 legend parts the last row's image sits at Y = 42 + (17*26 + 1) =
            // 485, which becomes 505 here; that is past the arrow's 495, so the arrow moves. With
            // 26 parts the value is 488 and the arrow stays.
            leftMostPoint.Y += 20;// make it not overlap, align it below locally, to separate it from the other items, if not 
            //the north rose overlaps with the first legend item, so adding the alignment to the north rose corrects that.
            int northRoseMaxHeight = leftMostPoint.Y;
            if (northRoseMaxHeight > xrNorthArrow.Location.Y)
            {
                xrNorthArrow.Location = leftMostPoint;
            }

            #region scalebar
            XRPictureBox scaleBarImage = null;
            if (reportInfo.ScaleBarImage != null)
            {
                // Sits 2 units to the right of the north arrow, level with its top, so it moves
                // along with the arrow; 20 units are added to its width.
                scaleBarImage =
                       new XRPictureBox { Image = reportInfo.ScaleBarImage, Location = new Point(xrNorthArrow.Location.X + xrNorthArrow.Width + 2, xrNorthArrow.Location.Y), Size = reportInfo.ScaleBarImage.Size, Padding = xrPictureBox1.Padding };
                scaleBarImage.Size = new Size(scaleBarImage.Size.Width + 20, scaleBarImage.Size.Height);


            }

            if (scaleBarImage != null)
            {
                Detail.Controls.Add(scaleBarImage);
                // Brings it above the legend and map controls already added to the band.
                scaleBarImage.BringToFront();
            }
            #endregion


            Detail.KeepTogether = true;
        }




        /// <summary>
        /// Returns the location of the last legend image; with an empty LegendData it returns the
        /// template's own location, and the template keeps its designer values.
        /// </summary>
        private Point FillInLegend(ReportInfo reportInfo)
        {
            int i = 0;
            // Keeps the detail band at its designer height however many rows are added.
            Detail.CanGrow = false;
            Point leftMostPoint = new Point(xrPictureBox1.Location.X, xrPictureBox1.Location.Y);
            foreach (PartRecord partRecord in reportInfo.LegendData)
            {
                // The first part fills the designer template row; every later part gets a new
                // image and label copied from that template.
                if (i == 0)
                {
                    xrPictureBox1.Image = partRecord.PartImage;
                    xrLabel1.Text = partRecord.PartName;
                    i++;
                    continue;

                }
                XRPictureBox xrPictureBox = new XRPictureBox();
                // Row i is offset by 17*i + 1, so the second part lands at 42 + 18 = 60 and the
                // third at 42 + 35 = 77.
                Point imLoc = new Point(xrPictureBox1.Location.X, xrPictureBox1.Location.Y + (17 * i + 1));
                Detail.Controls.Add(xrPictureBox);
                
                xrPictureBox.Size = xrPictureBox1.Size;
                xrPictureBox.Location = imLoc;
                xrPictureBox.Image = partRecord.PartImage;
                xrPictureBox.Padding = xrPictureBox1.Padding;
                xrPictureBox.Sizing = ImageSizeMode.Squeeze;
                Point labLoc = new Point(xrLabel1.Location.X, xrLabel1.Location.Y + (17 * i + 1));

                var lab = new XRLabel
                {
                    SizeF = xrLabel1.SizeF,
                    Location = labLoc,
                    Font = xrLabel1.Font,
                    Text = partRecord.PartName,
                    Padding = xrLabel1.Padding,
                    StylePriority = { UseFont = xrLabel1.StylePriority.UseFont },
                    WordWrap = xrLabel1.WordWrap,
                    TextAlignment = xrLabel1.TextAlignment

                };

                /* Point is where the mark is located.
                 */
                leftMostPoint = imLoc;
                Detail.Controls.Add(lab);

                i++;
            }
            return leftMostPoint;

        }

        public void AddBoundLabel(string bindingMember, Rectangle bounds)
        {

            var lab = new XRLabel
            {
                Location = bounds.Location,
                Size = bounds.Size
            };
            Detail.Controls.Add(lab);
            // Binds Text to bindingMember on whatever DataSource the report holds when this is
            // called.
            lab.DataBindings.Add("Text", DataSource, bindingMember);
        }


        private void LoadSchedule(ReportInfo reportInfo)
        {
        }

      
    }
}
