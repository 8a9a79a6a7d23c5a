/*
 * Supplies three pieces of WPF map support: a scale bar model, a geometry collection that keeps
 * render data beside each geometry, and a tool that moves the vertices of a selected geometry.
 * ScaleBar listens to the map's ExtentChanged event, converts its suggested client width to ground
 * distance, rounds that distance to a readable value, and publishes the resulting pixel width and
 * label through PropertyChanged. GeometryCollection holds three index-aligned lists (geometries,
 * WPF drawing geometries and client-space vertices) and rebuilds an entry whenever it is added,
 * replaced or changed, or every entry when the map extent changes. MoveVertexSketchTool works as a
 * two-click toggle: the first click picks the nearest vertex and the second moves it, and
 * meanwhile it reports that vertex's neighbours as anchor coordinates.
 */
namespace ESRI.ArcGIS.Mobile.WPF {
    using System;
    using System.ComponentModel;
    using System.Text;
    using System.Collections.Generic;
    using System.Windows.Threading;
    using ESRI.ArcGIS.Mobile.Geometries;
    using ESRI.ArcGIS.Mobile.SpatialReferences;
    using Point = System.Windows.Point;
    
    /// <summary>A scale bar is a graphical representation of map scale.
    ///             <para />
    /// 
    ///  </summary>
    /// <remarks>The ScaleBar class implements a scale bar in the control.</remarks>
    /// <since>9.2</since>
    public class ScaleBar : INotifyPropertyChanged {
        
        /// <summary>
        /// Taken from the current culture at construction and used to split the output of
        /// double.ToString(), which also formats with the current culture, so both must agree for
        /// digit counting to work.
        /// </summary>
        private string _decimalSeparator;
        
        /// <summary>
        /// The unit system the caller asked for; _currentUnitSystem below is the one used by the
        /// last calculation, and the two are compared to decide whether a recalculation can be
        /// skipped.
        /// </summary>
        private ScaleBarUnitSystem _definedUnitSystem;
        
        /// <summary>
        /// Stays Unknown until the first successful calculation picks a display unit.
        /// </summary>
        private Unit _scaleBarUnit = Unit.Unknown;
        
        private ScaleBarUnitSystem _currentUnitSystem;
        
        /// <summary>
        /// Map scale seen by the last calculation; SetMap resets it to 0 so the next calculation is
        /// not skipped as same-scale.
        /// </summary>
        private double _mapScale;
        
        private IMap _map;
        
        private int _roundedWidth;
        
        /// <summary>
        /// Rounded bar length expressed in SpatialUnit, for example 300 when the unit is Meter.
        /// </summary>
        private double _roundScale;
        
        /// <summary>
        /// Cached unit label text appended after the number in ScaleText.
        /// </summary>
        private System.Text.StringBuilder _scaleUnitString;
        
        /// <summary>
        /// Rounded value that produced the current ScaleText, so FormatScaleToString can skip
        /// rebuilding identical text.
        /// </summary>
        private double _currentScaleBarScale;
        
        /// <summary>
        /// A writable clone of the current culture; FormatScaleToString sets its
        /// NumberDecimalDigits, which cannot be done on the shared culture object.
        /// </summary>
        private System.Globalization.CultureInfo _culturalInfo;
        
        private string _scaletext;
        
        /// <summary>
        /// Bar length to aim for, in client units; the shown bar is usually shorter because the
        /// distance is rounded down.
        /// </summary>
        private int _suggestedWidth = 96;
        
        /// <summary>Initializes a new instance of the <see cref = "T:ESRI.ArcGIS.Mobile.WPF.ScaleBar" /> class.</summary>
        public ScaleBar() {
            // Labels are chosen from the region before UnitSystem is set so the setter finds
            // labels that already match and keeps them.
            if (System.Globalization.RegionInfo.CurrentRegion.IsMetric) {
                this.UnitLabels = new MetricUnitLabels();
            }
            else {
                this.UnitLabels = new USCustomaryUnitLabels();
            }
            _culturalInfo = System.Globalization.CultureInfo.CurrentCulture.Clone() as System.Globalization.CultureInfo;
            // Map is still null here, so this assignment only records the unit system and
            // calculates nothing.
            this.UnitSystem = (System.Globalization.RegionInfo.CurrentRegion.IsMetric == true) ? ScaleBarUnitSystem.Metric : ScaleBarUnitSystem.USCustomary;
            _decimalSeparator = _culturalInfo.NumberFormat.NumberDecimalSeparator;
            _scaleUnitString = new System.Text.StringBuilder();
        }
        
        /// <summary>Gets the name of the current Unit</summary>
        /// <since>10.2</since>
        public Unit SpatialUnit {
            get {
                return _scaleBarUnit;
            }
            // Raises SpatialUnit on every assignment, even when the unit is unchanged, because
            // ComputeScaleBarUnit assigns it on each calculation.
            private set {
                this._scaleBarUnit = value;
                this.OnPropertyChanged("SpatialUnit");
            }
        }
        
        /// <summary>Gets or sets a value indicating whether display number segments.</summary>
        public bool ShowNumericSeparator {
            get;
            set;
        }
        
