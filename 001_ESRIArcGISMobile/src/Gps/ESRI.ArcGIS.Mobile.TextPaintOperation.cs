using System;
using System.Xml;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Gps {
	/// <summary>
	/// Draws text on specific given coordinates to the display.
	/// </summary>
	internal class TextPaintOperation : PaintOperation {
		/// <summary>
		/// This instance owns the font: replacing it or disposing the operation disposes the old
		/// one, so callers must not keep using a font they passed in.
		/// </summary>
		private System.Drawing.Font _font;
        private string m_text;
        private System.Drawing.Color m_textColor;
		/// <summary>
		/// Default constructor.
		/// </summary>
		public TextPaintOperation() : this(new System.Drawing.Font("Tahoma", 12.0f, System.Drawing.FontStyle.Regular), System.Drawing.Color.Black, string.Empty){
		}

		/// <summary>
		/// Initializes a new instance with the given font, color and text.
		/// </summary>
		public TextPaintOperation(System.Drawing.Font font, System.Drawing.Color color, string text) {
			this.Text = text;
			this.TextColor = color;
			this.Font = font;
		}
		
		/// <summary>
		/// Text.
		/// </summary>
        public string Text {
            get { return this.m_text; }
            set { this.m_text = value; }
        }

		/// <summary>
		/// Font.
		/// </summary>
        public System.Drawing.Font Font {
            get { return _font; }
            set {
				// There is nothing to dispose on the first assignment from the constructor, since
				// the field starts out null.
				if (_font != null)
					_font.Dispose();
					
				_font = value; 
			}
        }

		/// <summary>
		/// Text Color.
		/// </summary>
        public System.Drawing.Color TextColor {
            get { return this.m_textColor; }
            set { this.m_textColor = value; }
        }

		/// <summary>
		/// Does not apply.
		/// </summary>
        public override int FringeSize {
			// Throws rather than returning a size, so callers must not query the fringe on a text
			// operation.
			get { throw new NotSupportedException();}
		}
 
		/// <summary>
		/// Draws the text to the specified display at a point geometry.
		/// </summary>
		public override void Draw(Display display, IGeometry geometry) {
			// A null display, a null geometry or a geometry that is not a Point is skipped
			// silently, not treated as an error.
			if (geometry == null)
				return;
			if (display == null)
				return;

			Point point = geometry as Point;
			if (point == null)
				return;

			// An empty background colour is passed, and the text is centred on the point.
			display.DrawText(Text, _font, TextColor, System.Drawing.Color.Empty, point.Coordinate, TextAlignment.MiddleCenter);
		}

		/// <summary>
		/// Draws the text to the specified display at a given coordinate.
		/// </summary>
		public override void DrawPoint(Display display, Coordinate coordinate) {
			if (display == null)
				return;

			if (coordinate == null)
				return;

			display.DrawText(Text, _font, TextColor, System.Drawing.Color.Empty, coordinate, TextAlignment.MiddleCenter);
		}

		/// <summary>
		/// Does not apply.
		/// </summary>
		public override void DrawPoint(Display display, Coordinate coordinate, short pointSize) {
			throw new NotSupportedException();
		}
			
		/// <summary>
		/// Does not apply.
		/// </summary>
		public override void DrawMultipoint(Display display,  System.Collections.Generic.ICollection<Coordinate> coordinates) {
			throw new NotSupportedException();
		}

		/// <summary>
		/// Does not apply.
		/// </summary>
		public override void DrawLine(Display display, Coordinate coordinate1, Coordinate coordinate2) {
			throw new NotSupportedException();
		}

		/// <summary>
		/// Does not apply.
		/// </summary>
		public override void DrawLine(Display display,  System.Collections.Generic.ICollection<Coordinate> coordinates) {
			throw new NotSupportedException();
		}

		/// <summary>
		/// Does not apply.
		/// </summary>
		public override void DrawArea(Display display,  System.Collections.Generic.ICollection<Coordinate> coordinates) {
			throw new NotSupportedException();
		}

		/// <summary>
		/// Does not apply.
		/// </summary>
		public override void ReadXml(XmlReader reader) {
			throw new NotSupportedException();
		}

		/// <summary>
		/// Does not apply.
		/// </summary>
		public override void WriteXml(XmlWriter writer) {
			throw new NotSupportedException();
		}
		protected override void Dispose(bool disposing) {
			if (!disposing)
				return;

			if (_font != null)
				_font.Dispose();
			// Clearing the field keeps a later Font assignment from disposing the same font a
			// second time.
			_font = null;
		}
	}
}
