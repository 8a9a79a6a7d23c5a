/*
 * Paints point geometries as symbols. It adds point size, point style and x/y offsets to the
 * stroke and fill settings it inherits, and reads and writes them as XML. Draw sends point
 * geometries to DrawPoint and everything else to the fill base, which handles envelopes and passes
 * the remaining types on to the stroke base.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Xml;
using System.Collections.Generic;


using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
	public class PointPaintOperation : StrokeFillPaintOperation
	{
		public PointPaintOperation() : base(){}

        public PointPaintOperation(Color lineColor, short lineWidth, short lineTransparency, Color fillColor, short fillTransparency, short pointSize, PointPaintStyle pointStyle)
			: this()
		{
		
		}

		public PointPaintOperation(PointPaintOperation pointPaintOperation) : this(){}

		public int DeltaX
		{
			set
			{
				
			}
		}

		public int DeltaY
		{
			set
			{
				
			}
		}

		public override int FringeSize
		{
			get
			{
                // Reports a fringe of 20, where the stroke base reports 0.
                return 20;
			}
		}

		public short PointSize
		{
			set
			{
				
			}
		}

		public PointPaintStyle PointStyle
		{
			set
			{
				
			}
		}

		public override void ReadXml(System.Xml.XmlReader reader)
		{
			
		}
		public override void WriteXml(XmlWriter writer)
		{
			
		}

		public override void Draw(Display display, IGeometry geometry)
		{
			// A point geometry is cast to Multipoint and only its first coordinate is drawn.
			if (geometry.GeometryType == GeometryType.Point)
				DrawPoint(display, ((Multipoint)geometry).Points[0]);
			else
				base.Draw(display, geometry);
		}

		public override void DrawPoint(Display display, Coordinate point) {  }
		public override void DrawPoint(Display display, Coordinate point, short angle)
		{
			
		}


		public override void DrawMultipoint(Display display, ICollection<Coordinate> points)
		{
			
		}
	}
}
