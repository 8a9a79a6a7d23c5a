#pragma warning disable 1591

namespace SELVEREN.Aspect.Desktop.Views {
    using System;
    using System.Drawing;
    using DevExpress.XtraReports.UI;
    using DevExpress.XtraPrinting;
    
    
    /// <summary>
    /// MapReport11by17 
    /// </summary>
    public class MapReport11by17 : DevExpress.XtraReports.UI.XtraReport {
        private System.ComponentModel.IContainer components = null;
        
        private DevExpress.XtraReports.UI.DetailBand Detail;
        
        private DevExpress.XtraReports.UI.TopMarginBand TopMargin;
        
        private DevExpress.XtraReports.UI.BottomMarginBand BottomMargin;
        
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBoxMap;
        
        private DevExpress.XtraReports.UI.XRLabel xrLabelDisclaimer;
        
        private DevExpress.XtraReports.UI.XRPageInfo xrPageInfo1;
        
        private DevExpress.XtraReports.UI.XRLabel xrLabelSheetSize;
        
        private DevExpress.XtraReports.UI.XRLabel xrLabelApprovedBy;
        
        private DevExpress.XtraReports.UI.XRLabel xrLabelClientName;
        
        private DevExpress.XtraReports.UI.XRLabel xrLabelDateDrawn;
        
        private DevExpress.XtraReports.UI.XRLabel xrLabelRevision;
        
        private DevExpress.XtraReports.UI.XRLabel xrLabelCreatedBy;
        
        private DevExpress.XtraReports.UI.XRLabel xrLabelMapName;
        
        private DevExpress.XtraReports.UI.XRLabel xrLabelMapAddress;
        
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBox1;
        
        private DevExpress.XtraReports.UI.XRLabel xrLabelLegendHeader;
        
        private DevExpress.XtraReports.UI.XRLabel xrLabel1;
        
        private DevExpress.XtraReports.UI.XRLabel xrNotes;
        
        private DevExpress.XtraReports.UI.XRLabel xrTitle;
        
        private DevExpress.XtraReports.UI.XRPictureBox xrNorthArrow;
        
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBox2;
        
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBoxCompanyLogo;
        
        private DevExpress.XtraReports.UI.PageFooterBand PageFooter;
        
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if ((disposing && (this.components != null))) {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }
        
