/*
 * Fills an 11x17 landscape report from a ReportInfo and two data tables. The constructor builds
 * the layout and then copies the report info into the title, notes and footer labels. LoadData
 * binds the body and header grids and attaches a row-height handler, so data appears only after a
 * LoadData call. That handler sizes each body row from the length of its longest wrapping string.
 */
#pragma warning disable 1591

namespace SELVEREN.Aspect.Desktop.Views {
    using System;
    using System.Data;
    using System.Drawing.Printing;
    using DevExpress.XtraGrid.Views.Grid;
    using DevExpress.XtraReports.UI;

    public partial class MapReport11by17pg2 : XtraReport {

        public MapReport11by17pg2(ReportInfo reportInfo) {
            InitializeComponent();
            LoadReportInfo(reportInfo);
        }

        public void LoadReportInfo(ReportInfo reportInfo) {
            xrLabelMapName.Text = reportInfo.MapName;

            // The small logo is shown only when a logo source exists; otherwise the notes box
            // moves into the logo's left-edge slot.
            if (reportInfo.CompanyLogoSource != null) {
                xrPictureBox12.ImageUrl = reportInfo.CompanyLogoSource.ToString();

                this.xrPictureBoxLogoSmall.Visible = true;
            } else {
                xrNotes.Location = xrPictureBoxLogoSmall.Location;
            }

            xrLabelMapAddress.Text = reportInfo.MapAddress;

            // Empty or null notes hide the notes box rather than print a bare heading.
            if (!String.IsNullOrEmpty(reportInfo.Notes))
                xrNotes.Text = "Notes:\n" + reportInfo.Notes;
            else
                xrNotes.Visible = false;

            xrTitle.Text = reportInfo.Title;

            string createdString = String.Format("Created by: {0}", reportInfo.CreatedBy);
            xrLabelCreatedBy.Text = createdString;

            // The drawn date is the time the report is filled, not a value from ReportInfo.
            xrLabelDateDrawn.Text = System.DateTime.Now.ToString();
            xrLabelSheetSize.Text = "11 x 17";
            xrLabelRevision.Text = String.Format("Revision: {0}", reportInfo.Revision);
            xrLabelClientName.Text = String.Format("Client Name: {0}", reportInfo.Client);
            xrLabelApprovedBy.Text = String.Format("Approved by: {0}", reportInfo.ApprovedBy);
            xrLabelDisclaimer.Text = String.Format("Disclaimer: {0}", reportInfo.Disclaimer);
        }

        public void LoadData(DataTable data, DataTable headers) {
            this.gridControl1.DataSource = data;

            this.headerGridControl.DataSource = headers;

            this.gridView1.CalcRowHeight += this.GridView1CalcRowHeight;
        }

        private void GridView1CalcRowHeight(object sender, RowHeightEventArgs e) {
            var row = gridView1.GetRow(e.RowHandle) as DataRowView;
            if (row != null) {
                int columnCount = row.DataView.Table.Columns.Count;

                if (columnCount == 0)
                    return;

                // The printable width of 1685 is split evenly across the columns, so 5 columns
                // give 337 units each.
                int sectionWidth = 1685 / columnCount;

                int max = 1;

                foreach (object o in row.Row.ItemArray) {
                    if (o is string) {
                        // This assumes about 9 units per character: 100 characters in a 337
                        // section give ceil(900/337) = 3 lines, so a height of 9*3+10 = 37. Rows
                        // with no overflowing string keep their default height.
                        var height = (int)Math.Ceiling(((string)o).Length * 9f / sectionWidth);

                        if (((string)o).Length * 9f > sectionWidth && height > max) {
                            max = height;
                            e.RowHeight = (9 * height) + 10;

                        }
                    }
                }
            }
        }

        public void SetTotalCost(double totalCost) {
        }
    }
}