        /// <summary>Gets or sets the scale bar unit system.</summary>
        public ScaleBarUnitSystem UnitSystem {
            get {
                return _definedUnitSystem;
            }
            set {
                // An unchanged system returns without replacing labels or recalculating.
                if ((_definedUnitSystem == value)) {
                    return;
                }
                _definedUnitSystem = value;
                // The exact-type test means a labels object of any other type, including a derived
                // one, is replaced by a new default instance of the matching labels class.
                if ((_definedUnitSystem == ScaleBarUnitSystem.USCustomary)) {
                    if (((this.UnitLabels == null) 
                                || (this.UnitLabels.GetType() != typeof(USCustomaryUnitLabels)))) {
                        this.UnitLabels = new USCustomaryUnitLabels();
                    }
                    this.UnitLabels = this.UnitLabels as USCustomaryUnitLabels;
                }
                else {
                    if (((this.UnitLabels == null) 
                                || (this.UnitLabels.GetType() != typeof(MetricUnitLabels)))) {
                        this.UnitLabels = new MetricUnitLabels();
                    }
                    this.UnitLabels = this.UnitLabels as MetricUnitLabels;
                }
                // Recalculates with ignoreIfSameScale false, because the map scale has not changed
                // and a same-scale check would otherwise skip the new units.
                if (((this.Map != null) 
                            && this.Map.IsValid)) {
                    // The calculation touches map state and raises property notifications, so it
                    // is marshalled onto the map's thread when called from elsewhere.
                    if (this.Map.InvokeRequired) {
                        this.Map.Invoke(new System.Threading.ThreadStart(() => {
                                    this.CalculateScaleBarWidth(false);
                                }));
                    }
                    else {
                        this.CalculateScaleBarWidth(false);
                    }
                }
            }
        }
        
        /// <summary>Gets or sets the unit lables.</summary>
        public ScaleBarUnitLabels UnitLabels {
            get;
            set;
        }
        
        /// <summary>Gets or sets the suggested width in client coordinate.</summary>
        public int SuggestedWidth {
            get {
                return _suggestedWidth;
            }
            set {
                // Only a changed width forces a recalculation; the recalculation does nothing
                // while Map is null.
                if (_suggestedWidth.Equals(value)) {
                    return;
                }
                _suggestedWidth = value;
                CalculateScaleBarWidth(false);
            }
        }
        
        /// <summary>Gets or sets the map object that holds the scale bar.
        /// 
        ///  </summary>
        public IMap Map {
            get {
                return _map;
            }
            set {
                this.SetMap(value);
            }
        }
        
        /// <summary>Gets the calculated width in client coordinate.</summary>
        public int CaculatedWidth {
            get {
                return _roundedWidth;
            }
            // Raises CaculatedWidth on each calculation so bound views can resize the bar.
            private set {
                _roundedWidth = value;
                this.OnPropertyChanged("CaculatedWidth");
            }
        }
        
        /// <summary>Gets the text of the scale bar</summary>
        /// <since>10.2</since>
        public string ScaleText {
            get {
                return _scaletext;
            }
            // Public setter; text assigned here is replaced by the next calculation that produces
            // a different value or unit.
            set {
                this._scaletext = value;
                this.OnPropertyChanged("ScaleText");
            }
        }
        
        /// <summary>
        /// Moves the ExtentChanged subscription from the old map to the new one, then calculates
        /// immediately so the bar reflects the new map without waiting for an extent change.
        /// </summary>
        private void SetMap(IMap newValue) {
            if ((_map == newValue)) {
                return;
            }
            // Resetting the cached scale and unit system guarantees the following calculation is
            // not skipped as same-scale.
            if ((_map != null)) {
                // Clean up old event handler
                _map.ExtentChanged -= new System.EventHandler(this.OnExtentChanged);
                this._currentUnitSystem = ScaleBarUnitSystem.Metric;
                this._mapScale = 0;
            }
            this._map = newValue;
            if ((_map != null)) {
                // add event handler for newly set value
                _map.ExtentChanged += new System.EventHandler(this.OnExtentChanged);
            }
            // With a null new map this returns at once, leaving the last width and text in place.
            CalculateScaleBarWidth();
        }
        
        /// <summary>
        /// Ignores extent changes while the map is unset or invalid, and marshals onto the map's
        /// thread otherwise.
        /// </summary>
        private void OnExtentChanged(object sender, EventArgs e) {
            if (((this.Map == null) 
                        || (this.Map.IsValid == false))) {
                return;
            }
            if (this.Map.InvokeRequired) {
                this.Map.Invoke(new System.Threading.ThreadStart(() => {
                            this.CalculateScaleBarWidth();
                        }));
            }
            else {
                CalculateScaleBarWidth();
            }
        }
        
        private void CalculateScaleBarWidth() {
            this.CalculateScaleBarWidth(true);
        }
        
