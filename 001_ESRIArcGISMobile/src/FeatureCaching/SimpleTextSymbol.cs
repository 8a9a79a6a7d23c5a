using System;
using System.Drawing;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
	/// <summary>
	/// Represents a symbol for drawing annotation text
	/// </summary>
	public class SimpleTextSymbol : Symbol
	{
		#region Constructors

	    /// <summary>
	    /// Create an instace of <see cref="SimpleTextSymbol"/> using specified tahoma font size 12 and black color.
	    /// </summary>
	    public SimpleTextSymbol() : this(new Font("Tahoma", 12, FontStyle.Regular), Color.Black)
	    {
	    }

	    /// <summary>
	    /// Create an instance of <c>SimpleTextSymbol</c> class
	    /// </summary>
	    /// <param name="font"></param>
	    /// <param name="color"></param>
	    public SimpleTextSymbol(Font font, Color color)
        {
            TextColor = color;
            // Setting Font disposes any earlier font, so this symbol owns the font passed in, and
            // the caller must not dispose it.
            Font = font;
        }

        /// <summary>
        /// Rebuilds the font and color from a native annotation paint operation; each native style
        /// flag is combined into the FontStyle.
        /// </summary>
        internal SimpleTextSymbol(IntPtr paintOpHandle)
        {
            string fontFamily = NativeMethods.AnnotationTextPaintOpSchema_GetFaceName(paintOpHandle);
            float fontSize = NativeMethods.AnnotationTextPaintOpSchema_GetFontSize(paintOpHandle);
            bool bold = false;
            bool italic = false;
            bool underline = false;
            bool strikeout = false;

            NativeMethods.AnnotationTextPaintOpSchema_QueryFontFlags(paintOpHandle, ref bold, ref italic,
                                                                     ref underline, ref strikeout);

            var fontStyle = FontStyle.Regular;
            if (bold)
            {
                fontStyle |= FontStyle.Bold;
            }
            if (italic)
            {
                fontStyle |= FontStyle.Italic;
            }
            if (underline)
            {
                fontStyle |= FontStyle.Underline;
            }
            if (strikeout)
            {
                fontStyle |= FontStyle.Strikeout;
            }

            Font = new Font(fontFamily, fontSize, fontStyle);
            TextColor = NativeMethods.AnnotationTextPaintOpSchema_GetTextColor(paintOpHandle);
        }

        #endregion

        #region Public Properties

        ///<summary>
        /// Gets or sets the font used for drawing texts.
        ///</summary>
        public Font Font
        {
            get
            {
                return _font;
            }
            // Assigning the same Font instance again disposes it before storing it, so the symbol
            // is left holding a disposed font.
            set
            {
                if (_font != null)
                {
                    _font.Dispose();
                }
                _font = value;
            }
        }
        ///<summary>
        ///  Gets or sets Color of the text used for drawing texts. Use <see cref="System.Drawing.Color"/> to define
        /// color of the text.
        ///</summary>
        public Color TextColor { get; set; }

        /// <summary>
        /// Gets the fringe size needed for rendering the text symbol.
        /// </summary>
        /// <value>The fringe size.</value>
        public override int FringeSize
        {
            get
            {
                return base.FringeSize;
            }
        }

        #endregion

        #region Public Methods

        ///<summary>
        /// Draws text on map surface at specified coordinate.
        ///</summary>
        ///<param name="mapSurface"></param>
        ///<param name="coordinate"></param>
        ///<param name="text"></param>
        public override void DrawText(MapSurface mapSurface, Coordinate coordinate, string text)
        {
            // Returns without drawing for a null surface, unlike the marker symbols, which throw.
            if (mapSurface == null)
            {
                return;
            }

            if (coordinate == null || coordinate.IsEmpty)
            {
                return;
            }

            if (string.IsNullOrEmpty(text))
            {
                return;
            }

            mapSurface.DrawText(text, _font, TextColor, Color.Empty, coordinate, TextAlignment.MiddleCenter);
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// The base Dispose is not called here, unlike the other symbols.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!disposing)
            {
                return;
            }
            
            if(_font != null)
            {
                _font.Dispose();
            }
            _font = null;
        }
        #endregion

        #region Private Members

        private Font _font;

        #endregion
    }
}
