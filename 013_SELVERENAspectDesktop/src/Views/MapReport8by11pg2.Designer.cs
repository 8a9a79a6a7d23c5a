namespace SELVEREN.Aspect.Desktop.Views
{
    using System;
    using System.ComponentModel;
    using System.Data;
    using System.Drawing;
    using System.Drawing.Printing;
    using System.Windows.Forms;
    using DevExpress.XtraGrid;
    using DevExpress.XtraGrid.Views.Grid;
    using DevExpress.XtraPrinting;
    using DevExpress.XtraReports.UI;

    public class MapReport8by11pg2 : XtraReport
    {
        private IContainer components;
        private DetailBand Detail;
        private TopMarginBand TopMargin;
        private BottomMarginBand BottomMargin;
        private XRControlStyle xrControlStyle1;
        private FormattingRule formattingRule1;
        private XRControlStyle xrControlStyle2;
        private XRControlStyle xrControlStyle3;
        private XRLabel xrLabel1;
        private XRLabel xrLabelSheetSize;
        private XRLabel xrLabelDisclaimer;
        private XRLabel xrLabelClientName;
        private XRPictureBox xrPictureBox12;
        private XRLabel xrLabelApprovedBy;
        private XRPageInfo xrPageInfo1;
        private XRLabel xrLabelDateDrawn;
        private XRLabel xrLabelRevision;
        private XRLabel xrLabelCreatedBy;
        private XRLabel xrLabelMapName;
        private XRLabel xrLabelMapAddress;
        private PageFooterBand PageFooter;
        private XRLabel xrNotes;
        private XRLabel xrTitle;
        private WinControlContainer winControlContainer1;
        private GridControl gridControl1;
        private GridView gridView1;
        private XRPictureBox xrPictureBoxLogoSM;
        private WinControlContainer winControlContainer2;
        private GridControl gridControl2;
        private GridView gridView2;
        private ReportHeaderBand ReportHeader;

        public MapReport8by11pg2(ReportInfo reportInfo)
        {
            this.InitializeComponent();
            this.LoadReportInfo(reportInfo);
        }


        public void LoadReportInfo(ReportInfo reportInfo)
        {
            this.xrLabelMapName.Text = reportInfo.MapName;
            this.xrLabelMapAddress.Text = reportInfo.MapAddress;

            if (reportInfo.CompanyLogoSource != null)
            {
                this.xrPictureBox12.ImageUrl = reportInfo.CompanyLogoSource.ToString();
                this.xrPictureBoxLogoSM.Visible = true;
            }

            this.xrLabelMapAddress.Text = reportInfo.MapAddress;
            if (!string.IsNullOrEmpty(reportInfo.Notes))
            {
                this.xrNotes.Text = "Notes:" + '\n' + reportInfo.Notes;
            }
            else
            {
                this.xrNotes.Visible = false;
            }
            this.xrTitle.Text = reportInfo.Title;
            string str = string.Format("{0}", "Created by: " + reportInfo.CreatedBy);
            this.xrLabelCreatedBy.Text = str;
            this.xrLabelDateDrawn.Text = DateTime.Now.ToString();
            this.xrLabelSheetSize.Text = "8 1/2 x 11";
            this.xrLabelRevision.Text = string.Format("{0}", "Revision: " + reportInfo.Revision);
            this.xrLabelClientName.Text = string.Format("{0}", "Client Name: " + reportInfo.Client);
            this.xrLabelApprovedBy.Text = string.Format("{0}", "Approved by: " + reportInfo.ApprovedBy);
            this.xrLabelDisclaimer.Text = string.Format("{0}", "Disclaimer: " + reportInfo.Disclaimer);
        }

        public void LoadData(DataTable data, DataTable headers)
        {
            this.gridControl1.DataSource = data;
            this.gridControl2.DataSource = headers;
            this.gridView1.CalcRowHeight += GridView1CalcRowHeight;
        }


        private void GridView1CalcRowHeight(object sender, RowHeightEventArgs e)
        {
            var field = gridView1.GetRow(e.RowHandle) as System.Data.DataRowView;

            var totalColumns = field == null ? 0 : field.DataView.Table.Columns.Count;

            const int TOTALWIDTH = 1080;

            if (totalColumns == 0)
                return;

            var ColumnWidth = TOTALWIDTH / totalColumns;


            int numDataLines = 1; //initialize this variable here to 1
            int numberLinesPerColumn;

            if (field != null)
                foreach (object ob in field.Row.ItemArray)
                {
                    if (ob is string)
                    {
                        var tempo = ob as string;

                        numberLinesPerColumn =
                            (int)Math.Ceiling(tempo.Length * 9 / (float)ColumnWidth);

                        if (((tempo.Length * 9) > ColumnWidth) && numberLinesPerColumn > numDataLines)
                        {
                            numDataLines = numberLinesPerColumn;
                            e.RowHeight = (9) * numberLinesPerColumn + 10;
                        }
                    }

                }
        }

        public void SetTotalCost(double totalCost)
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            var resources = new ComponentResourceManager(typeof(MapReport8by11pg2));
            this.Detail = new DetailBand();
            this.winControlContainer1 = new WinControlContainer();
            this.gridControl1 = new GridControl();
            this.gridView1 = new GridView();
            this.xrLabelSheetSize = new XRLabel();
            this.xrLabelDisclaimer = new XRLabel();
            this.xrLabelClientName = new XRLabel();
            this.xrPictureBox12 = new XRPictureBox();
            this.xrLabelApprovedBy = new XRLabel();
            this.xrPageInfo1 = new XRPageInfo();
            this.xrLabelDateDrawn = new XRLabel();
            this.xrLabelRevision = new XRLabel();
            this.xrLabelCreatedBy = new XRLabel();
            this.xrLabelMapName = new XRLabel();
            this.xrLabelMapAddress = new XRLabel();
            this.TopMargin = new TopMarginBand();
            this.BottomMargin = new BottomMarginBand();
            this.xrControlStyle1 = new XRControlStyle();
            this.formattingRule1 = new FormattingRule();
            this.xrControlStyle2 = new XRControlStyle();
            this.xrControlStyle3 = new XRControlStyle();
            this.winControlContainer2 = new WinControlContainer();
            this.gridControl2 = new GridControl();
            this.gridView2 = new GridView();
            this.xrLabel1 = new XRLabel();
            this.PageFooter = new PageFooterBand();
            this.xrPictureBoxLogoSM = new XRPictureBox();
            this.xrTitle = new XRLabel();
            this.xrNotes = new XRLabel();
            this.ReportHeader = new ReportHeaderBand();
            ((System.ComponentModel.ISupportInitialize)(this.gridControl1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridControl2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            // 
            // Detail
            // 
            this.Detail.Controls.AddRange(new XRControl[] {
            this.winControlContainer1});
            this.Detail.HeightF = 268.7501F;
            this.Detail.Name = "Detail";
            this.Detail.Padding = new PaddingInfo(0, 0, 0, 0, 100F);
            this.Detail.TextAlignment = TextAlignment.TopLeft;
            // 
            // winControlContainer1
            // 
            this.winControlContainer1.LocationFloat = new DevExpress.Utils.PointFloat(0F, 0F);
            this.winControlContainer1.Name = "winControlContainer1";
            this.winControlContainer1.SizeF = new System.Drawing.SizeF(417F, 208F);
            this.winControlContainer1.WinControl = this.gridControl1;
            // 
            // gridControl1
            // 
            this.gridControl1.Location = new System.Drawing.Point(0, 0);
            this.gridControl1.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Office2003;
            this.gridControl1.LookAndFeel.UseWindowsXPTheme = true;
            this.gridControl1.MainView = this.gridView1;
            this.gridControl1.Name = "gridControl1";
            this.gridControl1.Size = new System.Drawing.Size(400, 200);
            this.gridControl1.TabIndex = 0;
            this.gridControl1.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.gridView1});
            // 
            // gridView1
            // 
            this.gridView1.AppearancePrint.EvenRow.BackColor = System.Drawing.Color.White;
            this.gridView1.AppearancePrint.EvenRow.Options.UseBackColor = true;
            this.gridView1.AppearancePrint.EvenRow.Options.UseTextOptions = true;
            this.gridView1.AppearancePrint.EvenRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            this.gridView1.AppearancePrint.FilterPanel.Options.UseTextOptions = true;
            this.gridView1.AppearancePrint.FilterPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            this.gridView1.AppearancePrint.FooterPanel.Options.UseTextOptions = true;
            this.gridView1.AppearancePrint.FooterPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            this.gridView1.AppearancePrint.GroupFooter.Options.UseTextOptions = true;
            this.gridView1.AppearancePrint.GroupFooter.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            this.gridView1.AppearancePrint.GroupRow.Options.UseTextOptions = true;
            this.gridView1.AppearancePrint.GroupRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            this.gridView1.AppearancePrint.HeaderPanel.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.gridView1.AppearancePrint.HeaderPanel.Options.UseFont = true;
            this.gridView1.AppearancePrint.HeaderPanel.Options.UseTextOptions = true;
            this.gridView1.AppearancePrint.HeaderPanel.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;
            this.gridView1.AppearancePrint.HeaderPanel.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center;
            this.gridView1.AppearancePrint.HeaderPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            this.gridView1.AppearancePrint.Lines.Options.UseTextOptions = true;
            this.gridView1.AppearancePrint.Lines.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            this.gridView1.AppearancePrint.OddRow.BackColor = System.Drawing.Color.WhiteSmoke;
            this.gridView1.AppearancePrint.OddRow.Options.UseBackColor = true;
            this.gridView1.AppearancePrint.OddRow.Options.UseTextOptions = true;
            this.gridView1.AppearancePrint.OddRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            this.gridView1.AppearancePrint.Preview.Options.UseTextOptions = true;
            this.gridView1.AppearancePrint.Preview.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            this.gridView1.AppearancePrint.Row.Options.UseTextOptions = true;
            this.gridView1.AppearancePrint.Row.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            this.gridView1.GridControl = this.gridControl1;
            this.gridView1.Name = "gridView1";
            this.gridView1.OptionsPrint.EnableAppearanceEvenRow = true;
            this.gridView1.OptionsPrint.EnableAppearanceOddRow = true;
            this.gridView1.OptionsPrint.PrintHeader = false;
            this.gridView1.OptionsPrint.UsePrintStyles = true;
            this.gridView1.OptionsSelection.EnableAppearanceFocusedCell = false;
            this.gridView1.OptionsSelection.EnableAppearanceFocusedRow = false;
            // 
            // xrLabelSheetSize
            // 
            this.xrLabelSheetSize.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.xrLabelSheetSize.LocationFloat = new DevExpress.Utils.PointFloat(526.3394F, 170.047F);
            this.xrLabelSheetSize.Name = "xrLabelSheetSize";
            this.xrLabelSheetSize.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelSheetSize.SizeF = new System.Drawing.SizeF(241.427F, 18.16754F);
            this.xrLabelSheetSize.StylePriority.UseBorders = false;
            this.xrLabelSheetSize.Text = "Sheet Size:";
            // 
            // xrLabelDisclaimer
            // 
            this.xrLabelDisclaimer.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.xrLabelDisclaimer.LocationFloat = new DevExpress.Utils.PointFloat(526.3387F, 151.8794F);
            this.xrLabelDisclaimer.Name = "xrLabelDisclaimer";
            this.xrLabelDisclaimer.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelDisclaimer.SizeF = new System.Drawing.SizeF(498.7036F, 18.16754F);
            this.xrLabelDisclaimer.StylePriority.UseBorders = false;
            this.xrLabelDisclaimer.Text = "Disclaimer:";
            // 
            // xrLabelClientName
            // 
            this.xrLabelClientName.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.xrLabelClientName.LocationFloat = new DevExpress.Utils.PointFloat(526.3388F, 97.37676F);
            this.xrLabelClientName.Name = "xrLabelClientName";
            this.xrLabelClientName.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelClientName.SizeF = new System.Drawing.SizeF(498.7034F, 18.16754F);
            this.xrLabelClientName.StylePriority.UseBorders = false;
            this.xrLabelClientName.Text = "Client name:";
            // 
            // xrPictureBox12
            // 
            this.xrPictureBox12.Image = ((Image)(resources.GetObject("xrPictureBox12.Image")));
            this.xrPictureBox12.LocationFloat = new DevExpress.Utils.PointFloat(258.6312F, 61.04162F);
            this.xrPictureBox12.Name = "xrPictureBox12";
            this.xrPictureBox12.SizeF = new System.Drawing.SizeF(267.7075F, 127.1729F);
            this.xrPictureBox12.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
            // 
            // xrLabelApprovedBy
            // 
            this.xrLabelApprovedBy.Borders = DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.xrLabelApprovedBy.LocationFloat = new DevExpress.Utils.PointFloat(767.766F, 133.7118F);
            this.xrLabelApprovedBy.Name = "xrLabelApprovedBy";
            this.xrLabelApprovedBy.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelApprovedBy.SizeF = new System.Drawing.SizeF(257.2766F, 18.16754F);
            this.xrLabelApprovedBy.StylePriority.UseBorders = false;
            this.xrLabelApprovedBy.Text = "Approved by:";
            // 
            // xrPageInfo1
            // 
            this.xrPageInfo1.Borders = DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.xrPageInfo1.LocationFloat = new DevExpress.Utils.PointFloat(767.766F, 170.047F);
            this.xrPageInfo1.Name = "xrPageInfo1";
            this.xrPageInfo1.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrPageInfo1.SizeF = new System.Drawing.SizeF(257.2765F, 18.16748F);
            this.xrPageInfo1.StylePriority.UseBorders = false;
            // 
            // xrLabelDateDrawn
            // 
            this.xrLabelDateDrawn.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.xrLabelDateDrawn.LocationFloat = new DevExpress.Utils.PointFloat(526.3387F, 115.5443F);
            this.xrLabelDateDrawn.Name = "xrLabelDateDrawn";
            this.xrLabelDateDrawn.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelDateDrawn.SizeF = new System.Drawing.SizeF(241.427F, 18.16754F);
            this.xrLabelDateDrawn.StylePriority.UseBorders = false;
            this.xrLabelDateDrawn.Text = "Date Drawn:";
            // 
            // xrLabelRevision
            // 
            this.xrLabelRevision.Borders = DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.xrLabelRevision.LocationFloat = new DevExpress.Utils.PointFloat(767.7659F, 115.5443F);
            this.xrLabelRevision.Name = "xrLabelRevision";
            this.xrLabelRevision.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelRevision.SizeF = new System.Drawing.SizeF(257.2764F, 18.16754F);
            this.xrLabelRevision.StylePriority.UseBorders = false;
            this.xrLabelRevision.Text = "Revision:";
            // 
            // xrLabelCreatedBy
            // 
            this.xrLabelCreatedBy.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.xrLabelCreatedBy.LocationFloat = new DevExpress.Utils.PointFloat(526.3388F, 133.7118F);
            this.xrLabelCreatedBy.Name = "xrLabelCreatedBy";
            this.xrLabelCreatedBy.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelCreatedBy.SizeF = new System.Drawing.SizeF(241.427F, 18.16754F);
            this.xrLabelCreatedBy.StylePriority.UseBorders = false;
            this.xrLabelCreatedBy.Text = "Created by:";
            // 
            // xrLabelMapName
            // 
            this.xrLabelMapName.Borders = DevExpress.XtraPrinting.BorderSide.All;
            this.xrLabelMapName.Font = new System.Drawing.Font("Times New Roman", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.xrLabelMapName.LocationFloat = new DevExpress.Utils.PointFloat(526.3395F, 61.04164F);
            this.xrLabelMapName.Name = "xrLabelMapName";
            this.xrLabelMapName.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelMapName.SizeF = new System.Drawing.SizeF(498.7033F, 18.16748F);
            this.xrLabelMapName.StylePriority.UseBorders = false;
            this.xrLabelMapName.StylePriority.UseFont = false;
            this.xrLabelMapName.StylePriority.UseTextAlignment = false;
            this.xrLabelMapName.Text = "Project:";
            this.xrLabelMapName.TextAlignment = TextAlignment.BottomLeft;
            // 
            // xrLabelMapAddress
            // 
            this.xrLabelMapAddress.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.xrLabelMapAddress.LocationFloat = new DevExpress.Utils.PointFloat(526.3388F, 79.2092F);
            this.xrLabelMapAddress.Name = "xrLabelMapAddress";
            this.xrLabelMapAddress.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelMapAddress.SizeF = new System.Drawing.SizeF(498.7034F, 18.16754F);
            this.xrLabelMapAddress.StylePriority.UseBorders = false;
            this.xrLabelMapAddress.Text = "Map Address:";
            // 
            // TopMargin
            // 
            this.TopMargin.HeightF = 15F;
            this.TopMargin.Name = "TopMargin";
            this.TopMargin.Padding = new PaddingInfo(0, 0, 0, 0, 100F);
            this.TopMargin.TextAlignment = TextAlignment.TopLeft;
            // 
            // BottomMargin
            // 
            this.BottomMargin.HeightF = 27.58051F;
            this.BottomMargin.Name = "BottomMargin";
            this.BottomMargin.Padding = new PaddingInfo(0, 0, 0, 0, 100F);
            this.BottomMargin.TextAlignment = TextAlignment.TopLeft;
            // 
            // xrControlStyle1
            // 
            this.xrControlStyle1.Name = "xrControlStyle1";
            this.xrControlStyle1.Padding = new PaddingInfo(0, 0, 0, 0, 100F);
            // 
            // formattingRule1
            // 
            this.formattingRule1.Name = "formattingRule1";
            // 
            // xrControlStyle2
            // 
            this.xrControlStyle2.BackColor = System.Drawing.Color.Gainsboro;
            this.xrControlStyle2.BorderColor = System.Drawing.Color.Gray;
            this.xrControlStyle2.Borders = DevExpress.XtraPrinting.BorderSide.All;
            this.xrControlStyle2.Name = "xrControlStyle2";
            this.xrControlStyle2.Padding = new PaddingInfo(0, 0, 0, 0, 100F);
            // 
            // xrControlStyle3
            // 
            this.xrControlStyle3.BackColor = System.Drawing.Color.Gainsboro;
            this.xrControlStyle3.Name = "xrControlStyle3";
            this.xrControlStyle3.Padding = new PaddingInfo(0, 0, 0, 0, 100F);
            // 
            // winControlContainer2
            // 
            this.winControlContainer2.LocationFloat = new DevExpress.Utils.PointFloat(0F, 23F);
            this.winControlContainer2.Name = "winControlContainer2";
            this.winControlContainer2.SizeF = new System.Drawing.SizeF(100F, 23F);
            this.winControlContainer2.WinControl = this.gridControl2;
            // 
            // gridControl2
            // 
            this.gridControl2.Location = new System.Drawing.Point(0, 0);
            this.gridControl2.MainView = this.gridView2;
            this.gridControl2.Name = "gridControl2";
            this.gridControl2.Size = new System.Drawing.Size(96, 22);
            this.gridControl2.TabIndex = 1;
            this.gridControl2.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.gridView2});
            // 
            // gridView2
            // 
            this.gridView2.AppearancePrint.HeaderPanel.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gridView2.AppearancePrint.HeaderPanel.Options.UseFont = true;
            this.gridView2.GridControl = this.gridControl2;
            this.gridView2.Name = "gridView2";
            this.gridView2.OptionsPrint.UsePrintStyles = true;
            // 
            // xrLabel1
            // 
            this.xrLabel1.Font = new System.Drawing.Font("Times New Roman", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.xrLabel1.LocationFloat = new DevExpress.Utils.PointFloat(9.999998F, 0F);
            this.xrLabel1.Name = "xrLabel1";
            this.xrLabel1.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabel1.SizeF = new System.Drawing.SizeF(556.25F, 23.00001F);
            this.xrLabel1.StylePriority.UseFont = false;
            this.xrLabel1.Text = "Parts List Summary";
            // 
            // PageFooter
            // 
            this.PageFooter.Controls.AddRange(new XRControl[] {
            this.xrPictureBoxLogoSM,
            this.xrTitle,
            this.xrNotes,
            this.xrLabelClientName,
            this.xrLabelMapName,
            this.xrLabelCreatedBy,
            this.xrLabelRevision,
            this.xrLabelDateDrawn,
            this.xrPageInfo1,
            this.xrLabelApprovedBy,
            this.xrPictureBox12,
            this.xrLabelMapAddress,
            this.xrLabelDisclaimer,
            this.xrLabelSheetSize});
            this.PageFooter.HeightF = 196.2163F;
            this.PageFooter.Name = "PageFooter";
            // 
            // xrPictureBoxLogoSM
            // 
            this.xrPictureBoxLogoSM.Image = ((System.Drawing.Image)(resources.GetObject("xrPictureBoxLogoSM.Image")));
            this.xrPictureBoxLogoSM.LocationFloat = new DevExpress.Utils.PointFloat(858.3759F, 0.6249745F);
            this.xrPictureBoxLogoSM.Name = "xrPictureBoxLogoSM";
            this.xrPictureBoxLogoSM.SizeF = new System.Drawing.SizeF(166.6667F, 60.41667F);
            this.xrPictureBoxLogoSM.Sizing = DevExpress.XtraPrinting.ImageSizeMode.ZoomImage;
            this.xrPictureBoxLogoSM.Visible = false;
            // 
            // xrTitle
            // 
            this.xrTitle.Borders = DevExpress.XtraPrinting.BorderSide.None;
            this.xrTitle.Font = new System.Drawing.Font("Times New Roman", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.xrTitle.LocationFloat = new DevExpress.Utils.PointFloat(9.999998F, 0F);
            this.xrTitle.Name = "xrTitle";
            this.xrTitle.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrTitle.SizeF = new System.Drawing.SizeF(848.3759F, 35.87581F);
            this.xrTitle.StylePriority.UseBorders = false;
            this.xrTitle.StylePriority.UseFont = false;
            this.xrTitle.StylePriority.UseTextAlignment = false;
            this.xrTitle.Text = "Title:";
            this.xrTitle.TextAlignment = TextAlignment.BottomLeft;
            // 
            // xrNotes
            // 
            this.xrNotes.Borders = DevExpress.XtraPrinting.BorderSide.All;
            this.xrNotes.CanGrow = false;
            this.xrNotes.LocationFloat = new DevExpress.Utils.PointFloat(9.999998F, 61.04164F);
            this.xrNotes.Multiline = true;
            this.xrNotes.Name = "xrNotes";
            this.xrNotes.Padding = new PaddingInfo(2, 2, 0, 0, 100F);
            this.xrNotes.SizeF = new System.Drawing.SizeF(248.6312F, 127.1729F);
            this.xrNotes.StylePriority.UseBorders = false;
            this.xrNotes.Text = "Notes:";
            // 
            // ReportHeader
            // 
            this.ReportHeader.Controls.AddRange(new XRControl[] {
            this.xrLabel1,
            this.winControlContainer2});
            this.ReportHeader.HeightF = 46F;
            this.ReportHeader.Name = "ReportHeader";
            // 
            // MapReport8by11pg2
            // 
            this.Bands.AddRange(new Band[] {
            this.Detail,
            this.TopMargin,
            this.BottomMargin,
            this.PageFooter,
            this.ReportHeader});
            this.FormattingRuleSheet.AddRange(new FormattingRule[] {
            this.formattingRule1});
            this.Landscape = true;
            this.Margins = new Margins(18, 10, 15, 28);
            this.PageHeight = 850;
            this.PageWidth = 1100;
            this.StyleSheet.AddRange(new XRControlStyle[] {
            this.xrControlStyle1,
            this.xrControlStyle2,
            this.xrControlStyle3});
            this.Version = "10.2";
            ((System.ComponentModel.ISupportInitialize)(this.gridControl1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridControl2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();

        }
    }
}
