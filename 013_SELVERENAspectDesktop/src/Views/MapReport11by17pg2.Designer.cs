#pragma warning disable 1591

namespace SELVEREN.Aspect.Desktop.Views {
    partial class MapReport11by17pg2 {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #region Designer generated code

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

        /// <summary>
        /// Loads the specified layout in to the designer.
        /// </summary>
        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MapReport11by17pg2));
            Detail = new DevExpress.XtraReports.UI.DetailBand();
            winControlContainer1 = new DevExpress.XtraReports.UI.WinControlContainer();
            gridControl1 = new DevExpress.XtraGrid.GridControl();
            gridView1 = new DevExpress.XtraGrid.Views.Grid.GridView();
            winControlContainer2 = new DevExpress.XtraReports.UI.WinControlContainer();
            headerGridControl = new DevExpress.XtraGrid.GridControl();
            gridView2 = new DevExpress.XtraGrid.Views.Grid.GridView();
            TopMargin = new DevExpress.XtraReports.UI.TopMarginBand();
            BottomMargin = new DevExpress.XtraReports.UI.BottomMarginBand();
            xrLabel1 = new DevExpress.XtraReports.UI.XRLabel();
            PageFooter = new DevExpress.XtraReports.UI.PageFooterBand();
            xrPictureBoxLogoSmall = new DevExpress.XtraReports.UI.XRPictureBox();
            xrTitle = new DevExpress.XtraReports.UI.XRLabel();
            xrNotes = new DevExpress.XtraReports.UI.XRLabel();
            xrPictureBox12 = new DevExpress.XtraReports.UI.XRPictureBox();
            xrLabelApprovedBy = new DevExpress.XtraReports.UI.XRLabel();
            xrLabelSheetSize = new DevExpress.XtraReports.UI.XRLabel();
            xrLabelDisclaimer = new DevExpress.XtraReports.UI.XRLabel();
            xrPageInfo1 = new DevExpress.XtraReports.UI.XRPageInfo();
            xrLabelClientName = new DevExpress.XtraReports.UI.XRLabel();
            xrLabelMapName = new DevExpress.XtraReports.UI.XRLabel();
            xrLabelMapAddress = new DevExpress.XtraReports.UI.XRLabel();
            xrLabelCreatedBy = new DevExpress.XtraReports.UI.XRLabel();
            xrLabelDateDrawn = new DevExpress.XtraReports.UI.XRLabel();
            xrLabelRevision = new DevExpress.XtraReports.UI.XRLabel();
            ReportHeader = new DevExpress.XtraReports.UI.ReportHeaderBand();
            ((System.ComponentModel.ISupportInitialize)(gridControl1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(gridView1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(headerGridControl)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(gridView2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            // 
            // Detail
            // 
            Detail.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] { winControlContainer1 });
            Detail.HeightF = 545.8333F;
            Detail.Name = "Detail";
            Detail.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            Detail.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft;
            // 
            // winControlContainer1
            // 
            winControlContainer1.LocationFloat = new DevExpress.Utils.PointFloat(0F, 0F);
            winControlContainer1.Name = "winControlContainer1";
            winControlContainer1.SizeF = new System.Drawing.SizeF(1101.458F, 22.99999F);
            winControlContainer1.WinControl = gridControl1;
            // 
            // gridControl1
            // 
            gridControl1.Location = new System.Drawing.Point(0, 0);
            gridControl1.MainView = gridView1;
            gridControl1.Name = "gridControl1";
            gridControl1.Size = new System.Drawing.Size(1057, 22);
            gridControl1.TabIndex = 0;
            gridControl1.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { gridView1 });
            // 
            // gridView1
            // 
            gridView1.AppearancePrint.EvenRow.BackColor = System.Drawing.Color.White;
            gridView1.AppearancePrint.EvenRow.Options.UseBackColor = true;
            gridView1.AppearancePrint.EvenRow.Options.UseTextOptions = true;
            gridView1.AppearancePrint.EvenRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView1.AppearancePrint.FilterPanel.Options.UseTextOptions = true;
            gridView1.AppearancePrint.FilterPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView1.AppearancePrint.FooterPanel.Options.UseTextOptions = true;
            gridView1.AppearancePrint.FooterPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView1.AppearancePrint.GroupFooter.Options.UseTextOptions = true;
            gridView1.AppearancePrint.GroupFooter.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView1.AppearancePrint.GroupRow.Options.UseTextOptions = true;
            gridView1.AppearancePrint.GroupRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView1.AppearancePrint.HeaderPanel.Options.UseTextOptions = true;
            gridView1.AppearancePrint.HeaderPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView1.AppearancePrint.Lines.Options.UseTextOptions = true;
            gridView1.AppearancePrint.Lines.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView1.AppearancePrint.OddRow.BackColor = System.Drawing.Color.WhiteSmoke;
            gridView1.AppearancePrint.OddRow.Options.UseBackColor = true;
            gridView1.AppearancePrint.OddRow.Options.UseTextOptions = true;
            gridView1.AppearancePrint.OddRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView1.AppearancePrint.Preview.Options.UseTextOptions = true;
            gridView1.AppearancePrint.Preview.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView1.AppearancePrint.Row.Options.UseTextOptions = true;
            gridView1.AppearancePrint.Row.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView1.GridControl = gridControl1;
            gridView1.Name = "gridView1";
            gridView1.OptionsPrint.EnableAppearanceEvenRow = true;
            gridView1.OptionsPrint.EnableAppearanceOddRow = true;
            gridView1.OptionsPrint.PrintHeader = false;
            // 
            // winControlContainer2
            // 
            winControlContainer2.LocationFloat = new DevExpress.Utils.PointFloat(0F, 23F);
            winControlContainer2.Name = "winControlContainer2";
            winControlContainer2.SizeF = new System.Drawing.SizeF(1101.458F, 23F);
            winControlContainer2.WinControl = headerGridControl;
            // 
            // headerGridControl
            // 
            headerGridControl.Location = new System.Drawing.Point(0, 0);
            headerGridControl.MainView = gridView2;
            headerGridControl.Name = "headerGridControl";
            headerGridControl.Size = new System.Drawing.Size(1057, 22);
            headerGridControl.TabIndex = 1;
            headerGridControl.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { gridView2 });
            // 
            // gridView2
            // 
            gridView2.AppearancePrint.EvenRow.BackColor = System.Drawing.Color.White;
            gridView2.AppearancePrint.EvenRow.Options.UseBackColor = true;
            gridView2.AppearancePrint.EvenRow.Options.UseTextOptions = true;
            gridView2.AppearancePrint.EvenRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView2.AppearancePrint.FilterPanel.Options.UseTextOptions = true;
            gridView2.AppearancePrint.FilterPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView2.AppearancePrint.FooterPanel.Options.UseTextOptions = true;
            gridView2.AppearancePrint.FooterPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView2.AppearancePrint.GroupFooter.Options.UseTextOptions = true;
            gridView2.AppearancePrint.GroupFooter.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView2.AppearancePrint.GroupRow.Options.UseTextOptions = true;
            gridView2.AppearancePrint.GroupRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView2.AppearancePrint.HeaderPanel.Options.UseTextOptions = true;
            gridView2.AppearancePrint.HeaderPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView2.AppearancePrint.Lines.Options.UseTextOptions = true;
            gridView2.AppearancePrint.Lines.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView2.AppearancePrint.OddRow.BackColor = System.Drawing.Color.WhiteSmoke;
            gridView2.AppearancePrint.OddRow.Options.UseBackColor = true;
            gridView2.AppearancePrint.OddRow.Options.UseTextOptions = true;
            gridView2.AppearancePrint.OddRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView2.AppearancePrint.Preview.Options.UseTextOptions = true;
            gridView2.AppearancePrint.Preview.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView2.AppearancePrint.Row.Options.UseTextOptions = true;
            gridView2.AppearancePrint.Row.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            gridView2.GridControl = headerGridControl;
            gridView2.Name = "gridView2";
            gridView2.OptionsPrint.EnableAppearanceEvenRow = true;
            gridView2.OptionsPrint.EnableAppearanceOddRow = true;
            gridView2.OptionsPrint.PrintFooter = false;
            gridView2.OptionsPrint.PrintGroupFooter = false;
            // 
            // TopMargin
            // 
            TopMargin.HeightF = 33.45833F;
            TopMargin.Name = "TopMargin";
            TopMargin.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            TopMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft;
            // 
            // BottomMargin
            // 
            BottomMargin.HeightF = 29.12496F;
            BottomMargin.Name = "BottomMargin";
            BottomMargin.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100F);
            BottomMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft;
            // 
            // xrLabel1
            // 
            xrLabel1.Font = new System.Drawing.Font("Times New Roman", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            xrLabel1.LocationFloat = new DevExpress.Utils.PointFloat(9.999998F, 0F);
            xrLabel1.Name = "xrLabel1";
            xrLabel1.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrLabel1.SizeF = new System.Drawing.SizeF(573.9583F, 23.00001F);
            xrLabel1.StylePriority.UseFont = false;
            xrLabel1.Text = "Parts List Summary";
            // 
            // PageFooter
            // 
            PageFooter.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] { xrPictureBoxLogoSmall, xrTitle, xrNotes, xrPictureBox12, xrLabelApprovedBy, xrLabelSheetSize, xrLabelDisclaimer, xrPageInfo1, xrLabelClientName, xrLabelMapName, xrLabelMapAddress, xrLabelCreatedBy, xrLabelDateDrawn, xrLabelRevision });
            PageFooter.HeightF = 152.9148F;
            PageFooter.Name = "PageFooter";
            // 
            // xrPictureBoxLogoSmall
            // 
            xrPictureBoxLogoSmall.Image = ((System.Drawing.Image)(resources.GetObject("xrPictureBoxLogoSmall.Image")));
            xrPictureBoxLogoSmall.LocationFloat = new DevExpress.Utils.PointFloat(0F, 56.75163F);
            xrPictureBoxLogoSmall.Name = "xrPictureBoxLogoSmall";
            xrPictureBoxLogoSmall.SizeF = new System.Drawing.SizeF(146.4583F, 91.37154F);
            xrPictureBoxLogoSmall.Sizing = DevExpress.XtraPrinting.ImageSizeMode.ZoomImage;
            xrPictureBoxLogoSmall.Visible = false;
            // 
            // xrTitle
            // 
            xrTitle.Borders = DevExpress.XtraPrinting.BorderSide.None;
            xrTitle.Font = new System.Drawing.Font("Times New Roman", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            xrTitle.LocationFloat = new DevExpress.Utils.PointFloat(9.999998F, 9.999974F);
            xrTitle.Name = "xrTitle";
            xrTitle.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrTitle.SizeF = new System.Drawing.SizeF(826.5579F, 28.58419F);
            xrTitle.StylePriority.UseBorders = false;
            xrTitle.StylePriority.UseFont = false;
            xrTitle.StylePriority.UseTextAlignment = false;
            xrTitle.Text = "Title";
            xrTitle.TextAlignment = DevExpress.XtraPrinting.TextAlignment.BottomLeft;
            // 
            // xrNotes
            // 
            xrNotes.Borders = DevExpress.XtraPrinting.BorderSide.All;
            xrNotes.LocationFloat = new DevExpress.Utils.PointFloat(146.4583F, 56.75163F);
            xrNotes.Multiline = true;
            xrNotes.Name = "xrNotes";
            xrNotes.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrNotes.SizeF = new System.Drawing.SizeF(705.9445F, 91.37408F);
            xrNotes.StylePriority.UseBorders = false;
            xrNotes.Text = "Notes:";
            // 
            // xrPictureBox12
            // 
            xrPictureBox12.Borders = DevExpress.XtraPrinting.BorderSide.None;
            xrPictureBox12.Image = ((System.Drawing.Image)(resources.GetObject("xrPictureBox12.Image")));
            xrPictureBox12.LocationFloat = new DevExpress.Utils.PointFloat(856.6663F, 20.95045F);
            xrPictureBox12.Name = "xrPictureBox12";
            xrPictureBox12.SizeF = new System.Drawing.SizeF(244.7917F, 127.1752F);
            xrPictureBox12.Sizing = DevExpress.XtraPrinting.ImageSizeMode.Squeeze;
            xrPictureBox12.StylePriority.UseBorders = false;
            // 
            // xrLabelApprovedBy
            // 
            xrLabelApprovedBy.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Left) 
            | DevExpress.XtraPrinting.BorderSide.Right));
            xrLabelApprovedBy.LocationFloat = new DevExpress.Utils.PointFloat(1351.042F, 93.08916F);
            xrLabelApprovedBy.Name = "xrLabelApprovedBy";
            xrLabelApprovedBy.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrLabelApprovedBy.SizeF = new System.Drawing.SizeF(264.0582F, 18.16754F);
            xrLabelApprovedBy.StylePriority.UseBorders = false;
            xrLabelApprovedBy.Text = "Approved by:";
            // 
            // xrLabelSheetSize
            // 
            xrLabelSheetSize.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right) 
            | DevExpress.XtraPrinting.BorderSide.Bottom));
            xrLabelSheetSize.LocationFloat = new DevExpress.Utils.PointFloat(1107.611F, 129.9557F);
            xrLabelSheetSize.Name = "xrLabelSheetSize";
            xrLabelSheetSize.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrLabelSheetSize.SizeF = new System.Drawing.SizeF(243.43F, 18.17F);
            xrLabelSheetSize.StylePriority.UseBorders = false;
            xrLabelSheetSize.Text = "Sheet Size:";
            // 
            // xrLabelDisclaimer
            // 
            xrLabelDisclaimer.Borders = DevExpress.XtraPrinting.BorderSide.All;
            xrLabelDisclaimer.LocationFloat = new DevExpress.Utils.PointFloat(1107.615F, 111.2567F);
            xrLabelDisclaimer.Name = "xrLabelDisclaimer";
            xrLabelDisclaimer.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrLabelDisclaimer.SizeF = new System.Drawing.SizeF(507.4852F, 18.16754F);
            xrLabelDisclaimer.StylePriority.UseBorders = false;
            xrLabelDisclaimer.Text = "Disclaimer:";
            // 
            // xrPageInfo1
            // 
            xrPageInfo1.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right) 
            | DevExpress.XtraPrinting.BorderSide.Bottom));
            xrPageInfo1.LocationFloat = new DevExpress.Utils.PointFloat(1351.042F, 129.9557F);
            xrPageInfo1.Name = "xrPageInfo1";
            xrPageInfo1.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrPageInfo1.SizeF = new System.Drawing.SizeF(264.0582F, 18.16748F);
            xrPageInfo1.StylePriority.UseBorders = false;
            // 
            // xrLabelClientName
            // 
            xrLabelClientName.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Left) 
            | DevExpress.XtraPrinting.BorderSide.Right));
            xrLabelClientName.LocationFloat = new DevExpress.Utils.PointFloat(1107.615F, 56.75163F);
            xrLabelClientName.Name = "xrLabelClientName";
            xrLabelClientName.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrLabelClientName.SizeF = new System.Drawing.SizeF(507.4851F, 18.16752F);
            xrLabelClientName.StylePriority.UseBorders = false;
            xrLabelClientName.Text = "Client name:";
            // 
            // xrLabelMapName
            // 
            xrLabelMapName.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Left) 
            | DevExpress.XtraPrinting.BorderSide.Right));
            xrLabelMapName.Font = new System.Drawing.Font("Times New Roman", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            xrLabelMapName.LocationFloat = new DevExpress.Utils.PointFloat(1107.615F, 20.41664F);
            xrLabelMapName.Name = "xrLabelMapName";
            xrLabelMapName.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrLabelMapName.SizeF = new System.Drawing.SizeF(506.7665F, 18.16752F);
            xrLabelMapName.StylePriority.UseBorders = false;
            xrLabelMapName.StylePriority.UseFont = false;
            xrLabelMapName.StylePriority.UseTextAlignment = false;
            xrLabelMapName.Text = "Project:";
            xrLabelMapName.TextAlignment = DevExpress.XtraPrinting.TextAlignment.BottomLeft;
            // 
            // xrLabelMapAddress
            // 
            xrLabelMapAddress.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Left) 
            | DevExpress.XtraPrinting.BorderSide.Right));
            xrLabelMapAddress.LocationFloat = new DevExpress.Utils.PointFloat(1107.615F, 38.58414F);
            xrLabelMapAddress.Name = "xrLabelMapAddress";
            xrLabelMapAddress.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrLabelMapAddress.SizeF = new System.Drawing.SizeF(506.7664F, 18.16752F);
            xrLabelMapAddress.StylePriority.UseBorders = false;
            xrLabelMapAddress.Text = "Map Address:";
            // 
            // xrLabelCreatedBy
            // 
            xrLabelCreatedBy.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Left) 
            | DevExpress.XtraPrinting.BorderSide.Right));
            xrLabelCreatedBy.LocationFloat = new DevExpress.Utils.PointFloat(1107.612F, 93.08669F);
            xrLabelCreatedBy.Name = "xrLabelCreatedBy";
            xrLabelCreatedBy.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrLabelCreatedBy.SizeF = new System.Drawing.SizeF(243.43F, 18.17F);
            xrLabelCreatedBy.StylePriority.UseBorders = false;
            xrLabelCreatedBy.Text = "Created by:";
            // 
            // xrLabelDateDrawn
            // 
            xrLabelDateDrawn.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Left) 
            | DevExpress.XtraPrinting.BorderSide.Right));
            xrLabelDateDrawn.LocationFloat = new DevExpress.Utils.PointFloat(1107.614F, 74.91913F);
            xrLabelDateDrawn.Name = "xrLabelDateDrawn";
            xrLabelDateDrawn.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrLabelDateDrawn.SizeF = new System.Drawing.SizeF(243.4272F, 18.16754F);
            xrLabelDateDrawn.StylePriority.UseBorders = false;
            xrLabelDateDrawn.Text = "Date Drawn:";
            // 
            // xrLabelRevision
            // 
            xrLabelRevision.Borders = ((DevExpress.XtraPrinting.BorderSide)((DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Left) 
            | DevExpress.XtraPrinting.BorderSide.Right));
            xrLabelRevision.LocationFloat = new DevExpress.Utils.PointFloat(1351.042F, 74.91913F);
            xrLabelRevision.Name = "xrLabelRevision";
            xrLabelRevision.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 100F);
            xrLabelRevision.SizeF = new System.Drawing.SizeF(264.0582F, 18.16754F);
            xrLabelRevision.StylePriority.UseBorders = false;
            xrLabelRevision.Text = "Revision:";
            // 
            // ReportHeader
            // 
            ReportHeader.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] { xrLabel1, winControlContainer2 });
            ReportHeader.HeightF = 46F;
            ReportHeader.Name = "ReportHeader";
            // 
            // MapReport11by17pg2
            // 
            Bands.AddRange(new DevExpress.XtraReports.UI.Band[] { Detail, TopMargin, BottomMargin, PageFooter, ReportHeader });
            Landscape = true;
            Margins = new System.Drawing.Printing.Margins(30, 20, 33, 29);
            PageWidth = 1700;
            PaperKind = System.Drawing.Printing.PaperKind.Standard11x17;
            Version = "12.2";
            ((System.ComponentModel.ISupportInitialize)(gridControl1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(gridView1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(headerGridControl)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(gridView2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();

        }

        #endregion

        private DevExpress.XtraReports.UI.DetailBand Detail;
        private DevExpress.XtraReports.UI.TopMarginBand TopMargin;
        private DevExpress.XtraReports.UI.BottomMarginBand BottomMargin;
        private DevExpress.XtraReports.UI.WinControlContainer winControlContainer1;
        private DevExpress.XtraGrid.GridControl gridControl1;
        private DevExpress.XtraGrid.Views.Grid.GridView gridView1;
        private DevExpress.XtraReports.UI.XRLabel xrLabel1;
        private DevExpress.XtraReports.UI.PageFooterBand PageFooter;
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBox12;
        private DevExpress.XtraReports.UI.XRLabel xrLabelApprovedBy;
        private DevExpress.XtraReports.UI.XRLabel xrLabelSheetSize;
        private DevExpress.XtraReports.UI.XRLabel xrLabelDisclaimer;
        private DevExpress.XtraReports.UI.XRPageInfo xrPageInfo1;
        private DevExpress.XtraReports.UI.XRLabel xrLabelClientName;
        private DevExpress.XtraReports.UI.XRLabel xrLabelMapName;
        private DevExpress.XtraReports.UI.XRLabel xrLabelMapAddress;
        private DevExpress.XtraReports.UI.XRLabel xrLabelCreatedBy;
        private DevExpress.XtraReports.UI.XRLabel xrLabelDateDrawn;
        private DevExpress.XtraReports.UI.XRLabel xrLabelRevision;
        private DevExpress.XtraReports.UI.XRLabel xrNotes;
        private DevExpress.XtraReports.UI.XRLabel xrTitle;
        private DevExpress.XtraReports.UI.XRPictureBox xrPictureBoxLogoSmall;
        private DevExpress.XtraReports.UI.WinControlContainer winControlContainer2;
        private DevExpress.XtraGrid.GridControl headerGridControl;
        private DevExpress.XtraGrid.Views.Grid.GridView gridView2;
        private DevExpress.XtraReports.UI.ReportHeaderBand ReportHeader;
    }
}
