// Stand-in for DevExpress reporting 12.2 (DevExpress.XtraReports.UI): a report made of bands of
// positioned controls (labels, pictures, page numbers, hosted WinForms controls). Creating the
// document lays the bands' controls out on pages (one page per report); nothing is rendered.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using DevExpress.Utils;
using DevExpress.XtraPrinting;

namespace DevExpress.XtraReports.UI
{
    [Flags]
    public enum VerticalAnchorStyles
    {
        None = 0,
        Top = 1,
        Bottom = 2,
        Both = Top | Bottom,
    }

    /// <summary>Which of a control's own values win over its style's.</summary>
    public class StylePriority
    {
        public bool UseBackColor { get; set; } = true;

        public bool UseBorderColor { get; set; } = true;

        public bool UseBorders { get; set; } = true;

        public bool UseFont { get; set; } = true;

        public bool UsePadding { get; set; } = true;

        public bool UseTextAlignment { get; set; } = true;
    }

    public class XRControlCollection : List<XRControl>
    {
        private readonly XRControl _owner;

        public XRControlCollection(XRControl owner)
        {
            _owner = owner;
        }

        public new void Add(XRControl control)
        {
            control.Parent = _owner;
            base.Add(control);
        }

        public new void AddRange(IEnumerable<XRControl> controls)
        {
            foreach (var control in controls)
            {
                Add(control);
            }
        }
    }

    public class XRBinding
    {
        public XRBinding(string propertyName, object dataSource, string dataMember)
        {
            PropertyName = propertyName;
            DataSource = dataSource;
            DataMember = dataMember;
        }

        public string PropertyName { get; private set; }

        public object DataSource { get; private set; }

        public string DataMember { get; private set; }
    }

    public class XRBindingCollection : List<XRBinding>
    {
        public void Add(string propertyName, object dataSource, string dataMember)
        {
            Add(new XRBinding(propertyName, dataSource, dataMember));
        }
    }

    public class XRControl : Component
    {
        private PointF _location;
        private SizeF _size;

        public XRControl()
        {
            Controls = new XRControlCollection(this);
            StylePriority = new StylePriority();
            DataBindings = new XRBindingCollection();
            Visible = true;
            Font = new Font("Times New Roman", 9.75f);
        }

        public string Name { get; set; }

        public virtual string Text { get; set; }

        public bool Visible { get; set; }

        public XRControl Parent { get; internal set; }

        public XRControlCollection Controls { get; private set; }

        public XRBindingCollection DataBindings { get; private set; }

        public StylePriority StylePriority { get; private set; }

        public PaddingInfo Padding { get; set; }

        public PaddingInfo SnapLineMargin { get; set; }

        public BorderSide Borders { get; set; }

        public Color BorderColor { get; set; }

        public Color BackColor { get; set; }

        public Font Font { get; set; }

        public TextAlignment TextAlignment { get; set; }

        public bool CanGrow { get; set; }

        public bool CanShrink { get; set; }

        public bool KeepTogether { get; set; }

        public bool LockedInUserDesigner { get; set; }

        public VerticalAnchorStyles AnchorVertical { get; set; }

        public PointFloat LocationFloat
        {
            get { return new PointFloat(_location.X, _location.Y); }
            set { _location = new PointF(value.X, value.Y); }
        }

        public Point Location
        {
            get { return Point.Round(_location); }
            set { _location = value; }
        }

        public SizeF SizeF
        {
            get { return _size; }
            set { _size = value; }
        }

        public Size Size
        {
            get { return Size.Round(_size); }
            set { _size = value; }
        }

        public float WidthF
        {
            get { return _size.Width; }
            set { _size.Width = value; }
        }

        public virtual float HeightF
        {
            get { return _size.Height; }
            set { _size.Height = value; }
        }

        public int Width
        {
            get { return (int)Math.Round(WidthF); }
            set { WidthF = value; }
        }

        public int Height
        {
            get { return (int)Math.Round(HeightF); }
            set { HeightF = value; }
        }

        public virtual float RightF
        {
            get { return _location.X + WidthF; }
        }

