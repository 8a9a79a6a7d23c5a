using System;
using System.Globalization;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Serialization;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Works out a scale bar length for the current map scale: picks a display unit from the bar's
    /// ground distance, then rounds that distance down to a tidy value and derives the pixel width
    /// that matches it.
    /// </summary>
    internal class ScaleBarUtils
    {
        private const int DefaultWidth = 96;

        private double m_roundScale;

        private System.Globalization.CultureInfo m_culturalInfo;
        private string m_decimalSeparator;
        private System.Text.StringBuilder m_scaleText;
        private System.Text.StringBuilder m_scaleUnitString;
        private bool m_fixedWidth;

        private IMap m_map;
        private Unit m_mapUnit;
        private double m_mapScale;
        /// <summary>
        /// Requested bar width in device-independent pixels; zero disables the width calculation.
        /// </summary>
        private int m_barWidth = DefaultWidth;
        private Unit m_spatialUnit = Unit.Unknown;
        private bool m_showNumericSeparator = true;
        private ScaleBarUnitSystem m_drawUnitSystem;
        private ScaleBarUnitSystem m_unitSystem;
        private ScaleBarUnitLabels m_unitLabels;
        private double m_currentScaleBarScale;
        private int m_roundedWidth;
        private Unit m_displayScaleBarUnit = Unit.Unknown;

        public ScaleBarUtils(IMap map)
        {
            this.m_map = map;
            m_roundedWidth = 0;
            m_drawUnitSystem = ScaleBarUnitSystem.Metric;
            m_roundScale = 0;
            m_mapScale = 0;

            // The starting unit system and labels follow the current region, so a metric region
            // starts in Metric with metric labels.
            if (System.Globalization.RegionInfo.CurrentRegion.IsMetric)
                this.UnitLabels = new MetricUnitLabels();
            else
                this.UnitLabels = new USCustomaryUnitLabels();

            // Cloned so that changing NumberDecimalDigits while formatting never alters the
            // thread's shared culture.
            m_culturalInfo = System.Globalization.CultureInfo.CurrentCulture.Clone() as System.Globalization.CultureInfo;
            m_decimalSeparator = m_culturalInfo.NumberFormat.NumberDecimalSeparator;
            this.UnitSystem = System.Globalization.RegionInfo.CurrentRegion.IsMetric ?
                ScaleBarUnitSystem.Metric : ScaleBarUnitSystem.USCustomary;

            m_scaleText = new System.Text.StringBuilder();
            m_scaleUnitString = new System.Text.StringBuilder();

            m_map.ExtentChanged += new System.EventHandler(OnExtentChanged);
        }

        /// <summary>
        /// The width of the ScaleBar in device-independent pixels.
        /// </summary>
        public int Width
        {
            get { return m_barWidth; }
            set
            {
                int w = value;
                // Only checked while a map is attached; the upper bound is the map control's
                // width.
                if (m_map != null && (w < 0 || w > ((IIMap)m_map).ControlWidth))
                    throw new System.ArgumentOutOfRangeException("value", ESRI.ArcGIS.Mobile.Properties.Resources.ArgumentOutOfRangeException_InvalidControlWidth);
                m_barWidth = w;
            }
        }

        /// <summary>
        /// The width, in device-independent pixels, of the ScaleBar.
        /// </summary>
        /// <remarks>
        /// If FixedWidth = true, the rounded width will return the value as set by Width.
        /// </remarks>
        public int RoundedWidth
        {
            get { return m_roundedWidth; }
        }

        /// <summary>
        /// Map used to get scale and width.
        /// </summary>
        public IMap Map
        {
            get { return m_map; }
        }

        /// <summary>
        /// Gets the displayed ground unit of the ScaleBar.
        /// </summary>
        public ESRI.ArcGIS.Mobile.SpatialReferences.Unit SpatialUnit
        {
            get { return m_spatialUnit; }
        }

        /// <summary>
        /// Gets or sets whether or not the numeric separator appears in the ScaleBar.
        /// </summary>
        public bool ShowNumericSeparator
        {
            get { return m_showNumericSeparator; }
            set { m_showNumericSeparator = value; }
        }

        /// <summary>
        /// Gets or sets whether or not the ScaleBar width is fixed or is rounded according to other internal requirements.
        /// </summary>
        public bool FixedWidth
        {
            get { return m_fixedWidth; }
            set { m_fixedWidth = value; }
        }

        /// <summary>
        /// Gets or sets the UnitSystem to use in drawing the ScaleBar.
        /// </summary>
        public ScaleBarUnitSystem UnitSystem
        {
            get { return m_unitSystem; }
            set
            {
                // Returning early keeps labels a caller has set when the same system is assigned
                // again.
                if (m_unitSystem == value)
                    return;
                m_unitSystem = value;

                if (m_unitSystem == ScaleBarUnitSystem.USCustomary)
                {
                    // Labels are replaced only when their type does not match the new system, so
                    // custom labels of the right type survive.
                    if (m_unitLabels == null || m_unitLabels.GetType() != typeof(USCustomaryUnitLabels))
                        m_unitLabels = new USCustomaryUnitLabels();
                    this.UnitLabels = m_unitLabels as USCustomaryUnitLabels;
                }
                else
                {
                    if (m_unitLabels == null || m_unitLabels.GetType() != typeof(MetricUnitLabels))
                        m_unitLabels = new MetricUnitLabels();
                    this.UnitLabels = m_unitLabels as MetricUnitLabels;
                }
            }
        }

        /// <summary>
        /// UnitLabel strings to use in drawing the ScaleBar. 
        /// By default, the UnitSystem will be set to the value returnd from RegionInfo.CurrentRegion.IsMetric:
        /// if true, UnitSystem.Metric and MetricUnitLabels will be set;
        /// otherwise UnitSystem.USCustomary and USCustomaryUnitLabels will be set.
        /// </summary>
        public ScaleBarUnitLabels UnitLabels
        {
            get { return m_unitLabels; }
            set { m_unitLabels = value; }
        }

        /// <summary>
        /// calculate the scale bar width when the map extent is changed
        /// </summary>
        private void OnExtentChanged(object sender, System.EventArgs e)
        {
            if (m_map == null || !m_map.IsValid)
                return;

            // Extent changes may be raised off the UI thread; the calculation reads map state, so
            // it is marshalled to the map's thread.
            if (m_map.InvokeRequired != false)
            {
                //make sure call this method in the main thread
                m_map.Invoke(new System.Threading.ThreadStart(() =>
                {
                    CalculateScaleBarWidth();
                }), new object[] { });
            }
            else
            {
                CalculateScaleBarWidth();
            }
        }

        /// <summary>
        /// Calculates the ScaleBar width (rounded unless FixedWidth is set).
        /// </summary>
        private void CalculateScaleBarWidth()
        {
            // A zero width or one wider than the control gives nothing to draw, so the previous
            // result is kept.
            if (m_barWidth == 0 || m_barWidth > ((IIMap)m_map).ControlWidth)
                return;

            // check to see if we already calculated the width at the scale
            double oldScale = m_mapScale;
            m_mapScale = m_map.Scale;
            // Skips the work only when both the scale and the unit system are unchanged since the
            // last run.
            if (oldScale == m_mapScale && m_drawUnitSystem == m_unitSystem)
                return;

            m_mapUnit = m_map.Unit;

            //calculate the width
            Unit scaleUnit = m_mapUnit;
            // Angular map units have no fixed ground length per unit, so the bar is measured in
            // centimetres.
            if (scaleUnit.IsAngular)
            {
                scaleUnit = Unit.Centimeter;
            }
            else
            {
                // The base unit is the smallest unit of the chosen system, because
                // DisplayScalebarUnit compares its thresholds in that unit.
                scaleUnit = (m_unitSystem == ScaleBarUnitSystem.Metric) ? Unit.Centimeter : Unit.Inch;
            }

            double distance = m_map.ToMap(m_barWidth);
            distance = Unit.FromUnitToUnit(distance, m_mapUnit, scaleUnit);
            // Must follow the conversion to the base unit, since the unit choice depends on the
            // distance in centimetres or inches.
            m_displayScaleBarUnit = DisplayScalebarUnit(distance);
            double displayDistance = Unit.FromUnitToUnit(distance, scaleUnit, m_displayScaleBarUnit);

            if (!m_fixedWidth)
            {
                m_roundScale = RoundScale(displayDistance);
                // The rounded ground length is converted back to map units so that ToClient can
                // turn it into the pixel width that matches the label.
                displayDistance = Unit.FromUnitToUnit(m_roundScale, m_displayScaleBarUnit, m_mapUnit);
                int width = m_map.ToClient(displayDistance);
                m_roundedWidth = width;
            }
            else //The rounded width is fixed to the value that is m_barWidth no matter what.
            {
                // With a fixed width the label shows the exact, unrounded distance of the
                // requested width.
                m_roundScale = displayDistance;
                m_roundedWidth = m_barWidth;
            }
            m_drawUnitSystem = m_unitSystem;
            m_spatialUnit = m_displayScaleBarUnit;
        }

        /// <summary>
        /// Selects the appropriate scale-bar unit based on the distance value.
        /// </summary>
        /// <param name="distance"></param>
        /// <returns></returns>
        private Unit DisplayScalebarUnit(double distance)
        {
            switch (m_unitSystem)
            {
                case ScaleBarUnitSystem.Metric:
                    // Counts the digits of the rounded whole number, e.g. 1234.6 cm becomes 1235,
                    // four digits, so kilometres; 56 cm gives meters; 7 cm stays in centimetres.
                    int numDigitsBeforeDecimal = (System.Convert.ToInt32(distance)).ToString().Length;
                    if (numDigitsBeforeDecimal >= 4)
                        return Unit.Kilometer;
                    if (numDigitsBeforeDecimal >= 2 && numDigitsBeforeDecimal < 4)
                        return Unit.Meter;
                    else
                        return Unit.Centimeter;
                case ScaleBarUnitSystem.USCustomary:
                    // The thresholds are in inches: 63360 in is one mile and 3600 in is 100 yards,
                    // e.g. 5000 in is shown in yards.
                    if (distance >= 63360) //over 1 mile
                        return Unit.Mile;
                    if (distance >= 3600 && distance < 63360) //over 60 inches, and less than 1 mile
                        return Unit.Yard;
                    if (distance >= 120 && distance < 3600) // over 2 feet, and less than 60 inches
                        return Unit.Foot;
                    return Unit.Inch;
            }
            return Unit.Unknown;
        }

        /// <summary>
        /// round the scale value in display unit scale
        /// </summary>
        /// <param name="mapDistance">map distance</param>
        /// <returns>rounded distance</returns>
        private double RoundScale(double mapDistance)
        {
            int d = 0;
            int j = 0;
            double r = 0;
            double low = 0;
            double high = 0;
            double baseValue = 0;

            // Values below one round down to a step of 25 at the scale of the first non-zero
            // decimal, e.g. 0.37 gives a base of 0.01 and steps 0, 0.25, 0.5, so it returns 0.25.
            if (mapDistance < 1)
            {
                d = this.FindFirstSignificantDigitsInDecimal(mapDistance) + 1;
                r = 1 / System.Math.Pow(10, d);

                baseValue = 1 / System.Math.Pow(10, d + 1);
                for (int i = 0; i < 5; i++)
                {
                    low = 25 * i * baseValue;
                    high = 25 * (i + 1) * baseValue;

                    if ((mapDistance >= low) && (mapDistance < high))
                        break;
                }
                // A distance that falls in the first step would round to zero, so it takes one
                // unit of its first significant place instead, e.g. 0.12 becomes 0.1.
                if (low == 0)
                    low += r;
                return low;
            }
            else
            {
                // Values of one or more keep their leading digit and round down in half steps of
                // its place, e.g. 347 keeps 3 of the hundreds, steps by 50 and gives 300; 3700
                // gives 3500.
                int numDigitsBeforeDecimal = (System.Convert.ToInt32(mapDistance)).ToString().Length;

                d = numDigitsBeforeDecimal - 1;
                r = System.Math.Pow(10, d);
                baseValue = r * 0.5;

                // Leading digit of the distance, e.g. 3 for 347.
                j = System.Convert.ToInt32(System.Math.Floor(mapDistance / System.Math.Pow(10, d)));

                for (int i = 0; i < 5; i++)
                {
                    low = j * r + baseValue * i;
                    high = j * r + baseValue * (i + 1);
                    if ((mapDistance >= low) && (mapDistance < high))
                        break;
                }

                return low;
            }
        }

        /// <summary>
        /// Returns the number of digits following the decimal separator in a numeric value.
        /// </summary>
        /// <param name="value">The numeric value</param>
        /// <returns>The number of digits following the decimal</returns>
        private int NumberOfDigitsAfterDecimalSeparator(double value)
        {
            // Text positions depend on the current culture's decimal separator, which is also used
            // to search the text.
            int decimalPosition = value.ToString().IndexOf(m_decimalSeparator);
            if (decimalPosition == -1)
                return 0;
            else
                return ((value.ToString().Length - (decimalPosition + m_decimalSeparator.Length)));
        }

        /// <summary>
        /// Returns the position of the first non-zero digit after the decimal separator.
        /// </summary>
        /// <param name="value">The numeric value</param>
        /// <returns>The zero-based position of the first non-zero digit after the decimal separator.</returns>
        private int FindFirstSignificantDigitsInDecimal(Double value)
        {

            int d = NumberOfDigitsAfterDecimalSeparator(value);

            string vStr = value.ToString();
            // Strings shorter than three characters cannot hold a digit, a separator and a
            // decimal, so the first position is reported.
            if (vStr.Length < 3)
                return 0;
            int index = vStr.IndexOf(m_decimalSeparator);
            if (index == -1)
                return 0;

            vStr = vStr.Substring(vStr.IndexOf(m_decimalSeparator) + 1);
            string tmpStr = string.Empty;
            int[] dVal = new int[d];

            int tmp = 0;
            int index2 = 0;

            for (int i = 0; i < d; i++)
            {
                tmpStr = vStr.Substring(i, 1);
                tmp = System.Convert.ToInt32(tmpStr);
                dVal[i] = tmp;
                index2 = i;

                // Stops at the first non-zero digit; its zero-based index is returned, e.g. 0.037
                // gives 1.
                if (tmp > 0)
                    break;
            }

            return index2;
        }

        /// <summary>
        /// Formats the scale to a NumberFormat string
        /// </summary>
        private void FormatScaleToString()
        {
            // The unit text is rebuilt only when the display unit name differs from the one
            // already cached.
            bool bChangedDisplayUnit = m_scaleUnitString.ToString() != m_spatialUnit.UnitName;
            if (m_roundScale == m_currentScaleBarScale && !bChangedDisplayUnit)
                return;
            if (m_scaleText.Length != 0)
                m_scaleText.Length = 0;

            if (bChangedDisplayUnit)
            {
                m_scaleUnitString.Length = 0;
                m_scaleUnitString.Append(m_unitLabels.ToString(m_spatialUnit));
            }
            int numDigitsAfterDecimalSeparator = NumberOfDigitsAfterDecimalSeparator(m_roundScale);
            // Scales below one always get two decimals, whatever the rounded value carries.
            if (m_map.Scale < 1)
                numDigitsAfterDecimalSeparator = 2;
            m_culturalInfo.NumberFormat.NumberDecimalDigits = numDigitsAfterDecimalSeparator;
            // The "N" format with the cloned culture adds group separators; the other branch uses
            // the current culture.
            if (m_showNumericSeparator)
                m_scaleText.Append(m_roundScale.ToString("N", m_culturalInfo));
            else
                m_scaleText.Append(m_roundScale.ToString("F" + numDigitsAfterDecimalSeparator));
            m_scaleText.Append(" " + m_scaleUnitString);
            m_currentScaleBarScale = m_roundScale;
        }
    }
}
