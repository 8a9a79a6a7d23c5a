using System;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Provides the base class for all types paint operation classes.
    /// Paint operations are useful when you want to draw geometries either using 
    /// a symbol or by simply specifying display colors. 
    /// </summary>
    /// <remarks>
    /// Note that this class is an abstract class, this means you cannot create 
    /// instances of this class, instead you must create instances of derived classes. 
    /// </remarks>
    public abstract class PaintOperation : 
        IDisposable, 
        ICloneable, 
        IXmlSerializable
	{
        /// <summary>
        /// Gets the size of the fringe when drawing.
        /// </summary>
        public abstract int FringeSize
        {
            get;
        }

        #region Abstract Methods

        /// <summary>
        /// Draws a geometry to a display using this paint operation.
        /// </summary>
        /// <param name="display">The display surface where the geometry will be drawn on.</param>
        /// <param name="geometry">The geometry to draw.</param>
        public abstract void Draw(Display display, IGeometry geometry);

        /// <summary>
        /// Draws a point to a display using this paint operation.
        /// </summary>
        /// <param name="display">The display surface where the geometry will be drawn on.</param>
        /// <param name="coordinate">The point to draw.</param>
        public abstract void DrawPoint(Display display, Coordinate coordinate);
        /// <summary>
        /// Draws a specific point size to a display using this paint operation.
        /// </summary>
        /// <param name="display">The display surface where the geometry will be drawn on.</param>
        /// <param name="coordinate">The point to draw.</param>
        /// <param name="pointSize">The point size to draw.</param>
        public abstract void DrawPoint(Display display, Coordinate coordinate, short pointSize);
        /// <summary>
        /// Draws a multipoint geometry collection to a display using this paint operation.
        /// </summary>
        /// <param name="display">The display surface where the geometry will be drawn on.</param>
        /// <param name="coordinates">The collection of points to draw.</param>
        public abstract void DrawMultipoint(Display display, System.Collections.Generic.ICollection<Coordinate> coordinates);

        /// <summary>
        /// Draws a line to a display using this paint operation.
        /// </summary>
        /// <param name="display">The display surface where the geometry will be drawn on.</param>
        /// <param name="coordinate1">The start location of the line.</param>
        /// <param name="coordinate2">The end location of the line.</param>
        public abstract void DrawLine(Display display, Coordinate coordinate1, Coordinate coordinate2);
        /// <summary>
        /// Draws a polyline geometry collection to a display using this paint operation.
        /// </summary>
        /// <param name="display">The display surface where the geometry will be drawn on.</param>
        /// <param name="coordinates">The array of coordinates that form part.</param>
        public abstract void DrawLine(Display display, System.Collections.Generic.ICollection<Coordinate> coordinates);
        /// <summary>
        /// Draws an area geometry to a display using this paint operation.
        /// </summary>
        /// <param name="display">The display surface where the geometry will be drawn on.</param>
        /// <param name="coordinates">The array of coordinates that form a polygon.</param>
        public abstract void DrawArea(Display display, System.Collections.Generic.ICollection<Coordinate> coordinates);

        #endregion

        #region IXmlSerializable Methods

        /// <summary>
        /// Use this ReadXml method to deserialize an XML document to an object instance.
        /// </summary>
        /// <param name="reader">The XmlReader object.</param>
        public abstract void ReadXml(System.Xml.XmlReader reader);
        /// <summary>
        /// Use this WriteXml method to serialize an object to an XML document.
        /// </summary>
        /// <param name="writer">The XmlWriter object.</param>
        public abstract void WriteXml(System.Xml.XmlWriter writer);

        #endregion

        #region Destructor

        /// <summary>
        /// Releases resources used by the system.
        /// </summary>
        ~PaintOperation()
        {
            // Passes false, so derived classes release pens and brushes only on an explicit
            // Dispose.
            Dispose(false);
        }

        #endregion

        #region Methods

        /// <summary>
        /// Defines a constructor for the Color data type
        /// by combining a color and an alpha channel to create a new color.
        /// </summary>
        /// <param name="alpha">The alpha component channel value ranging from 0 to 255.</param>
        /// <param name="baseColor">The base color.</param>
        /// <returns>Returns the created color value.</returns> 
        public static Color FromArgb(int alpha, Color baseColor)
        {
            // At full opacity the colour is returned unchanged, keeping its own alpha and its
            // name.
            if (alpha == 255)
            {
                return baseColor;
            }
            // Builds the value as hex: alpha first, unpadded, then the six RGB digits of the
            // colour. Alpha must be 0 to 255. A larger or negative alpha produces more than eight
            // hex digits, and the parse throws OverflowException.
            StringBuilder buf = new StringBuilder(string.Format("{0:x}", alpha));
            int lineColor = baseColor.ToArgb();
            if (lineColor == 0)
            {
                buf.Append("000000");
            }
            else
            {
                // Substring(2) drops the colour's own alpha byte, so only its RGB is kept.
                // Example: alpha 127 with Color.Blue (ff0000ff) gives "7f" + "0000ff" =
                // 0x7F0000FF.
                buf.Append(string.Format("{0:x8}", lineColor).Substring(2));
            }
            // An unpadded alpha still parses correctly because it forms the high digits. Example:
            // alpha 10 gives "a0000ff" = 0x0A0000FF.
            return Color.FromArgb(int.Parse(buf.ToString(), System.Globalization.NumberStyles.HexNumber));
        }
        /// <summary>
        /// Creates a Pen data type of a specified color with a specified width,
        /// </summary>
        /// <param name="color">The pen color.</param>
        /// <param name="width">The pen width.</param>
        /// <param name="alpha">The alpha component value ranging from 0 to 255.</param>
        /// <returns>Returns a Pen object with the specified color and width values.</returns>
        public static System.Drawing.Pen CreatePen(int alpha, Color color, int width)
        {
            // The int width becomes the pen's float width. The alpha must be in FromArgb's 0 to
            // 255 range.
            return new Pen(FromArgb(alpha, color), width);
        }

        /// <summary>
        /// Creates a SolidBrush data type of a specified color, this brush is a solid color brush.
        /// </summary>
        /// <param name="color">The brush color.</param>
        /// <param name="alpha">The alpha component value ranging from 0 to 255.</param>
        /// <returns>Returns a SolidBrush object with the specified color.</returns>
        public static SolidBrush CreateBrush(int alpha, Color color)
        {
            return new SolidBrush(FromArgb(alpha, color));
        }
        #endregion

        #region IDisposable Members

        /// <summary>
        /// Releases resources used by the system.
        /// </summary>
        public void Dispose() 
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases resources used by the system.
        /// </summary>
        /// <param name="disposing">true to release managed resources, false to release unmanaged resources.</param>
        protected virtual void Dispose(bool disposing)
        {
        }

        #endregion

        #region ICloneable Members

        /// <summary>
        /// Clones this object.
        /// </summary>
        /// <returns>Return an object of the same type of this object.</returns>
        public virtual object Clone()
        {
            // Constructors are not inherited, so the lookup only finds a public constructor that
            // the runtime type declares itself and that accepts that type.
            Type type = this.GetType();
            Type[] ctoParams = new Type[] { type };
            System.Reflection.ConstructorInfo ctorInfo = type.GetConstructor(ctoParams);
            if (ctorInfo == null)
            {
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_CantFindCloneConstructor);
            }
            return ctorInfo.Invoke(new object[] { this });
        }

        #endregion

        #region IXmlSerializable Members

        /// <summary>
        /// Reserved. Returns the XML schema of this object.
        /// </summary>
        public XmlSchema GetSchema()
        {
            return null;
        }

        #endregion
    }

    /// <summary>
    /// Provides a PaintOperation to draw lines or polylines.
    /// </summary>
	public class StrokePaintOperation : PaintOperation
    {
        #region Field Members

        Pen m_pen;
        /// <summary>
        /// LineTransparency is the 0 to 100 value given by the caller. m_penAlpha is the 0 to 255
        /// alpha derived from it.
        /// </summary>
        short m_penTransparency;
        short m_penAlpha;
        Color m_penColor = Color.Black;
        short m_penWidth = 1;

        #endregion

        #region Instance Elements

        /// <summary>
        /// Creates a new instance of the StrokePaintOperation class.
        /// </summary>
        public StrokePaintOperation()
        {
            // Sets transparency 0, which computes alpha 255. Without this the alpha field stays 0
            // and lines would draw fully transparent. This also creates the pen.
            this.LineTransparency = 0;
        }

        /// <summary>
        /// Creates a new instance of the StrokePaintOperation class.
        /// Note that the Color object is not wrapped in this constructor.
        /// </summary>
        /// <param name="lineColor">The line color.</param>
        /// <param name="lineWidth">The line width.</param>
        /// <param name="lineTransparency">The line transparency.</param>
        public StrokePaintOperation(Color lineColor, short lineWidth, short lineTransparency)
        {
            // Each setter recomputes the pen colour from both the current colour and the current
            // alpha. The pen is final only after all three values are set.
            LineColor = lineColor;
            LineWidth = lineWidth;
            LineTransparency = lineTransparency;
        }

        /// <summary>
        /// Creates a new instance of the StrokePaintOperation class.
        /// </summary>
        /// <param name="other">Another StrokePaintOperation object.</param>
        public StrokePaintOperation(StrokePaintOperation other)
        {
            if (other == null)
            {
                throw new ArgumentNullException("other");
            }
            // Copies values, not the pen. The new instance builds its own pen, so disposing one
            // copy leaves the other usable.
            LineColor = other.LineColor;
            LineWidth = other.LineWidth;
            LineTransparency = other.LineTransparency;
        }
        #endregion

        #region Overriden Methods

        #region IDisposable Members
        /// <summary>
        /// Releases resources used by the system.
        /// </summary>
        /// <param name="disposing">true to release managed resources; false to release unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                // From the finalizer the pen is left alone. Only an explicit Dispose releases it.
                if (!disposing)
                {
                    return;
                }
                // Dispose Managed objects ONLY.
                if (m_pen != null)
                {
                    m_pen.Dispose();
                }
                // Cleared so that a later access to Pen creates a fresh pen rather than returning
                // the disposed one.
                m_pen = null;
            }
            finally
            {
                // Runs in finally so the base class is always disposed, even on the early return.
                base.Dispose(disposing);
            }
        }
        #endregion

        #region PaintOperation Methods

        #region IXmlSerializable Methods
        /// <summary>
        /// Returns a XmlSchemaSet object for this object type.
        /// </summary>
        public static XmlQualifiedName StrokePaintOperationXmlSchema(XmlSchemaSet xs)
        {
            if (xs == null)
            {
                throw new ArgumentNullException("xs");
            }
            XmlSchema sSchema = new XmlSchema();
            XmlSchemaComplexType ct = new XmlSchemaComplexType();
            ct.Name = "StrokePaintOperation";
            // Add this schema to its parent schema
            sSchema.Items.Add(ct);
            // Add the schema to the Xml Schema Collection
            xs.Add(sSchema);
            return null;
        }

        /// <summary>
        /// Reconstitutes this object by reading the state from the XML reader.
        /// </summary>
        /// <param name="reader">The reader where the object state data are to be retrieved.</param>
        /// <exception cref="T:System.ArgumentNullException">
        /// The exception is thrown when reader is null.
        /// </exception>
        public override void ReadXml(System.Xml.XmlReader reader)
        {
            if (reader == null)
            {
                throw new ArgumentNullException("reader");
            }
            // Expects the LineColor element, then the LineWidth element, in the order WriteXml
            // writes them. A colour read back here is not a named colour, so it is unequal to
            // Color.Black even with the same ARGB value.
            Color alpha = Color.FromArgb(reader.ReadElementContentAsInt());
            LineColor = alpha;
            LineWidth = (short)reader.ReadElementContentAsInt();
        }

        /// <summary>
        /// Converts this object into an XML representation.
        /// </summary>
        /// <param name="writer">The writer stream to which the object is serialized.</param>
        public override void WriteXml(System.Xml.XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            // Writes the ARGB the pen draws with, LineColor combined with the line alpha. Any
            // change to this order must be matched in ReadXml.
            writer.WriteStartElement("LineColor");
            writer.WriteValue(FromArgb(m_penAlpha, LineColor).ToArgb());
            writer.WriteEndElement();
            writer.WriteStartElement("LineWidth");
            writer.WriteValue(LineWidth);
            writer.WriteEndElement();
        }
        #endregion
        /// <summary>
        /// Gets the size of the fringe when drawing.
        /// </summary>
        public override int FringeSize
        {
            get
            {
                // For a stroke, the fringe equals the line width.
                return LineWidth;
            }
        }
        #endregion

        #endregion

        #region Instance Properties

        /// <summary>
        /// Gets or sets the color of a line or polyline geometry.
        /// </summary>
        /// <example>
        /// The example show you how to create a blue stroke paint operation.
        /// <code>
        /// StrokePaintOperation spo = new StrokePaintOperation();
        /// // you can specify the color in the Color constructor.
        /// spo.LineColor = System.Drawing.Color.Blue; 
        /// // or you can use FromArgb, notice that we are using full opacitiy
        /// spo.LineColor = System.Drawing.Color.FromArgb(255, System.Drawing.Color.Blue);
        /// </code>
        /// </example>
        /// <seealso cref="Enum System.Drawing.Color"/>
        public Color LineColor
        {
            get
            {
                return m_penColor;
            }
            set
            {
                // The stored colour keeps its own alpha, but the pen gets only its RGB combined
                // with m_penAlpha. The colour's alpha is used only when transparency is 0.
                // Example: transparency 50 with red gives pen colour 0x7FFF0000.
                m_penColor = value;
                Pen.Color = FromArgb(m_penAlpha, m_penColor);
            }
        }

        /// <summary>
        /// Reset and ShouldSerialize methods are found by name by the component model. Black
        /// matches the field default.
        /// </summary>
        private void ResetLineColor()
        {
           LineColor = Color.Black;
        }

        private bool ShouldSerializeLineColor()
        {
            return m_penColor != Color.Black;
        }

        /// <summary>
        /// Gets or sets the transparency, a value between 0 and 100.
        /// </summary>
        /// <example>
        /// The example shows you how to create a blue color 50% transparent.
        /// <code>
        /// StrokePaintOperation sp = new StrokePaintOperation();
        /// sp.LineColor = Color.Blue;
        /// sp.LineTransparency = 50; // a value between 0 and 100
        /// </code>
        /// </example>
        /// <seealso cref="LineWidth"/>
        /// <exception cref="ArgumentOutOfRangeException">
        /// Occurs when a value exceed the allowed range. (0 - 100)
        /// </exception>
        /// <remarks>
        /// Use this property in conjuction with the LineColor to specify colors with alpha transparency, 
        /// similar to argb in Win32.
        /// </remarks>
        public short LineTransparency
        {
            get 
            { 
                return m_penTransparency; 
            }
            set
            {
                if (value < 0 || value > 100)
                {
                    throw new ArgumentOutOfRangeException("value", Properties.Resources.ArgumentException_InvalidPercentage);
                }
                m_penTransparency = value;
                // Integer arithmetic truncates. Examples: 0 gives 255, 50 gives 12750/100 = 127,
                // and 100 gives 0.
                m_penAlpha = Convert.ToInt16(255 * ((100 - value)) / 100);
                Pen.Color = FromArgb(m_penAlpha, m_penColor);
            }
        }

        /// <summary>
        /// Gets or sets the width of the stroke.
        /// </summary>
        /// <example>
        /// The example shows you how to create a Line PaintOperation.
        /// <code>
        /// StrokePaintOperation spo = new StrokePaintOperation();
        /// spo.LineWidth = 1;
        /// spo.LineColor = Color.Red;
        /// </code>
        /// </example>
        /// <seealso cref="LineColor"/>
        [DefaultValue(1)]
        public short LineWidth
        {
            get 
            { 
                return m_penWidth; 
            }
            set 
            {
                // Setting the same width returns before Pen is touched, so no pen is created for
                // it. No range check is done, so the value goes to Pen.Width as given.
                if (m_penWidth == value)
                {
                    return;
                }
                m_penWidth = value;
                Pen.Width = m_penWidth;
            }
        }

        /// <summary>
        /// Gets the Pen object used to draw lines or polylines.
        /// </summary>
        /// <remarks>
        /// Use this property if you want to draw lines or polylines using
        /// the Pen data type without having to use the MBGeometry types.
        /// </remarks>
        [XmlIgnore]
        public System.Drawing.Pen Pen
        {
            // Created on first use from the current alpha, colour and width. The pen belongs to
            // this operation and is disposed with it, so callers must not dispose it.
            get 
            {
                if (m_pen == null)
                {
                    m_pen = CreatePen(m_penAlpha, m_penColor, m_penWidth);
                }
                return m_pen;
            }
        }

        #endregion

        #region Drawing Methods

        /// <summary>
        /// Draws a line or polyline geometry to a specific the display using this paint operation.
        /// </summary>
        /// <param name="display">The display to draw the geometry.</param>
        /// <param name="geometry">The geometry to draw.</param>
        public override void Draw(Display display, IGeometry geometry)
        {
            // A null geometry, a null display or any geometry other than a Polyline draws nothing.
            if (geometry == null)
            {
                return;
            }
            if (display == null)
            {
                return;
            }
            Polyline polyline = geometry as Polyline;
            if (polyline == null)
            {
                return;
            }
            display.DrawPolyline(Pen, polyline);
        }

        /// <summary>
        /// Draws a line between two points to a display using this paint operation.
        /// </summary>
        /// <param name="display">The display surface where the geometry will be drawn on.</param>
        /// <param name="coordinate1">The start location of the line.</param>
        /// <param name="coordinate2">The end location of the line.</param>
        public override void DrawLine(Display display, Coordinate coordinate1, Coordinate coordinate2)
        {
            if (display == null)
            {
                return;
            }
            display.DrawLine(Pen, coordinate1, coordinate2);
        }

        /// <summary>
        /// Draws an Polyline geometry typed coordinate collection to a display.
        /// </summary>
        /// <param name="display">The display surface where the geometry will be drawn on.</param>
        /// <param name="coordinates">The array of coordinates that form part.</param>
        public override void DrawLine(Display display, System.Collections.Generic.ICollection<Coordinate> coordinates)
        {
            if (display == null)
            {
                return;
            }
            display.DrawPolyline(Pen, coordinates);
        }

        /// <summary>
        /// Areas are not supported here, so Symbol.DrawArea throws if the symbol contains a plain
        /// StrokePaintOperation.
        /// </summary>
        public override void DrawArea(Display display, System.Collections.Generic.ICollection<Coordinate> coordinates)
        {
            throw new NotSupportedException();
        }
        /// <summary>
        /// Draws a point to a display using this paint operation.
        /// </summary>
        /// <remarks>
        /// This method is not supported, and throws an exception whenever you call it.
        /// </remarks>
        /// <exception cref="NotSupportedException">
        /// This method is not supported.
        /// </exception>
        public override void DrawPoint(Display display, Coordinate coordinate)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Draws a specific sized point to a display using this paint operation.
        /// </summary>
        /// <remarks>
        /// This method is not supported, and throws an exception whenever you call it.
        /// </remarks>
        /// <exception cref="NotSupportedException">
        /// This method is not supported.
        /// </exception>
        public override void DrawPoint(Display display, Coordinate coordinate, short pointSize)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Draws a Multipoint geometry typed collection of coordinates to a display using this paint operation.
        /// </summary>
        public override void DrawMultipoint(Display display, System.Collections.Generic.ICollection<Coordinate> coordinates)
        {
            // Draws the coordinates as one connected polyline, not as separate points.
            DrawLine(display, coordinates);
        }

        #endregion
    }

    /// <summary>
    /// Provides a PaintOperation to draw polylines, polygons and envelopes.
    /// </summary>
    public class StrokeFillPaintOperation : StrokePaintOperation
    {
        #region Field Members

        SolidBrush m_brush;
        short m_brushAlpha;
        Color m_brushColor = Color.White;
        /// <summary>
        /// The default transparency of 100 matches the default alpha of 0, so the fill starts fully
        /// transparent.
        /// </summary>
        short m_brushTransparency = 100;

        #endregion

        #region Instance Elements

        /// <summary>
        /// Creates a new instance of the StrokeFillPaintOperation class.
        /// </summary>
        public StrokeFillPaintOperation()
        {
            // The base constructor has already made the line opaque. This sets the fill to fully
            // transparent, so a default instance draws outlines only.
            FillTransparency = 100;
           }

        /// <summary>
        /// Creates a new instance of the StrokeFillPaintOperation class.
        /// Note that the Color objects aren't wrapped in this constructor.
        /// </summary>
        /// <param name="lineColor">The stroke color.</param>
        /// <param name="lineWidth">The stroke width.</param>
        /// <param name="lineTransparency">The stroke transparency</param>
        /// <param name="fillColor">The fill color.</param>
        /// <param name="fillTransparency">The fill transparency.</param>
        public StrokeFillPaintOperation(Color lineColor, short lineWidth, short lineTransparency, Color fillColor, short fillTransparency)
        {
            // The implicit base constructor runs first and sets line transparency 0. These setters
            // then overwrite every value.
            LineColor = lineColor;
            LineWidth = lineWidth;
            LineTransparency = lineTransparency;
            FillColor = fillColor;
            FillTransparency = fillTransparency;
        }

        /// <summary>
        /// Creates a new instance of the StrokeFillPaintOperation class.
        /// </summary>
        /// <param name="other">Another StrokeFillPaintOperation object.</param>
        public StrokeFillPaintOperation(StrokeFillPaintOperation other)
            : base(other)
        {
            if (other == null)
            {
                throw new ArgumentNullException("other");
            }
            // Stroke values were copied by the base constructor. Only the fill is added here, into
            // a new brush.
            FillColor = other.FillColor;
            FillTransparency = other.FillTransparency;
        }

        #endregion

        #region Overriden Methods

        #region IDisposable Members

        /// <summary>
        /// Releases resources used by the system.
        /// </summary>
        /// <param name="disposing">true to release managed resources; false to release unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                // The brush is released only on an explicit Dispose. The base class releases the
                // pen in finally.
                if (!disposing)
                {
                    return;
                }
                // Dispose Managed objects ONLY.
                if (m_brush != null)
                {
                    m_brush.Dispose();
                }
                m_brush = null;
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
        #endregion

        #region PaintOperation Methods

        #region IXmlSerializable Methods
        /// <summary>
        /// Returns a XmlSchemaSet object for this object type.
        /// </summary>
        public static XmlQualifiedName StrokeFillPaintOperationXmlSchema(XmlSchemaSet xs)
        {
            if (xs == null)
            {
                throw new ArgumentNullException("xs");
            }
            XmlSchema sSchema = new XmlSchema();
            XmlSchemaComplexType ct = new XmlSchemaComplexType();
            ct.Name = "StrokeFillPaintOperation";
            // Add this schema to its parent schema
            sSchema.Items.Add(ct);
            // Add the schema to the Xml Schema Collection
            xs.Add(sSchema);
            return null;
        }

        /// <summary>
        /// Reconstitutes this object by reading the state from the XML reader.
        /// </summary>
        /// <param name="reader">The reader where the object state data are to be retrieved.</param>
        /// <exception cref="T:System.ArgumentNullException">
        /// The exception is thrown when reader is null.
        /// </exception>
        public override void ReadXml(System.Xml.XmlReader reader)
        {
            if (reader == null)
            {
                throw new ArgumentNullException("reader");
            }
            // Reads the stroke elements first, then FillColor, matching the order in WriteXml.
            // As for the line, the written colour carries the fill alpha, so transparency is 0.
            base.ReadXml(reader);
            FillTransparency = 0;
            FillColor = Color.FromArgb(reader.ReadElementContentAsInt());
        }

        /// <summary>
        /// Converts this object into an XML representation.
        /// </summary>
        /// <param name="writer">The writer stream to which the object is serialized.</param>
        public override void WriteXml(System.Xml.XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            base.WriteXml(writer);
            writer.WriteStartElement("FillColor");
            writer.WriteValue(FromArgb(m_brushAlpha, FillColor).ToArgb());
            writer.WriteEndElement();
        }
        #endregion

        #endregion

        #endregion
        #region Instance Properties

        /// <summary>
        /// Gets or sets the fill color used with polygon geometries to draw areas.
        /// </summary>
        public Color FillColor
        {
            get 
            {
                return m_brushColor;
            }
            set 
            {
                m_brushColor = value;
                // Uses the current brush alpha. With the default transparency of 100 the alpha is
                // 0, so a fill colour set alone stays invisible until FillTransparency is lowered.
                Brush.Color = FromArgb(m_brushAlpha, m_brushColor);
            }
        }

        private void ResetFillColor()
        {
            FillColor = Color.White;
        }

        private bool ShouldSerializeFillColor()
        {
            return m_brushColor != Color.White;
        }

        /// <summary>
        /// Gets or sets the fill transparency.
        /// </summary>
        /// <exception cref="ArgumentOutOfRangeException">
        /// This exception is thrown when an invalid percentage is specified, 
        /// remember percentages are valid between 0 and 100.
        /// </exception>
        /// <seealso cref="FillColor"/>
        public short FillTransparency
        {
            get 
            { 
                return m_brushTransparency; 
            }
            set
            {
                if (value < 0 || value > 100)
                {
                    throw new ArgumentOutOfRangeException("value", Properties.Resources.ArgumentException_InvalidPercentage);
                }
                m_brushTransparency = value;
                // Same mapping as the line: 0 gives 255, 50 gives 127 and 100 gives 0.
                m_brushAlpha = Convert.ToInt16(255 * ((100 - value)) / 100);
                Brush.Color = FromArgb(m_brushAlpha, m_brushColor);
            }
        }

        /// <summary>
        /// Gets the SolidBrush object used internally to draw areas or polygons.
        /// </summary>
        [XmlIgnore]
        public System.Drawing.SolidBrush Brush
        {
            get
            {
                // Created on first use. Like the pen, the brush is owned by this operation and
                // disposed with it.
                if (m_brush == null)
                {
                    m_brush = CreateBrush(m_brushAlpha, m_brushColor);
                }
                return m_brush;
            }
        }

        #endregion

        #region Drawing Methods

        /// <summary>
        /// Draws a geometry to a specific display using this paint operation.
        /// </summary>
        /// <param name="display">The display to draw the geometry.</param>
        /// <param name="geometry">The geometry to draw.</param>
        /// <remarks>
        /// This method support polygon and polyline geometries.
        /// </remarks>
        public override void Draw(Display display, IGeometry geometry)
        {
            if (geometry == null)
            {
                return;
            }
            if (display == null)
            {
                return;
            }
            switch (geometry.GeometryType)
            {
                // Points and multipoints draw nothing here. Polylines get only the stroke, while
                // polygons and envelopes get stroke and fill.
                case GeometryType.Null:
                case GeometryType.Point:
                case GeometryType.Multipoint:
                    break;
                case GeometryType.Polyline:
                    base.Draw(display, geometry);
                    break;
                case GeometryType.Polygon:
                    Polygon polygon = geometry as Polygon;
                    display.DrawPolygon(Pen, Brush, polygon);
                    break;
                case GeometryType.Envelope:
                    Envelope env = geometry as Envelope;
                    display.DrawEnvelope(Pen, Brush, env);
                    break;
                // Unlisted types go to the stroke drawing, which draws only polylines.
                default:
                    base.Draw(display, geometry);
                    break;
            }
        }

        /// <summary>
        /// Draws an Area geometry typed coordinate collection to a display.
        /// </summary>
        /// <param name="display">The display surface where the geometry will be drawn on.</param>
        /// <param name="coordinates">The array of coordinates that form a polygon.</param>
        public override void DrawArea(Display display, System.Collections.Generic.ICollection<Coordinate> coordinates)
        {
            if (coordinates.Count == 0)
            {
                return;
            }
            // Counts the vertices as if the ring were closed, adding the missing closing point to
            // an open collection. Example: an open triangle of three coordinates counts as 4, the
            // same as a closed one.
            bool isARing = CoordinateCollection.CollectionIsARing(coordinates);
            int count = coordinates.Count + (isARing ? 0 : 1);
            // A count of two or three encloses no area, so only an outline is drawn. A count of
            // one draws nothing.
            if (count > 1 && count < 4)
            {
                display.DrawPolyline(Pen, coordinates);
            }
            else if (count > 3)
            {
                display.DrawPolygon(Pen, Brush, coordinates);
            }
        }
        #endregion
    }

    /// <summary>
    /// Provides a PaintOperation object to draw points or multipoints.
    /// </summary>
    public class PointPaintOperation : StrokeFillPaintOperation
    {
        #region Field Members

        PointPaintStyle m_pointStyle;
        Envelope m_pointEnvelope;
        int m_dx;
        int m_dy;
		/// <summary>
		/// Matches DefaultValue(5) on PointSize.
		/// </summary>
		short m_size = 5;

        #endregion

        #region Instance Elements

        /// <summary>
        /// Creates a new instance of the PointPaintOperation class.
        /// </summary>
        public PointPaintOperation()
        {
        }

        /// <summary>
        /// Creates a new instance of the PointPaintOperation.
        /// </summary>
        /// <param name="lineColor">The stroke color.</param>
        /// <param name="lineWidth">The stroke width.</param>
        /// <param name="lineTransparency">The stroke transparency.</param>
        /// <param name="fillColor">The fill color.</param>
        /// <param name="fillTransparency">The fill transparency.</param>
        /// <param name="pointSize">The poin size in pixels.</param>
        /// <param name="pointStyle">The point style.</param>
        public PointPaintOperation(
            Color lineColor, 
            short lineWidth, 
            short lineTransparency, 
            Color fillColor,
            short fillTransparency,
            short pointSize,
            PointPaintStyle pointStyle)
        {
            LineColor = lineColor;
            LineWidth = lineWidth;
            LineTransparency = lineTransparency;
            FillColor = fillColor;
            FillTransparency = fillTransparency;
            PointSize = pointSize;
            PointStyle = pointStyle;
        }

        /// <summary>
        /// Creates a new instance of the PointPaintOperation class.
        /// </summary>
        /// <param name="other">Another PointPaintOperation object.</param>
        public PointPaintOperation(PointPaintOperation other)
            : base(other)
        {
            if (other == null)
            {
                throw new ArgumentNullException("other");
            }
            PointSize = other.PointSize;
            PointStyle = other.PointStyle;
            DeltaX = other.DeltaX;
            DeltaY = other.DeltaY;
        }
        #endregion

        #region Overriden Methods
        #region IXmlSerializable Methods

        /// <summary>
        /// Reconstitutes this object by reading the state from the XML reader.
        /// </summary>
        /// <param name="reader">The reader where the object state data are to be retrieved.</param>
        /// <exception cref="T:System.ArgumentNullException">
        /// The exception is thrown when reader is null.
        /// </exception>
        public override void ReadXml(System.Xml.XmlReader reader)
        {
            if (reader == null)
            {
                throw new ArgumentNullException("reader");
            }
            base.ReadXml(reader);
            // Reads PointSize and PointStyle after the stroke and fill values, in the order
            // WriteXml writes them. The cast accepts any int, including values that are not
            // defined in the enum.
            PointSize = (short) reader.ReadElementContentAsInt();
            PointStyle = (PointPaintStyle)reader.ReadElementContentAsInt();
        }

        /// <summary>
        /// Converts this object into an XML representation.
        /// </summary>
        /// <param name="writer">The writer stream to which the object is serialized.</param>
        public override void WriteXml(System.Xml.XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            base.WriteXml(writer);
            writer.WriteStartElement("PointSize");
            writer.WriteValue(PointSize);
            writer.WriteEndElement();
            writer.WriteStartElement("PointStyle");
            writer.WriteValue((int)PointStyle);
            writer.WriteEndElement();
        }
        #endregion
        /// <summary>
        /// Gets the size of the fringe when drawing.
        /// </summary>
        public override int FringeSize
        {
            get
            {
                // The stroke lies on both sides of the point, so the line width counts twice.
                // Example: default size 5 with width 1 gives 7.
                return PointSize + (LineWidth << 1);
            }
        }

        #endregion

        #region Instance Properties

        /// <summary>
        /// Gets or sets the poin position shifted as specified in pixels.
        /// </summary>
        public int DeltaX
        {
            // Offset in pixels, converted to map units at draw time. A value of 0 on both axes
            // skips the offset.
            get
            {
                return m_dx;
            }
            set
            {
                m_dx = value;
            }
        }
        /// <summary>
        /// Gets or sets the poin position shifted as specified in pixels.
        /// </summary>
        public int DeltaY
        {
            get
            {
                return m_dy;
            }
            set
            {
                m_dy = value;
            }
        }

        /// <summary>
        /// Gets or sets the point size, used when drawing Points or Multipoint geometries.
        /// </summary>
        [DefaultValue(5)]
        public short PointSize
        {
            get 
            { 
                return m_size; 
            }
            set 
            { 
                m_size = value; 
            }
        }

        /// <summary>
        /// Gets or sets the point style, used when drawing either a Point or Multipoint geometry.
        /// </summary>
        public PointPaintStyle PointStyle
        {
            get 
            { 
                return m_pointStyle;
            }
            set 
            {
                if (m_pointStyle == value)
                {
                    return;
                }
                m_pointStyle = value;
            }
        }

        #endregion

        #region Drawing Methods

        /// <summary>
        /// Draws a point or multipoint geometry to a specific display using this paint operation.
        /// Use the PointStyle property to control which type of point to draw, i.e. square or round.
        /// </summary>
        /// <param name="display">The display to draw the geometry.</param>
        /// <param name="geometry">The geometry to draw.</param>
        public override void Draw(Display display, IGeometry geometry)
        {
            if (geometry == null)
            {
                return;
            }
            switch (geometry.GeometryType)
            {
                case GeometryType.Null:
                    return;
                case GeometryType.Point:
                    ESRI.ArcGIS.Mobile.Geometries.Point point = geometry as ESRI.ArcGIS.Mobile.Geometries.Point;
                    // A null display reaches DrawPoint, which throws ArgumentNullException.
                    DrawPoint(display, point.Coordinate);
                    break;
                case GeometryType.Multipoint:
                    Multipoint multipoint = geometry as Multipoint;
                    // Only the first part of the multipoint is drawn.
                    DrawMultipoint(display, multipoint.Parts[0]);
                    break;
                default:
                    // Polygons, envelopes and polylines fall through to the stroke and fill
                    // drawing.
                    base.Draw(display, geometry);
                    break;
            }
        }

        /// <summary>
        /// Draws a point to a display using this paint operation.
        /// </summary>
        /// <param name="display">The display on which to draw the point.</param>
        /// <param name="coordinate">The coordinate where the point will be drawn.</param>
        public override void DrawPoint(Display display, Coordinate coordinate)
        {
            DrawPoint(display, coordinate, PointSize);
        }
        /// <summary>
        /// Draws a point of a specific size to a display using this paint operation.
        /// </summary>
        /// <param name="display">The display on which to draw the point.</param>
        /// <param name="coordinate">The coordinate where the point will be drawn.</param>
        public override void DrawPoint(Display display, Coordinate coordinate, short pointSize)
        {
            if (display == null)
            {
                throw new ArgumentNullException("display");
            }
            UpdatePointEnvelope(display, coordinate, pointSize);
            // Any style other than Square is drawn as an ellipse.
            if (PointStyle == PointPaintStyle.Square)
            {
                display.DrawEnvelope(Pen, Brush, m_pointEnvelope);
            }
            else
            {
                display.DrawEllipse(Pen, Brush, m_pointEnvelope);
            }
        }

        /// <summary>
        /// Draws a Multipoint geometry typed collection of coordinates to a display using this paint operation.
        /// </summary>
        /// <param name="display">The display on which the symbology will be drawn.</param>
        /// <param name="coordinates">The collection of coordinates to draw.</param>
        public override void DrawMultipoint(Display display, System.Collections.Generic.ICollection<Coordinate> coordinates)
        {
			// The pixel size is converted to map units once for all points rather than once per
			// point.
			double delta = display.ToMap(PointSize);
            // Holds the collection's monitor for the whole loop. Other code that locks the same
            // collection cannot change it mid-iteration.
            lock (coordinates)
            {
                foreach (Coordinate coordinate in coordinates)
                {
                    UpdatePointEnvelope(display, coordinate, delta);
                    if (PointStyle == PointPaintStyle.Square)
                    {
                        display.DrawEnvelope(Pen, Brush, m_pointEnvelope);
                    }
                    else
                    {
                        display.DrawEllipse(Pen, Brush, m_pointEnvelope);
                    }
                }
            }
        }

        private void UpdatePointEnvelope(Display display, Coordinate coordinate, short pointSize)
        {
            // Converts the pixel size to a map distance for the current display.
            double deltaMap = display.ToMap(pointSize);
            UpdatePointEnvelope(display, coordinate, deltaMap);
        }

        private void UpdatePointEnvelope(Display display, Coordinate coordinate, double delta)
        {
            InitializePointEnvelope(coordinate, delta);
            OffsetPointEnvelope(display);
        }

        private void InitializePointEnvelope(Coordinate coordinate, double delta)
        {
            // The envelope is allocated on first use and re-initialised afterwards, so drawing
            // many points allocates no new envelopes.
            if (m_pointEnvelope == null)
            {
                m_pointEnvelope = new Envelope(coordinate, delta, delta);
            }
            else
            {
                m_pointEnvelope.Initialize(coordinate, delta, delta);
            }
        }
        private void OffsetPointEnvelope(Display display)
        {
            if (m_dx == 0 && m_dy == 0)
            {
                return;
            }
            double deltaX = 0;
            if (m_dx != 0)
            {
                deltaX = display.ToMap(m_dx);
            }
            double deltaY = 0;
            if (m_dy != 0)
            {
                deltaY = display.ToMap(m_dy);
            }
            m_pointEnvelope.Offset(deltaX, deltaY);
        }
        #endregion
    }
}
