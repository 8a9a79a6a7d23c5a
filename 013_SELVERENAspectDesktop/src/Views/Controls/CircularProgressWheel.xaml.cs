namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;
    using System.Windows.Shapes;
    using System.Windows.Threading;
    using System.ComponentModel;

    /// <summary>
    /// Code-behind class for the CircularProgressWheel UserControl.
    /// </summary>
    public partial class CircularProgressWheel : UserControl
    {
        #region Private Fields

        /// <summary>
        /// The timer object used to drive the animation.
        /// </summary>
        private readonly DispatcherTimer animationTimer;

        #endregion Private Fields

        #region Public Fields

        /// <summary>
        /// Dependency property for the fill color of the control's dots.
        /// </summary>
        public static readonly DependencyProperty FillProperty =
            DependencyProperty.Register(
                "Fill",
                typeof(Brush),
                typeof(CircularProgressWheel),
                new FrameworkPropertyMetadata(
                    Brushes.Black,
                    FrameworkPropertyMetadataOptions.AffectsRender));

        #endregion Public Fields

        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the CircularProgressWheel class.
        /// </summary>
        public CircularProgressWheel()
        {
            // InitializeComponent must run first so the named dots and the canvas handlers exist
            // before the timer is created.
            this.InitializeComponent();

            // ContextIdle priority lets each tick wait until layout and input work is done, so the
            // spinner never starves the UI thread it shares.
            this.animationTimer =
                new DispatcherTimer(
                    DispatcherPriority.ContextIdle,
                    this.Dispatcher);

            // 75 ms per tick; with ten dots a full cycle of the fade pattern takes 750 ms.
            this.animationTimer.Interval = new TimeSpan(0, 0, 0, 0, 75);
        }

        #endregion Public Constructors

        #region Public Properties

        /// <summary>
        /// Gets or sets the Brush used to fill in the control.
        /// </summary>
        public Brush Fill
        {
            get
            {
                return (Brush)this.GetValue(FillProperty);
            }
            set
            {
                this.SetValue(FillProperty, value);
            }
        }

        #endregion Public Properties

        #region Private Methods

        /// <summary>
        /// Handles the animation timer tick event.  This shifts all of the
        /// "dots" progressively to next one so give the visual effect of
        /// rotation.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the
        /// event data.</param>
        private void HandleAnimationTick(object sender, EventArgs e)
        {
            // Rotates the ten opacities one step: C0 takes C1's value and C9 takes C0's old value,
            // so the set of opacities (1.0 down to 0.1) is kept and only moves round the ring.
            var firstDotOpacity = this.C0.Opacity;
            this.C0.Opacity = this.C1.Opacity;
            this.C1.Opacity = this.C2.Opacity;
            this.C2.Opacity = this.C3.Opacity;
            this.C3.Opacity = this.C4.Opacity;
            this.C4.Opacity = this.C5.Opacity;
            this.C5.Opacity = this.C6.Opacity;
            this.C6.Opacity = this.C7.Opacity;
            this.C7.Opacity = this.C8.Opacity;
            this.C8.Opacity = this.C9.Opacity;
            this.C9.Opacity = firstDotOpacity;
        }

        /// <summary>
        /// Handles the Loaded event of the canvas holding the dots.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance containing
        /// the event data.</param>
        private void HandleLoaded(object sender, RoutedEventArgs e)
        {
            // Places the dots on a circle of radius 50 around (50,50), starting at angle PI and
            // advancing 0.6283185307179586 (2*PI/10) per dot, so ten dots exactly fill the circle.
            // Positions are set here, not in XAML, and are set again on every load.
            SetPosition(this.C0, Math.PI, 0, 0.6283185307179586);
            SetPosition(this.C1, Math.PI, 1, 0.6283185307179586);
            SetPosition(this.C2, Math.PI, 2, 0.6283185307179586);
            SetPosition(this.C3, Math.PI, 3, 0.6283185307179586);
            SetPosition(this.C4, Math.PI, 4, 0.6283185307179586);
            SetPosition(this.C5, Math.PI, 5, 0.6283185307179586);
            SetPosition(this.C6, Math.PI, 6, 0.6283185307179586);
            SetPosition(this.C7, Math.PI, 7, 0.6283185307179586);
            SetPosition(this.C8, Math.PI, 8, 0.6283185307179586);
            SetPosition(this.C9, Math.PI, 9, 0.6283185307179586);
        }

        /// <summary>
        /// Handles the Unloaded event of the canvas holding the dots.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance
        /// containing the event data.</param>
        private void HandleUnloaded(object sender, RoutedEventArgs e)
        {
            // Stopping on unload keeps the timer from ticking, and the dispatcher from holding
            // this control, after it leaves the tree.
            this.Stop();
        }

        /// <summary>
        /// Handles the IsVisibleChanged event of the Root control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">
        /// The <see cref="DependencyPropertyChangedEventArgs"/> instance
        /// containing the event data.
        /// </param>
        private void HandleVisibleChanged(
            object sender,
            DependencyPropertyChangedEventArgs e)
        {
            // In the designer no timer is started, so the design surface shows the static dots.
            if (DesignerProperties.GetIsInDesignMode(this))
            {
                return;
            }

            // IsVisible reports a bool, so NewValue is always a boolean here.
            var animate = (bool)e.NewValue;

            if (animate)
            {
                this.Start();
            }
            else
            {
                this.Stop();
            }
        }

        /// <summary>
        /// Sets the ellipse positions
        /// .
        /// </summary>
        /// <param name="ellipse">The ellipse.</param>
        /// <param name="offset">The offset.</param>
        /// <param name="posOffSet">The pos off set.</param>
        /// <param name="step">The step.</param>
        private void SetPosition(
            Ellipse ellipse,
            double offset,
            double posOffSet,
            double step)
        {
            // Dot 0 with offset PI gives sin(PI)=0 and cos(PI)=-1, so Left=50 and Top=0: the first
            // dot sits at the top centre of the 120x120 canvas.
            ellipse.SetValue(
                Canvas.LeftProperty,
                50 + (Math.Sin(offset + (posOffSet * step)) * 50));
            ellipse.SetValue(
                Canvas.TopProperty,
                50 + (Math.Cos(offset + (posOffSet * step)) * 50));
        }

        /// <summary>
        /// Starts the animation timer.
        /// </summary>
        private void Start()
        {
            // Start adds the handler each time it is called; it relies on each call being paired
            // with Stop, which removes it, otherwise a tick would run the handler more than once.
            this.animationTimer.Tick += this.HandleAnimationTick;
            this.animationTimer.Start();
        }

        /// <summary>
        /// Stops the animation timer.
        /// </summary>
        private void Stop()
        {
            this.animationTimer.Stop();
            // Removing the handler after stopping keeps Start/Stop pairs balanced so repeated
            // visibility changes leave exactly one subscription.
            this.animationTimer.Tick -= this.HandleAnimationTick;
        }
        #endregion Private Methods
    }
}
