#nullable enable
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System;
using C1.CodeGeneration;
using C1.WPF.Core;
namespace C1.WPF.Accordion
{
    /// <summary>
    /// Represents a panel that is used to layout an expander. 
    /// </summary>
    [C1Control(SetDefaultStyleKey = false, CheckLicense = false)]
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    public class AccordionPanel : Panel, IDisposable
    {
        #region properties

        /// <summary>
        /// Gets or sets a value indicating whether AccordionPanel control stretches the expanded item to fill the 
        /// available space. 
        /// </summary>
        [C1DependencyProperty]
        private bool _fill;

        /// <summary>
        /// Gets or sets a value that indicates where the expanded item will be displayed.
        /// </summary>
        [C1DependencyProperty]
        private ExpandDirection _expandDirection;

        #endregion

        #region methods

        /// <summary>
        /// When overridden in a derived class, measures the size in layout 
        /// required for child elements and determines the size of the control.
        /// </summary>
        /// <param name="availableSize">An upper limit Size that should not be exceeded.</param>
        /// <returns>The size that is required for the control.</returns>
        protected override Size MeasureOverride(Size availableSize)
        {
            _ = Fill;
            double w = 0;
            double h = 0;
            double remainingHeight = availableSize.Height;
            double remainingWidth = availableSize.Width;
            // Collapsed items are measured first so that their header sizes can be taken from the
            // available height. The space left over is then split evenly among the expanded items.
            // For example, a height of 300 with two collapsed headers of 30 each and two expanded
            // items offers each expanded item (300 - 60) / 2 = 120.
            if (IsVertical)
            {
                // measure the size of all collapsed items
                foreach (var item in this.Children.Cast<C1Expander>())
                {
                    if (item.IsExpanded)
                    {
                        continue;
                    }

                    // determine the space used on vertical
                    Size size = new (remainingWidth, double.PositiveInfinity);

                    // Collapsed items are offered unbounded height, so DesiredSize reports their
                    // full natural height.
                    item.Measure(size);
                    var itemsize = item.DesiredSize;
                    w = Math.Max(w, itemsize.Width);
                    h += itemsize.Height;
                    remainingHeight -= itemsize.Height;
                }

                int numberOfExpanderElement = this.Children.Cast<C1Expander>().Count(item => item.IsExpanded);
                // Math.Max(1, ...) avoids dividing by zero when no item is expanded. Math.Max(0,
                // ...) keeps the offer from going negative when the collapsed headers already
                // exceed the available height. An infinite available height stays infinite.
                var computevisibleHeight = Math.Max(0, remainingHeight / Math.Max(1, numberOfExpanderElement));
                foreach (var item in this.Children.Cast<C1Expander>())
                {
                    if (!item.IsExpanded)
                    {
                        continue;
                    }

                    // determine the responsive size for vertical
                    Size size = new(remainingWidth, computevisibleHeight);
                    item.Measure(size);
                    var itemsize = item.DesiredSize;
                    w = Math.Max(w, itemsize.Width);
                    h += itemsize.Height;
                }
            }
            else
            {
                // measure the size of all collapsed items
                foreach (var item in this.Children.Cast<C1Expander>())
                {
                    if (item.IsExpanded)
                    {
                        continue;
                    }

                    // determine the space used on horizontal
                    Size size = new(double.PositiveInfinity, remainingHeight);
                    item.Measure(size);
                    var itemsize = item.DesiredSize;
                    h = Math.Max(h, itemsize.Height);
                    w += itemsize.Width;

                    // update remaining space
                    remainingWidth -= itemsize.Width;
                }

                {
                    int numberOfExpanderElement = this.Children.Cast<C1Expander>().Count(item => item.IsExpanded);
                    var computevisibleWidth = Math.Max(0, remainingWidth / Math.Max(1, numberOfExpanderElement));
                    foreach (var item in this.Children.Cast<C1Expander>())
                    {
                        if (!item.IsExpanded)
                        {
                            continue;
                        }

                        // determine the responsive size for horizontal
                        Size size = new(computevisibleWidth, remainingHeight);
                        item.Measure(size);
                        var itemsize = item.DesiredSize;
                        h = Math.Max(h, itemsize.Height);
                        w += itemsize.Width;
                    }
                }
            }

            // Sizes add up along the stacking axis, and the largest item sets the size across it,
            // so the result can exceed availableSize.
            return new Size(w, h);
        }

        /// <summary>
        /// When overridden in a derived class, positions child elements and determines 
        /// a size for a <see cref="T:System.Windows.FrameworkElement" /> derived class.
        /// </summary>
        /// <param name="finalSize">The final area within the parent that this object should use to arrange itself and its children.</param>
        /// <returns>The actual size that is used after the element is arranged in layout.</returns>
        protected override Size ArrangeOverride(Size finalSize)
        {
            // The split is recomputed from finalSize because it can differ from the size given to
            // measure. Collapsed items are sized by the DesiredSize from the last measure pass.
            double pos = 0;
            var computeVisible = this.Children.Cast<C1Expander>().Count(item => item.IsExpanded);
            if (IsVertical)
            {
                var reservedForHeaders = this.Children.Cast<C1Expander>().Where(item => !item.IsExpanded).Sum(item => item.DesiredSize.Height);

                // determine the responsive size for vertical                
                double visibleHeight = 0d;
                if (computeVisible > 0)
                {
                    // For example, a final height of 400 with collapsed headers totalling 100 and
                    // three expanded items gives each expanded item 100. This value is used only
                    // when Fill is true.
                    visibleHeight = Math.Max(0, finalSize.Height - reservedForHeaders) / computeVisible;
                }

                foreach (var item in this.Children.Cast<C1Expander>())
                {
                    // Without Fill, expanded items keep their desired height, and any space left
                    // over stays empty after the last item.
                    var height = item.IsExpanded && Fill ? visibleHeight : item.DesiredSize.Height;
                    var elementSize = new Size
                    {
                        Width = finalSize.Width,
                        Height = height
                    };

                    // Items are placed end to end from 0 in Children order. Each one starts where
                    // the previous arranged size ended.
                    item.Arrange(new Rect(new Point(0, pos), elementSize));

                    // update pos
                    pos += elementSize.Height;
                }
            }
            else
            {
                var reservedForHeaders = this.Children.Cast<C1Expander>().Where(item => !item.IsExpanded).Sum(item => item.DesiredSize.Width);

                // determine the responsive size for Horizontal                
                double visibleWidth = 0d;
                if (computeVisible > 0)
                {
                    visibleWidth = Math.Max(0, finalSize.Width - reservedForHeaders) / computeVisible;
                }

                foreach (var item in this.Children.Cast<C1Expander>())
                {
                    var width = item.IsExpanded && Fill ? visibleWidth : item.DesiredSize.Width;
                    var elementSize = new Size
                    {
                        Width = width,
                        Height = finalSize.Height
                    };

                    item.Arrange(new Rect(new Point(pos, 0), elementSize));

                    // update pos
                    pos += elementSize.Width;
                }
            }

            // The panel reports finalSize whether the stacked items fill it, fall short of it or
            // overflow it.
            return finalSize;
        }

        #endregion

        /// <summary>
        /// Up and Down stack the items vertically; Left and Right stack them horizontally.
        /// </summary>
        private bool IsVertical
        {
            get => this.ExpandDirection == ExpandDirection.Down || this.ExpandDirection == ExpandDirection.Up;
        }

        private bool IsUIInitialized
        {
            get;
            set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="AccordionPanel"/> class.
        /// </summary>
        public AccordionPanel()
        {
        }

        /// <summary>
        /// Finalizes an instance of the <see cref="AccordionPanel"/> class.
        /// </summary>
        ~AccordionPanel()
        {
            // The finalizer passes false so that managed state is left untouched.
            Dispose(false);
        }

        /// <summary>
        /// Overrides <see cref="Panel.OnApplyTemplate"/>.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            IsUIInitialized = true;
        }

        /// <summary>
        /// Gets a value that indicates whether this instance is disposed.
        /// </summary>
        public bool IsDisposed { get; private set; }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        /// <param name="disposing">Set to true to release both managed and unmanaged resources; false to release only 
        /// unmanaged resources.</param>
        protected virtual void Dispose(bool disposing)
        {
            // This guard turns repeated Dispose calls into no-ops.
            if (!IsDisposed)
            {
                // free managed resources
                if (disposing && IsUIInitialized)
                {
                    IsUIInitialized = false;
                }

                // free native resources if there are any.
                IsDisposed = true;
            }
        }

        #region properties
        /// <summary>
        /// Gets or sets a value indicating whether AccordionPanel control stretches the expanded item to fill the 
        /// available space. 
        /// </summary>
        public bool Fill
        {
            get { return (bool)GetValue(FillProperty); }
            set { SetValue(FillProperty, value); }
        }

        /// <summary>
        /// Handles changes to the Fill property.
        /// </summary>
        private void OnFillChanged()
        {
            // Fill affects only the arrange outcome, but invalidating measure also triggers a new
            // arrange.
            this.InvalidateMeasure();
        }

        /// <summary>
        /// Gets or sets a value that indicates where the expanded item will be displayed.
        /// </summary>
        public ExpandDirection ExpandDirection
        {
            get { return (ExpandDirection)GetValue(ExpandDirectionProperty); }
            set { SetValue(ExpandDirectionProperty, value); }
        }

        /// <summary>
        /// Handles changes to the ExpandDirection property.
        /// </summary>
        private void OnExpandDirectionChanged()
        {
            // Every child is cast to C1Expander here and in layout, so a child of any other type
            // throws. The direction is copied down so that each expander lays out along the
            // panel's stacking axis.
            foreach (var item in this.Children)
            {
                ((C1Expander)item).ExpandDirection = this.ExpandDirection;
            }

            this.InvalidateMeasure();
        }

        #endregion

        #region dependency property

        /// <summary>
        /// Identifies the Fill dependency property.
        /// </summary>
        public static readonly DependencyProperty FillProperty =
            C1.WPF.Core.DependencyPropertyEx.Register<AccordionPanel, bool>(
                nameof(Fill),
                false, null, (c, o, n) => { c.OnFillChanged(); }, null, false);

        /// <summary>
        /// Identifies the ExpandDirection dependency property.
        /// </summary>
        public static readonly DependencyProperty ExpandDirectionProperty =
            C1.WPF.Core.DependencyPropertyEx.Register<AccordionPanel, ExpandDirection>(
                nameof(ExpandDirection),
                ExpandDirection.Down, null, (c, o, n) => { c.OnExpandDirectionChanged(); }, null, false);

        #endregion
    }
}
