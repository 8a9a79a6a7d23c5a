using System.Drawing;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Desktop.Views {
    partial class MapReport8by11pg3 {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MapReport8by11pg3));
            this.ImagesDetail = new DevExpress.XtraReports.UI.DetailBand();
            this.TopMargin = new DevExpress.XtraReports.UI.TopMarginBand();
            this.BottomMargin = new DevExpress.XtraReports.UI.BottomMarginBand();
            this.PageFooter = new DevExpress.XtraReports.UI.PageFooterBand();
            this.xrPictureBoxLogoSM = new DevExpress.XtraReports.UI.XRPictureBox();
            this.xrTitle = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelRevision = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelDateDrawn = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelCreatedBy = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelClientName = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelMapName = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelDisclaimer = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelSheetSize = new DevExpress.XtraReports.UI.XRLabel();
            this.xrLabelMapAddress = new DevExpress.XtraReports.UI.XRLabel();
            this.xrPageInfo1 = new DevExpress.XtraReports.UI.XRPageInfo();
            this.xrLabelApprovedBy = new DevExpress.XtraReports.UI.XRLabel();
            this.xrNotes = new DevExpress.XtraReports.UI.XRLabel();
            this.xrPictureBox12 = new DevExpress.XtraReports.UI.XRPictureBox();
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            // 
            // ImagesDetail
            // 
            this.ImagesDetail.HeightF = 104F;
            this.ImagesDetail.Name = "ImagesDetail";
            // 
            // TopMargin
            // 
            this.TopMargin.HeightF = 20F;
            this.TopMargin.Name = "TopMargin";
            this.TopMargin.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            this.TopMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            // 
            // BottomMargin
            // 
            this.BottomMargin.HeightF = 18.33337F;
            this.BottomMargin.Name = "BottomMargin";
            this.BottomMargin.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            this.BottomMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            // 
            // PageFooter
            // 
            this.PageFooter.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.xrPictureBoxLogoSM,
            this.xrTitle,
            this.xrLabelRevision,
            this.xrLabelDateDrawn,
            this.xrLabelCreatedBy,
            this.xrLabelClientName,
            this.xrLabelMapName,
            this.xrLabelDisclaimer,
            this.xrLabelSheetSize,
            this.xrLabelMapAddress,
            this.xrPageInfo1,
            this.xrLabelApprovedBy,
            this.xrNotes,
            this.xrPictureBox12});
            this.PageFooter.HeightF = 198.75F;
            this.PageFooter.Name = "PageFooter";
            // 
            // xrPictureBoxLogoSM
            // 
            this.xrPictureBoxLogoSM.Image = ((System.Drawing.Image)(resources.GetObject("xrPictureBoxLogoSM.Image")));
            this.xrPictureBoxLogoSM.LocationFloat = new DevExpress.Utils.PointFloat(846.7817F, 0F);
            this.xrPictureBoxLogoSM.Name = "xrPictureBoxLogoSM";
            this.xrPictureBoxLogoSM.SizeF = new System.Drawing.SizeF(166.6667F, 60.41667F);
            this.xrPictureBoxLogoSM.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
            this.xrPictureBoxLogoSM.Visible = false;
            // 
            // xrTitle
            // 
            this.xrTitle.Borders = DevExpress.XtraPrinting.BorderSide.None;
            this.xrTitle.Font = new System.Drawing.Font("Times New Roman", 18F, System.Drawing.FontStyle.Bold);
            this.xrTitle.LocationFloat = new DevExpress.Utils.PointFloat(0F, 0F);
            this.xrTitle.Name = "xrTitle";
            this.xrTitle.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrTitle.SizeF = new System.Drawing.SizeF(503.2868F, 35.87581F);
            this.xrTitle.StylePriority.UseBorders = false;
            this.xrTitle.StylePriority.UseFont = false;
            this.xrTitle.StylePriority.UseTextAlignment = false;
            this.xrTitle.Text = "Title:";
            this.xrTitle.TextAlignment = DevExpress.XtraPrinting.TextAlignment.BottomLeft;
            // 
            // xrLabelRevision
            // 
            this.xrLabelRevision.Borders = DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right;
            this.xrLabelRevision.LocationFloat = new DevExpress.Utils.PointFloat(756.1725F, 115.038F);
            this.xrLabelRevision.Name = "xrLabelRevision";
            this.xrLabelRevision.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelRevision.SizeF = new System.Drawing.SizeF(257.2764F, 18.16754F);
            this.xrLabelRevision.StylePriority.UseBorders = false;
            this.xrLabelRevision.Text = "Revision:";
            // 
            // xrLabelDateDrawn
            // 
            this.xrLabelDateDrawn.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right;
            this.xrLabelDateDrawn.LocationFloat = new DevExpress.Utils.PointFloat(514.7454F, 115.038F);
            this.xrLabelDateDrawn.Name = "xrLabelDateDrawn";
            this.xrLabelDateDrawn.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelDateDrawn.SizeF = new System.Drawing.SizeF(241.427F, 18.16754F);
            this.xrLabelDateDrawn.StylePriority.UseBorders = false;
            this.xrLabelDateDrawn.Text = "Date Drawn:";
            // 
            // xrLabelCreatedBy
            // 
            this.xrLabelCreatedBy.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right;
            this.xrLabelCreatedBy.LocationFloat = new DevExpress.Utils.PointFloat(514.7454F, 133.2055F);
            this.xrLabelCreatedBy.Name = "xrLabelCreatedBy";
            this.xrLabelCreatedBy.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelCreatedBy.SizeF = new System.Drawing.SizeF(241.427F, 18.16754F);
            this.xrLabelCreatedBy.StylePriority.UseBorders = false;
            this.xrLabelCreatedBy.Text = "Created by:";
            // 
            // xrLabelClientName
            // 
            this.xrLabelClientName.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right;
            this.xrLabelClientName.LocationFloat = new DevExpress.Utils.PointFloat(514.7455F, 96.87051F);
            this.xrLabelClientName.Name = "xrLabelClientName";
            this.xrLabelClientName.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelClientName.SizeF = new System.Drawing.SizeF(498.7034F, 18.16754F);
            this.xrLabelClientName.StylePriority.UseBorders = false;
            this.xrLabelClientName.Text = "Client name:";
            // 
            // xrLabelMapName
            // 
            this.xrLabelMapName.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.xrLabelMapName.Font = new System.Drawing.Font("Times New Roman", 12F, System.Drawing.FontStyle.Bold);
            this.xrLabelMapName.LocationFloat = new DevExpress.Utils.PointFloat(514.7454F, 60.53546F);
            this.xrLabelMapName.Name = "xrLabelMapName";
            this.xrLabelMapName.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelMapName.SizeF = new System.Drawing.SizeF(498.7033F, 18.16748F);
            this.xrLabelMapName.StylePriority.UseBorders = false;
            this.xrLabelMapName.StylePriority.UseFont = false;
            this.xrLabelMapName.StylePriority.UseTextAlignment = false;
            this.xrLabelMapName.Text = "Project:";
            this.xrLabelMapName.TextAlignment = DevExpress.XtraPrinting.TextAlignment.BottomLeft;
            // 
            // xrLabelDisclaimer
            // 
            this.xrLabelDisclaimer.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right;
            this.xrLabelDisclaimer.LocationFloat = new DevExpress.Utils.PointFloat(514.7454F, 151.3731F);
            this.xrLabelDisclaimer.Name = "xrLabelDisclaimer";
            this.xrLabelDisclaimer.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelDisclaimer.SizeF = new System.Drawing.SizeF(498.7036F, 18.16754F);
            this.xrLabelDisclaimer.StylePriority.UseBorders = false;
            this.xrLabelDisclaimer.Text = "Disclaimer:";
            // 
            // xrLabelSheetSize
            // 
            this.xrLabelSheetSize.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right;
            this.xrLabelSheetSize.LocationFloat = new DevExpress.Utils.PointFloat(514.7454F, 169.5408F);
            this.xrLabelSheetSize.Name = "xrLabelSheetSize";
            this.xrLabelSheetSize.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelSheetSize.SizeF = new System.Drawing.SizeF(241.427F, 18.16754F);
            this.xrLabelSheetSize.StylePriority.UseBorders = false;
            this.xrLabelSheetSize.Text = "Sheet Size:";
            // 
            // xrLabelMapAddress
            // 
            this.xrLabelMapAddress.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right;
            this.xrLabelMapAddress.LocationFloat = new DevExpress.Utils.PointFloat(514.7454F, 78.70296F);
            this.xrLabelMapAddress.Name = "xrLabelMapAddress";
            this.xrLabelMapAddress.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelMapAddress.SizeF = new System.Drawing.SizeF(498.7034F, 18.16754F);
            this.xrLabelMapAddress.StylePriority.UseBorders = false;
            this.xrLabelMapAddress.Text = "Map Address:";
            // 
            // xrPageInfo1
            // 
            this.xrPageInfo1.Borders = DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right;
            this.xrPageInfo1.LocationFloat = new DevExpress.Utils.PointFloat(756.1724F, 169.5408F);
            this.xrPageInfo1.Name = "xrPageInfo1";
            this.xrPageInfo1.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrPageInfo1.SizeF = new System.Drawing.SizeF(257.2765F, 18.16748F);
            this.xrPageInfo1.StylePriority.UseBorders = false;
            // 
            // xrLabelApprovedBy
            // 
            this.xrLabelApprovedBy.Borders = DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right;
            this.xrLabelApprovedBy.LocationFloat = new DevExpress.Utils.PointFloat(756.1724F, 133.2055F);
            this.xrLabelApprovedBy.Name = "xrLabelApprovedBy";
            this.xrLabelApprovedBy.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrLabelApprovedBy.SizeF = new System.Drawing.SizeF(257.2766F, 18.16754F);
            this.xrLabelApprovedBy.StylePriority.UseBorders = false;
            this.xrLabelApprovedBy.Text = "Approved by:";
            // 
            // xrNotes
            // 
            this.xrNotes.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.xrNotes.CanGrow = false;
            this.xrNotes.LocationFloat = new DevExpress.Utils.PointFloat(0F, 60.53543F);
            this.xrNotes.Multiline = true;
            this.xrNotes.Name = "xrNotes";
            this.xrNotes.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            this.xrNotes.SizeF = new System.Drawing.SizeF(247.0372F, 127.1729F);
            this.xrNotes.StylePriority.UseBorders = false;
            this.xrNotes.Text = "Notes:";
            // 
            // xrPictureBox12
            // 
            this.xrPictureBox12.Image = ((System.Drawing.Image)(resources.GetObject("xrPictureBox12.Image")));
            this.xrPictureBox12.LocationFloat = new DevExpress.Utils.PointFloat(247.0372F, 60.53543F);
            this.xrPictureBox12.Name = "xrPictureBox12";
            this.xrPictureBox12.SizeF = new System.Drawing.SizeF(267.7083F, 127.1729F);
            this.xrPictureBox12.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
            // 
            // MapReport8by11pg3
            // 
            this.Bands.AddRange(new DevExpress.XtraReports.UI.Band[] {
            this.ImagesDetail,
            this.TopMargin,
            this.BottomMargin,
            this.PageFooter});
            this.Landscape = true;
            this.Margins = new System.Drawing.Printing.Margins(19, 17, 20, 18);
            this.PageHeight = 850;
            this.PageWidth = 1100;
            this.Version = "10.2";
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();
        }

        #endregion

        private DevExpress.XtraReports.UI.DetailBand ImagesDetail;
        private DevExpress.XtraReports.UI.TopMarginBand TopMargin;
        private DevExpress.XtraReports.UI.BottomMarginBand BottomMargin;
        private DevExpress.XtraReports.UI.PageFooterBand PageFooter;
        private DevExpress.XtraReports.UI.XRLabel xrNotes;
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBox12;
        private DevExpress.XtraReports.UI.XRLabel xrLabelRevision;
        private DevExpress.XtraReports.UI.XRLabel xrLabelDateDrawn;
        private DevExpress.XtraReports.UI.XRLabel xrLabelCreatedBy;
        private DevExpress.XtraReports.UI.XRLabel xrLabelClientName;
        private DevExpress.XtraReports.UI.XRLabel xrLabelMapName;
        private DevExpress.XtraReports.UI.XRLabel xrLabelDisclaimer;
        private DevExpress.XtraReports.UI.XRLabel xrLabelSheetSize;
        private DevExpress.XtraReports.UI.XRLabel xrLabelMapAddress;
        private DevExpress.XtraReports.UI.XRPageInfo xrPageInfo1;
        private DevExpress.XtraReports.UI.XRLabel xrLabelApprovedBy;
        private DevExpress.XtraReports.UI.XRLabel xrTitle;
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBoxLogoSM;

    }
}