        /// <summary>
        /// Converts SuggestedWidth pixels to map units, then to centimetres or inches, picks a
        /// display unit, rounds the distance down and converts the rounded value back to pixels.
        /// Example: 96 px covering 347.2 m becomes 34720 cm, unit Meter, rounded to 300 m, then
        /// about 83 px (96 × 300 / 347.2).
        /// </summary>
        private void CalculateScaleBarWidth(bool ignoreIfSameScale) {
            // Without a map and a map unit there is nothing to convert.
            if (((this.Map == null) || (this.Map.Unit == null))) {
                return;
            }
            int scaleBarClientLength = this.SuggestedWidth;
            // A width of zero or less, or wider than the map control, leaves the previous width
            // and text unchanged.
            if (((scaleBarClientLength <= 0) || (scaleBarClientLength > ((IIMap)(this.Map)).ControlWidth))) {
                return;
            }
            // Pans keep the same scale, so extent changes that only move the map are skipped here;
            // callers pass false to force the work.
            if ((ignoreIfSameScale && ((this.Map.Scale == _mapScale) && (_currentUnitSystem == _definedUnitSystem)))) {
                return;
            }
            _mapScale = this.Map.Scale;
            _currentUnitSystem = _definedUnitSystem;
            // need to check whether it's angular unit
            Unit baseLevelUnit = (_currentUnitSystem == ScaleBarUnitSystem.Metric) ? Unit.Centimeter : Unit.Inch;
            Double distanceInMapUnits = this.Map.ToMap(scaleBarClientLength);
            Double distanceInBaseUnits;
            // Angular map units are turned into inches with the unit's InchUnitFactor, since
            // FromUnitToUnit is given linear units here.
            if (this.Map.Unit.IsAngular) {
                distanceInBaseUnits = Unit.FromUnitToUnit((distanceInMapUnits * this.Map.Unit.InchUnitFactor), Unit.Inch, baseLevelUnit);
            }
            else {
                distanceInBaseUnits = Unit.FromUnitToUnit(distanceInMapUnits, this.Map.Unit, baseLevelUnit);
            }
            ComputeScaleBarUnit(distanceInBaseUnits);
            Double convertedDistance = Unit.FromUnitToUnit(distanceInBaseUnits, baseLevelUnit, this.SpatialUnit);
            // Rounding happens in the display unit so the label shows a round number such as 300
            // rather than 30000.
            _roundScale = RoundScale(convertedDistance);
            // Reverses the earlier conversion to find how many map units, and hence pixels, the
            // rounded distance covers.
            if (this.Map.Unit.IsAngular) {
                distanceInMapUnits = Unit.FromUnitToUnit(_roundScale, this.SpatialUnit, Unit.Inch) / this.Map.Unit.InchUnitFactor;
            }
            else {
                distanceInMapUnits = Unit.FromUnitToUnit(_roundScale, this.SpatialUnit, this.Map.Unit);
            }
            this.CaculatedWidth = this.Map.ToClient(distanceInMapUnits);
            this.FormatScaleToString();
        }
        
