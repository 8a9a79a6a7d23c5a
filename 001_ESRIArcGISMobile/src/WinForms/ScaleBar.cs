/*
 * Draws a scale bar with a distance label on a map, plus a moving block inside the bar while map
 * data synchronization runs. The constructor subscribes to the map's Paint, ExtentChanged and
 * synchronization start and finish events. On each paint, DetermineLabel recomputes the label and
 * bar width, but only when _propertyChanged marks them stale. DetermineBarDrawingRectangle then
 * places the bar for the display and label positions, and the bar, progress block and haloed label
 * are drawn in that order. A thread-pool timer started and stopped by the synchronization events
 * moves the progress block back and forth inside the bar. Dispose stops the timer, detaches from
 * the map and releases the pens, brushes and font.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    public class ScaleBar : IDisposable
    {
        private const int DefaultMargin = 5;
        private const int DefaultWidth = 96;
        private const int DefaultPenWidth = 1;
        private const int DefaultHaloPenWidth = 3;
        private const int DefaultHeight = 6;
        private const int DefaultProgressSpeed = 250;

        /// <summary>
        /// Stale flag for the label and bar width. Extent, width, display position, unit system and
        /// unit label changes set it; DetermineLabel clears it after recomputing.
        /// </summary>
        private bool _propertyChanged;
        private SolidBrush _barBrush;
        private Pen _outlinePen;
        private SolidBrush _progressBrush;
        private SolidBrush _textBrush;
        private SolidBrush _textHaloBrush;
        private Font _scaleBarFont = new System.Drawing.Font("Tahoma", 8);
        private int _barheight = DefaultHeight;
        private int _barwidth = DefaultWidth;
        private ScaleBarDisplayPosition _displayPosition = ScaleBarDisplayPosition.TopLeft;
        private ScaleBarLabelPosition _labelPosition = ScaleBarLabelPosition.Below;
        /// <summary>
        /// Number format used for labels of 10 or more: with zero decimal digits, the "N" format
        /// prints 1500 as a whole number with the culture's group separator.
        /// </summary>
        private NumberFormatInfo _noDecimalFormatInfo;
        private string _label;
        /// <summary>
        /// Combined height of bar and label from ScaleBarBoundsHeight, recomputed on every paint
        /// and used for vertical placement.
        /// </summary>
        private int _drawheight;
        private Rectangle _barRectangle;
        private System.Threading.Timer _timer;
        private bool _progressReporting;
        private Rectangle _progressRectangle;
        /// <summary>
        /// Direction of the progress block: true moves it left by 3 pixels per tick, false moves it
        /// right.
        /// </summary>
        private bool _progressBackward;
        private ScaleBarUnitLabels _unitLabels;

        /// <summary>
        /// Map is attached first because several setters reached from here, such as UnitLabels
        /// through ResetUnitSystem, call Map.Invalidate. The timer is created stopped (infinite due
        /// time and period). StartProgressRendering starts it only if ShowProgress is true and
        /// DisplayPosition is not None.
        /// </summary>
        internal ScaleBar(Map map)
        {
            AttachToMap(map);
            // Clone gives a writable copy, so setting decimal digits does not touch the culture's
            // own format object.
            _noDecimalFormatInfo = (CultureInfo.CurrentCulture.NumberFormat.Clone() as NumberFormatInfo);
            _noDecimalFormatInfo.NumberDecimalDigits = 0;
            _barRectangle = new Rectangle(0, 0, DefaultWidth, DefaultHeight);
            // The progress block starts 2 pixels below the bar top with height 3. DetermineLabel
            // later sets its width to a quarter of the bar width.
            _progressRectangle = new Rectangle(0, 2, 24, 3);
            ResetUnitSystem();
            BarBrush = new SolidBrush(DefaultBarColor);
            BarOutlinePen = new Pen(DefaultOutlineColor, DefaultPenWidth);
            TextBrush = new SolidBrush(DefaultTextColor);
            TextHaloBrush = new SolidBrush(DefaultHaloColor);
            ProgressBrush = new SolidBrush(DefaultProgressColor);
            ResetFont();
            ResetDisplayPosition();
            ResetLabelPosition();
            _timer = new System.Threading.Timer(new TimerCallback(OnTimer), null, Timeout.Infinite, Timeout.Infinite);
            StartProgressRendering();
        }
        
        private Pen BarOutlinePen
        {
            get { return _outlinePen; }
            set { _outlinePen = value; }
        }

        private SolidBrush ProgressBrush
        {
            get { return _progressBrush; }
            set { _progressBrush = value; }
        }

        private SolidBrush BarBrush
        {
            get { return _barBrush; }
            set { _barBrush = value; }
        }

        private SolidBrush TextBrush
        {
            get { return _textBrush; }
            set { _textBrush = value; }
        }

        private SolidBrush TextHaloBrush
        {
            get { return _textHaloBrush; }
            set { _textHaloBrush = value; }
        }

        private static readonly Color DefaultBarColor = Color.Navy;
        /// <summary>
        /// The setter changes the color of the existing brush rather than replacing it, so Dispose
        /// still releases the same brush. An equal color skips the repaint.
        /// </summary>
        public Color BarColor
        {
            get { return BarBrush.Color; }
            set
            {
                if (value == BarBrush.Color)
                {
                    return;
                }

                BarBrush.Color = value;
                Map.Invalidate();
            }
        }

        private void ResetBarColor()
        {
            BarColor = DefaultBarColor;
        }

        /// <summary>
        /// The private ShouldSerialize and Reset pairs follow the ComponentModel naming pattern
        /// that is found by reflection; each compares against the same default the Reset method
        /// restores.
        /// </summary>
        private bool ShouldSerializeBarColor()
        {
            return BarColor != DefaultBarColor;
        }

        public ScaleBarDisplayPosition DisplayPosition
        {
            get { return _displayPosition; }
            set
            {
                // Unlike the other setters, this one marks the label stale and repaints even when
                // the value is unchanged.
                _displayPosition = value;
                _propertyChanged = true;
                Map.Invalidate();
            }
        }

        private void ResetDisplayPosition()
        {
            _displayPosition = ScaleBarDisplayPosition.TopLeft;
        }

        private bool ShouldSerializeDisplayPosition()
        {
            return _displayPosition != ScaleBarDisplayPosition.TopLeft;
        }

        /// <summary>
        /// The bar takes ownership of an assigned font. The previous font is disposed on
        /// replacement and the current one in Dispose, so callers should not dispose or share a
        /// font they assign. A font equal to the current one is ignored and is not disposed.
        /// </summary>
        public Font Font
        {
            get { return _scaleBarFont; }
            set
            {
                if (value == null) throw new ArgumentNullException("value");

                if (_scaleBarFont != null && _scaleBarFont.Equals(value))
                {
                    return;
                }

                if (_scaleBarFont != null) _scaleBarFont.Dispose();

                _scaleBarFont = value;
                Map.Invalidate();
            }
        }

        /// <summary>
        /// Writes the field directly, so unlike the public setter it triggers no repaint.
        /// </summary>
        private void ResetFont()
        {
            if (_scaleBarFont != null) _scaleBarFont.Dispose();

            _scaleBarFont = new System.Drawing.Font("Tahoma", 8);
        }

        private bool ShouldSerializeFont()
        {
            // The temporary default font exists only for the comparison and is disposed by the
            // using block.
            using (Font defaultFont = new System.Drawing.Font("Tahoma", 8))
            {
                return !_scaleBarFont.Equals(defaultFont);
            }
        }

        private static readonly Color DefaultTextColor = SystemColors.ControlText;
        public Color TextColor
        {
            get { return TextBrush.Color; }
            set
            {
                if (TextBrush.Color == value)
                {
                    return;
                }

                TextBrush.Color = value;
                Map.Invalidate();
            }
        }

        private void ResetTextColor()
        {
            TextColor = DefaultTextColor;
        }

        private bool ShouldSerializeTextColor()
        {
            return TextColor != DefaultTextColor;
        }

        private static readonly Color DefaultHaloColor = Color.White;
        public Color HaloColor
        {
            get { return TextHaloBrush.Color; }
            set
            {
                if (TextHaloBrush.Color == value)
                {
                    return;
                }

                TextHaloBrush.Color = value;
                Map.Invalidate();
            }
        }

        private void ResetHaloColor()
        {
            HaloColor = DefaultHaloColor;
        }

        private bool ShouldSerializeHaloColor()
        {
            return HaloColor != DefaultHaloColor;
        }

        /// <summary>
        /// Clamped to at least 20 and at most the map width: 10 becomes 20, and 2000 on an
        /// 800-pixel map becomes 800. This is the candidate width; DetermineLabel draws the bar at
        /// the rounded distance, which can make it narrower.
        /// </summary>
        [DefaultValue(DefaultWidth)]
        public int Width
        {
            get { return _barwidth; }
            set
            {
                value = System.Math.Max(20, value);
                value = System.Math.Min(Map.Width, value);

                if (value == _barwidth)
                {
                    return;
                }
                _barwidth = value;
                _propertyChanged = true;
                Map.Invalidate();
            }
        }

        /// <summary>
        /// Clamped to at least 4 and at most the map height. The progress block stays 3 pixels
        /// shorter, so a height of 6 gives a block 3 high. Positions are recomputed on every paint,
        /// so the label is not marked stale here.
        /// </summary>
        [DefaultValue(DefaultHeight)]
        public int Height
        {
            get { return _barheight; }
            set
            {
                value = System.Math.Max(value, 4);
                value = System.Math.Min(value, Map.Height);

                if (value == _barheight)
                {
                    return;
                }
                _barheight = value;
                _barRectangle.Height = value;
                _progressRectangle.Height = value - 3;
                Map.Invalidate();
            }
        }

        /// <summary>
        /// Each handler added here is removed in DetachFromMap.
        /// </summary>
        private void AttachToMap(Map map)
        {
            Map = map;
            map.Paint += OnMapPaint;
            map.ExtentChanged += OnExtentChanged;
            map.DataSynchronizationStarted += OnDataSynchronizationStarted;
            map.DataSynchronizationFinished += OnDataSynchronizationFinished;
        }

        /// <summary>
        /// The null check lets a second call return quietly. Clearing Map makes later timer ticks
        /// see no map and stop drawing.
        /// </summary>
        private void DetachFromMap()
        {
            if (Map == null) return;
            Map.Paint -= OnMapPaint;
            Map.ExtentChanged -= OnExtentChanged;
            Map.DataSynchronizationStarted -= OnDataSynchronizationStarted;
            Map.DataSynchronizationFinished -= OnDataSynchronizationFinished;
            Map = null;
        }

        private Map Map { get; set; }

        private static readonly Color DefaultOutlineColor = Color.White;
        public Color OutlineBarColor
        {
            get { return BarOutlinePen.Color; }
            set
            {
                if (BarOutlinePen.Color == value)
                {
                    return;
                }

                BarOutlinePen.Color = value;

                Map.Invalidate();
            }
        }

        private void ResetOutlineBarColor()
        {
            OutlineBarColor = DefaultOutlineColor;
        }

        private bool ShouldSerializeOutlineBarColor()
        {
            return OutlineBarColor != DefaultOutlineColor;
        }

        /// <summary>
        /// Read only by StartProgressRendering and OnTimer. Setting it true takes effect at the
        /// next synchronization start; setting it false stops a running timer at its next tick.
        /// </summary>
        [DefaultValue(false)]
        public bool ShowProgress { get; set; }

        private static readonly Color DefaultProgressColor = SystemColors.Info;
        public Color ProgressColor
        {
            get { return ProgressBrush.Color; }
            set
            {
                if (ProgressBrush.Color == value)
                {
                    return;
                }
                ProgressBrush.Color = value;
                Map.Invalidate();
            }
        }

        private void ResetProgressColor()
        {
            ProgressColor = DefaultProgressColor;
        }

        private bool ShouldSerializeProgressColor()
        {
            return ProgressColor != DefaultProgressColor;
        }

        /// <summary>
        /// The getter reads through UnitLabels. The setter returns early for the same system, so
        /// custom labels of that system are kept. Any value other than USCustomary installs metric
        /// labels.
        /// </summary>
        public ScaleBarUnitSystem UnitSystem
        {
            get { return UnitLabels.UnitSystem; }
            set
            {
                if (UnitLabels != null && UnitLabels.UnitSystem == value)
                {
                    return;
                }

                _propertyChanged = true;

                if (value == ScaleBarUnitSystem.USCustomary)
                {
                    UnitLabels = new USCustomaryUnitLabels();
                }
                else
                {
                    UnitLabels = new MetricUnitLabels();
                }
            }
        }

        private void ResetUnitSystem()
        {
            UnitSystem = RegionInfo.CurrentRegion.IsMetric
                ? ScaleBarUnitSystem.Metric
                : ScaleBarUnitSystem.USCustomary;
        }

        private bool ShouldSerializeUnitSystem()
        {
            return UnitSystem != (RegionInfo.CurrentRegion.IsMetric
                ? ScaleBarUnitSystem.Metric
                : ScaleBarUnitSystem.USCustomary);
        }

        public ScaleBarLabelPosition LabelPosition
        {
            get { return _labelPosition; }
            set
            {
                if (_labelPosition == value)
                {
                    return;
                }

                _labelPosition = value;
                Map.Invalidate();
            }
        }

        private void ResetLabelPosition()
        {
            LabelPosition = ScaleBarLabelPosition.Below;
        }

        private bool ShouldSerializeLabelPosition()
        {
            return LabelPosition != ScaleBarLabelPosition.Below;
        }

        /// <summary>
        /// Replacing the labels also changes UnitSystem, which is read back from the labels object,
        /// and marks the label stale.
        /// </summary>
        public ScaleBarUnitLabels UnitLabels
        {
            get { return _unitLabels; }
            set
            {
                _unitLabels = value;
                _propertyChanged = true;
                Map.Invalidate();
            }
        }

        private void ResetUnitLabels()
        {
            if (RegionInfo.CurrentRegion.IsMetric)
            {
                UnitLabels = new MetricUnitLabels();
            }
            else
            {
                UnitLabels = new USCustomaryUnitLabels();
            }
        }

        /// <summary>
        /// Compares against a fresh default labels object for the current region through
        /// IsEquivalentTo.
        /// </summary>
        private bool ShouldSerializeUnitLabels()
        {
            return RegionInfo.CurrentRegion.IsMetric
                ? !UnitLabels.IsEquivalentTo(new MetricUnitLabels())
                : !UnitLabels.IsEquivalentTo(new USCustomaryUnitLabels());
        }

        #region Private methods

        /// <summary>
        /// Drawing waits until the map is initialized and has a unit, and skips scales below 0.1
        /// and the None position. DetermineLabel must run first because it sets the bar width that
        /// the placement uses, and the label is centered on the placed bar.
        /// </summary>
        private void OnMapPaint(object sender, PaintEventArgs e)
        {
            if (!((IIMap)Map).IsInitialized || Map.Unit == null) return;

            if (Map.Scale < 0.1) return;

            if (DisplayPosition == ScaleBarDisplayPosition.None) return;
            DetermineLabel();
            DetermineBarDrawingRectangle(e.Graphics);
            DrawScaleBarRectangle(e.Graphics);
            DrawScaleBarLabel(e.Graphics);
        }

        /// <summary>
        /// Progress is stopped before the invalidate, so the repaint of the bar area draws the bar
        /// without the block.
        /// </summary>
        private void OnDataSynchronizationFinished(object sender, EventArgs e)
        {
            StopProgressRendering();

            if (!Map.IsValid) return;
            ((Control)Map).Invalidate(_barRectangle);
        }

        private void OnDataSynchronizationStarted(object sender, EventArgs e)
        {
            StartProgressRendering();
        }

        /// <summary>
        /// Marks the label stale only when the map is valid and has a unit; the recomputation
        /// happens at the next paint.
        /// </summary>
        private void OnExtentChanged(object sender, EventArgs e)
        {
            if (!Map.IsValid || Map.Unit == null) return;
            _propertyChanged = true;
        }

        /// <summary>
        /// Returns early, keeping the previous label and bar, while Width is 0 or wider than the
        /// map. Worked case with meter-based map and labels, where the conversions change nothing:
        /// the top extent edge measures 8000 across 800 pixels, so 10 per pixel. The 96-pixel
        /// candidate is then 960, which rounds to 950, giving a label of 950 in the recommended
        /// unit and a bar 95 pixels wide.
        /// </summary>
        private void DetermineLabel()
        {
            if (Width == 0 || Width > Map.Width)
            {
                return;
            }

            if (!_propertyChanged)
            {
                return;
            }

            _label = string.Empty;

            CoordinateCollection points = new CoordinateCollection();
            points.Add(Map.Extent.UpperRight);
            points.Add(Map.Extent.UpperLeft);
            Polyline line = new Polyline(points);

            //// length in map units on the map
            double mapUnitsLine = Map.SpatialReference.GeodesicLength(line);

            //// length in map units per screen unit
            double mapUnitsPerScreen = mapUnitsLine / ((IIMap)Map).ControlWidth;

            //// length of the scalebar in map units
            double mapUnitsScalebar = mapUnitsPerScreen * _barwidth;

            //// length of the scalebar in meters
            double meterLength = Unit.FromUnitToUnit(mapUnitsScalebar, Unit.Meter, UnitLabels.BaseUnit);

            //// look up the right units to present for the length of the scaleline
            Unit selectedUnit = UnitLabels.RecommendedUnit(meterLength);

            //// determine how long the scaleline should be
            double roundedDistance = RoundDistance(Unit.FromUnitToUnit(meterLength, UnitLabels.BaseUnit, selectedUnit));
            if (roundedDistance >= 10)
            {
                // Distances of 10 or more are printed with no decimals using the cloned format,
                // such as 950 or 1,500.
                _label = string.Format("{0} {1}", roundedDistance.ToString("N", _noDecimalFormatInfo), UnitLabels.ToString(selectedUnit));
            }
            else if (roundedDistance == 0)
            {
                _label = string.Empty;
            }
            else
            {
                // Values between 0 and 10 keep their fraction through the general format, such as
                // 2.5.
                _label = string.Format("{0:G} {1}", roundedDistance, UnitLabels.ToString(selectedUnit));
            }

            // The bar width is rebuilt in pixels from the rounded distance, so the drawn bar
            // matches its label rather than the candidate width.
            _barRectangle.Width = (int)(Unit.FromUnitToUnit(roundedDistance, selectedUnit, Unit.Meter) / mapUnitsPerScreen);
            //// initial width of a progress indicator will be 1/4 of the scale bar width
            _progressRectangle.Width = _barRectangle.Width >> 2;
            _propertyChanged = false;
        }

        /// <summary>
        /// Splits the distance into a power of ten and a mantissa, and never returns more than its
        /// input. From 1 upward, the mantissa is floored to a whole or half step: 960 becomes 950,
        /// 1234 becomes 1000 and 1780 becomes 1500. Below 1, it is floored to 1, 2.5, 5 or 7.5:
        /// 0.34 has exponent -1 and mantissa 3.4, so it becomes 0.25.
        /// </summary>
        private double RoundDistance(double distance)
        {
            double eScale = Math.Floor(Math.Log10(distance));
            double proportion = Math.Pow(10, eScale * -1) * distance;
            if (eScale >= 0)
            {
                double rounded = Math.Floor(proportion);
                double diff = proportion - rounded;
                if (diff < 0.5)
                {
                    return rounded * Math.Pow(10, eScale);
                }
                else
                {
                    return (rounded + 0.5) * Math.Pow(10, eScale);
                }
            }
            else
            {
                if (proportion < 2.5)
                {
                    return 1.0 * Math.Pow(10, eScale);
                }
                else if (proportion >= 2.5 && proportion < 5.0)
                {
                    return 2.5 * Math.Pow(10, eScale);
                }
                else if (proportion >= 5 && proportion < 7.5)
                {
                    return 5 * Math.Pow(10, eScale);
                }
                else
                {
                    return 7.5 * Math.Pow(10, eScale);
                }
            }
        }

        private Size MeasureText(Graphics graphics, string text)
        {
            return graphics.MeasureString(text, _scaleBarFont).ToSize();
        }

        /// <summary>
        /// Runs on every paint. X starts at 0: center positions take half the free width, and right
        /// positions subtract the margin and pen. Any X still 0 at the end becomes 6, the margin
        /// plus the pen width. Top placements with the label below use Y of 6, so TopLeft puts the
        /// bar at 6,6.
        /// </summary>
        private void DetermineBarDrawingRectangle(Graphics graphics)
        {            
            _barRectangle.X = 0;
            _barRectangle.Y = 0;
            _drawheight = ScaleBarBoundsHeight(graphics);

            int remaining = Map.Width - _barRectangle.Width;
            if (_displayPosition == ScaleBarDisplayPosition.BottomCenter || _displayPosition == ScaleBarDisplayPosition.TopCenter)
            {
                _barRectangle.X = remaining >> 1;            
            }

            if (_displayPosition == ScaleBarDisplayPosition.BottomRight || _displayPosition == ScaleBarDisplayPosition.TopRight)
            {
                 _barRectangle.X = remaining - DefaultMargin - DefaultPenWidth - 1;            
            }

            if (_displayPosition == ScaleBarDisplayPosition.BottomLeft || _displayPosition == ScaleBarDisplayPosition.BottomCenter || _displayPosition == ScaleBarDisplayPosition.BottomRight)
            {
                _barRectangle.Y = LabelPosition == ScaleBarLabelPosition.Below 
                    ? Map.Height - _drawheight - DefaultMargin - DefaultHaloPenWidth
                    : Map.Height - Height - DefaultMargin - DefaultPenWidth - 1;            
            }

            if (_displayPosition == ScaleBarDisplayPosition.TopLeft || _displayPosition == ScaleBarDisplayPosition.TopCenter || _displayPosition == ScaleBarDisplayPosition.TopRight)
            {
                 _barRectangle.Y = LabelPosition == ScaleBarLabelPosition.Above
                     ? _drawheight - Height + DefaultMargin
                     : DefaultMargin + DefaultPenWidth;            
            }

            if (_barRectangle.X == 0)
            {
                _barRectangle.X = DefaultMargin + DefaultPenWidth;
            }

            // initialize progress starting position here. Just to avoid it inside the timer callback
            _progressRectangle.X = Math.Max(_barRectangle.X, _progressRectangle.X);
            // Max keeps the progress block at or below the bar's top plus 2 and not left of the
            // bar, so it starts inside the bar after the bar moves right or down.
            _progressRectangle.Y = Math.Max(_barRectangle.Y + 2, _progressRectangle.Y);
        }

        /// <summary>
        /// The outline is drawn last so it frames both the fill and the progress block. An empty
        /// bar or outline color skips that part.
        /// </summary>
        private void DrawScaleBarRectangle(Graphics graphics)
        {
            if (!BarColor.IsEmpty)
            {
                graphics.FillRectangle(BarBrush, _barRectangle);
            }

            if (_progressReporting)
            {
                graphics.FillRectangle(ProgressBrush, _progressRectangle);
            }

            if (!OutlineBarColor.IsEmpty)
            {
                graphics.DrawRectangle(BarOutlinePen, _barRectangle);
            }
        }

        /// <summary>
        /// Text height comes from measuring "A" in the current font. Above adds the pen width,
        /// Center takes half of bar plus text height, and any other position uses the bar height
        /// alone.
        /// </summary>
        private int ScaleBarBoundsHeight(Graphics graphics)
        {
            switch (LabelPosition)
            {
                case ScaleBarLabelPosition.Above:
                    return (Height + MeasureText(graphics, "A").Height + DefaultPenWidth);
                case ScaleBarLabelPosition.Below:
                    return (Height + MeasureText(graphics, "A").Height);
                case ScaleBarLabelPosition.Center:
                    return ((Height + MeasureText(graphics, "A").Height) >> 1);
                default:
                    return Height;
            }
        }

        /// <summary>
        /// The label's y depends on whether the label sits above, below or centered on the bar, and
        /// whether the bar is at the top or bottom.
        /// </summary>
        private void DrawScaleBarLabel(Graphics graphics)
        {
            Size sztext = MeasureText(graphics, _label);

            float y = 0;
            switch (LabelPosition)
            {
                case ScaleBarLabelPosition.Above:
                    y = _displayPosition == ScaleBarDisplayPosition.TopLeft
                        || _displayPosition == ScaleBarDisplayPosition.TopCenter
                        || _displayPosition == ScaleBarDisplayPosition.TopRight
                            ? DefaultMargin - 1
                            : Map.Height - _drawheight - DefaultMargin + 3;
                    break;
                case ScaleBarLabelPosition.Below:
                    y = _displayPosition == ScaleBarDisplayPosition.BottomLeft
                        || _displayPosition == ScaleBarDisplayPosition.BottomCenter
                        || _displayPosition == ScaleBarDisplayPosition.BottomRight
                            ? Map.Height - _drawheight + Height - DefaultMargin + DefaultPenWidth
                            : Height + DefaultMargin + 3;
                    break;
                case ScaleBarLabelPosition.Center:
                    y = _barRectangle.Y + ((Height - sztext.Height) >> 1) + DefaultPenWidth;
                    break;
                default:
                    y = _drawheight;
                    break;
            }

            // The text is centered over the bar and then shifted right by the margin. With a bar
            // at X 6 and width 95, and text 40 wide, x is 6 + 27 + 5 = 38.
            float x = _barRectangle.X + ((_barRectangle.Width - sztext.Width) >> 1) + DefaultMargin;

            // The halo is the label drawn four times one pixel left, up, right and down in the
            // halo color, with the real text drawn over it. An empty halo color leaves only the
            // plain text.
            if (!HaloColor.IsEmpty)
            {
                graphics.DrawString(_label, _scaleBarFont, TextHaloBrush, x - 1, y);
                graphics.DrawString(_label, _scaleBarFont, TextHaloBrush, x, y - 1);
                graphics.DrawString(_label, _scaleBarFont, TextHaloBrush, x + 1, y);
                graphics.DrawString(_label, _scaleBarFont, TextHaloBrush, x, y + 1);
            }

            graphics.DrawString(_label, _scaleBarFont, TextBrush, x, y);
        }

        #endregion

        #region Timer for progress indicator

        /// <summary>
        /// Runs on a thread-pool thread every 250 milliseconds. Map is read once into a local, so
        /// every check and the Invalidate use the same reference. The timer stops itself when
        /// progress is turned off or the bar is hidden.
        /// </summary>
        private void OnTimer(object state)
        {
            if (!ShowProgress || DisplayPosition == ScaleBarDisplayPosition.None)
            {
                StopProgressRendering();
                return;
            }

            Map map = Map;
            if (map == null || !map.IsValid || !map.IsHandleCreated || !_progressReporting)
            {
                return;
            }

            // The direction flips at both ends of the bar. With a bar spanning 6 to 101 and a
            // 23-pixel block, the block reverses once X reaches 78 and again at X 6 or less.
            if (_progressRectangle.X + _progressRectangle.Width >= _barRectangle.X + _barRectangle.Width)
            {
                _progressBackward = true;
            }

            if (_progressRectangle.X <= _barRectangle.X)
            {
                _progressBackward = false;
            }

            if (_progressBackward)
            {
                _progressRectangle.X -= 3;
            }
            else
            {
                _progressRectangle.X += 3;
            }

            ((Control)map).Invalidate(_barRectangle);
        }

        /// <summary>
        /// Needs a timer, a visible position and ShowProgress. The block restarts at the bar's
        /// top-left corner plus 2 pixels, moving right; a due time of 0 gives an immediate first
        /// tick.
        /// </summary>
        private void StartProgressRendering()
        {
            if (_timer == null) return;
            if (DisplayPosition == ScaleBarDisplayPosition.None) return;
            if (!ShowProgress) return;

            _progressReporting = true;
            _progressRectangle.Location = _barRectangle.Location;
            _progressRectangle.Y += 2;
            _progressBackward = false;

            _timer.Change(0, DefaultProgressSpeed);
        }

        private void StopProgressRendering()
        {
            // The flag is cleared before the timer check, so paints stop drawing the block even
            // after the timer is gone.
            _progressReporting = false;
            if (_timer == null) return;
            _timer.Change(Timeout.Infinite, Timeout.Infinite);
        }

        #endregion

        /// <summary>
        /// The timer is stopped before detaching so ticks stop drawing. Each field is nulled after
        /// disposal so a second call skips it.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
            {
                return;
            }

            StopProgressRendering();
            DetachFromMap();

            if (BarBrush != null) BarBrush.Dispose();
            BarBrush = null;

            if (BarOutlinePen != null) BarOutlinePen.Dispose();
            BarOutlinePen = null;

            if (TextBrush != null) TextBrush.Dispose();
            TextBrush = null;

            if (ProgressBrush != null) ProgressBrush.Dispose();
            ProgressBrush = null;

            if (TextHaloBrush != null) TextHaloBrush.Dispose();
            TextHaloBrush = null;

            if (_scaleBarFont != null) _scaleBarFont.Dispose();
            _scaleBarFont = null;

            if (_timer != null)
            {
                _timer.Dispose();
                _timer = null;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
