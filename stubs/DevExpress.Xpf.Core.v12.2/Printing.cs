// Stand-in for DevExpress WPF controls 12.2 (DevExpress.Xpf.Printing): the document preview and
// the preview model of a report. Plain: the model builds the report's document, which the preview
// holds; no page is drawn.
using System.Windows;
using System.Windows.Controls;
using DevExpress.XtraReports.UI;

namespace DevExpress.Xpf.Printing
{
    public class XtraReportPreviewModel
    {
        public XtraReportPreviewModel(XtraReport report)
        {
            Report = report;
        }

        public XtraReport Report { get; private set; }

        public void CreateDocument()
        {
            Report.CreateDocument();
        }
    }

    public class DocumentPreview : Control
    {
        public static readonly DependencyProperty ModelProperty =
            DependencyProperty.Register("Model", typeof(XtraReportPreviewModel), typeof(DocumentPreview), new PropertyMetadata(null));

        public XtraReportPreviewModel Model
        {
            get { return (XtraReportPreviewModel)GetValue(ModelProperty); }
            set { SetValue(ModelProperty, value); }
        }
    }
}
