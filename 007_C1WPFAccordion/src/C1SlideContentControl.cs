using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using C1.WPF.Core;

namespace C1.WPF.Accordion
{
    /// <summary>
    /// Display the items with the expansion animation.
    /// </summary>
    public class C1SlideContentControl : ContentControl
    {
        /// <summary>
        /// Identifies the <see cref="SlideDirection"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty SlideDirectionProperty = DependencyProperty.Register(nameof(SlideDirection), typeof(ExpandDirection), typeof(C1SlideContentControl),
            new PropertyMetadata(ExpandDirection.Down, (d, a) => (d as C1SlideContentControl).InvalidateMeasure()));

        /// <summary>
        /// Identifies the <see cref="Slide"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty SlideProperty = DependencyProperty.Register(nameof(Slide), typeof(double), typeof(C1SlideContentControl),
            new PropertyMetadata(1.0, (d, a) => (d as C1SlideContentControl).InvalidateMeasure()));

        /// <summary>
        /// Initializes a new instance of the <see cref="C1SlideContentControl"/> class.
        /// </summary>
        public C1SlideContentControl()
        {
            // Content stretches to fill the control, so along the unscaled axis it takes the full
            // arranged size.
            HorizontalContentAlignment = HorizontalAlignment.Stretch;
            VerticalContentAlignment = VerticalAlignment.Stretch;
        }

        /// <summary>
        /// Slide direction.
        /// </summary>
        public ExpandDirection SlideDirection
        {
            get { return (ExpandDirection)GetValue(SlideDirectionProperty); }
            set { SetValue(SlideDirectionProperty, value); }
        }

        /// <summary>
        /// Slide ratio.
        /// </summary>
        public double Slide
        {
            // Changing Slide or SlideDirection invalidates measure, so animating Slide resizes the
            // control on every step. 0 yields zero extent along the slide axis and 1 the content's
            // full desired size.
            get { return (double)GetValue(SlideProperty); }
            set { SetValue(SlideProperty, value); }
        }

        #region overrides

        /// <summary>
        /// Invoked when the <see cref="FrameworkElement.Template"/> property changes.
        /// (Overrides <see cref="FrameworkElement.OnApplyTemplate()"/>.)
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // The binding is made only when the first visual child is a ContentPresenter; with any
            // other template root Padding is not forwarded.
            if (GetVisualChild(0) is ContentPresenter presenter)
            {
                // Padding is applied as the presenter's margin, so it is part of the measured size
                // and is scaled and clipped together with the content.
                presenter.SetBinding(MarginProperty, this, nameof(Padding), BindingMode.Default, null, true);
            }
        }

        /// <summary>
        /// Measures the content and scales its size by the slide ratio along the slide direction.
        /// (Overrides <see cref="FrameworkElement.MeasureOverride(Size)"/>.)
        /// </summary>
        /// <param name="availableSize">The available size that the parent element can give to the child. This is soft constraint.
        /// Child element can be given larger size than this.</param>
        /// <returns>
        /// The size that the control determines it needs during layout.
        /// </returns>
        protected override Size MeasureOverride(Size availableSize)
        {
            // Only the axis of SlideDirection is scaled. With content measuring 200 by 100 and
            // Slide 0.25, Down or Up gives 200 by 25, and Left or Right gives 50 by 100.
            var size = base.MeasureOverride(availableSize);
            return new Size(
                size.Width * ((SlideDirection == ExpandDirection.Left || SlideDirection == ExpandDirection.Right) ? Slide : 1),
                size.Height * ((SlideDirection == ExpandDirection.Up || SlideDirection == ExpandDirection.Down) ? Slide : 1));
        }

        /// <summary>
        /// When overridden in a derived class, positions child elements and determines a size for a <see cref="FrameworkElement"/> derived class.
        /// (Overrides <see cref="FrameworkElement.ArrangeOverride(Size)"/>.)
        /// </summary>
        /// <param name="finalSize">The final area within the parent that this object should use to arrange itself and its children.</param>
        /// <returns>
        /// The actual size that is used after the element is arranged in layout.
        /// </returns>
        protected override Size ArrangeOverride(Size finalSize)
        {
            finalSize = base.ArrangeOverride(finalSize);
            // While partly collapsed, drawing is clipped to the arranged rectangle, so content
            // larger than the reduced size does not show outside it; at 1 or more the clip is
            // removed.
            if (Slide < 1)
            {
                Clip = new RectangleGeometry() { Rect = new Rect(0, 0, finalSize.Width, finalSize.Height) };
            }
            else
            {
                Clip = null;
            }

            return finalSize;
        }
        #endregion
    }
}