        /// <summary>
        /// Distance is in centimetres for Metric and in inches otherwise. Metric: above 100000 cm
        /// (1 km) gives Kilometer and above 100 cm (1 m) gives Meter. US: from 63360 in (1 mile)
        /// gives Mile, from 3600 in (100 yards) Yard, and from 120 in (10 feet) Foot. Metric uses
        /// strict greater-than, while US uses greater-or-equal.
        /// </summary>
        private void ComputeScaleBarUnit(Double distance) {
            if ((_definedUnitSystem == ScaleBarUnitSystem.Metric)) {
                if ((distance > 100000)) {
                    SpatialUnit = Unit.Kilometer;
                }
                else {
                    if ((distance > 100)) {
                        SpatialUnit = Unit.Meter;
                    }
                    else {
                        SpatialUnit = Unit.Centimeter;
                    }
                }
            }
            else {
                if ((distance >= 63360)) {
                    SpatialUnit = Unit.Mile;
                }
                else {
                    if ((distance >= 3600)) {
                        SpatialUnit = Unit.Yard;
                    }
                    else {
                        if ((distance >= 120)) {
                            SpatialUnit = Unit.Foot;
                        }
                        else {
                            SpatialUnit = Unit.Inch;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Rounds a positive distance down to a readable value, and splits on whether the distance
        /// is below one.
        /// </summary>
        private double RoundScale(double mapDistance) {
            int mapDistMsd = 0;
            int mapDistX = 0;
            double scaleBarDistance = 0;
            double distanceLower = 0;
            double distanceUpper = 0;
            double distMinimumAproximation = 0;
            int i;
            // Below one the bands are multiples of 25 at the first significant decimal. Example
            // 0.0347: the first nonzero digit is at index 1, so msd is 2, scaleBarDistance is 0.01
            // and the step is 0.001; the bands are 0, 0.025, 0.05 and so on, and 0.0347 falls in
            // the band starting at 0.025.
            if ((mapDistance < 1)) {
                mapDistMsd = (FindFirstSignificantDigitsInDecimal(mapDistance) + 1);
                scaleBarDistance = (1 / Math.Pow(10, mapDistMsd));
                distMinimumAproximation = (1 / Math.Pow(10, (mapDistMsd + 1)));
                for (i = 0; (i < 5); i = (i + 1)) {
                    distanceLower = ((25 * i) * distMinimumAproximation);
                    distanceUpper = ((25 * (i + 1)) * distMinimumAproximation);
                    if (((mapDistance >= distanceLower) 
                                && (mapDistance < distanceUpper))) {
                        break;
                    }
                }
                // A value in the lowest band would give zero, so it falls back to one unit of the
                // significant decimal. Example: 0.012 returns 0.01.
                if ((distanceLower == 0)) {
                    distanceLower = (distanceLower + scaleBarDistance);
                }
                return distanceLower;
            }
            // From one upward the value is floored to its leading digit, with half steps allowed.
            // Example 347.2: three integer digits give a step of 100 and a half step of 50, the
            // leading digit is 3, and the bands [300,350) and [350,400) yield 300; 380 would yield
            // 350.
            int numDigits = Math.Truncate(mapDistance).ToString().Length;
            mapDistMsd = System.Convert.ToInt32((numDigits - 1));
            scaleBarDistance = Math.Pow(10, mapDistMsd);
            distMinimumAproximation = (scaleBarDistance * 0.5);
            mapDistX = System.Convert.ToInt32(Math.Floor((mapDistance / Math.Pow(10, mapDistMsd))));
            for (i = 0; (i < 5); i = (i + 1)) {
                distanceLower = ((mapDistX * scaleBarDistance) + (distMinimumAproximation * i));
                distanceUpper = ((mapDistX * scaleBarDistance) + (distMinimumAproximation * (i + 1)));
                if (((mapDistance >= distanceLower) 
                            && (mapDistance < distanceUpper))) {
                    break;
                }
            }
            return distanceLower;
        }

        /// <summary>
        /// Counts characters after the culture's decimal separator in the default string form.
        /// Example: 0.025 gives 3, and integral values such as 300 give 0.
        /// </summary>
        private int NumberOfDigitsAfterDecimalSeparator(double value) {
            int pos = value.ToString().IndexOf(_decimalSeparator);
            if ((pos == -1)) {
                return 0;
            }
            return (value.ToString().Length - (pos + _decimalSeparator.Length));
        }

        /// <summary>
        /// Returns the zero-based position of the first nonzero digit after the decimal separator.
        /// Example: "0.0347" gives 1. Strings shorter than three characters, or with no separator,
        /// give 0.
        /// </summary>
        private int FindFirstSignificantDigitsInDecimal(double value) {
            int numDigitsAfter = NumberOfDigitsAfterDecimalSeparator(value);
            string mapDist = value.ToString();
            if ((mapDist.Length < 3)) {
                return 0;
            }
            int pos = mapDist.IndexOf(_decimalSeparator);
            if ((pos == -1)) {
                return 0;
            }
            mapDist = mapDist.Substring((mapDist.IndexOf(_decimalSeparator) + 1));
            string convNum = string.Empty;
            int[] numArr = new int[(numDigitsAfter - 1 + 1)];
            int num = 0;
            int i = 0;
            for (int x = 0; (x < numDigitsAfter); x = (x + 1)) {
                convNum = mapDist.Substring(x, 1);
                num = System.Convert.ToInt32(convNum);
                numArr[x] = num;
                i = x;
                if ((num > 0)) {
                    break;
                }
            }
            return i;
        }
        
        /// <summary>
        /// Rebuilds ScaleText only when the rounded value or the unit text has changed, so repeated
        /// calculations at the same scale raise no ScaleText notification.
        /// </summary>
        private void FormatScaleToString() {
            // The cached text holds the label from UnitLabels, and here it is compared with the
            // unit's own UnitName to detect a unit change.
            bool ucChanged = (_scaleUnitString.ToString() != this.SpatialUnit.UnitName);
            if (((_roundScale == _currentScaleBarScale) && (ucChanged == false))) {
                return;
            }
            StringBuilder builder = new StringBuilder();
            if ((ucChanged == true)) {
                _scaleUnitString.Length = 0;
                _scaleUnitString.Append(this.UnitLabels.ToString(this.SpatialUnit));
            }
            // Shows as many decimals as the rounded value has, so 0.025 prints with three and 300
            // prints with none.
            int sigDigitsAfter = NumberOfDigitsAfterDecimalSeparator(_roundScale);
            // Map scales below one always get two decimals.
            if ((this.Map.Scale < 1)) {
                sigDigitsAfter = 2;
            }
            _culturalInfo.NumberFormat.NumberDecimalDigits = sigDigitsAfter;
            // Both branches use the N format with sigDigitsAfter decimals. The first formats
            // through the cloned culture whose NumberDecimalDigits was just set, and the second
            // through the thread's current culture.
            if ((this.ShowNumericSeparator == true)) {
                builder.Append(_roundScale.ToString("N", _culturalInfo));
            }
            else {
                builder.Append(_roundScale.ToString(("N" + sigDigitsAfter)));
            }
            builder.Append((" " + _scaleUnitString));
            _currentScaleBarScale = _roundScale;
            this.ScaleText = builder.ToString();
        }
        
        /// <summary>
        /// Handlers run synchronously on whatever thread raised the change, which the Invoke calls
        /// above keep on the map's thread.
        /// </summary>
        private void OnPropertyChanged(string propertyName) {
            if ((PropertyChanged != null)) {
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
        
        /// <summary>The scalebar property changed event. Occurs when properties of scale have been changed.</summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
    }
    
    /// <summary>A class used to wrap around the Geometries from Geometry SDK within WPF framework. It
    ///             maintains a list of Geometry in sync with a list of System.Windows.Media.Geometry to
    ///             be used for WPF rendering.</summary>
    /// <since>10.2</since>
    class GeometryCollection : DispatcherObject, System.Collections.Generic.IList<Geometry> {
        
        /// <summary>This event is fired when some operations are performed on the current
        ///             Geometry item. Take into consideration that this event gets fired
        ///             with null object when on the following cases:
        ///             1. When the Geometry object gets removed
        ///             2. When the Geometry object gets replaced with another one
        ///             3. When the Geometry object gets cleared.
        /// 
        ///  </summary>
        /// <since>10.2</since>
        internal event System.EventHandler<System.EventArgs> GeometryUpdated;
        
        /// <summary>
        /// Index i of _geometries, DrawingGeometries and Vertices always describes the same entry;
        /// every mutating member below updates all three lists together.
        /// </summary>
        private List<Geometry> _geometries;
        
        /// <summary>
        /// Must be set before any point, polyline or polygon is rendered, because UpdateGeometry
        /// converts coordinates through it.
        /// </summary>
        private Map _map;
        
        /// <summary>
        /// The selected geometry, whose change events are subscribed while it stays selected.
        /// </summary>
        private Geometry _currentGeometry;
        
        /// <summary>
        /// Reused for every point square; its size follows PointSize and only its location changes
        /// per coordinate.
        /// </summary>
        private System.Windows.Rect _rect;
        
        private double _pointSize;
        
        /// <summary>Creates a new instance of this class.</summary>
        /// <since>10.2</since>
        public GeometryCollection() {
            this._rect = new System.Windows.Rect();
            // Setting PointSize also sizes _rect, so points render as 10 by 10 squares by default.
            this.PointSize = 10;
            this._geometries = new List<Geometry>();
            this.DrawingGeometries = new System.Collections.Generic.List<System.Windows.Media.Geometry>();
            this.Vertices = new List<List<Point>>();
        }
        
        /// <summary>Gets or Sets the Selected Geometry within the collection.
        ///             Setting this property to null will disable the 'Current
        ///             Geometry' internal logic.</summary>
        /// <since>10.2</since>
        internal Geometry SelectedGeometry {
            get {
                return this._currentGeometry;
            }
            set {
                this.SetCurrentGeometry(value);
            }
        }
        
        /// <summary>Gets the Vertices of the current selected geometry.</summary>
        /// <since>10.2</since>
        internal IList<System.Windows.Point> SelectedVertexes {
            get;
            private set;
        }
        
        /// <summary>Gets the Current System.Windows.Media.Geometry holding
        ///             the Rendering information for the current Selected Geometry.</summary>
        /// <since>10.2</since>
        internal System.Windows.Media.Geometry SelectedDrawingGeometry {
            get;
            private set;
        }
        
        /// <summary>Gets the render-able System.Windows.Media.Geometry objects which are in sync
        ///             with the Geometry List.</summary>
        /// <since>10.2</since>
        internal System.Collections.Generic.List<System.Windows.Media.Geometry> DrawingGeometries {
            get;
            private set;
        }
        
        /// <summary>Gets the List of Vertices for each Geometry which is in the
        ///             current collection.</summary>
        /// <since>10.2</since>
        internal List<List<Point>> Vertices {
            get;
            private set;
        }
        
        /// <summary>Gets or Sets the size of the point to be used for the rendering.</summary>
        /// <since>10.2</since>
        internal double PointSize {
            get {
                return this._pointSize;
            }
            set {
                this._pointSize = value;
                // Keeps the reusable square in step with the size; existing render data keeps the
                // old size until the next rebuild.
                this._rect.Size = new System.Windows.Size(value, value);
            }
        }
        
        /// <summary>Gets or Sets the current Map.</summary>
        /// <since>10.2</since>
        internal Map Map {
            get {
                return this._map;
            }
            set {
                // Moves the extent subscription to the new map but builds nothing until the next
                // extent change or item update.
                if ((this._map != null)) {
                    this._map.ExtentChanged -= new System.EventHandler(this.Map_ExtentChanged);
                }
                this._map = value;
                if ((this._map != null)) {
                    this._map.ExtentChanged += new System.EventHandler(this.Map_ExtentChanged);
                }
            }
        }
        
        private void Map_ExtentChanged(object sender, EventArgs e) {
            // Re-enters itself on the dispatcher thread because the WPF render data and the event
            // must be produced there.
            if ((this.Dispatcher.CheckAccess() == false)) {
                this.Dispatcher.Invoke(new System.Threading.ThreadStart(() => {
                            Map_ExtentChanged(sender, e);
                        }));
                return;
            }
            // An extent change moves every entry in client space, so all entries are rebuilt;
            // passing null afterwards raises the event without a second rebuild.
            UpdateGeometry();
            RaiseGeometryUpdated(null);
        }
        
        private void SetCurrentGeometry(Geometry geomerty) {
            // Reselecting the same instance raises nothing.
            if (object.ReferenceEquals(this._currentGeometry, geomerty)) {
                return;
            }
            // Detaches from the previous selection so its edits no longer trigger rebuilds.
            if ((this._currentGeometry != null)) {
                this.SelectedDrawingGeometry = null;
                this.SelectedVertexes = null;
                this._currentGeometry.CurrentCoordinateIndexChanged -= new System.EventHandler(this.OnGeometryCurrentVertexChanged);
                this._currentGeometry.GeometryChanged -= new System.EventHandler<GeometryChangedEventArgs>(this.OnGeometryChanged);
            }
            if ((geomerty != null)) {
                // The geometry must already be in the collection: IndexOf returns -1 otherwise,
                // and indexing the lists with -1 throws ArgumentOutOfRangeException.
                int index = _geometries.IndexOf(geomerty);
                this.SelectedDrawingGeometry = this.DrawingGeometries[index];
                this.SelectedVertexes = this.Vertices[index];
                geomerty.CurrentCoordinateIndexChanged += new System.EventHandler(this.OnGeometryCurrentVertexChanged);
                geomerty.GeometryChanged += new System.EventHandler<GeometryChangedEventArgs>(this.OnGeometryChanged);
            }
            _currentGeometry = geomerty;
            // Rebuilds the newly selected entry, then notifies listeners.
            RaiseGeometryUpdated(_currentGeometry);
        }
        
        private void UpdateGeometry() {
            for (int i = 0; (i < this.Count); i = (i + 1)) {
                UpdateGeometry(i);
            }
        }
        
        private void UpdateGeometry(Geometry geometry) {
            // IndexOf finds the first match, so when the same instance sits in several slots only
            // the first slot is rebuilt here.
            int index = this._geometries.IndexOf(geometry);
            if (((index < 0) || (index >= _geometries.Count))) {
                return;
            }
            UpdateGeometry(index);
        }
        
        /// <summary>
        /// Replaces the render data at one index with freshly projected client coordinates, and
        /// updates the selection's data as well when this entry is selected.
        /// </summary>
        private void UpdateGeometry(int index) {
            System.Windows.Media.StreamGeometry drawingGeometry = null;
            List<Point> vertices = new List<Point>();
            Geometry geometry = _geometries[index];
            if ((geometry != null)) {
                System.Windows.Media.StreamGeometryContext ctx;
                System.Drawing.Point p;
                bool isFilled = true;
                bool isClosedFigure = true;
                switch (geometry.GeometryType) {
                    case GeometryType.Polyline:
                    case GeometryType.Polygon:
                        drawingGeometry = new System.Windows.Media.StreamGeometry();
                        ctx = drawingGeometry.Open();
                        // Polylines are drawn as open, unfilled figures, while polygons keep the
                        // closed, filled defaults.
                        if ((geometry.GeometryType == GeometryType.Polyline)) {
                            isFilled = false;
                            isClosedFigure = false;
                        }
                        // Each part becomes its own figure; empty parts are skipped and add no
                        // vertices.
                        foreach (CoordinateCollection part in geometry.Parts) {
                            if ((part.Count > 0)) {
                                p = _map.ToClient(part[0]);
                                ctx.BeginFigure(new System.Windows.Point(p.X, p.Y), isClosedFigure, isFilled);
                                // The loop starts again at the first coordinate, so each figure
                                // opens with a zero-length segment and every coordinate of the
                                // part is added to the vertex list.
                                foreach (Geometries.Coordinate coord in part) {
                                    p = this._map.ToClient(coord);
                                    System.Windows.Point point = new System.Windows.Point(p.X, p.Y);
                                    vertices.Add(point);
                                    ctx.LineTo(point, true, true);
                                }
                            }
                        }
                        ctx.Close();
                        break;
                    // Each point is drawn as a square of PointSize centred on the coordinate.
                    // Example: client point (100,50) with size 10 gives a rect at (95,45), and
                    // vertices (105,55), (95,55), (95,45) and (105,45) in that order.
                    case GeometryType.Point:
                    case GeometryType.Multipoint:
                        drawingGeometry = new System.Windows.Media.StreamGeometry();
                        ctx = drawingGeometry.Open();
                        // Convert.ToInt32 rounds to the nearest even integer at .5, so an odd
                        // PointSize such as 5 gives a half size of 2, not 3.
                        int changeToClient = System.Convert.ToInt32((this.PointSize * 0.5));
                        foreach (CoordinateCollection part in geometry.Parts) {
                            if ((part.Count > 0)) {
                                foreach (Coordinate coord in part) {
                                    p = _map.ToClient(coord);
                                    System.Windows.Point point = new System.Windows.Point((p.X - changeToClient), (p.Y - changeToClient));
                                    _rect.Location = point;
                                    ctx.BeginFigure(this._rect.BottomRight, isClosedFigure, isFilled);
                                    vertices.Add(this._rect.BottomRight);
                                    ctx.LineTo(this._rect.BottomRight, true, true);
                                    vertices.Add(this._rect.BottomLeft);
                                    ctx.LineTo(this._rect.BottomLeft, true, true);
                                    vertices.Add(this._rect.TopLeft);
                                    ctx.LineTo(this._rect.TopLeft, true, true);
                                    vertices.Add(this._rect.TopRight);
                                    ctx.LineTo(this._rect.TopRight, true, true);
                                }
                            }
                        }
                        ctx.Close();
                        break;
                }
            }
            // Other geometry types, and null geometries, store a null drawing and an empty vertex
            // list.
            this.DrawingGeometries[index] = drawingGeometry;
            this.Vertices[index] = vertices;
            // The selection's cached drawing and vertices are references to these new objects, so
            // they must be reassigned after each rebuild.
            if (((geometry != null) 
                        && Object.ReferenceEquals(geometry, this._currentGeometry))) {
                this.SelectedDrawingGeometry = drawingGeometry;
                this.SelectedVertexes = vertices;
            }
        }
        
        /// <summary>
        /// Edits to the selected geometry rebuild its render data before listeners are told.
        /// </summary>
        private void OnGeometryChanged(object sender, GeometryChangedEventArgs e) {
            this.RaiseGeometryUpdated(this.SelectedGeometry);
        }
        
        /// <summary>
        /// A change of current vertex also rebuilds and notifies, so views can redraw the
        /// highlighted vertex.
        /// </summary>
        private void OnGeometryCurrentVertexChanged(object sender, System.EventArgs e) {
            this.RaiseGeometryUpdated(this.SelectedGeometry);
        }
        
        /// <summary>
        /// Marshals onto the dispatcher thread synchronously; with a geometry it rebuilds that
        /// entry first, and with null it only raises the event.
        /// </summary>
        private void RaiseGeometryUpdated(Geometry item) {
            if ((this.Dispatcher.CheckAccess() == false)) {
                this.Dispatcher.Invoke(new System.Threading.ThreadStart(() => {
                            RaiseGeometryUpdated(item);
                        }));
                return;
            }
            if ((item != null)) {
                UpdateGeometry(item);
            }
            if ((GeometryUpdated != null)) {
                GeometryUpdated(this, System.EventArgs.Empty);
            }
        }
        
        /// <summary>Determines the index of a specific item in the List&lt;T&gt;</summary>
        public int IndexOf(Geometry item) {
            return this._geometries.IndexOf(item);
        }
        
        /// <summary>Inserts an item to the List&lt;T&gt; at the specified index</summary>
        public void Insert(int index, Geometry item) {
            // Null placeholders keep the three lists aligned until the rebuild below fills them;
            // inserting a null geometry skips that rebuild, so its Vertices slot stays null rather
            // than empty.
            this._geometries.Insert(index, item);
            this.DrawingGeometries.Insert(index, null);
            this.Vertices.Insert(index, default(List<Point>));
            this.RaiseGeometryUpdated(item);
        }
        
        /// <summary>Removes the List&lt;T&gt; item at the specified index</summary>
        public void RemoveAt(int index) {
            // The removed geometry's handlers are detached only when it is the selection.
            Geometry geometry = _geometries[index];
            if (((geometry != null) 
                        && Object.ReferenceEquals(geometry, _currentGeometry))) {
                geometry.CurrentCoordinateIndexChanged -= new System.EventHandler(this.OnGeometryCurrentVertexChanged);
                geometry.GeometryChanged -= new System.EventHandler<GeometryChangedEventArgs>(this.OnGeometryChanged);
            }
            this._geometries.RemoveAt(index);
            this.DrawingGeometries.RemoveAt(index);
            this.Vertices.RemoveAt(index);
            // Null is passed because the removed entry needs no rebuild; listeners only learn that
            // the collection changed.
            this.RaiseGeometryUpdated(null);
        }
        
        /// <summary>Gets or sets the item at the specified index.</summary>
        public Geometry this[int index] {
            get {
                return this._geometries[index];
            }
            set {
                // Only the read of the old item is guarded; an index at or past Count still
                // reaches the list assignment, which throws ArgumentOutOfRangeException.
                if ((this._geometries.Count > index)) {
                    Geometry geometry = this._geometries[index];
                    if (Object.ReferenceEquals(geometry, value)) {
                        return;
                    }
                    if (((this._currentGeometry != null) 
                                && Object.ReferenceEquals(this._currentGeometry, geometry))) {
                        this._currentGeometry.CurrentCoordinateIndexChanged -= new System.EventHandler(this.OnGeometryCurrentVertexChanged);
                        this._currentGeometry.GeometryChanged -= new System.EventHandler<GeometryChangedEventArgs>(this.OnGeometryChanged);
                    }
                }
                this._geometries[index] = value;
                // Clearing the render slots leaves them null until RaiseGeometryUpdated rebuilds
                // them, which happens only for a non-null value.
                this.DrawingGeometries[index] = null;
                this.Vertices[index] = null;
                this.RaiseGeometryUpdated(value);
            }
        }
        
        /// <summary>Adds an item to the List&lt;T&gt;</summary>
        public void Add(Geometry item) {
            // Appends placeholders, then renders the new item; this needs Map to be set when the
            // item is a point, polyline or polygon.
            this._geometries.Add(item);
            this.DrawingGeometries.Add(null);
            this.Vertices.Add(default(List<Point>));
            this.RaiseGeometryUpdated(item);
        }
        
        /// <summary>Removes all the items from the List&lt;T&gt;</summary>
        public void Clear() {
            if ((this._currentGeometry != null)) {
                this._currentGeometry.CurrentCoordinateIndexChanged -= new System.EventHandler(this.OnGeometryCurrentVertexChanged);
                this._currentGeometry.GeometryChanged -= new System.EventHandler<GeometryChangedEventArgs>(this.OnGeometryChanged);
            }
            // SetCurrentGeometry removes the same handlers again, which is harmless because
            // removing an unattached event handler does nothing, and it raises one update before
            // the lists are emptied.
            SelectedGeometry = null;
            this._geometries.Clear();
            this.DrawingGeometries.Clear();
            this.Vertices.Clear();
            this.RaiseGeometryUpdated(null);
        }
        
        /// <summary>Determines whether the List&lt;T&gt; contains a specific value</summary>
        public bool Contains(Geometry item) {
            return this._geometries.Contains(item);
        }
        
        /// <summary>Copies the elements of the List&lt;T&gt; to an Array, starting at a particular
        ///             Array index.</summary>
        public void CopyTo(Geometry[] array, int arrayIndex) {
            this._geometries.CopyTo(array, arrayIndex);
        }
        
        /// <summary>Returns the Number of Geometry objects inside the current collection</summary>
        public int Count {
            get {
                return this._geometries.Count;
            }
        }
        
        /// <summary>Returns if the current collection is Read-Only. Default is false.</summary>
        public bool IsReadOnly {
            get {
                return false;
            }
        }
        
        /// <summary>Removes the first occurrence of a specific object from the List&lt;T&gt;</summary>
        public bool Remove(Geometry item) {
            // Missing items return false without raising any event.
            int index = this._geometries.IndexOf(item);
            if ((index < 0)) {
                return false;
            }
            this.RemoveAt(index);
            return true;
        }
        
        /// <summary>Returns an enumerator that iterates through the collection</summary>
        public System.Collections.Generic.IEnumerator<Geometry> GetEnumerator() {
            return this._geometries.GetEnumerator();
        }
        
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
            return this._geometries.GetEnumerator();
        }
    }
    
    /// <summary>The sketch tool used to interact with features to move vertices of features</summary>
    /// <since>10.2</since>
    public class MoveVertexSketchTool : SketchTool {
        
        /// <summary>
        /// True between the first click, which picks a vertex, and the second click, which moves
        /// it.
        /// </summary>
        private bool _isVertedSelected;
        
        /// <summary>
        /// Index of the picked or nearest vertex within its part, filled by GetNearestVertex; -1
        /// before any lookup.
        /// </summary>
        private int _currentCoordinateIndex = -1;
        
        /// <summary>
        /// Each button press toggles between picking and moving, and the press is marked handled so
        /// other map handlers do not act on it.
        /// </summary>
        protected override void OnMapMouseButtonDown(MapMouseEventArgs e) {
            if ((this.IsActivated == false)) {
                return;
            }
            if ((this.SelectedGeometry == null)) {
                return;
            }
            if ((_isVertedSelected == false)) {
                Geometries.Coordinate locationInMapUnits = new Geometries.Coordinate();
                int currentPartIndex = -1;
                double minDistance = Double.MinValue;
                // Finds the vertex nearest the click and writes its part and coordinate indexes
                // into the ref arguments.
                this.SelectedGeometry.GetNearestVertex(e.MapCoordinate, locationInMapUnits, ref currentPartIndex, ref this._currentCoordinateIndex, ref minDistance);
                // The part index is only copied when a part was found, so the geometry keeps its
                // previous current part otherwise.
                if ((currentPartIndex != -1)) {
                    this.SelectedGeometry.CurrentPartIndex = currentPartIndex;
                }
                this.SelectedGeometry.CurrentCoordinateIndex = this._currentCoordinateIndex;
                this._isVertedSelected = true;
            }
            else {
                // The second click moves the geometry's current coordinate, chosen on the first
                // click, to the click location and ends the move.
                this.SelectedGeometry.MoveCurrentCoordinate(e.MapCoordinate);
                this._isVertedSelected = false;
            }
            this.InvalidateVisual();
            e.Handled = true;
        }
        
        protected override void OnMapMouseMove(MapMouseEventArgs e) {
            if ((this.IsActivated == false)) {
                return;
            }
            if ((this.SelectedGeometry == null)) {
                return;
            }
            // Before a vertex is picked, moving the mouse keeps the geometry's current vertex on
            // the nearest one; unlike the button path, the part index is assigned even when it
            // stays -1.
            if ((_isVertedSelected == false)) {
                // Update the Location of the Nearest Vertex
                Geometries.Coordinate locationInMapUnits = new Geometries.Coordinate();
                int currentPartIndex = -1;
                double minDistance = Double.MinValue;
                this.SelectedGeometry.GetNearestVertex(e.MapCoordinate, locationInMapUnits, ref currentPartIndex, ref this._currentCoordinateIndex, ref minDistance);
                this.SelectedGeometry.CurrentPartIndex = currentPartIndex;
                this.SelectedGeometry.CurrentCoordinateIndex = this._currentCoordinateIndex;
                return;
            }
            // While a vertex is picked, the visual is only invalidated so the tool redraws around
            // the pointer.
            this.InvalidateVisual();
        }
        
        /// <summary>
        /// Returns the coordinate before the picked vertex in its part, and only while a vertex of
        /// a polyline or polygon is picked.
        /// </summary>
        protected override Geometries.Coordinate GetFirstAnchorCoordinate() {
            if ((this.IsActivated == false)) {
                return null;
            }
            if ((_isVertedSelected == false)) {
                return null;
            }
            if (((this.SelectedGeometry.GeometryType != GeometryType.Polyline) 
                        && (this.SelectedGeometry.GeometryType != GeometryType.Polygon))) {
                return null;
            }
            if (((this.SelectedGeometry.CurrentPart == null) 
                        || (this.SelectedGeometry.CurrentPart.Count == 0))) {
                return null;
            }
            if ((this.SelectedGeometry.CurrentCoordinateIndex < 0)) {
                return null;
            }
            int anchorIndex = -1;
            switch (this.SelectedGeometry.GeometryType) {
                // A polyline's first vertex has no predecessor, so it gets no first anchor.
                case GeometryType.Polyline:
                    if ((this.SelectedGeometry.CurrentCoordinateIndex > 0)) {
                        anchorIndex = (this.SelectedGeometry.CurrentCoordinateIndex - 1);
                    }
                    break;
                case GeometryType.Polygon:
                    // For a polygon part of several coordinates, index 0 wraps to Count - 2.
                    // Example: with 5 coordinates and index 0 the anchor is coordinate 3.
                    if ((this.SelectedGeometry.CurrentPart.Count == 1)) {
                        anchorIndex = 0;
                    }
                    else {
                        if ((this.SelectedGeometry.CurrentCoordinateIndex == 0)) {
                            anchorIndex = (this.SelectedGeometry.CurrentPart.Count - 2);
                        }
                        else {
                            anchorIndex = (this.SelectedGeometry.CurrentCoordinateIndex - 1);
                        }
                    }
                    break;
                default:
                    return null;
            }
            if ((anchorIndex >= 0)) {
                return this.SelectedGeometry.CurrentPart[anchorIndex];
            }
            return null;
        }
        
        /// <summary>
        /// Returns the coordinate after the picked vertex, under the same activation, selection and
        /// type conditions as the first anchor.
        /// </summary>
        protected override Geometries.Coordinate GetSecondAnchorCoordinate() {
            if ((this.IsActivated == false)) {
                return null;
            }
            if ((_isVertedSelected == false)) {
                return null;
            }
            if (((this.SelectedGeometry.GeometryType != GeometryType.Polyline) 
                        && (this.SelectedGeometry.GeometryType != GeometryType.Polygon))) {
                return null;
            }
            if ((this.SelectedGeometry.CurrentPart == null)) {
                return null;
            }
            if ((this.SelectedGeometry.CurrentCoordinateIndex < 0)) {
                return null;
            }
            int anchorIndex = -1;
            // A part with a single coordinate has no neighbour, so no second anchor is returned.
            if ((this.SelectedGeometry.CurrentPart.Count > 1)) {
                switch (this.SelectedGeometry.GeometryType) {
                    case GeometryType.Polyline:
                        if ((this.SelectedGeometry.CurrentCoordinateIndex < (this.SelectedGeometry.CurrentPart.Count - 1))) {
                            anchorIndex = (this.SelectedGeometry.CurrentCoordinateIndex + 1);
                        }
                        break;
                    case GeometryType.Polygon:
                        if ((this.SelectedGeometry.CurrentCoordinateIndex < (this.SelectedGeometry.CurrentPart.Count - 1))) {
                            anchorIndex = (this.SelectedGeometry.CurrentCoordinateIndex + 1);
                        }
                        else {
                            // A polygon's last index wraps to coordinate 1. Example: with 5
                            // coordinates and index 4 the anchor is coordinate 1.
                            anchorIndex = 1;
                        }
                        break;
                }
            }
            if ((anchorIndex >= 0)) {
                return this.SelectedGeometry.CurrentPart[anchorIndex];
            }
            return null;
        }
    }
}
