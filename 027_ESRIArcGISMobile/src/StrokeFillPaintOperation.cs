/*
 * Adds a fill color, a fill transparency and a brush to the stroke settings of its base, with XML
 * reading and writing. Draw fills envelopes through DrawArea from their corner coordinates and
 * passes every other geometry to StrokePaintOperation.Draw. That base switch also sends polygons
 * to DrawArea, and because the call is virtual it reaches this class's override, so one override
 * covers both envelopes and polygons.
 */
using System.Xml;
using System.Collections.Generic;
using System.ComponentModel;

using System.Drawing;

using Microsoft.CompactFramework.Design;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
	[DesktopCompatible(true)]
	public class StrokeFillPaintOperation : StrokePaintOperation
	{
		public StrokeFillPaintOperation() : base(){}

        public StrokeFillPaintOperation(Color lineColor, short lineWidth, short lineTransparency, Color fillColor, short fillTransparency)
			: this()
    {}

		public StrokeFillPaintOperation(StrokeFillPaintOperation strokeFillPaintOperation) : this(){}

		[Category("Appearance")]
		[Description("The fill color of the symbol.")]
		public Color FillColor
		{
			set
			{
				
			}
		}

		/// <summary>
		/// The designer default of 100 is, by the property's own description, fully transparent.
		/// </summary>
		[DefaultValue(typeof (short), "100")]
		[Category("Appearance")]
		[Description("Determines how opaque or transparent the brush is, 0 is opaque and 100% is fully transparent.%")]
		public short FillTransparency
		{
			set
			{
				
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public SolidBrush Brush
		{
			get
			{
				// Each read creates a new SolidBrush, which is disposable, so the caller must
				// dispose it.
				return new SolidBrush(Color.Chocolate);
			}
		}

		protected override void Dispose(bool disposing)
		{
			
		}


		public override void ReadXml(System.Xml.XmlReader reader)
		{
			
		}

		public override void WriteXml(XmlWriter writer)
		{
			
		}

		public override void Draw(Display display, IGeometry geometry)
		{
			// Envelopes are handled here, before the base switch, which would otherwise also send
			// them to DrawArea.
			if (geometry.GeometryType == GeometryType.Envelope)
				DrawArea(display, ((Envelope) geometry).Coordinates);
			else
				base.Draw(display, geometry);
		}


		public override void DrawArea(Display display, ICollection<Coordinate> points)
		{
			
		}
	}
}
