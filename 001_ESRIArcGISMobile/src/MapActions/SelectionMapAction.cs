/*
 * Implements an interactive map selection tool that turns taps and drags into a filtering geometry
 * and queries feature layers with it. A left mouse-down suspends normal map painting and starts
 * capture. Mouse moves draw rubber-band feedback directly onto the display. Mouse-up builds the
 * geometry according to SelectionType: a point, a rectangle, or one more polygon vertex, with a
 * double-click closing the polygon. SelectFeatures then runs the query against every layer in
 * SelectionLayers, stores the non-empty result tables in SelectedFeatures, copies their geometries
 * into SelectionGraphicLayer, and raises Completed. The mouse handlers share state through
 * m_anchor, m_last, m_isMouseDown and m_filteringCoordinateCollection, and Cancel and
 * SelectFeatures reset that state.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Diagnostics;
using System.Data;
using System.Drawing;
using System.ComponentModel;

using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;

namespace ESRI.ArcGIS.Mobile.MapActions
{
    /// <summary>
    /// Defines the selection action for a Smart Device, which identifies the <see cref="FeatureLayer">layer</see> and the <see cref="Filter">spatial filter</see>.  
    /// </summary>
    public class SelectionMapAction : MapAction
    {
        #region Public Constants
        /// <summary>
        /// Defines a status value which represents that selection should be start in case of progress status event notifications.
        /// </summary>
        public const int CapturingSelection = 1200;
        /// <summary>
        /// These fixed values style the feedback symbol: the fill uses transparency 50, the outline
        /// uses transparency 0, and the outline is one pixel wide.
        /// </summary>
        private const int DefaultBrushTransparency = 50;
        private const int DefaultPenTransparency = 0;
        private const int DefaultPenWidth = 1;
        #endregion Public Constants

        #region Private Members

        /// <summary>
        /// Pixel tolerance for point selection. SelectFeatures converts it to map units to build an
        /// envelope around the tapped coordinate, and the feedback symbol copies it as its point
        /// size at construction.
        /// </summary>
        private int m_pointSize = 6;
        private SelectionType m_selectionType;
        /// <summary>
        /// Stays null until the first selection runs, then the same list is cleared and reused on
        /// each run. Cancel sets it back to null.
        /// </summary>
        private List<FeatureDataTable> m_result;
        /// <summary>
        /// Built on mouse-up or on double-click; SelectFeatures swaps a point geometry for an
        /// envelope before querying.
        /// </summary>
        private IGeometry m_filteringGeometry;
        /// <summary>
        /// Reused across mouse moves so that one drag resizes a single envelope. Mouse-down clears
        /// it so each drag starts fresh.
        /// </summary>
        private Envelope m_feedbackEnvelope;
        private GeometricRelationshipType m_geometricRelationship;
        /// <summary>
        /// Gates the move and up handlers. It is cleared only after a selection runs, so in polygon
        /// mode it stays true between vertex clicks.
        /// </summary>
        private bool m_isMouseDown;
        /// <summary>
        /// Holds the polygon vertices across several clicks, or the rectangle corners for one
        /// mouse-up. SelectFeatures and Cancel set it to null so the next shape starts empty.
        /// </summary>
        private CoordinateCollection m_filteringCoordinateCollection;
        private PointPaintOperation m_feedbackSymbol;
        /// <summary>
        /// Screen pixel positions: the anchor is where the drag started and m_last is the most
        /// recent pointer position.
        /// </summary>
        private System.Drawing.Point m_anchor = new System.Drawing.Point();
        private System.Drawing.Point m_last = new System.Drawing.Point();
        private SelectionGraphicLayer m_selectionGraphicLayer;
        /// <summary>
        /// This flag is only stored and returned; SelectFeatures queries SelectionLayers whatever
        /// its value is.
        /// </summary>
        private bool m_allLayers;
        private IList<FeatureLayer> m_selectionLayers;

        #endregion Private Members

        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="SelectionMapAction"/> class. 
        /// </summary>  
        public SelectionMapAction()
            : base(true)
        {
            // The layer list starts empty, and SelectFeatures returns without querying while it
            // stays empty.
            SelectionLayers = new List<FeatureLayer>();
            this.SelectionType = SelectionType.Envelope;
            GeometricRelationship = GeometricRelationshipType.Intersect;
            // Runs after the fields are initialised, so the symbol takes the default tolerance of
            // 6 as its point size.
            InitializeFeedbackSymbol();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SelectionMapAction"/> class.
        /// </summary>
        /// <param name="container">The container used to automatically call the <see cref="MapAction.Dispose()"/> method.</param>
        public SelectionMapAction(IContainer container)
            : this()
        {
            if (container == null)
                throw new ArgumentNullException("container");

            // Adding the action to the container lets the container dispose it.
            container.Add(this);
        }

        #endregion Constructor

        #region Public Properties

        /// <summary>
        /// Gets or set the SelectionGraphicLayer used to track the selected geometry for the map to render them later.
        /// </summary>
        public SelectionGraphicLayer SelectionGraphicLayer
        {
            get { return m_selectionGraphicLayer; }
            set { m_selectionGraphicLayer = value; }
        }

        /// <summary>
        /// Gets or sets the selection tolerance associated with the selection point.
        /// </summary>
        /// <exception cref="ArgumentOutOfRangeException"/>
        /// <remarks>default selection tolerance is 6</remarks>
        public int PointSelectionTolerance
        {
            get { return m_pointSize; }
            set
            {
                // The tolerance must be at least one pixel. Zero or negative values are rejected
                // before the field changes.
                if (value < 1)
                    throw new ArgumentOutOfRangeException("value");

                m_pointSize = value;
            }
        }

        /// <summary>
        /// Gets reference to the selection result.
        /// </summary>
        public IList<FeatureDataTable> SelectedFeatures
        {
            get
            {
                // Returns null both before the first selection and after Cancel.
                return this.m_result;
            }
        }

        /// <summary>
        /// Determines if the interactive selection tool works for all layers.
        /// </summary>
        [Obsolete]
        public bool AllLayers
        {
            get { return m_allLayers; }
            set { m_allLayers = value; }
        }

        /// <summary>
        /// Gets or sets the selection strategy.
        /// </summary>
        public SelectionType SelectionType
        {
            get { return m_selectionType; }
            set
            {
                if (m_selectionType == value)
                    return;
                m_selectionType = value;
            }
        }

        /// <summary>
        /// Reset and ShouldSerialize methods named after a property let the designer reset it and
        /// skip writing it out while it still holds the Envelope default.
        /// </summary>
        private void ResetSelectionType()
        {
            m_selectionType = SelectionType.Envelope;
        }

        private bool ShouldSerializeSelectionType()
        {
            return m_selectionType != SelectionType.Envelope;
        }

        /// <summary>
        /// Gets or sets the <see cref="GeometricRelationshipType">relationship type</see> used in spatial filter.
        /// </summary>
        public GeometricRelationshipType GeometricRelationship
        {
            get { return m_geometricRelationship; }
            set
            {
                if (m_geometricRelationship == value)
                    return;
                m_geometricRelationship = value;
            }
        }

        /// <summary>
        /// Same designer pattern as above, with Intersect as the default relationship.
        /// </summary>
        private void ResetGeometricRelationship()
        {
            m_geometricRelationship = GeometricRelationshipType.Intersect;
        }

        private bool ShouldSerializeGeometricRelationship()
        {
            return m_geometricRelationship != GeometricRelationshipType.Intersect;
        }

        /// <summary>
        /// Gets a collection of <see cref="FeatureLayer">feature layer</see> used in the selection action.
        /// </summary>
        public IList<FeatureLayer> SelectionLayers
        {
            get { return m_selectionLayers; }
            private set { m_selectionLayers = value; }
        }

        #endregion Public Properties

        #region Private Methods

        /// <summary>
        /// Both fill and outline are cyan. The feedback symbol is used for the point marker, the
        /// rectangle and the polygon rubber band.
        /// </summary>
        private void InitializeFeedbackSymbol()
        {
            m_feedbackSymbol = new PointPaintOperation();
            m_feedbackSymbol.FillColor = Color.Cyan;
            m_feedbackSymbol.LineColor = Color.Cyan;
            m_feedbackSymbol.LineWidth = DefaultPenWidth;
            m_feedbackSymbol.FillTransparency = DefaultBrushTransparency;
            m_feedbackSymbol.LineTransparency = DefaultPenTransparency;
            m_feedbackSymbol.PointSize = (short)m_pointSize;
        }

        /// <summary>
        /// Returns a <see cref="System.String"/> that represents the current <see cref="SelectionMapAction"/>.
        /// </summary>
        /// <returns>A <see cref="System.String"/> that represents the current <see cref="SelectionMapAction"/>.</returns>
        public override string ToString()
        {
            return "SelectionMapAction";
        }

        /// <summary>
        /// Releases all resources used by the <see cref="SelectionMapAction"/>.
        /// </summary>
        /// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            // The base class is disposed in the finally block, so that step still runs if
            // disposing the symbol throws.
            try
            {
                if (disposing)
                {
                    if (m_feedbackSymbol != null)
                    {
                        m_feedbackSymbol.Dispose();
                    }

                    m_feedbackSymbol = null;
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        #endregion Private Methods
        #region Protected Methods
        /// <summary>
        /// Raises the <see cref="MapAction.MapDoubleClick"/> event.  
        /// </summary>
        /// <param name="e">An <see cref="EventArgs"/> that contains the event data. </param>
        protected override void OnMapDoubleClick(EventArgs e)
        {
            ProcessDoubleClick();
        }

        /// <summary> Process the double click. </summary>
        private void ProcessDoubleClick()
        {
            // A double-click only completes a selection while a polygon capture is active and at
            // least one vertex has been clicked.
            if (!((IIMap)this.Map).IsInitialized
                || !ActionInProgress
                || m_selectionType != SelectionType.Polygon
                || m_filteringCoordinateCollection == null
                || m_filteringCoordinateCollection.Count == 0)
                return;

            // With two or fewer vertices no polygon is built. The vertices and the in-progress
            // state are kept, so more clicks can still extend the shape.
            if (m_filteringCoordinateCollection.Count <= 2)
            {
                // cancel
                return;
            }

            m_filteringCoordinateCollection.MakeShell();
            // The clicked vertices become the polygon used as the query filter.
            m_filteringGeometry = new Polygon(m_filteringCoordinateCollection);
            SelectFeatures();
            // SelectFeatures has already ended the action; painting is re-enabled here so the
            // invalidate repaints the map without the feedback.
            this.Map.SuspendOnPaint = false;
            this.Map.Invalidate();
            m_isMouseDown = false;
        }

        /// <summary>
        /// Raises the <see cref="MapAction.MapMouseDown"/> event.  
        /// </summary>
        /// <param name="e">A <see cref="MapMouseEventArgs"/> that contains the event data.</param>
        protected override void OnMapMouseDown(MapMouseEventArgs e)
        {
            // Only the left button starts a capture; other buttons are ignored.
            if (!((IIMap)this.Map).IsInitialized || e.Button != MouseButtons.Left)
                return;

            // Normal painting is suspended so that the feedback drawn in the move handler is not
            // painted over until the selection ends.
            this.Map.SuspendOnPaint = true;
            ActionInProgress = true;
            m_isMouseDown = true;
            
            m_anchor.X = e.X;
            m_anchor.Y = e.Y;
            m_feedbackEnvelope = null;

            // Tells listeners that capture has started, using this class's status code 1200.
            OnStatusChanged(CapturingSelection);
        }

        /// <summary>
        /// Raises the <see cref="MapAction.MapMouseMove"/> event.  
        /// </summary>
        /// <param name="e">A <see cref="MapMouseEventArgs"/> that contains the event data.</param>
        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (!((IIMap)this.Map).IsInitialized || !ActionInProgress || !m_isMouseDown)
                return;

            // In polygon mode a move with the left button held moves both the anchor and the last
            // point to the pointer.
            if (m_selectionType == SelectionType.Polygon && e.Button == MouseButtons.Left)
            {
                m_anchor.X = e.X;
                m_anchor.Y = e.Y;
            }
            m_last.X = e.X;
            m_last.Y = e.Y;
            
            // In point mode nothing is drawn while moving; the map is simply invalidated.
            if (m_selectionType == SelectionType.Point)
            {
                this.Map.Invalidate();
                return;
            }
            
            // Feedback is drawn into a temporary Display and pushed to the screen with
            // OutputDisplayObject, without a full map repaint.
            using (Display display = new Display(this.Map))
            {
                if (m_selectionType == SelectionType.Envelope)
                    DrawSelectionEnvelopeFeedback(display);
                else
                    DrawSelectionPolygonFeedback(display, e.MapCoordinate);
                
                this.Map.OutputDisplayObject(display);
            }
        }

        /// <summary>
        /// Raises the <see cref="MapAction.MapMouseUp"/> event.  
        /// </summary>
        /// <param name="e">A <see cref="MapMouseEventArgs"/> that contains the event data.</param>
        protected override void OnMapMouseUp(MapMouseEventArgs e)
        {
            if (!((IIMap)this.Map).IsInitialized || !ActionInProgress || !m_isMouseDown)
                return;

            //// generate filtering geometry
            switch (m_selectionType)
            {
                case SelectionType.Point:
                    // In point mode the tap becomes a point geometry, and a marker is drawn there
                    // at once.
                    m_filteringGeometry = new Geometries.Point(e.MapCoordinate);
                    using (Display display = new Display(this.Map))
                    {
                        m_feedbackSymbol.DrawPoint(display, e.MapCoordinate);
                        this.Map.OutputDisplayObject(display);
                    }
                    break;
                case SelectionType.Envelope:
                    m_filteringCoordinateCollection = new CoordinateCollection();
                    // When the map is unrotated, the two screen corners converted to map
                    // coordinates are enough to define an axis-aligned envelope.
                    if (this.Map.RotationAngle == 0)
                    {
                        m_filteringCoordinateCollection.Add(this.Map.ToMap(m_anchor));
                        m_filteringCoordinateCollection.Add(this.Map.ToMap(e.X, e.Y));
                        m_filteringGeometry = new Envelope(m_filteringCoordinateCollection);
                    }
                    else
                    {
                        // When the map is rotated, the screen rectangle is not axis-aligned in map
                        // space, so its four corners are converted one by one into a polygon. For
                        // example, an anchor at (10,40) and a release at (60,20) give left 10, top
                        // 20, right 60 and bottom 40.
                        int left = Math.Min(m_anchor.X, e.X);
                        int top = Math.Min(m_anchor.Y, e.Y);
                        int right = Math.Max(m_anchor.X, e.X);
                        int bottom = Math.Max(m_anchor.Y, e.Y);


                        m_filteringCoordinateCollection.Add(this.Map.ToMap(left, bottom));
                        m_filteringCoordinateCollection.Add(this.Map.ToMap(left, top));
                        m_filteringCoordinateCollection.Add(this.Map.ToMap(right, top));
                        m_filteringCoordinateCollection.Add(this.Map.ToMap(right, bottom));
                        m_filteringGeometry = new Polygon(m_filteringCoordinateCollection);
                    }
                    break;
                // Each polygon mouse-up adds one vertex and returns without selecting; only a
                // double-click ends the shape.
                case SelectionType.Polygon:
                    // Add shape point
                    if (m_filteringCoordinateCollection == null)
                    {
                        m_filteringCoordinateCollection = new CoordinateCollection(e.MapCoordinate);
                    }
                    else
                        m_filteringCoordinateCollection.Add(e.MapCoordinate);
                    return;
            }

            // Select
            SelectFeatures();
            // Re-enables painting after a point or rectangle selection and clears m_isMouseDown so
            // later moves draw nothing.
            this.Map.SuspendOnPaint = false;
            this.Map.Invalidate();
            m_isMouseDown = false;
        }

        /// <summary> Select the features. </summary>
        private void SelectFeatures()
        {
            if (m_result == null)
                m_result = new List<FeatureDataTable>();
            // Old results and highlighted geometries are cleared even when the checks below return
            // early.
            m_result.Clear();

            if (this.SelectionGraphicLayer != null)
                this.SelectionGraphicLayer.SelectedGeometries.Clear();

            // These early returns happen before the try block, so the finally block's reset of the
            // action, the vertices and the Completed status does not run.
            if (m_filteringGeometry == null)
            {
                // cancel
                return;
            }

            if (SelectionLayers.Count == 0)
                return;

            try
            {
                Geometries.Point tempPoint = m_filteringGeometry as Geometries.Point;
                if (tempPoint != null)
                {
                    // The pixel tolerance is converted to a map distance, and an envelope is built
                    // around the tapped coordinate, so a point tap also catches features near it.
                    double halfLength = this.Map.ToMap(m_pointSize);
                    m_filteringGeometry = new Envelope(tempPoint.Coordinate, halfLength, halfLength);
                }

                foreach (FeatureLayer eachFeatureLayer in SelectionLayers)
                {
                    if (eachFeatureLayer != null)
                    {
                        // Every non-null layer is queried with the same geometry and relationship.
                        QueryFilter queryFilter = new QueryFilter(m_filteringGeometry, m_geometricRelationship, null, true);
                        FeatureDataTable selectedResult = eachFeatureLayer.GetDataTable(queryFilter, new string[0]);
                        if (selectedResult != null)
                        {
                            // Layers with no matching rows add nothing, so SelectedFeatures only
                            // holds non-empty tables.
                            if (selectedResult.Rows.Count == 0)
                                continue;
                            m_result.Add(selectedResult);

                            if (this.SelectionGraphicLayer != null)
                            {
                                foreach (DataRow dataRow in selectedResult.Rows)
                                {
                                    // Each row's geometry is read from the table's geometry column
                                    // and added to the graphic layer for highlighting.
                                    this.SelectionGraphicLayer.SelectedGeometries.Add(dataRow[selectedResult.GeometryColumnIndex] as Geometry);
                                }
                            }
                        }
                    }
                }
            }
            catch
            {
                // Any failure during the query shows a message box instead of throwing; the
                // finally block still ends the action.
                MessageBox.Show(Properties.Resources.SelectionMapAction_CannotPerformSection);
            }
            finally
            {
                // Discards the vertices, repaints, ends the action and raises Completed on both
                // success and failure.
                m_filteringCoordinateCollection = null;
                this.Map.Invalidate();
                ActionInProgress = false;
                OnStatusChanged(Completed);
            }
        }

        /// <summary>
        /// Orders the anchor and the last point into left, top, right and bottom so the rectangle
        /// is valid whichever way the drag went. Because screen Y grows downward, (left, bottom)
        /// and (right, top) become the lower-left and upper-right map corners.
        /// </summary>
        private void DrawSelectionEnvelopeFeedback(Display display)
        {
            //Point start | --------------
            //            | |            |
            //            | |            |
            //            | |            |
            //            | --------------end Point
            int left = Math.Min(m_anchor.X, m_last.X);
            int top = Math.Min(m_anchor.Y, m_last.Y);
            int right = Math.Max(m_anchor.X, m_last.X);
            int bottom = Math.Max(m_anchor.Y, m_last.Y);
            Coordinate topOriginLeft = this.Map.ToMap(left, bottom);
            Coordinate bottomOppositeRight = this.Map.ToMap(right, top);

            // Reuses the envelope from the previous move when there is one.
            if (m_feedbackEnvelope == null)
                m_feedbackEnvelope = new Envelope(topOriginLeft, bottomOppositeRight);
            else
                m_feedbackEnvelope.Initialize(topOriginLeft, bottomOppositeRight);

            m_feedbackSymbol.Draw(display, m_feedbackEnvelope);
        }

        /// <summary>
        /// Draws the polygon rubber band: a line from the anchor to the pointer, plus the clicked
        /// vertices with the current pointer coordinate appended for this draw only.
        /// </summary>
        private void DrawSelectionPolygonFeedback(Display display, Coordinate coordinate)
        {
            if (m_filteringCoordinateCollection == null || m_filteringCoordinateCollection.Count == 0)
                return;

            // The line from the anchor to the pointer is skipped when the line transparency has
            // reached 100.
            if (m_feedbackSymbol.LineTransparency < 100)
                m_feedbackSymbol.DrawLine(display, this.Map.ToMap(m_anchor), this.Map.ToMap(m_last));

            if (coordinate != null)
            {
                // The pointer coordinate is appended only for drawing; the removal at the end
                // keeps the collection to clicked vertices alone.
                m_filteringCoordinateCollection.Add(coordinate);
            }

            int numPoints = m_filteringCoordinateCollection.Count;
            if (numPoints <= 2)
            {
                // 一条线段, 描选的是线
                m_feedbackSymbol.DrawLine(display, m_filteringCoordinateCollection);
            }
            else
            {
                // 是面
                m_feedbackSymbol.DrawArea(display, m_filteringCoordinateCollection);
            }

            if (coordinate != null)
                m_filteringCoordinateCollection.RemoveAt(m_filteringCoordinateCollection.LastIndex);
        }


        /// <summary>
        /// Cancels the current action and resets the Map object to its previous state.
        /// </summary>
        public override void Cancel()
        {
            // Clears the in-progress state before the null map check, so the action ends even
            // without a map. The base Cancel runs in the finally block.
            try
            {
                ActionInProgress = false;
                if (this.Map == null)
                    return;
                this.Map.SuspendOnPaint = false;

                m_filteringCoordinateCollection = null;
                // Drops the last results, so SelectedFeatures returns null after a cancel.
                m_result = null;
                this.Map.Invalidate();
            }
            finally
            {
                base.Cancel();
            }
        }
        #endregion Protected Methods
    }
}