        #region Designer generated code
        
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MapReport11by17));
            this.Detail = new DevExpress.XtraReports.UI.DetailBand();
            this.xrNorthArrow = new DevExpress.XtraReports.UI.XRPictureBox();
            this.xrLabel1 = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelLegendHeader = new DevExpress.XtraReports.UI.XRLabel();
            this.xrPictureBox1 = new DevExpress.XtraReports.UI.XRPictureBox();
            this.xrPictureBoxMap = new DevExpress.XtraReports.UI.XRPictureBox();
            this.xrPictureBoxCompanyLogo = new DevExpress.XtraReports.UI.XRPictureBox();
            this.xrPictureBox2 = new DevExpress.XtraReports.UI.XRPictureBox();
            this.xrNotes = new DevExpress.XtraReports.UI.XRLabel();
            this.xrTitle = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelDisclaimer = new DevExpress.XtraReports.UI.XRLabel();
            this.xrPageInfo1 = new DevExpress.XtraReports.UI.XRPageInfo();
            this.xrLabelSheetSize = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelApprovedBy = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelClientName = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelDateDrawn = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelRevision = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelCreatedBy = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelMapName = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelMapAddress = new DevExpress.XtraReports.UI.XRLabel();
            this.TopMargin = new DevExpress.XtraReports.UI.TopMarginBand();
            this.BottomMargin = new DevExpress.XtraReports.UI.BottomMarginBand();
            this.PageFooter = new DevExpress.XtraReports.UI.PageFooterBand();
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            this.Detail.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.xrNorthArrow,
            this.xrLabel1,
            this.xrLabelLegendHeader,
            this.xrPictureBox1,
            this.xrPictureBoxMap});
            this.Detail.HeightF = 891.3064F;
            this.Detail.KeepTogether = true;
            this.Detail.KeepTogetherWithDetailReports = true;
            this.Detail.Name = "Detail";
            this.Detail.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            this.Detail.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopCenter;
            // 
            // xrNorthArrow
            // 
            this.xrNorthArrow.Image = ((System.Drawing.Image)(resources.GetObject("xrNorthArrow.Image")));
            this.xrNorthArrow.KeepTogether = false;
            this.xrNorthArrow.LocationFloat = new DevExpress.Utils.PointFloat(1418F, 772F);
            this.xrNorthArrow.Name = "xrNorthArrow";
            this.xrNorthArrow.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            this.xrNorthArrow.SizeF = new System.Drawing.SizeF(24F, 48F);
            this.xrNorthArrow.Sizing = DevExpress.XtraPrinting.ImageSizeMode.ZoomImage;
            this.xrNorthArrow.StylePriority.UsePadding = false;
            // 
            // xrLabel1
            // 
            this.xrLabel1.LocationFloat = new DevExpress.Utils.PointFloat(1442.519F, 40F);
            this.xrLabel1.Name = "xrLabel1";
            this.xrLabel1.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabel1.SizeF = new System.Drawing.SizeF(203.0007F, 16F);
            this.xrLabel1.StylePriority.UseTextAlignment = false;
            this.xrLabel1.Text = "xrLabel1";
            this.xrLabel1.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleLeft;
            this.xrLabel1.WordWrap = false;
            // 
            // xrLabelLegendHeader
            // 
            this.xrLabelLegendHeader.CanGrow = false;
            this.xrLabelLegendHeader.CanShrink = true;
            this.xrLabelLegendHeader.Font = new System.Drawing.Font("Times New Roman", 11.25F, System.Drawing.FontStyle.Bold);
            this.xrLabelLegendHeader.LocationFloat = new DevExpress.Utils.PointFloat(1421.649F, 7.999992F);
            this.xrLabelLegendHeader.Multiline = true;
            this.xrLabelLegendHeader.Name = "xrLabelLegendHeader";
            this.xrLabelLegendHeader.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelLegendHeader.SizeF = new System.Drawing.SizeF(223.8707F, 20F);
            this.xrLabelLegendHeader.StylePriority.UseFont = false;
            this.xrLabelLegendHeader.Text = "xrLabelLegendHeader";
            // 
            // xrPictureBox1
            // 
            this.xrPictureBox1.KeepTogether = false;
            this.xrPictureBox1.LocationFloat = new DevExpress.Utils.PointFloat(1421.519F, 40F);
            this.xrPictureBox1.Name = "xrPictureBox1";
            this.xrPictureBox1.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            this.xrPictureBox1.SizeF = new System.Drawing.SizeF(16F, 16F);
            this.xrPictureBox1.Sizing = DevExpress.XtraPrinting.ImageSizeMode.ZoomImage;
            this.xrPictureBox1.StylePriority.UsePadding = false;
            // 
            // xrPictureBoxMap
            // 
            this.xrPictureBoxMap.LocationFloat = new DevExpress.Utils.PointFloat(0F, 0F);
            this.xrPictureBoxMap.Name = "xrPictureBoxMap";
            this.xrPictureBoxMap.SizeF = new System.Drawing.SizeF(1413.519F, 886.1667F);
            this.xrPictureBoxMap.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
            // 
            // xrPictureBoxCompanyLogo
            // 
            this.xrPictureBoxCompanyLogo.Image = ((System.Drawing.Image)(resources.GetObject("xrPictureBoxCompanyLogo.Image")));
            this.xrPictureBoxCompanyLogo.LocationFloat = new DevExpress.Utils.PointFloat(887.0974F, 0F);
            this.xrPictureBoxCompanyLogo.Name = "xrPictureBoxCompanyLogo";
            this.xrPictureBoxCompanyLogo.SizeF = new System.Drawing.SizeF(256.2469F, 127.1753F);
            this.xrPictureBoxCompanyLogo.Sizing = DevExpress.XtraPrinting.ImageSizeMode.ZoomImage;
            // 
            // xrPictureBox2
            // 
            this.xrPictureBox2.Image = ((System.Drawing.Image)(resources.GetObject("xrPictureBox2.Image")));
            this.xrPictureBox2.LocationFloat = new DevExpress.Utils.PointFloat(8.958404F, 52.16484F);
            this.xrPictureBox2.Name = "xrPictureBox2";
            this.xrPictureBox2.SizeF = new System.Drawing.SizeF(160.4167F, 72.67542F);
            this.xrPictureBox2.Sizing = DevExpress.XtraPrinting.ImageSizeMode.StretchImage;
            this.xrPictureBox2.Visible = false;
            // 
            // xrNotes
            // 
            this.xrNotes.AnchorVertical = ((DevExpress.XtraReports.UI.VerticalAnchorStyles)((DevExpress.XtraReports.UI.VerticalAnchorStyles.Top | DevExpress.XtraReports.UI.VerticalAnchorStyles.Bottom)));
            this.xrNotes.Borders = ((DevExpress.XtraPrinting.BorderSide)((((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top) 
            | DevExpress.XtraPrinting.BorderSide.Right) 
            | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrNotes.CanGrow = false;
            this.xrNotes.Font = new System.Drawing.Font("Times New Roman", 9.75F);
            this.xrNotes.KeepTogether = true;
            this.xrNotes.LocationFloat = new DevExpress.Utils.PointFloat(169.3751F, 34.00002F);
            this.xrNotes.Multiline = true;
            this.xrNotes.Name = "xrNotes";
            this.xrNotes.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrNotes.SizeF = new System.Drawing.SizeF(717.7223F, 90F);
            this.xrNotes.StylePriority.UseBorders = false;
            this.xrNotes.StylePriority.UseFont = false;
            this.xrNotes.StylePriority.UseTextAlignment = false;
            this.xrNotes.Text = "Notes:\r\n";
            this.xrNotes.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopCenter;
            // 
            // xrTitle
            // 
            this.xrTitle.Borders = DevExpress.XtraPrinting.BorderSide.None;
            this.xrTitle.CanGrow = false;
            this.xrTitle.Font = new System.Drawing.Font("Times New Roman", 18F, System.Drawing.FontStyle.Bold);
            this.xrTitle.LocationFloat = new DevExpress.Utils.PointFloat(8.95834F, 0F);
            this.xrTitle.Name = "xrTitle";
            this.xrTitle.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrTitle.SizeF = new System.Drawing.SizeF(878.1391F, 34F);
            this.xrTitle.StylePriority.UseBorders = false;
            this.xrTitle.StylePriority.UseFont = false;
            this.xrTitle.StylePriority.UseTextAlignment = false;
            this.xrTitle.Text = "Title";
            this.xrTitle.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopCenter;
            // 
            // xrLabelDisclaimer
            // 
            this.xrLabelDisclaimer.Borders = ((DevExpress.XtraPrinting.BorderSide)((((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top) 
            | DevExpress.XtraPrinting.BorderSide.Right) 
            | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelDisclaimer.CanGrow = false;
            this.xrLabelDisclaimer.LocationFloat = new DevExpress.Utils.PointFloat(1143.347F, 90.08942F);
            this.xrLabelDisclaimer.Name = "xrLabelDisclaimer";
            this.xrLabelDisclaimer.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelDisclaimer.SizeF = new System.Drawing.SizeF(507.4852F, 18.16754F);
            this.xrLabelDisclaimer.StylePriority.UseBorders = false;
            this.xrLabelDisclaimer.Text = "Disclaimer:";
            // 
            // xrPageInfo1
            // 
            this.xrPageInfo1.Borders = ((DevExpress.XtraPrinting.BorderSide)(((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top) 
            | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrPageInfo1.LocationFloat = new DevExpress.Utils.PointFloat(1386.774F, 108.257F);
            this.xrPageInfo1.Name = "xrPageInfo1";
            this.xrPageInfo1.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrPageInfo1.SizeF = new System.Drawing.SizeF(264.0582F, 18.16748F);
            this.xrPageInfo1.StylePriority.UseBorders = false;
            // 
            // xrLabelSheetSize
            // 
            this.xrLabelSheetSize.Borders = ((DevExpress.XtraPrinting.BorderSide)(((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top) 
            | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelSheetSize.CanGrow = false;
            this.xrLabelSheetSize.LocationFloat = new DevExpress.Utils.PointFloat(1143.344F, 108.257F);
            this.xrLabelSheetSize.Name = "xrLabelSheetSize";
            this.xrLabelSheetSize.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelSheetSize.SizeF = new System.Drawing.SizeF(243.43F, 18.17F);
            this.xrLabelSheetSize.StylePriority.UseBorders = false;
            this.xrLabelSheetSize.Text = "Sheet Size:";
            // 
            // xrLabelApprovedBy
            // 
            this.xrLabelApprovedBy.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelApprovedBy.CanGrow = false;
            this.xrLabelApprovedBy.LocationFloat = new DevExpress.Utils.PointFloat(1386.774F, 71.91938F);
            this.xrLabelApprovedBy.Name = "xrLabelApprovedBy";
            this.xrLabelApprovedBy.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelApprovedBy.SizeF = new System.Drawing.SizeF(264.0582F, 18.16754F);
            this.xrLabelApprovedBy.StylePriority.UseBorders = false;
            this.xrLabelApprovedBy.Text = "Approved by:";
            // 
            // xrLabelClientName
            // 
            this.xrLabelClientName.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelClientName.CanGrow = false;
            this.xrLabelClientName.LocationFloat = new DevExpress.Utils.PointFloat(1143.344F, 35.58426F);
            this.xrLabelClientName.Name = "xrLabelClientName";
            this.xrLabelClientName.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelClientName.SizeF = new System.Drawing.SizeF(507.4851F, 18.16752F);
            this.xrLabelClientName.StylePriority.UseBorders = false;
            this.xrLabelClientName.Text = "Client name:";
            // 
            // xrLabelDateDrawn
            // 
            this.xrLabelDateDrawn.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelDateDrawn.LocationFloat = new DevExpress.Utils.PointFloat(1143.344F, 53.75156F);
            this.xrLabelDateDrawn.Name = "xrLabelDateDrawn";
            this.xrLabelDateDrawn.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelDateDrawn.SizeF = new System.Drawing.SizeF(243.4272F, 18.16754F);
            this.xrLabelDateDrawn.StylePriority.UseBorders = false;
            this.xrLabelDateDrawn.Text = "Date Drawn:";
            // 
            // xrLabelRevision
            // 
            this.xrLabelRevision.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelRevision.CanGrow = false;
            this.xrLabelRevision.LocationFloat = new DevExpress.Utils.PointFloat(1386.774F, 53.75156F);
            this.xrLabelRevision.Name = "xrLabelRevision";
            this.xrLabelRevision.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelRevision.SizeF = new System.Drawing.SizeF(264.0582F, 18.16754F);
            this.xrLabelRevision.StylePriority.UseBorders = false;
            this.xrLabelRevision.Text = "Revision:";
            // 
            // xrLabelCreatedBy
            // 
            this.xrLabelCreatedBy.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelCreatedBy.CanGrow = false;
            this.xrLabelCreatedBy.LocationFloat = new DevExpress.Utils.PointFloat(1143.344F, 71.91938F);
            this.xrLabelCreatedBy.Name = "xrLabelCreatedBy";
            this.xrLabelCreatedBy.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelCreatedBy.SizeF = new System.Drawing.SizeF(243.43F, 18.17F);
            this.xrLabelCreatedBy.StylePriority.UseBorders = false;
            this.xrLabelCreatedBy.Text = "Created by:";
            // 
            // xrLabelMapName
            // 
            this.xrLabelMapName.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelMapName.CanGrow = false;
            this.xrLabelMapName.Font = new System.Drawing.Font("Times New Roman", 12F, System.Drawing.FontStyle.Bold);
            this.xrLabelMapName.LocationFloat = new DevExpress.Utils.PointFloat(1143.344F, 0F);
            this.xrLabelMapName.Name = "xrLabelMapName";
            this.xrLabelMapName.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelMapName.SizeF = new System.Drawing.SizeF(507.4883F, 17.4167F);
            this.xrLabelMapName.StylePriority.UseBorders = false;
            this.xrLabelMapName.StylePriority.UseFont = false;
            this.xrLabelMapName.StylePriority.UseTextAlignment = false;
            this.xrLabelMapName.Text = "Project:";
            this.xrLabelMapName.TextAlignment = DevExpress.XtraPrinting.TextAlignment.BottomCenter;
            // 
            // xrLabelMapAddress
            // 
            this.xrLabelMapAddress.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelMapAddress.CanGrow = false;
            this.xrLabelMapAddress.LocationFloat = new DevExpress.Utils.PointFloat(1143.344F, 17.4167F);
            this.xrLabelMapAddress.Name = "xrLabelMapAddress";
            this.xrLabelMapAddress.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelMapAddress.SizeF = new System.Drawing.SizeF(507.4851F, 18.16752F);
            this.xrLabelMapAddress.StylePriority.UseBorders = false;
            this.xrLabelMapAddress.Text = "Map Address:";
            // 
            // TopMargin
            // 
            this.TopMargin.HeightF = 15F;
            this.TopMargin.Name = "TopMargin";
            this.TopMargin.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            this.TopMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopCenter;
            // 
            // BottomMargin
            // 
            this.BottomMargin.HeightF = 15F;
            this.BottomMargin.Name = "BottomMargin";
            this.BottomMargin.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            this.BottomMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopCenter;
            // 
            // PageFooter
            // 
            this.PageFooter.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.xrNotes,
            this.xrLabelMapName,
            this.xrLabelCreatedBy,
            this.xrLabelRevision,
            this.xrLabelDateDrawn,
            this.xrLabelClientName,
            this.xrLabelApprovedBy,
            this.xrLabelSheetSize,
            this.xrPageInfo1,
            this.xrLabelDisclaimer,
            this.xrTitle,
            this.xrLabelMapAddress,
            this.xrPictureBoxCompanyLogo,
            this.xrPictureBox2});
            this.PageFooter.HeightF = 131.3419F;
            this.PageFooter.Name = "PageFooter";
            // 
            // MapReport11by17
            // 
            this.Bands.AddRange(new DevExpress.XtraReports.UI.Band[] {
            this.Detail,
            this.TopMargin,
            this.BottomMargin,
            this.PageFooter});
            this.Landscape = true;
            this.Margins = new System.Drawing.Printing.Margins(16, 19, 15, 15);
            this.PageWidth = 1700;
            this.PaperKind = System.Drawing.Printing.PaperKind.Standard11x17;
            this.Version = "12.2";
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();

        }
        #endregion
        
        public MapReport11by17() {
            this.InitializeComponent();            
        }

        private void PrintingSystem_PageSettingsChanged(object sender, EventArgs e) {
        }

        private void PrintingSystem_AfterMarginsChange(object sender, MarginsChangeEventArgs e) {
        }

        private void ChangeReportLayout(object sender) {
            if (pageOrientation == PageOrientation.Portrait) {
                if (PrintingSystem.PageSettings.Landscape) return;
            } else {
                if (!PrintingSystem.PageSettings.Landscape) {
                    pageOrientation = PageOrientation.Portrait;
                }
            }
        }

        public enum PageOrientation { Landscape, Portrait }

        public enum ReportMode { MapMode, ScheduleMode, MapAndSchedule, Default }
        public ReportMode reportMode;
        private PageOrientation pageOrientation;

        public MapReport11by17(ReportMode modeName) {
            pageOrientation = PageOrientation.Landscape;
            this.InitializeComponent();
            reportMode = modeName; 
        }

        public void LoadReportInfo(ReportInfo reportInfo) {

            switch (reportMode) {
            case ReportMode.MapMode:
                LoadMapAndLegend(reportInfo);
                break;
            case ReportMode.MapAndSchedule:
                LoadMapLegendSchedule(reportInfo);
                break;
            case ReportMode.Default:
            case ReportMode.ScheduleMode:
                break;
            default:
                return;
            }
        }

        private void LoadMapLegendSchedule(ReportInfo reportInfo) {
             LoadMapAndLegend(reportInfo);
        }

        private void LoadMapAndLegend(ReportInfo reportInfo) {
            xrPictureBoxMap.Image = reportInfo.ReportMap;
            if (reportInfo.CompanyLogoSource != null) {
                xrPictureBoxCompanyLogo.ImageUrl =
                    reportInfo.CompanyLogoSource.ToString();
                xrPictureBox2.Visible = true;
            } else {
                xrNotes.Location = new System.Drawing.Point(xrPictureBox2.Location.X, xrNotes.Location.Y);
            }
            xrLabelMapName.Text = reportInfo.MapName;
            xrTitle.Text = reportInfo.Title;
            if (!string.IsNullOrEmpty(reportInfo.Notes)) {
                xrNotes.Text += reportInfo.Notes;
            } else {
                xrNotes.Visible = false;
            }
            xrLabelMapAddress.Text = reportInfo.MapAddress;
            var s = String.Format("Created by: {0}", reportInfo.CreatedBy);
            xrLabelCreatedBy.Text = s;
            xrLabelLegendHeader.Text = reportInfo.MapLegendHeader;
            xrLabelDateDrawn.Text = System.DateTime.Now.ToString();
            xrLabelSheetSize.Text = "11 x 17";
            xrLabelRevision.Text = String.Format("Revision: {0}", reportInfo.Revision);
            xrLabelClientName.Text = String.Format("Client Name: {0}", reportInfo.Client);
            xrLabelApprovedBy.Text = String.Format("Approved by: {0}", reportInfo.ApprovedBy);
            xrLabelDisclaimer.Text = String.Format("Disclaimer: {0}", reportInfo.Disclaimer);
            var lastPoint = FillInLegend(reportInfo);
            lastPoint.Y += 20;
            var currentPoint = lastPoint.Y;
            if (currentPoint > xrNorthArrow.Location.Y) {
                xrNorthArrow.Location = lastPoint;
            }
            var scaleBarPicBox = new DevExpress.XtraReports.UI.XRPictureBox();
            scaleBarPicBox.Image = reportInfo.ScaleBarImage;
            scaleBarPicBox.Location = new System.Drawing.Point(xrNorthArrow.Location.X, xrNorthArrow.Location.Y + xrNorthArrow.Height + 2);
            scaleBarPicBox.Size = reportInfo.ScaleBarImage.Size;
            scaleBarPicBox.Padding = new DevExpress.XtraPrinting.PaddingInfo(0f);
            scaleBarPicBox.SnapLineMargin = new PaddingInfo(0f);
            var picBox = scaleBarPicBox;
            picBox.Size = new System.Drawing.Size(picBox.Size.Width + 15, picBox.Size.Height);
            Detail.Controls.Add(picBox);
            picBox.BringToFront();
            Detail.KeepTogether = true;
        }

        private System.Drawing.Point FillInLegend(ReportInfo reportInfo) {
            var legendRowCounter = 0;
            var currentPoint = new System.Drawing.Point(xrPictureBox1.Location.X, xrPictureBox1.Location.Y);
            foreach (PartRecord legendInfo in reportInfo.LegendData) {
                if (legendRowCounter == 0) {
                    xrPictureBox1.Image = legendInfo.PartImage;
                    xrLabel1.Text = legendInfo.PartName;
                } else {
                    var newPoint = new System.Drawing.Point(xrPictureBox1.Location.X,
                        xrPictureBox1.Location.Y + 17 * legendRowCounter + 1);

                    var newPicBox = new DevExpress.XtraReports.UI.XRPictureBox();
                    Detail.Controls.Add(newPicBox);
                    newPicBox.Size = xrPictureBox1.Size;
                    newPicBox.Location = newPoint;
                    newPicBox.Image = legendInfo.PartImage;
                    newPicBox.Padding = xrPictureBox1.Padding;
                    newPicBox.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;

                    var newLabelPoint = new System.Drawing.Point(xrLabel1.Location.X,
                        xrLabel1.Location.Y + 17 * legendRowCounter + 1);

                    var newLabel = new DevExpress.XtraReports.UI.XRLabel();
                    Detail.Controls.Add(newLabel);
                    newLabel.SizeF = xrLabel1.SizeF;
                    newLabel.Location = newLabelPoint;
                    newLabel.Font = xrLabel1.Font;
                    newLabel.Text = legendInfo.PartName;
                    newLabel.Padding = xrLabel1.Padding;
                    newLabel.StylePriority.UseFont = xrLabel1.StylePriority.UseFont;
                    newLabel.WordWrap = xrLabel1.WordWrap;
                    newLabel.TextAlignment = xrLabel1.TextAlignment;
                    currentPoint = newPoint;
                }
                legendRowCounter++;
            }
            return currentPoint;
        }
    }
}

#pragma warning restore 1591
