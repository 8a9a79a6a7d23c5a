namespace SELVEREN.Aspect.Desktop.Views
{
    partial class MapReport8by11
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Designer generated code

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MapReport8by11));
            this.Detail = new DevExpress.XtraReports.UI.DetailBand();
            this.xrNorthArrow = new DevExpress.XtraReports.UI.XRPictureBox();
            this.xrLabel1 = new DevExpress.XtraReports.UI.XRLabel();
            this.xrPictureBox1 = new DevExpress.XtraReports.UI.XRPictureBox();
            this.xrPictureBoxMap = new DevExpress.XtraReports.UI.XRPictureBox();
            this.xrLabelLegendHeader = new DevExpress.XtraReports.UI.XRLabel();
            this.xrNotes = new DevExpress.XtraReports.UI.XRLabel();
            this.xrTitle = new DevExpress.XtraReports.UI.XRLabel();
            this.xrPictureBoxLogo = new DevExpress.XtraReports.UI.XRPictureBox();
            this.xrLabelApprovedBy = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelClientName = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelSheetSize = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelDisclaimer = new DevExpress.XtraReports.UI.XRLabel();
            this.xrPageInfo1 = new DevExpress.XtraReports.UI.XRPageInfo();
            this.xrLabelMapName = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelMapAddress = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelCreatedBy = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelDateDrawn = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelRevision = new DevExpress.XtraReports.UI.XRLabel();
            this.TopMargin = new DevExpress.XtraReports.UI.TopMarginBand();
            this.BottomMargin = new DevExpress.XtraReports.UI.BottomMarginBand();
            this.PageFooter = new DevExpress.XtraReports.UI.PageFooterBand();
            this.xrPictureBoxLogoSM = new DevExpress.XtraReports.UI.XRPictureBox();
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            // 
            // Detail
            // 
            this.Detail.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.xrNorthArrow,
            this.xrLabel1,
            this.xrPictureBox1,
            this.xrPictureBoxMap,
            this.xrLabelLegendHeader});
            this.Detail.HeightF = 643.5071F;
            this.Detail.KeepTogether = true;
            this.Detail.KeepTogetherWithDetailReports = true;
            this.Detail.LockedInUserDesigner = true;
            this.Detail.MultiColumn.Layout = DevExpress.XtraPrinting.ColumnLayout.AcrossThenDown;
            this.Detail.Name = "Detail";
            this.Detail.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 2, 2, 100F);
            this.Detail.StylePriority.UsePadding = false;
            this.Detail.StylePriority.UseTextAlignment = false;
            this.Detail.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft;
            // 
            // xrNorthArrow
            // 
            this.xrNorthArrow.Image = ((System.Drawing.Image)(resources.GetObject("xrNorthArrow.Image")));
            this.xrNorthArrow.KeepTogether = false;
            this.xrNorthArrow.LocationFloat = new DevExpress.Utils.PointFloat(786.8275F, 495F);
            this.xrNorthArrow.Name = "xrNorthArrow";
            this.xrNorthArrow.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            this.xrNorthArrow.SizeF = new System.Drawing.SizeF(24F, 48F);
            this.xrNorthArrow.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
            this.xrNorthArrow.StylePriority.UsePadding = false;
            // 
            // xrLabel1
            // 
            this.xrLabel1.LocationFloat = new DevExpress.Utils.PointFloat(808.3751F, 42F);
            this.xrLabel1.Name = "xrLabel1";
            this.xrLabel1.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabel1.SizeF = new System.Drawing.SizeF(256.6252F, 16F);
            this.xrLabel1.StylePriority.UseTextAlignment = false;
            this.xrLabel1.Text = "xrLabel1";
            this.xrLabel1.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleLeft;
            this.xrLabel1.WordWrap = false;
            // 
            // xrPictureBox1
            // 
            this.xrPictureBox1.KeepTogether = false;
            this.xrPictureBox1.LocationFloat = new DevExpress.Utils.PointFloat(786.8273F, 42F);
            this.xrPictureBox1.Name = "xrPictureBox1";
            this.xrPictureBox1.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            this.xrPictureBox1.SizeF = new System.Drawing.SizeF(16F, 16F);
            this.xrPictureBox1.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
            this.xrPictureBox1.StylePriority.UsePadding = false;
            // 
            // xrPictureBoxMap
            // 
            this.xrPictureBoxMap.LocationFloat = new DevExpress.Utils.PointFloat(8F, 8.000009F);
            this.xrPictureBoxMap.Name = "xrPictureBoxMap";
            this.xrPictureBoxMap.SizeF = new System.Drawing.SizeF(778.827F, 563.4583F);
            this.xrPictureBoxMap.Sizing = DevExpress.XtraPrinting.ImageSizeMode.CenterImage;
            // 
            // xrLabelLegendHeader
            // 
            this.xrLabelLegendHeader.CanGrow = false;
            this.xrLabelLegendHeader.CanShrink = true;
            this.xrLabelLegendHeader.Font = new System.Drawing.Font("Times New Roman", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.xrLabelLegendHeader.LocationFloat = new DevExpress.Utils.PointFloat(786.8275F, 7F);
            this.xrLabelLegendHeader.Multiline = true;
            this.xrLabelLegendHeader.Name = "xrLabelLegendHeader";
            this.xrLabelLegendHeader.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelLegendHeader.SizeF = new System.Drawing.SizeF(278.1725F, 20F);
            this.xrLabelLegendHeader.StylePriority.UseFont = false;
            this.xrLabelLegendHeader.StylePriority.UseTextAlignment = false;
            this.xrLabelLegendHeader.Text = "xrLabelLegendHeader";
            this.xrLabelLegendHeader.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleLeft;
            // 
            // xrNotes
            // 
            this.xrNotes.Borders = DevExpress.XtraPrinting.BorderSide.All;
            this.xrNotes.LocationFloat = new DevExpress.Utils.PointFloat(10.00001F, 61.24713F);
            this.xrNotes.Multiline = true;
            this.xrNotes.Name = "xrNotes";
            this.xrNotes.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrNotes.SizeF = new System.Drawing.SizeF(253.1087F, 127.1729F);
            this.xrNotes.StylePriority.UseBorders = false;
            this.xrNotes.Text = "Notes:\r\n";
            // 
            // xrTitle
            // 
            this.xrTitle.Borders = DevExpress.XtraPrinting.BorderSide.None;
            this.xrTitle.CanGrow = false;
            this.xrTitle.Font = new System.Drawing.Font("Times New Roman", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.xrTitle.LocationFloat = new DevExpress.Utils.PointFloat(10.00001F, 0F);
            this.xrTitle.Name = "xrTitle";
            this.xrTitle.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrTitle.SizeF = new System.Drawing.SizeF(738.29F, 60F);
            this.xrTitle.StylePriority.UseBorders = false;
            this.xrTitle.StylePriority.UseFont = false;
            this.xrTitle.StylePriority.UseTextAlignment = false;
            this.xrTitle.Text = "Title";
            this.xrTitle.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft;
            // 
            // xrPictureBoxLogo
            // 
            this.xrPictureBoxLogo.Image = ((System.Drawing.Image)(resources.GetObject("xrPictureBoxLogo.Image")));
            this.xrPictureBoxLogo.LocationFloat = new DevExpress.Utils.PointFloat(266F, 61.24718F);
            this.xrPictureBoxLogo.Name = "xrPictureBoxLogo";
            this.xrPictureBoxLogo.SizeF = new System.Drawing.SizeF(267.7083F, 127.1729F);
            this.xrPictureBoxLogo.Sizing = DevExpress.XtraPrinting.ImageSizeMode.ZoomImage;
            // 
            // xrLabelApprovedBy
            // 
            this.xrLabelApprovedBy.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelApprovedBy.LocationFloat = new DevExpress.Utils.PointFloat(786.827F, 133.9227F);
            this.xrLabelApprovedBy.Name = "xrLabelApprovedBy";
            this.xrLabelApprovedBy.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelApprovedBy.SizeF = new System.Drawing.SizeF(257.2766F, 18.16754F);
            this.xrLabelApprovedBy.StylePriority.UseBorders = false;
            this.xrLabelApprovedBy.Text = "Approved by:";
            // 
            // xrLabelClientName
            // 
            this.xrLabelClientName.Borders = ((DevExpress.XtraPrinting.BorderSide)(((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right) 
            | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelClientName.LocationFloat = new DevExpress.Utils.PointFloat(545.4003F, 97.58758F);
            this.xrLabelClientName.Name = "xrLabelClientName";
            this.xrLabelClientName.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelClientName.SizeF = new System.Drawing.SizeF(498.7034F, 18.16754F);
            this.xrLabelClientName.StylePriority.UseBorders = false;
            this.xrLabelClientName.Text = "Client name:";
            // 
            // xrLabelSheetSize
            // 
            this.xrLabelSheetSize.Borders = ((DevExpress.XtraPrinting.BorderSide)(((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right) 
            | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelSheetSize.LocationFloat = new DevExpress.Utils.PointFloat(545.4F, 170.2577F);
            this.xrLabelSheetSize.Name = "xrLabelSheetSize";
            this.xrLabelSheetSize.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelSheetSize.SizeF = new System.Drawing.SizeF(241.427F, 18.16754F);
            this.xrLabelSheetSize.StylePriority.UseBorders = false;
            this.xrLabelSheetSize.Text = "Sheet Size:";
            // 
            // xrLabelDisclaimer
            // 
            this.xrLabelDisclaimer.Borders = ((DevExpress.XtraPrinting.BorderSide)(((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right) 
            | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelDisclaimer.LocationFloat = new DevExpress.Utils.PointFloat(545.4036F, 152.0903F);
            this.xrLabelDisclaimer.Name = "xrLabelDisclaimer";
            this.xrLabelDisclaimer.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelDisclaimer.SizeF = new System.Drawing.SizeF(498.7036F, 18.16754F);
            this.xrLabelDisclaimer.StylePriority.UseBorders = false;
            this.xrLabelDisclaimer.Text = "Disclaimer:";
            // 
            // xrPageInfo1
            // 
            this.xrPageInfo1.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrPageInfo1.LocationFloat = new DevExpress.Utils.PointFloat(786.8271F, 170.2578F);
            this.xrPageInfo1.Name = "xrPageInfo1";
            this.xrPageInfo1.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrPageInfo1.SizeF = new System.Drawing.SizeF(257.2734F, 18.16747F);
            this.xrPageInfo1.StylePriority.UseBorders = false;
            // 
            // xrLabelMapName
            // 
            this.xrLabelMapName.Borders = DevExpress.XtraPrinting.BorderSide.All;
            this.xrLabelMapName.Font = new System.Drawing.Font("Times New Roman", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.xrLabelMapName.LocationFloat = new DevExpress.Utils.PointFloat(545.4005F, 60.42002F);
            this.xrLabelMapName.LockedInUserDesigner = true;
            this.xrLabelMapName.Name = "xrLabelMapName";
            this.xrLabelMapName.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelMapName.SizeF = new System.Drawing.SizeF(498.7F, 19F);
            this.xrLabelMapName.StylePriority.UseBorders = false;
            this.xrLabelMapName.StylePriority.UseFont = false;
            this.xrLabelMapName.StylePriority.UseTextAlignment = false;
            this.xrLabelMapName.Text = "Project:";
            this.xrLabelMapName.TextAlignment = DevExpress.XtraPrinting.TextAlignment.BottomLeft;
            // 
            // xrLabelMapAddress
            // 
            this.xrLabelMapAddress.Borders = ((DevExpress.XtraPrinting.BorderSide)(((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right) 
            | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelMapAddress.LocationFloat = new DevExpress.Utils.PointFloat(545.4036F, 79.42001F);
            this.xrLabelMapAddress.Name = "xrLabelMapAddress";
            this.xrLabelMapAddress.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelMapAddress.SizeF = new System.Drawing.SizeF(498.7034F, 18.16754F);
            this.xrLabelMapAddress.StylePriority.UseBorders = false;
            this.xrLabelMapAddress.Text = "Map Address:";
            // 
            // xrLabelCreatedBy
            // 
            this.xrLabelCreatedBy.Borders = ((DevExpress.XtraPrinting.BorderSide)(((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right) 
            | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelCreatedBy.LocationFloat = new DevExpress.Utils.PointFloat(545.4003F, 133.9227F);
            this.xrLabelCreatedBy.Name = "xrLabelCreatedBy";
            this.xrLabelCreatedBy.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelCreatedBy.SizeF = new System.Drawing.SizeF(241.427F, 18.16754F);
            this.xrLabelCreatedBy.StylePriority.UseBorders = false;
            this.xrLabelCreatedBy.Text = "Created by:";
            // 
            // xrLabelDateDrawn
            // 
            this.xrLabelDateDrawn.Borders = ((DevExpress.XtraPrinting.BorderSide)(((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right) 
            | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelDateDrawn.LocationFloat = new DevExpress.Utils.PointFloat(545.4005F, 115.7551F);
            this.xrLabelDateDrawn.Name = "xrLabelDateDrawn";
            this.xrLabelDateDrawn.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelDateDrawn.SizeF = new System.Drawing.SizeF(241.427F, 18.16754F);
            this.xrLabelDateDrawn.StylePriority.UseBorders = false;
            this.xrLabelDateDrawn.Text = "Date Drawn:";
            // 
            // xrLabelRevision
            // 
            this.xrLabelRevision.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom)));
            this.xrLabelRevision.LocationFloat = new DevExpress.Utils.PointFloat(786.8275F, 115.7551F);
            this.xrLabelRevision.Name = "xrLabelRevision";
            this.xrLabelRevision.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelRevision.SizeF = new System.Drawing.SizeF(257.2796F, 18.16754F);
            this.xrLabelRevision.StylePriority.UseBorders = false;
            this.xrLabelRevision.Text = "Revision:";
            // 
            // TopMargin
            // 
            this.TopMargin.HeightF = 9.458335F;
            this.TopMargin.Name = "TopMargin";
            this.TopMargin.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            this.TopMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft;
            // 
            // BottomMargin
            // 
            this.BottomMargin.HeightF = 18.04167F;
            this.BottomMargin.Name = "BottomMargin";
            this.BottomMargin.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            this.BottomMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft;
            // 
            // PageFooter
            // 
            this.PageFooter.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.xrPictureBoxLogoSM,
            this.xrPictureBoxLogo,
            this.xrLabelDateDrawn,
            this.xrLabelCreatedBy,
            this.xrLabelMapAddress,
            this.xrLabelMapName,
            this.xrPageInfo1,
            this.xrLabelDisclaimer,
            this.xrLabelSheetSize,
            this.xrLabelClientName,
            this.xrLabelApprovedBy,
            this.xrLabelRevision,
            this.xrNotes,
            this.xrTitle});
            this.PageFooter.HeightF = 189.0608F;
            this.PageFooter.Name = "PageFooter";
            // 
            // xrPictureBoxLogoSM
            // 
            this.xrPictureBoxLogoSM.Image = ((System.Drawing.Image)(resources.GetObject("xrPictureBoxLogoSM.Image")));
            this.xrPictureBoxLogoSM.LocationFloat = new DevExpress.Utils.PointFloat(848.2672F, 2F);
            this.xrPictureBoxLogoSM.Name = "xrPictureBoxLogoSM";
            this.xrPictureBoxLogoSM.SizeF = new System.Drawing.SizeF(195.8334F, 54F);
            this.xrPictureBoxLogoSM.Sizing = DevExpress.XtraPrinting.ImageSizeMode.ZoomImage;
            this.xrPictureBoxLogoSM.Visible = false;
            // 
            // MapReport8by11
            // 
            this.Bands.AddRange(new DevExpress.XtraReports.UI.Band[] {
            this.Detail,
            this.TopMargin,
            this.BottomMargin,
            this.PageFooter});
            this.Landscape = true;
            this.Margins = new System.Drawing.Printing.Margins(10, 15, 9, 18);
            this.PageHeight = 850;
            this.PageWidth = 1100;
            this.Version = "12.2";
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();

        }

        #endregion

        private DevExpress.XtraReports.UI.DetailBand Detail;
        private DevExpress.XtraReports.UI.TopMarginBand TopMargin;
        private DevExpress.XtraReports.UI.BottomMarginBand BottomMargin;
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBoxMap;
        private DevExpress.XtraReports.UI.XRLabel xrLabelLegendHeader;
        private DevExpress.XtraReports.UI.XRLabel xrLabel1;
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBox1;
        private DevExpress.XtraReports.UI.XRLabel xrLabelApprovedBy;
        private DevExpress.XtraReports.UI.XRLabel xrLabelClientName;
        private DevExpress.XtraReports.UI.XRLabel xrLabelSheetSize;
        private DevExpress.XtraReports.UI.XRLabel xrLabelDisclaimer;
        private DevExpress.XtraReports.UI.XRPageInfo xrPageInfo1;
        private DevExpress.XtraReports.UI.XRLabel xrLabelMapName;
        private DevExpress.XtraReports.UI.XRLabel xrLabelMapAddress;
        private DevExpress.XtraReports.UI.XRLabel xrLabelCreatedBy;
        private DevExpress.XtraReports.UI.XRLabel xrLabelDateDrawn;
        private DevExpress.XtraReports.UI.XRLabel xrLabelRevision;
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBoxLogo;
        private DevExpress.XtraReports.UI.XRLabel xrTitle;
        private DevExpress.XtraReports.UI.XRLabel xrNotes;
        private DevExpress.XtraReports.UI.PageFooterBand PageFooter;
        private DevExpress.XtraReports.UI.XRPictureBox xrNorthArrow;
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBoxLogoSM;
    }
}
