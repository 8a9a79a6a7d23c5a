using System;
using System.Collections.ObjectModel;
using System.Xml.Serialization;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Represents a collection of PaintOperations objects.
    /// </summary>
    public class Symbol : 
        Collection<PaintOperation>,
        IDisposable,
        ICloneable,
        IXmlSerializable
    {
        /// <summary>
        /// Initializes a new instance of the Symbol class.
        /// </summary>
        public Symbol()
        {
        }

        /// <summary>
        /// Initializes a new instance of the Symbol class.
        /// </summary>
        /// <param name="item">A new paint operation being added to the collection.</param>
        public Symbol(PaintOperation item)
        {
            Add(item);
        }

        /// <summary>
        /// Releases used and unused resources.
        /// </summary>
        ~Symbol()
        {
            // Passes false, which returns at once in Dispose(bool), so the contained operations
            // are released only through Dispose().
            Dispose(false);
        }

        /// <summary>
        /// Draws a geometry to a display.
        /// </summary>
        /// <param name="display">The surface where the symbol will be drawn.</param>
        /// <param name="geometry">The geometry to draw.</param>
        public void Draw(Display display, ESRI.ArcGIS.Mobile.Geometries.IGeometry geometry)
        {
            foreach (PaintOperation item in this)
            {
                item.Draw(display, geometry);
            }
        }

        /// <summary>
        /// Draws a point to a display.
        /// </summary>
        /// <param name="display">The surface where the symbol will be drawn.</param>
        /// <param name="coordinate">The point to draw.</param>
        public void DrawPoint(Display display, ESRI.ArcGIS.Mobile.Geometries.Coordinate coordinate)
        {
            foreach (PaintOperation item in this)
            {
                item.DrawPoint(display, coordinate);
            }
        }

        /// <summary>
        /// Draws a point of a specific size to a display.
        /// </summary>
        /// <param name="display">The surface where the symbol will be drawn.</param>
        /// <param name="coordinate">The point to draw.</param>
        /// <param name="pointSize">The size of the point.</param>
        public void DrawPoint(Display display, ESRI.ArcGIS.Mobile.Geometries.Coordinate coordinate, short pointSize)
        {
            foreach (PaintOperation item in this)
            {
                item.DrawPoint(display, coordinate, pointSize);
            }
        }

        /// <summary>
        /// Draws a multipoint geometry collection to a display.
        /// </summary>
        /// <param name="display">The surface where the symbol will be drawn.</param>
        /// <param name="coordinates">The multipoint collection to draw.</param>
        public void DrawMultipoint(Display display, System.Collections.Generic.ICollection<ESRI.ArcGIS.Mobile.Geometries.Coordinate> coordinates)
        {
            foreach (PaintOperation item in this)
            {
                item.DrawMultipoint(display, coordinates);
            }
        }

        /// <summary>
        /// Draws a line of two coordinates to a display.
        /// </summary>
        /// <param name="display">The surface where the symbol will be drawn.</param>
        /// <param name="coordinate1">The start location of the line.</param>
        /// <param name="coordinate2">The end location of the line.</param>
        public void DrawLine(Display display, ESRI.ArcGIS.Mobile.Geometries.Coordinate coordinate1, ESRI.ArcGIS.Mobile.Geometries.Coordinate coordinate2)
        {
            foreach (PaintOperation item in this)
            {
                item.DrawLine(display, coordinate1, coordinate2);
            }
        }

        /// <summary>
        /// Draws a polyline geometry collection to a display.
        /// </summary>
        /// <param name="display">The surface where the symbol will be drawn.</param>
        /// <param name="coordinates">The array of parts that form a polyline.</param>
        public void DrawLine(Display display, System.Collections.Generic.ICollection<ESRI.ArcGIS.Mobile.Geometries.Coordinate> coordinates)
        {
            // A null collection draws nothing and reaches no operation.
            if (coordinates == null)
            {
                return;
            }
            // Fewer than two coordinates cannot form a line, so no operation is called.
            if (coordinates.Count < 2)
            {
                return;
            }
            foreach (PaintOperation item in this)
            {
                item.DrawLine(display, coordinates);
            }
        }

        /// <summary>
        /// Draws an area geometry to a display.
        /// </summary>
        /// <param name="display">The surface where the symbol will be drawn.</param>
        /// <param name="coordinates">The array of parts that form a polygon.</param>
        public void DrawArea(Display display, System.Collections.Generic.ICollection<ESRI.ArcGIS.Mobile.Geometries.Coordinate> coordinates)
        {
            if (coordinates == null)
            {
                return;
            }
            // An area needs at least three coordinates. Smaller collections are skipped before any
            // operation sees them.
            if (coordinates.Count < 3)
            {
                return;
            }
            foreach (PaintOperation item in this)
            {
                item.DrawArea(display, coordinates);
            }
        }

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
        /// <param name="disposing">true to release managed resources; false to release unmanaged resources.</param>
        protected virtual void Dispose(bool disposing)
        {
            // Contained operations are touched only on an explicit Dispose, never from the
            // finalizer.
            if (!disposing)
            {
                return;
            }
            // The symbol owns its operations. Disposing it disposes every one, including any
            // operation also added to another symbol.
            foreach (PaintOperation item in this)
            {
                item.Dispose();
            }
        }

        /// <summary>
        /// Clones this object.
        /// </summary>
        /// <returns>Returns a new Symbol object with the same properties of this object.</returns>
        public object Clone()
        {
            // Deep copy: each operation is cloned through its copy constructor, so the new symbol
            // shares no pens or brushes with this one.
            Symbol retVal = new Symbol();
            foreach (PaintOperation pao in this)
            {
                retVal.Add(pao.Clone() as PaintOperation);
            }
            return retVal;
        }

        #region IXmlSerializable Members

        /// <summary>
        /// Reserved. Returns the XML schema of this object.
        /// </summary>
        public System.Xml.Schema.XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Reconstitutes this object by reading the state from the XML reader.
        /// </summary>
        /// <param name="reader">The reader where the object state data are to be retrieved.</param>
        /// <exception cref="T:System.ArgumentNullException">
        /// The exception is thrown when reader is null.
        /// </exception>
        public void ReadXml(System.Xml.XmlReader reader)
        {
            if (reader == null)
            {
                throw new ArgumentNullException("reader");
            }
            // Reads consecutive PaintOperation elements and stops at the first start element with
            // any other name.
            bool isEmpty = reader.IsEmptyElement;
            reader.Read();
            while (!isEmpty && !reader.EOF && reader.MoveToContent() != System.Xml.XmlNodeType.EndElement)
            {
                if (reader.IsStartElement())
                {
                    if (reader.Name != "PaintOperation")
                    {
                        break;
                    }
                    // The Type attribute holds the assembly-qualified name written by WriteXml.
                    // The resolved type must derive from PaintOperation, or
                    // InvalidOperationException is thrown.
                    string attrib = reader.GetAttribute("Type");
                    System.Type type = System.Type.GetType(attrib);
                    if (type == null || !typeof(PaintOperation).IsAssignableFrom(type))
                    {
                        throw new InvalidOperationException();
                    }
                    // Only a public parameterless constructor is accepted, so every PaintOperation
                    // subclass that is saved needs one.
                    System.Reflection.ConstructorInfo ci = type.GetConstructor(new Type[] { });
                    if (ci == null)
                    {
                        throw new InvalidOperationException();
                    }
                    PaintOperation po = (PaintOperation)ci.Invoke(null);
                    if (po == null)
                    {
                        throw new InvalidOperationException();
                    }
                    // Consumes the PaintOperation start tag so the operation reads from its first
                    // child. The operation's ReadXml must leave the reader on the closing tag,
                    // which ReadEndElement then consumes.
                    reader.ReadStartElement();// Read 'PaintOperation'
                    po.ReadXml(reader);
                    Add(po);
                    reader.ReadEndElement();// Read end of 'PaintOperation'
                }
                else
                {
                    reader.Read();
                }
            }
            if (!isEmpty && reader.NodeType == System.Xml.XmlNodeType.EndElement)
            {
                reader.ReadEndElement();
            }
        }

        /// <summary>
        /// Converts this object into an XML representation.
        /// </summary>
        /// <param name="writer">The writer stream to which the object is serialized.</param>
        public void WriteXml(System.Xml.XmlWriter writer)
        {
            foreach (PaintOperation symPaint in this)
            {
                // One element per operation, in list order. ReadXml rebuilds the list in that same
                // order.
                writer.WriteStartElement("PaintOperation");
                Type t = symPaint.GetType();
                // The type is stored by assembly-qualified name, so renaming or moving a
                // PaintOperation class stops previously saved symbols from loading.
                writer.WriteAttributeString("Type", t.AssemblyQualifiedName);

                symPaint.WriteXml(writer);

                writer.WriteEndElement();
            }
        }

        #endregion
    }
}
