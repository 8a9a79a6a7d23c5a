namespace ESRI.ArcGIS.Mobile
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Threading;

    /// <summary>
    /// The ScaleBar class draws a scale bar on the Map control.
    /// </summary>
    [DesignerCategory("code")] 
    public class ScaleBar : Component
    {
        // Keep space between right and bottom border of the map same as that between left and top border.
        private const int DefaultMargin = 5;

        // Transparency set to opaque.
        private const int DefaultOpaque = 255;

        // The width of the bar outline.
        private const int DefaultPenWidth = 1;

        // The width of the halo outline.
        private const int DefaultHaloPenWidth = 3;

        // Height of the bar. Eg. ScaleBarMaxHeight -  bar - ScaleBarMaxHeight.
        private const int DefaultBarHeight = 5;

        // Progress indicator width value as a percentage of the bar width.
        private const int DefaultProgressPercentageWidth = 25;

        // Progress indicator animation speed value.
        private const int DefaultProgressSpeed = 250;

        // The scale bar width in pixels.
        private const int DefaultWidth = 96;
        
        private delegate void NoArgDelegate();

        // The rounded scale value displayed by the scale bar.
        private double m_roundScale;

        private ScaleBarDisplayPosition m_position = ScaleBarDisplayPosition.TopLeft;

        // m_culturalInfo is used for getting the formatted decimals.
        private System.Globalization.CultureInfo m_culturalInfo = null;

        // DecimalSeparator for the culture info.
        private string m_decimalSeparator = null;

        // Indicates the height of the bar.
        private int m_barHeight = DefaultBarHeight;

        // Color of the bar.
        private Color m_barColor;

        // If true widths of the bar will be same.
        private bool m_fixedWidth = false;

        // The font of the text displayed under the scale bar.
        private Font m_font;

        // The textcolor of the text displayed under the scale bar.
        private Color m_textColor;

        // The measure unit of the scale bar.
        private SpatialReferences.Unit m_scaleBarUnit = SpatialReferences.Unit.Unknown;

        // Placeholder for scale text.
        private System.Text.StringBuilder m_scaleText;

        // Placeholder for scale unit.
        private System.Text.StringBuilder m_scaleUnitString;

        // Current round scale.
        private double m_currentScaleBarScale = -0d;

        // The color of the halo used to maintain visibility of the bar.
        private Color m_haloColor;
        
        // The outline pen of the halo.
        private Pen m_haloPen;

        // Brush of the scale bar.
        private SolidBrush m_barBrush;

        // Brush of the scale bar text.
        private SolidBrush m_foreBrush;

        // Brush of the halo.
        private SolidBrush m_haloBrush;

        // The height of the rectangle to draw.
        private int m_drawHeight;

        // The scale bar width in pixels.
        private int m_barWidth = DefaultWidth;

        // Map object that would be associated to scale bar.
        private Map m_map;

        // The scale of the map.
        private double m_mapScale;

        // The map control's width in pixels.
        private int m_mapWidth;

        // The map control's height in pixels.
        private int m_mapHeight;

        // The color of the scale bar outline.
        private Color m_outlineBarColor;

        // The outline pen of the scale bar.
        private Pen m_barOutLinePen;

        // The transparency of the scale bar.
        private int m_drawAlpha;

        // Set to true to show numeric separator in scale value displayed.
        private bool m_showNumericSeparator = true;

        // Set to true to show progress indicator while feature service refresh is in progress.
        private bool m_showProgress = true;
        
        // Thread used to draw progress indicator.
        private Thread m_progressThread;

        // Rectangle used to draw and move progress indicator on the ScaleBar.
        private Rectangle m_progressRectangle;

        // Initial X position of the progress indicator.
        private int m_progressRectangleInitialX;
        
        // Rectangle to draw on the map.
        private Rectangle m_drawRectangle;

        // To indicate progress start and end point.
        private ManualResetEvent m_startProgressRendering = new ManualResetEvent(false);
        
        // Progress indicator width value as a percentage of the ScaleBar width.
        private int m_progressWidthPercentage;

        // Progress indicator width.
        private int m_progressWidth;

        // Progress indicator animation speed value.
        private int m_progressSpeed;

        // Color of the progress indicator.
        private Color m_progressColor;
        
        // Brush of the progress indicator.
        private SolidBrush m_progressBrush;
        
        // Used to find maximum range of progress indicator.
        private bool m_maxProgress = false;

        // Holds Metric/U.S. Customary type measurement unit.
        private ScaleBarUnitSystem m_currentUnitSystem;

        // Holds Metric/U.S. Customary type measurement unit defined by the user.
        private ScaleBarUnitSystem m_definedUnitSystem;

        // Holds Metric/U.S. Customary unit labels.
        private ScaleBarUnitLabels m_unitLabels;

        // Defines position of the unit label relative to the bar.
        private ScaleBarUnitLabelPosition m_unitLabelPosition  = ScaleBarUnitLabelPosition.Below;

        // Rounded scalebar width.
        private int m_roundedWidth = 0;

        // indicates whether m_drawRectangle changed or not.
        private bool m_drawRectangleChanged;

        // The rectangle taking care of the halo and the bar.
        private Rectangle m_overallRectangle;

        // The bitmap that is used as a cache for the scale bar.
        private Bitmap m_bitmap;

        private NoArgDelegate m_drawScaleBarRectangleDelegate;

        private NoArgDelegate m_clearProgressDelegate;

        /// <summary>
        /// Initializes a new instance of the <see cref="ScaleBar"/> class.
        /// </summary>
        public ScaleBar()
        {
            m_font = new Font("Tahoma", 8f, FontStyle.Regular);

            // The unit labels and unit system both follow the current region's metric setting.
            if (System.Globalization.RegionInfo.CurrentRegion.IsMetric)
            {
                this.UnitLabels = new MetricUnitLabels();
            }
            else
            {
                this.UnitLabels = new USCustomaryUnitLabels();
            }

            // The culture is cloned so that FormatScaleToString can change the decimal digits
            // without affecting the thread's current culture.
            m_culturalInfo = System.Globalization.CultureInfo.CurrentCulture.Clone() as System.Globalization.CultureInfo;
            m_decimalSeparator = m_culturalInfo.NumberFormat.NumberDecimalSeparator;

            this.UnitSystem = (System.Globalization.RegionInfo.CurrentRegion.IsMetric) ? ScaleBarUnitSystem.Metric : ScaleBarUnitSystem.USCustomary;
            m_drawAlpha = DefaultOpaque;
            // These Reset calls go through the colour setters, which build the lazy pens and
            // brushes with m_drawAlpha, so m_drawAlpha must be set first.
            this.ResetBarColor();
            this.ResetOutlineBarColor();
            this.ResetTextColor();
            this.ResetHaloColor();
            this.ResetProgressColor();

            m_scaleText = new System.Text.StringBuilder();
            m_scaleUnitString = new System.Text.StringBuilder();

            this.Font = new Font("Tahoma", 8f, FontStyle.Regular);
            this.DisplayPosition = ScaleBarDisplayPosition.TopLeft;
            this.UnitLabelPosition = ScaleBarUnitLabelPosition.Below;
            this.Width = ScaleBar.DefaultWidth;
            this.ProgressSpeed = ScaleBar.DefaultProgressSpeed;
            this.ProgressWidth = ScaleBar.DefaultProgressPercentageWidth;
            
            // The delegates are created once and reused for every BeginInvoke, so each frame does
            // not allocate a new delegate.
            m_drawScaleBarRectangleDelegate = new NoArgDelegate(this.DrawScaleBarRectangle);
            m_clearProgressDelegate = new NoArgDelegate(this.ClearProgress);
        }

        private Pen HaloPen
        {
            get
            {
                if (m_haloPen == null)
                {
                    // The pens and brushes are built on first use and after that only have their
                    // colour changed, so they stay for the component's lifetime until Dispose.
                    m_haloPen = PaintOperation.CreatePen(m_drawAlpha, m_haloColor, DefaultHaloPenWidth);
                }

                return m_haloPen;
            }
        }

        private Pen BarOutlinePen
        {
            get
            {
                if (m_barOutLinePen == null)
                {
                    m_barOutLinePen = PaintOperation.CreatePen(m_drawAlpha, m_outlineBarColor, DefaultPenWidth);
                }

                return m_barOutLinePen;
            }
        }

        private SolidBrush ProgressBrush
        {
            get
            {
                if (m_progressBrush == null)
                {
                    m_progressBrush = PaintOperation.CreateBrush(m_drawAlpha, m_progressColor);
                }

                return m_progressBrush;
            }
        }

        private SolidBrush BarBrush
        {
            get
            {
                if (m_barBrush == null)
                {
                    m_barBrush = PaintOperation.CreateBrush(m_drawAlpha, m_barColor);
                }

                return m_barBrush;
            }
        }

        private SolidBrush ForeBrush
        {
            get
            {
                if (m_foreBrush == null)
                {
                    m_foreBrush = PaintOperation.CreateBrush(m_drawAlpha, m_textColor);
                }

                return m_foreBrush;
            }
        }

        private SolidBrush HaloBrush
        {
            get
            {
                if (m_haloBrush == null)
                {
                    m_haloBrush = PaintOperation.CreateBrush(m_drawAlpha, m_haloColor);
                }

                return m_haloBrush;
            }
        }
        
        /// <summary>
        /// Initializes a new instance of the <see cref="ScaleBar"/> class.
        /// </summary>
        public ScaleBar(IContainer container)
            : this()
        {
            if (container == null)
            {
                throw new System.ArgumentNullException("container");
            }

            container.Add(this);
        }

        /// <summary>
        /// Gets or sets the BarColor of the ScaleBar.
        /// </summary>
        public Color BarColor
        {
            get
            {
                return m_barColor;
            }

            set
            {
                m_barColor = value;
                
                // Recreate the brush with the new color.
                BarBrush.Color = PaintOperation.FromArgb(m_drawAlpha, m_barColor);
                this.InvalidateMap();
            }
        }

        private void ResetBarColor()
        {
            this.BarColor = SystemColors.ActiveCaption;
        }

        private bool ShouldSerializeBarColor()
        {
            return m_barColor != SystemColors.ActiveCaption;
        }

        /// <summary>
        /// Gets or sets the Location on the Map where ScaleBar should display.
        /// DisplayPosition specifies the region of a MapControl to display the ScaleBar.
        /// </summary>
        public ScaleBarDisplayPosition DisplayPosition
        {
            get
            {
                return m_position;
            }

            set
            {
                m_position = value;
                this.InvalidateMap();
            }
        }

        private void ResetDisplayPosition()
        {
            m_position = ScaleBarDisplayPosition.TopLeft;
        }

        private bool ShouldSerializeDisplayPosition()
        {
            return m_position != ScaleBarDisplayPosition.TopLeft ? true : false;
        }

        /// <summary>
        /// Gets the RoundedScaleBarWidth of the ScaleBar in the Map.
        /// </summary>
        public int RoundedWidth
        {
            get
            {
                return m_roundedWidth;
            }
        }

        /// <summary>
        /// Gets or sets the FixedWidth of the ScaleBar. 
        /// If set to true, Scale bar will display same widths throughout the application session.
        /// </summary>
        [DefaultValue(false)]
        public bool FixedWidth
        {
            get
            {
                return m_fixedWidth;
            }

            set
            {
                m_fixedWidth = value;
                m_mapScale = 0;
                this.InvalidateMap();
            }
        }

        /// <summary>
        /// Gets or sets the Font of the ScaleBar.
        /// </summary>
        public Font Font
        {
            get
            {
                return m_font;
            }
            
            set
            {
                // Setting the same instance again returns early, because otherwise the font in use
                // would be disposed.
                if (ReferenceEquals(m_font, value))
                {
                    return;
                }

                if (m_font != null)
                {
                    // This setter disposes the previous font, so a font passed in belongs to the
                    // ScaleBar from then on.
                    m_font.Dispose();
                }

                m_font = value;
                this.InvalidateMap();
            }
        }

        private void ResetFont()
        {
            if (m_font != null)
            {
                m_font.Dispose();
            }
            
            m_font = new Font("Tahoma", 8f, FontStyle.Regular);
        }

        private bool ShouldSerializeFont()
        {
            Font f = new Font("Tahoma", 8f, FontStyle.Regular);
            try
            {
                // This compares references, so the check returns true for any font other than the
                // temporary one.
                return !ReferenceEquals(m_font, f);
            }
            finally
            {
                f.Dispose();
            }
        }

        /// <summary>
        /// Gets or sets the TextColor of the ScaleBar.
        /// </summary>
        public Color TextColor
        {
            get
            {
                return m_textColor;
            }
            
            set
            {
                m_textColor = value;

                // Recreate the brush with the new color.
                ForeBrush.Color = PaintOperation.FromArgb(m_drawAlpha, m_textColor);
                this.InvalidateMap();
            }
        }
        
        private void ResetTextColor()
        {
            this.TextColor = SystemColors.ControlText;
        }

        private bool ShouldSerializeTextColor()
        {
            return m_textColor != SystemColors.ControlText;
        }

        /// <summary>
        /// Gets or sets the HaloColor of the ScaleBar.
        /// </summary>
        public Color HaloColor
        {
            get
            {
                return m_haloColor;
            }
            
            set
            {
                m_haloColor = value;

                // Recreate the pen and brush with the new color.
                this.HaloPen.Color = PaintOperation.FromArgb(m_drawAlpha, m_haloColor);
                this.HaloBrush.Color = PaintOperation.FromArgb(m_drawAlpha, m_haloColor);
                this.InvalidateMap();
            }
        }

        private void ResetHaloColor()
        {
            this.HaloColor = SystemColors.Control;
        }

        private bool ShouldSerializeHaloColor()
        {
            return m_haloColor != SystemColors.Control;
        }

        /// <summary>
        /// Gets or sets the height of the bar.
        /// </summary>
        [DefaultValue(DefaultBarHeight)]
        public int Height
        {
            get
            {
                return m_barHeight;
            }
            
            set
            {
                int newValue = value;

                if (m_map != null)
                {
                    // The limit is checked only when a map is attached. A value set before
                    // attaching is not checked against the map.
                    if (newValue < 0 || newValue > m_map.Height)
                    {
                        throw new ArgumentOutOfRangeException("value", ESRI.ArcGIS.Mobile.Properties.Resources.ArgumentOutOfRangeException_InvalidControlHeight);
                    }
                }

                m_barHeight = newValue;
                this.InvalidateMap();
            }
        }
        
        private void AttachToMap()
        {
            if (m_map != null)
            {
                m_map.Paint += this.OnMapPaint;
                m_map.ExtentChanged += this.OnExtentChanged;
                m_map.DataSynchronizationStarted += this.OnDataSynchronizationStarted;
                m_map.DataSynchronizationFinished += this.OnDataSynchronizationFinished;
            }
        }

        private void DetachFromMap()
        {
            if (m_map != null)
            {
                m_map.Paint -= this.OnMapPaint;
                m_map.ExtentChanged -= this.OnExtentChanged;
                m_map.DataSynchronizationStarted -= this.OnDataSynchronizationStarted;
                m_map.DataSynchronizationFinished -= this.OnDataSynchronizationFinished;
            }
        }

        /// <summary>
        /// Gets or sets the Map with which to associate the ScaleBar.
        /// Scalebar automatically refreshes itself if the MapControl is refreshed.
        /// </summary>
        public Map Map
        {
            get
            {
                return m_map;
            }

            set
            {
                if (ReferenceEquals(m_map, value))
                {
                    return;
                }
                
                if (m_map != null)
                {
                    // The cached values are cleared so that the next map recomputes the width,
                    // even at an equal scale.
                    m_roundedWidth = 0;
                    m_currentUnitSystem = ScaleBarUnitSystem.Metric;
                    m_roundScale = 0;
                    m_mapScale = 0;
                    this.InvalidateMap();
                }

                // Handlers are always removed from the old map before the new one is stored, so
                // events from a replaced map do not reach this bar.
                this.DetachFromMap();
                
                m_map = value;
                
                this.AttachToMap();

                if (m_map == null)
                {
                    return;
                }
                
                this.InvalidateMap();
            }
        }

        /// <summary>
        /// Gets or sets the MobileService that will be used by the ScaleBar.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("This property is not used anymore.")]
        public ESRI.ArcGIS.Mobile.MobileServices.MobileService MobileService
        {
            get
            {
                return null;
            }

            set
            {
            }
        }

        /// <summary>
        /// Gets or sets the Bar outline color of the ScaleBar.
        /// </summary>
        public Color OutlineBarColor
        {
            get
            {
                return m_outlineBarColor;
            }
            
            set
            {
                m_outlineBarColor = value;

                // Recreate the pen with the new color.
                this.BarOutlinePen.Color = PaintOperation.FromArgb(m_drawAlpha, m_outlineBarColor);
                this.InvalidateMap();
            }
        }
        
        private void ResetOutlineBarColor()
        {
            this.OutlineBarColor = SystemColors.ActiveBorder;
        }

        private bool ShouldSerializeOutlineBarColor()
        {
            return m_outlineBarColor != SystemColors.ActiveBorder;
        }
        
        /// <summary>
        /// Gets or sets the ShowProgress of the ScaleBar.
        /// </summary>
        [DefaultValue(true)]
        public bool ShowProgress
        {
            get
            {
                return m_showProgress;
            }
            
            set
            {
                m_showProgress = value;

                if (m_map == null || !m_map.IsValid)
                {
                    return;
                }

                if (m_showProgress)
                {
                    this.StartProgressRendering();
                }
                else
                {
                    this.StopProgressRendering();
                    m_map.Invalidate();
                }
            }
        }

        /// <summary>
        /// Gets or sets the ProgressWidth of the ScaleBar.
        /// </summary>
        [DefaultValue(DefaultProgressPercentageWidth)]
        public int ProgressWidth
        {
            get
            {
                return m_progressWidthPercentage;
            }
            
            set
            {
                int newValue = value;
                m_progressWidthPercentage = newValue;
            }
        }

        /// <summary>
        /// Gets or sets the ProgressSpeed of the ScaleBar.
        /// </summary>
        [DefaultValue(DefaultProgressSpeed)]
        public int ProgressSpeed
        {
            get
            {
                return m_progressSpeed;
            }
            
            set
            {
                m_progressSpeed = value;

                if (m_progressSpeed < 10)
                {
                    m_progressSpeed = 10;
                }
            }
        }

        /// <summary>
        /// Gets or sets the ProgressColor of the ScaleBar.
        /// </summary>
        public Color ProgressColor
        {
            get
            {
                return m_progressColor;
            }
            
            set
            {
                m_progressColor = value;

                // Recreate the brush with the new color.
                ProgressBrush.Color = PaintOperation.FromArgb(m_drawAlpha, m_progressColor);
                this.InvalidateMap();
            }
        }

        private void ResetProgressColor()
        {
            this.ProgressColor = SystemColors.Info;
        }

        private bool ShouldSerializeProgressColor()
        {
            return m_progressColor != SystemColors.Info;
        }

        /// <summary>
        /// Gets current measurement unit used for the rendering the scale bar.
        /// </summary>
        public ESRI.ArcGIS.Mobile.SpatialReferences.Unit SpatialUnit
        {
            get
            {
                return m_scaleBarUnit;
            }
        }

        /// <summary>
        /// Gets or sets the ShowNumericSeparator of the ScaleBar.
        /// </summary>
        [DefaultValue(true)]
        public bool ShowNumericSeparator
        {
            get
            {
                return m_showNumericSeparator;
            }

            set
            {
                m_showNumericSeparator = value;
                this.InvalidateMap();
            }
        }

        /// <summary>
        /// Gets or sets the UnitSystem of the ScaleBar.
        /// </summary>
        public ScaleBarUnitSystem UnitSystem
        {
            get
            {
                return m_definedUnitSystem;
            }

            set
            {
                if (m_definedUnitSystem == value)
                {
                    return;
                }

                m_definedUnitSystem = value;
                if (m_definedUnitSystem == ScaleBarUnitSystem.USCustomary)
                {
                    // An existing label set of the right kind is kept, which preserves custom
                    // labels. A label set of the other kind is replaced.
                    if (m_unitLabels == null || m_unitLabels.GetType() != typeof(USCustomaryUnitLabels))
                    {
                        m_unitLabels = new USCustomaryUnitLabels();
                    }
                    
                    this.UnitLabels = m_unitLabels as USCustomaryUnitLabels;
                }
                else
                {
                    if (m_unitLabels == null || m_unitLabels.GetType() != typeof(MetricUnitLabels))
                    {
                        m_unitLabels = new MetricUnitLabels();
                    }

                    this.UnitLabels = m_unitLabels as MetricUnitLabels;
                }

                this.InvalidateMap();
            }
        }
        
        private void ResetUnitSystem()
        {
            this.UnitSystem = (System.Globalization.RegionInfo.CurrentRegion.IsMetric) ? ScaleBarUnitSystem.Metric : ScaleBarUnitSystem.USCustomary;
        }

        private bool ShouldSerializeUnitSystem()
        {
            return m_definedUnitSystem != (System.Globalization.RegionInfo.CurrentRegion.IsMetric ? ScaleBarUnitSystem.Metric : ScaleBarUnitSystem.USCustomary);
        }

        /// <summary>
        /// Gets or sets the UnitLabelPosition of the ScaleBar.
        /// </summary>
        public ScaleBarUnitLabelPosition UnitLabelPosition
        {
            get
            {
                return m_unitLabelPosition;
            }
            
            set
            {
                m_unitLabelPosition = value;
                this.InvalidateMap();
            }
        }
        
        private void ResetUnitLabelPosition()
        {
            m_unitLabelPosition = ScaleBarUnitLabelPosition.Below;
        }

        private bool ShouldSerializeUnitLabelPosition()
        {
            return m_unitLabelPosition != ScaleBarUnitLabelPosition.Below;
        }

        /// <summary>
        /// Gets or sets the UnitLabel for the Scale Value on ScaleBar.
        /// </summary>
        public ScaleBarUnitLabels UnitLabels
        {
            get
            {
                return m_unitLabels;
            }

            set
            {
                m_unitLabels = value;
                this.InvalidateMap();
            }
        }

        /// <summary>
        /// Gets or sets the Width of the ScaleBar.
        /// </summary>
        [DefaultValue(DefaultWidth)]
        public int Width
        {
            get
            {
                return m_barWidth;
            }
            
            set
            {
                int newValue = value;

                if (m_map != null)
                {
                    // As with Height, the range is checked only when a map is attached.
                    if (newValue < 0 || newValue > m_map.Width)
                    {
                        throw new ArgumentOutOfRangeException("value", ESRI.ArcGIS.Mobile.Properties.Resources.ArgumentOutOfRangeException_InvalidControlWidth);
                    }
                }

                m_barWidth = newValue;
                m_mapScale = 0;
                this.InvalidateMap();
            }
        }

        /// <summary>
        /// Clean up any resources being used. Unregister the ScaleBar with associated MapControl.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing)
                {
                    this.DetachFromMap();
                    
                    m_map = null;

                    if (m_barBrush != null)
                    {
                        m_barBrush.Dispose();
                    }

                    m_barBrush = null;

                    if (m_barOutLinePen != null)
                    {
                        m_barOutLinePen.Dispose();
                    }

                    m_barOutLinePen = null;

                    if (m_haloPen != null)
                    {
                        m_haloPen.Dispose();
                    }

                    m_haloPen = null;
                    
                    if (m_foreBrush != null)
                    {
                        m_foreBrush.Dispose();
                    }

                    m_foreBrush = null;

                    if (m_progressBrush != null)
                    {
                        m_progressBrush.Dispose();
                    }

                    m_progressBrush = null;

                    if (m_haloBrush != null)
                    {
                        m_haloBrush.Dispose();
                    }

                    m_haloBrush = null;
                    
                    if (m_font != null)
                    {
                        m_font.Dispose();
                    }

                    m_font = null;
                    
                    if (m_progressThread != null)
                    {
                        // The animation thread may be blocked on the event, so it is aborted
                        // rather than signalled.
                        m_progressThread.Abort();
                        m_progressThread = null;
                    }
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
        
        private void InvalidateMap()
        {
            if (m_map != null)
            {
                m_map.Invalidate();
            }
        }

        /// <summary>
        /// Handles the MapControl - Paint event.
        /// </summary>
        /// <param name="sender">Sender of the event.</param>
        /// <param name="e">MapPaintEventArgs of the event</param>
        private void OnMapPaint(object sender, MapPaintEventArgs e)
        {
            // This would occur if the MapControl and Display are not attached.
            if (m_map == null || !(m_map as IIMap).IsInitialized || e.Display == null || m_map.Unit == null)
            {
                return;
            }

            // The width has to be computed before the rectangle, because ScaleBarRectangle reads
            // m_roundedWidth.
            CalculateScaleBarWidth();

            // Prevent Scale Bar display if Map Scale less than zoom level 1.
            if (m_map.Scale < 0.1)
            {
                return;
            }

            // The map background under the bar is captured into m_bitmap each paint, so the
            // progress animation can redraw over a clean copy without a full map repaint.
            m_drawRectangle = this.ScaleBarRectangle(e.Graphics);
            if (m_bitmap != null)
            {
                m_bitmap.Dispose();
            }
            
            // If need to draw halo take care of it.
            if (m_haloColor != Color.Transparent)
            {
                // The halo pen is 3 pixels wide, so the captured area is moved out by one pixel
                // and grown by the pen width to hold the halo stroke.
                m_overallRectangle = new Rectangle((m_drawRectangle.Left - 1), (m_drawRectangle.Top - 1), (m_drawRectangle.Width + DefaultHaloPenWidth), (m_drawRectangle.Height + DefaultHaloPenWidth));
            }
            else
            {
                m_overallRectangle = new Rectangle(m_drawRectangle.Left, m_drawRectangle.Top, (m_drawRectangle.Width + DefaultPenWidth), (m_drawRectangle.Height + DefaultPenWidth));
            }

            m_bitmap = e.Display.GetBitmap(m_overallRectangle);

            // Draw the scalebar rectangle
            this.DrawScaleBarRectangle(e.Graphics);

            // Draw the scale text
            this.DrawScaleBarText(e.Graphics);
        }

        private void OnDataSynchronizationFinished(object sender, System.EventArgs e)
        {
            // The event is reset before the redraw, so ClearProgress paints the bar without the
            // marker.
            StopProgressRendering();
            
            if (m_map == null || !m_map.IsValid)
            {
                return;
            }

            if (m_map.InvokeRequired)
            {
                // Synchronization may finish on a worker thread, and drawing needs the map's UI
                // thread.
                m_map.BeginInvoke(m_clearProgressDelegate);
            }
            else
            {
                this.ClearProgress();
            }
        }

        private void OnDataSynchronizationStarted(object sender, System.EventArgs e)
        {
            this.StartProgressRendering();
        }

        /// <summary>
        /// Handles the MapControl - OnExtentChanged event.
        /// </summary>
        /// <param name="sender">Sender of the event.</param>
        /// <param name="e">Empty EventArgs of the event</param>
        private void OnExtentChanged(object sender, System.EventArgs e)
        {
            if (m_map == null || !m_map.IsValid || m_map.Unit == null)
            {
                return;
            }

            if (m_map.InvokeRequired)
            {
                // Width is recomputed on the map's thread, so it never races with painting.
                m_map.BeginInvoke(new ThreadStart(() => { this.CalculateScaleBarWidth(); }));
            }
            else
            {
                this.CalculateScaleBarWidth();
            }
        }

        private void CalculateScaleBarWidth()
        {
            // Recompute only if width set and map scale changed.
            if (m_barWidth == 0 || m_barWidth > m_map.Width)
            {
                return;
            }

            // The work is skipped when neither the scale nor the unit system has changed. Clearing
            // m_mapScale to 0 forces a new calculation.
            if (m_map.Scale == m_mapScale && m_currentUnitSystem == m_definedUnitSystem)
            {
                return;
            }

            m_mapScale = m_map.Scale;
            m_currentUnitSystem = m_definedUnitSystem;

            // Estimation of the round scalebar value is done using the inches or the centimeter measurement unit.
            // Once we get the prospective round scale in inches or centimeter,
            // It is converted to mapunit. Since mapunit equivalent value is projected to the client pixel value, 
            // any unit changes shall ultimately result in same width of the rounded scale bar.
            ESRI.ArcGIS.Mobile.SpatialReferences.Unit displayMeasureUnit = (m_currentUnitSystem == ScaleBarUnitSystem.Metric) ? ESRI.ArcGIS.Mobile.SpatialReferences.Unit.Centimeter : ESRI.ArcGIS.Mobile.SpatialReferences.Unit.Inch;
            // The pixel width is changed to a map distance and then to centimetres or inches. The
            // unit chosen from that value decides how the distance is shown.
            double notRounded = m_map.ToMap(m_barWidth);
            double distance;

            // Angular map units have no linear conversion here, so the distance is scaled through
            // the map unit's inch factor first.
            if (m_map.Unit.IsAngular)
            {
                distance = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.FromUnitToUnit((notRounded * m_map.Unit.InchUnitFactor), ESRI.ArcGIS.Mobile.SpatialReferences.Unit.Inch, displayMeasureUnit);
            }
            else
            {
                distance = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.FromUnitToUnit(notRounded, m_map.Unit, displayMeasureUnit);
            }

            this.ComputeScaleBarUnit(distance);
            double mapDistance = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.FromUnitToUnit(distance, displayMeasureUnit, m_scaleBarUnit);

            // If Fixed Width is true, calculate the round scaleBar value and populate it, else populate only round scaleBar value.
            if (!m_fixedWidth)
            {
                // The rounded distance is turned back into map units and then into pixels, so the
                // bar's drawn width matches the rounded label and not the configured width.
                m_roundScale = this.RoundScale(mapDistance);
                if (m_map.Unit.IsAngular)
                {
                    notRounded = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.FromUnitToUnit(m_roundScale, m_scaleBarUnit, ESRI.ArcGIS.Mobile.SpatialReferences.Unit.Inch) / m_map.Unit.InchUnitFactor;
                }
                else
                {
                    notRounded = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.FromUnitToUnit(m_roundScale, m_scaleBarUnit, m_map.Unit);                
                }
                
                m_roundedWidth = m_map.ToClient(notRounded);  
            }
            else
            {
                // With a fixed width the exact distance is shown and the bar keeps the configured
                // pixel width.
                m_roundScale = mapDistance;
                m_roundedWidth = m_barWidth;
            }
        }

        private void ComputeScaleBarUnit(double distance)
        {
            if (m_definedUnitSystem == ScaleBarUnitSystem.Metric)
            {
                // The unit is picked by the digit count of the rounded centimetre value: four or
                // more digits give kilometres, two or three give metres, and one digit gives
                // centimetres. For example, 1500 cm shows in kilometres and 45 cm in metres.
                int fixWidth = System.Convert.ToInt32(distance).ToString().Length;
                if (fixWidth >= 4)
                {
                    m_scaleBarUnit = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.Kilometer;
                }
                else if (fixWidth >= 2)
                {
                    m_scaleBarUnit = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.Meter;
                }
                else
                {
                    m_scaleBarUnit = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.Centimeter;
                }
            }
            else
            {
                // The thresholds are in inches: 63360 inches is one mile, 3600 inches is 100
                // yards, and 120 inches is 10 feet.
                if (distance >= 63360)
                {
                    m_scaleBarUnit = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.Mile;
                }
                else if (distance >= 3600)
                {
                    m_scaleBarUnit = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.Yard;
                }
                else if (distance >= 120)
                {
                    m_scaleBarUnit = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.Foot;
                }
                else
                {
                    m_scaleBarUnit = ESRI.ArcGIS.Mobile.SpatialReferences.Unit.Inch;
                }
            }
        }

        /// <summary>
        /// Does rounding of mapdistance to get the round scale values.
        /// </summary>
        private double RoundScale(double mapDistance)
        {
            int numDigitsInMapWidth = 0;
            int firstDigitInMapWidth = 0;
            double power = 0d;
            double bottomEnd = 0d;
            double topEnd = 0d;
            int index;
            double fifthPart;

            // Find if mapDistance has fractional digits.
            if (mapDistance < 1)
            {
                // Get the number of significant digits after decimal separator.
                numDigitsInMapWidth = this.FindFirstSignificantDigitsInDecimal(mapDistance) + 1;
                power = 1 / System.Math.Pow(10d, numDigitsInMapWidth);
                fifthPart = 1 / System.Math.Pow(10d, numDigitsInMapWidth + 1);

                // Check between which 5th part of 10 mapDistance lies.
                // Find bottomEnd and topEnd of the range the mapdistance lies in.
                for (index = 0; index < 5; index++)
                {
                    // The constant 25 multiplied by one tenth of the step gives steps of 2.5
                    // tenths, so the five ranges below 1 are fixed multiples of that step. For
                    // example, with 0.03 the step is 0.001 and the ranges are 0 to 0.025, 0.025 to
                    // 0.05 and so on.
                    bottomEnd = DefaultProgressPercentageWidth * index * fifthPart;
                    topEnd = DefaultProgressPercentageWidth * (index + 1) * fifthPart;
                    if (mapDistance >= bottomEnd && mapDistance < topEnd)
                    {
                        break;
                    }
                }

                // Special case, should be in range between 0 to .05, set index = 0
                if (bottomEnd == 0)
                {
                    bottomEnd = bottomEnd + power;
                }
            }
            else
            {
                // Get the number of significant digits in the width
                numDigitsInMapWidth = System.Convert.ToInt32(mapDistance).ToString().Length;

                // Round to first significant digit.
                firstDigitInMapWidth = numDigitsInMapWidth - 1;

                // For example if numDigitsInMapWidth is 5, power = 10^4 = 10,000
                power = System.Math.Pow(10d, firstDigitInMapWidth);
                fifthPart = power * 0.5;

                // First digit as integer portion of mapDistance / (10 power number of digits - 1)
                // For example (1234 / 1000) = [1.234], so index = 1
                index = System.Convert.ToInt32(System.Math.Floor(mapDistance / System.Math.Pow(10d, firstDigitInMapWidth)));

                // Check between which 5th part of 10 mapDistance lies.
                // Find bottomEnd and TopEnd of the range the mapdistance lies in.
                for (int i = 0; i < 5; i++)
                {
                    bottomEnd = (index * power) + (fifthPart * i);
                    topEnd = (index * power) + (fifthPart * (i + 1));
                    if (mapDistance >= bottomEnd && mapDistance < topEnd)
                    {
                        break;
                    }
                }
            }

            // The result is always the lower end of the matching range, so the displayed distance
            // is never larger than the measured one.
            return bottomEnd;
        }

        /// <summary>
        /// Calculate the number of digits after decimal separator.
        /// </summary>
        private int NumberOfDigitsAfterDecimalSeparator(double value)
        {
            // The separator comes from the current culture, so the count matches what the default
            // ToString call gives in that culture.
            int indexDecimalSeparator = value.ToString().IndexOf(m_decimalSeparator);
            if (indexDecimalSeparator == -1)
            {
                return 0;
            }

            // For example, with "0.125" and "." as separator the result is 5 minus 2, which is 3.
            return value.ToString().Length - (indexDecimalSeparator + m_decimalSeparator.Length);
        }

        private int FindFirstSignificantDigitsInDecimal(double value)
        {
            // The result is the zero-based position of the first non-zero digit after the
            // separator. For example, 0.003 gives 2, and for inputs shorter than three characters
            // it gives 0.
            int numDigit = this.NumberOfDigitsAfterDecimalSeparator(value);
            string strValue = value.ToString();
            if (strValue.Length < 3)
            {
                return 0;
            }

            int indexOfDecimalSeparator = strValue.IndexOf(m_decimalSeparator);
            
            if (indexOfDecimalSeparator == -1)
            {
                return 0;
            }

            strValue = strValue.Substring(strValue.IndexOf(m_decimalSeparator) + 1);
            string strValueChar = string.Empty;
            int[] numDigitArray = new int[numDigit];
            int intVal = 0;
            int indexnumDigitArray = 0;

            for (int index = 0; index < numDigit; index++)
            {
                strValueChar = strValue.Substring(index, 1);
                intVal = System.Convert.ToInt32(strValueChar);
                numDigitArray[index] = intVal;
                indexnumDigitArray = index;
                if (intVal > 0)
                {
                    break;
                }
            }

            return indexnumDigitArray;
        }

        private void FormatScaleToString()
        {
            // The text is rebuilt only when the rounded value or the unit changes, so repaints
            // with no change reuse the buffered string.
            bool scaleUnitChanged = m_scaleUnitString.ToString() != m_scaleBarUnit.UnitName;
            if (m_roundScale == m_currentScaleBarScale && !scaleUnitChanged)
            {
                return;
            }

            if (m_scaleText.Length != 0)
            {
                m_scaleText.Length = 0;
            }

            if (scaleUnitChanged)
            {
                m_scaleUnitString.Length = 0;
                m_scaleUnitString.Append(m_unitLabels.ToString(m_scaleBarUnit));
            }

            int numberOfSignificantDigitsAfterDecimalSeparator = this.NumberOfDigitsAfterDecimalSeparator(m_roundScale);

            // Below map scale 1 the value is shown with exactly two decimals, whatever digits the
            // value holds.
            if (m_map.Scale < 1)
            {
                numberOfSignificantDigitsAfterDecimalSeparator = 2;
            }
            
            // m_culturalInfo is a clone, so changing its decimal digits leaves the thread's
            // current culture as it was.
            m_culturalInfo.NumberFormat.NumberDecimalDigits = numberOfSignificantDigitsAfterDecimalSeparator;
            
            if (m_showNumericSeparator)
            {
                m_scaleText.Append(m_roundScale.ToString("N", m_culturalInfo));
            }
            else
            {
                m_scaleText.Append(m_roundScale.ToString("F" + numberOfSignificantDigitsAfterDecimalSeparator));                
            }

            m_scaleText.Append(" " + m_scaleUnitString);

            m_currentScaleBarScale = m_roundScale;
        }

        /// <summary>
        /// Calculates the text extent of the string (Eg "0 m").
        /// </summary>
        /// <param name="graphics">Graphics object used to measure the string.</param>
        /// <param name="text">The string to measure</param>
        /// <returns>The display area required to draw the passed string</returns>
        private Size MeasureText(Graphics graphics, string text)
        {
            return graphics.MeasureString(text, m_font).ToSize();
        }

        /// <summary>
        /// Calculates the scale bar rectangle on the map.
        /// </summary>
        private Rectangle ScaleBarRectangle(Graphics graphics)
        {
            m_drawHeight = this.ScaleBarBoundsHeight(graphics);
            m_mapWidth = m_map.Width;
            m_mapHeight = m_map.Height;
            Rectangle barRect = new Rectangle();

            int spaceWidth = m_mapWidth - m_roundedWidth;
            barRect.Width = m_roundedWidth;
            barRect.Height = m_barHeight;

            // Set the left-most location of the bar
            if (m_position == ScaleBarDisplayPosition.BottomCenter || m_position == ScaleBarDisplayPosition.TopCenter)
            {
                // The shift by one halves the free space to center the bar horizontally.
                barRect.X = spaceWidth >> 1;
            }

            if (m_position == ScaleBarDisplayPosition.TopRight || m_position == ScaleBarDisplayPosition.BottomRight)
            {
               barRect.X = spaceWidth - 7;
            }
            
            // Set the bottom location of the bar
            if (m_position == ScaleBarDisplayPosition.BottomLeft
                || m_position == ScaleBarDisplayPosition.BottomCenter
                || m_position == ScaleBarDisplayPosition.BottomRight)
            {
                barRect.Y = (m_unitLabelPosition == ScaleBarUnitLabelPosition.Below) ? (m_mapHeight - m_drawHeight - 8) : (m_mapHeight - m_barHeight - 7);
            }

            // Set the top location of the bar
            if (m_position == ScaleBarDisplayPosition.TopLeft
                || m_position == ScaleBarDisplayPosition.TopCenter
                || m_position == ScaleBarDisplayPosition.TopRight)
            {
                barRect.Y = m_unitLabelPosition == ScaleBarUnitLabelPosition.Above ? (m_drawHeight - m_barHeight + 5) : 6;
            }
            
            // Just to ensure bar shows up below.
            if (barRect.X == 0)
            {
                barRect.X = DefaultMargin + 1;
            }

            // The progress rectangle is rebuilt only when the bar moves or resizes, so an
            // animation in progress keeps its X across repaints of the same bar.
            m_drawRectangleChanged = barRect.Equals(m_drawRectangle) ? false : true;

            if (m_showProgress && m_drawRectangleChanged)
            {
                this.InitializeProgressRectangle(barRect);
            }

            return barRect;
        }

        private void InitializeProgressRectangle(Rectangle rectangle)
        {
            // Integer percentage math: a 96 pixel bar at 25 percent gives a 24 pixel marker.
            m_progressWidth = (rectangle.Width * m_progressWidthPercentage) / 100;  
            
            // This will be used for reset.
            if (m_progressRectangle.IsEmpty)
            {
                m_progressRectangleInitialX = rectangle.X;
            }

            // Moved down 2 and made 3 shorter, the marker stays inside the 1 pixel outline.
            m_progressRectangle = new Rectangle(rectangle.X, rectangle.Y + 2, m_progressWidth, rectangle.Height - 3);
        }

        private void DrawScaleBarRectangle()
        {
            if (m_map == null)
            {
                return;
            }

            using (Graphics graph = m_map.CreateGraphics())
            {
                this.DrawScaleBarRectangle(graph);
            }
        }

        /// <summary>
        /// Draws the scale bar on the bound display.
        /// </summary>
        private void DrawScaleBarRectangle(Graphics graphics)
        {
            if (m_map.SuspendOnPaint || m_bitmap == null)
            {
                return;
            }
            
            // A copy of the captured background is drawn on, so m_bitmap stays clean for the next
            // animation frame.
            using (Bitmap bmp = new Bitmap(m_bitmap))
            {
                using (Graphics graph = Graphics.FromImage(bmp))
                {
                    // The coordinates are changed from map space to bitmap space by subtracting
                    // the captured area's origin.
                    Rectangle rectangle = new Rectangle(m_drawRectangle.Left - m_overallRectangle.Left, m_drawRectangle.Top - m_overallRectangle.Top, m_drawRectangle.Width, m_drawRectangle.Height);

                    // If the color is set to transparent, the scale bar is not drawn.
                    if (m_barColor != Color.Transparent && m_barColor != Color.Empty)
                    {
                        graph.FillRectangle(BarBrush, rectangle);
                    }
                    
                    // If the halo color is set to transparent, the halo is not drawn.
                    if (m_haloColor != Color.Transparent)
                    {
                        graph.DrawRectangle(HaloPen, 0, 0, m_overallRectangle.Width - 1, m_overallRectangle.Height - 1);
                    }

                    // If the bar color is transparent, the bar border is not outlined
                    if (m_outlineBarColor != Color.Transparent)
                    {
                        graph.DrawRectangle(BarOutlinePen, rectangle);
                    }

                    // Draws the Progress indicator.
                    if (m_showProgress && m_startProgressRendering.WaitOne(0, false))
                    {
                        Rectangle rect = new Rectangle(m_progressRectangle.Left - m_overallRectangle.Left, m_progressRectangle.Top - m_overallRectangle.Top, m_progressRectangle.Width, m_progressRectangle.Height);
                        graph.FillRectangle(ProgressBrush, rect);
                    }
                }

                graphics.DrawImage(bmp, m_drawRectangle.Left, m_drawRectangle.Top);
            }
        }
        
        /// <summary>
        /// Calculate the height of the ScaleBar based on the ScaleBarUnitLabelPosition.
        /// </summary>
        private int ScaleBarBoundsHeight(Graphics graphics)
        {
            switch (m_unitLabelPosition)
            {
                case ScaleBarUnitLabelPosition.Above:
                    return m_barHeight + this.MeasureText(graphics, m_scaleBarUnit.ToString()).Height + 1;
                case ScaleBarUnitLabelPosition.Below:
                    return m_barHeight + this.MeasureText(graphics, m_scaleBarUnit.ToString()).Height;
                case ScaleBarUnitLabelPosition.Center:
                    // In the center layout, half the combined bar and text height is used.
                    return (m_barHeight + this.MeasureText(graphics, m_scaleBarUnit.ToString()).Height) >> 1;
                default:
                    return m_barHeight;
            }
        }

        /// <summary>
        /// Draws the scale bar text(Eg'0 m') on the map.
        /// </summary>
        private void DrawScaleBarText(Graphics graphics)
        {
            this.FormatScaleToString();
            string textValue = m_scaleText.ToString();
            Size textSize = this.MeasureText(graphics, textValue);

            int heightDiff = m_mapHeight - m_drawHeight;
            float textY = 0f;
            switch (m_unitLabelPosition)
            {
                case ScaleBarUnitLabelPosition.Above:
                    textY = (m_position == ScaleBarDisplayPosition.BottomCenter || m_position == ScaleBarDisplayPosition.BottomLeft || m_position == ScaleBarDisplayPosition.BottomRight) ? heightDiff - 8 : 4;
                    break;
                case ScaleBarUnitLabelPosition.Below:
                    textY = (m_position == ScaleBarDisplayPosition.BottomCenter || m_position == ScaleBarDisplayPosition.BottomLeft || m_position == ScaleBarDisplayPosition.BottomRight) ? (heightDiff + m_barHeight - 6) : (m_barHeight + 8);
                    break;
                case ScaleBarUnitLabelPosition.Center:
                    textY = (m_drawRectangle.Y + ((m_barHeight - textSize.Height) >> 1)) + 1;
                    break;
                default:
                    textY = m_drawHeight;
                    break;
            }

            // The text is centered on the rounded bar width and then moved 5 pixels right.
            float textX = (float)(m_drawRectangle.X + ((m_roundedWidth - textSize.Width) >> 1)) + 5;

            // Four copies of the text, offset by one pixel, outline the label in the halo colour.
            if (m_haloColor != Color.Transparent)
            {
                graphics.DrawString(textValue, m_font, HaloBrush, textX - 1, textY);
                graphics.DrawString(textValue, m_font, HaloBrush, textX, textY - 1);
                graphics.DrawString(textValue, m_font, HaloBrush, textX + 1, textY);
                graphics.DrawString(textValue, m_font, HaloBrush, textX, textY + 1);
            }
            
            // Main bar text is drawn after the halo bar, so that main bar always visible.
            graphics.DrawString(textValue, m_font, ForeBrush, textX, textY);
        }

        private void RenderProgressCallback()
        {
            try
            {
                while (true)
                {
                    // The thread blocks here while the event is reset, so it idles between
                    // synchronizations instead of ending.
                    m_startProgressRendering.WaitOne();

                    // The loop ends once the map is gone or has no handle, because BeginInvoke
                    // needs a window handle.
                    if (m_map ==null || !m_map.IsValid || !m_map.IsHandleCreated)
                    {
                        m_progressThread = null;
                        return;
                    }

                    // Prevent Scale Bar display if Map Scale less than zoom level 1.
                    if (m_map.Scale < 0.1)
                    {
                        this.StopProgressRendering();
                    }
                    else
                    {
                        this.CalculateProgressPosition();
                        // Drawing is sent to the map's thread, while only the position is updated
                        // on this thread.
                        m_map.BeginInvoke(m_drawScaleBarRectangleDelegate);

                        // ProgressSpeed is the delay in milliseconds between frames, clamped to at
                        // least 10.
                        Thread.Sleep(m_progressSpeed);                        
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// This will re-position the progress indicator back.
        /// </summary>
        private void StopProgressRendering()
        {
            m_startProgressRendering.Reset();
            if (!m_progressRectangle.IsEmpty)
            {
                m_progressRectangle.X = m_progressRectangleInitialX;
            }
        }

        /// <summary>
        /// This re-calculates the progress indicator.
        /// It determines the width of the indicator, calculate and set maximum and minimum range.
        /// </summary>
        private void CalculateProgressPosition()
        {
            // The marker reverses at 4 pixels before the right end and at 3 pixels past the left,
            // moving 3 pixels per frame, so it bounces inside the bar.
            if (m_progressRectangle.X + m_progressRectangle.Width - m_drawRectangle.X > m_drawRectangle.Width - (DefaultPenWidth * 4))
            {
                m_maxProgress = true;
            }

            if (m_progressRectangle.X <= m_drawRectangle.X + (DefaultPenWidth * 3))
            {
                m_maxProgress = false;
            }

            if (m_maxProgress)
            {
                m_progressRectangle.X -= 3;
            }
            else
            {
                m_progressRectangle.X += 3;
            }
        }

        /// <summary>
        /// Called when progress is started.
        /// This will create and start a thread to render the progress indicator.
        /// </summary>
        private void StartProgressRendering()
        {
            if (m_map == null || !m_map.IsValid)
            {
                return;
            }

            if (!m_showProgress || m_map.Scale < 0.1)
            {
                return;
            }

            // Before the first paint m_drawRectangle is empty, and the marker is left unset until
            // a paint gives it a size.
            if (m_progressRectangle.IsEmpty && !m_drawRectangle.IsEmpty)
            {
                this.InitializeProgressRectangle(m_drawRectangle);
            }

            // The event is set before the thread check, so an existing sleeping worker is woken
            // instead of starting a second thread.
            m_startProgressRendering.Set();

            if (m_progressThread != null)
            {
                return;
            }

            m_progressThread = new Thread(new ThreadStart(this.RenderProgressCallback));
            m_progressThread.IsBackground = true;
            m_progressThread.Name = "ScaleBar Progress";
            // The lower priority keeps the animation from competing with the UI thread.
            m_progressThread.Priority--;
            m_progressThread.Start();
        }

        private void ClearProgress()
        {
            using (Graphics graph = m_map.CreateGraphics())
            {
                this.DrawScaleBarRectangle(graph);
                this.DrawScaleBarText(graph);
            }
        }
    }
}
