/*
 * Draws geometries with a pen whose color, width and transparency are its settings, read and
 * written as XML. Draw chooses the drawing method by geometry type: multipoints go to
 * DrawMultipoint, envelopes and polygons to DrawArea, and polylines to DrawLine. These calls are
 * virtual, so subclasses change how Draw renders by overriding DrawArea or DrawMultipoint without
 * overriding Draw itself.
 */
using System.Xml;
using System.Collections.Generic;
using System.ComponentModel;

using System.Drawing;
using System.Drawing.Drawing2D;
using Microsoft.CompactFramework.Design;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
	[DesktopCompatible(true)]
	public class StrokePaintOperation : PaintOperation
	{
		public StrokePaintOperation() : base(){}

		public StrokePaintOperation(Color lineColor, short lineWidth, short lineTransparency)
            : this()
		{
			
		}

		public StrokePaintOperation(StrokePaintOperation strokePaintOperation) : this(){}

		[Category("Appearance")]
		[Description("The color of the symbol's pen.")]
		public Color LineColor
		{
			set
			{
				
			}
		}

		/// <summary>
		/// By its description, 0 is opaque and 100 is fully transparent.
		/// </summary>
		[DefaultValue(typeof (short), "0")]
		[Category("Appearance")]
		[Description("Determines how opaque or transparent the brush is, 0 is opaque and 100% is fully transparent.%")]
		public short LineTransparency
		{
			set
			{
				
			}
		}

		[DefaultValue(typeof (short), "1")]
		[Category("Appearance")]
		[Description("The line width of the symbol.")]
		public short LineWidth
		{
			set
			{
				
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public Pen Pen
		{
			get
			{
				// Each read creates a new Pen, which is disposable, so the caller must dispose it.
				return new Pen(Color.Chocolate);
			}
		}

		public override int FringeSize
		{
			get
			{
				// Reports no fringe; PointPaintOperation overrides this with 20.
				return 0;
			}
		}

		protected override void Dispose(bool disposing)
		{
			
		}

		public override void ReadXml(XmlReader reader)
		{
			
		}

		public override void WriteXml(XmlWriter writer)
		{
			
		}

		public override void Draw(Display display, IGeometry geometry)
		{
			// Any geometry type not listed, a single point among them, is skipped without drawing
			// or error; PointPaintOperation catches points before calling here.
			switch (geometry.GeometryType)
			{
				case GeometryType.MultiPoint: DrawMultipoint(display, ((Multipoint) geometry).Points); break;
				case GeometryType.Envelope: DrawArea(display, ((Envelope) geometry).Coordinates);  break;
				case GeometryType.Polyline: DrawLine(display, ((Polyline) geometry).Points); break;
				case GeometryType.Polygon: DrawArea(display, ((Polygon) geometry).Points); break;
			}
		}


		public override void DrawLine(Display display, Coordinate from, Coordinate to)
		{
			;
		}


		public override void DrawLine(Display display, ICollection<Coordinate> points)
		{
			;
		}

		public override void DrawArea(Display display, ICollection<Coordinate> points)
		{
			;
		}

		public override void DrawPoint(Display display, Coordinate point) {  }
		public override void DrawPoint(Display display, Coordinate point, short angle)
		{
			;
		}

		public override void DrawMultipoint(Display display, ICollection<Coordinate> points)
		{
			;
		}
	}
}