        /// <summary>Moves the control to the end of its parent's controls, so it is laid out last (on top).</summary>
        public void BringToFront()
        {
            if (Parent != null && Parent.Controls.Remove(this))
            {
                Parent.Controls.Add(this);
            }
        }
    }

    public class XRLabel : XRControl
    {
        public XRLabel()
        {
            WordWrap = true;
        }

        public bool Multiline { get; set; }

        public bool WordWrap { get; set; }
    }

    public class XRPictureBox : XRControl
    {
        public Image Image { get; set; }

        public string ImageUrl { get; set; }

        public ImageSizeMode Sizing { get; set; }
    }

    public class XRPageInfo : XRControl
    {
        public string Format { get; set; }
    }

    /// <summary>Hosts a WinForms control on a report band.</summary>
    public class WinControlContainer : XRControl
    {
        public System.Windows.Forms.Control WinControl { get; set; }
    }

    public class XRControlStyle : Component
    {
        public string Name { get; set; }

        public PaddingInfo Padding { get; set; }

        public Color BackColor { get; set; }

        public Color BorderColor { get; set; }

        public BorderSide Borders { get; set; }
    }

    public class FormattingRule : Component
    {
        public string Name { get; set; }
    }

    public class MultiColumn
    {
        public ColumnLayout Layout { get; set; }
    }

    public abstract class Band : XRControl
    {
        protected Band()
        {
            MultiColumn = new MultiColumn();
        }

        public MultiColumn MultiColumn { get; private set; }

        public bool KeepTogetherWithDetailReports { get; set; }

        public XtraReport Report
        {
            get { return Parent as XtraReport; }
        }

        /// <summary>A band spans the report's page between the margins.</summary>
        public override float RightF
        {
            get { return Report == null ? base.RightF : Report.RightF; }
        }
    }

    public class DetailBand : Band
    {
    }

    public class TopMarginBand : Band
    {
    }

    public class BottomMarginBand : Band
    {
    }

    public class PageFooterBand : Band
    {
    }

    public class ReportHeaderBand : Band
    {
    }

    public class XtraReport : Band, ISupportInitialize
    {
        public XtraReport()
        {
            Bands = new XRControlCollection(this);
            StyleSheet = new List<XRControlStyle>();
            FormattingRuleSheet = new List<FormattingRule>();
            Pages = new PageList();
            PrintingSystem = new PrintingSystem();
            Margins = new Margins(100, 100, 100, 100);
            PageWidth = 850;
            PageHeight = 1100;
            PaperKind = PaperKind.Letter;
        }

        public XRControlCollection Bands { get; private set; }

        public List<XRControlStyle> StyleSheet { get; private set; }

        public List<FormattingRule> FormattingRuleSheet { get; private set; }

        public PageList Pages { get; private set; }

        public PrintingSystem PrintingSystem { get; private set; }

        public Margins Margins { get; set; }

        public int PageWidth { get; set; }

        public int PageHeight { get; set; }

        public PaperKind PaperKind { get; set; }

        public string Version { get; set; }

        public object DataSource { get; set; }

        public bool Landscape
        {
            get { return PrintingSystem.PageSettings.Landscape; }
            set { PrintingSystem.PageSettings.Landscape = value; }
        }

        /// <summary>The printable width: the page width less the left and right margins.</summary>
        public override float RightF
        {
            get
            {
                var width = Landscape ? Math.Max(PageWidth, PageHeight) : PageWidth;
                return width - Margins.Left - Margins.Right;
            }
        }

        /// <summary>Lays the visible controls of the visible bands, band by band, on one new page.</summary>
        public void CreateDocument()
        {
            Pages.Clear();
            var content = Bands.Where(b => b.Visible)
                .SelectMany(b => new object[] { b }.Concat(b.Controls.Where(c => c.Visible)))
                .ToList();
            Pages.Add(new Page(this, content, new SizeF(PageWidth, PageHeight)));
        }

        void ISupportInitialize.BeginInit()
        {
        }

        void ISupportInitialize.EndInit()
        {
        }
    }
}
