using System;
using System.Drawing;
using System.IO;
using System.Xml.Serialization;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Symbology
{
    /// <summary>
    /// Represents settings that revolve around the visual display of a FeatureType.
    /// </summary>
    [Serializable()]
    public class SymbolSettings
    {
        #region Members

        // Serialization Names for Properties
        public const string SYMBOL_TYPE_PROPERTY_NAME = "SymbolType";
        /// <summary>
        /// Names used when serializing these properties; renaming them breaks data already stored.
        /// </summary>
        public const string SIMPLE_SYMBOL_TYPE_PROPERTY_NAME = "SimpleSymbolType";
        public const string SYMBOL_SIZE_PROPERTY_NAME = "SymbolSize";
        public const string FILL_PROPERTY_NAME = "Fill";
        public const string BORDER_COLOR_PROPERTY_NAME = "BorderColor";
        public const string BORDER_THICKNESS_PROPERTY_NAME = "BorderThickness";
        public const string CUSTOM_IMAGE_PROPERTY_NAME = "CustomImage";
        public const string ICON_INDEX_PROPERTY_NAME = "IconIndex";
        public const string TRANSPARENCY_PROPERTY_NAME = "Transparency";

        #endregion

        #region Constructor(s)

        public SymbolSettings()
        {
            SymbolType = SymbolType.Simple;
            // Key.Empty marks settings not yet given a place in storage.
            Key = Key.Empty;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets the Symbol Settings DataStorage Key. This relates to the unique
        /// identifier that indicates where this should be stored in the underlying storage.
        /// </summary>
        public Key Key { get; set; }

        public SymbolType SymbolType { get; set; }

        public SimpleSymbolType SimpleSymbolType { get; set; }

        public IconSize SymbolSize { get; set; }

        /// <summary>
        /// Gets or sets the color of the fill, stored as a hex color string.
        /// </summary>
        public string Fill { get; set; }

        /// <summary>
        /// Gets or sets the color of the border, stored as a hex color string.
        /// </summary>
        public string BorderColor { get; set; }

        public int BorderThickness { get; set; }

        public StorableImage UserDefinedImage { get; set; }

        public int IconIndex { get; set; }

        /// <summary>
        /// Gets or sets the transparency of the resulting symbol.
        /// </summary>
        public int Transparency { get; set; }

        #endregion

        #region Static Methods

        /// <summary>
        /// Get the display transparency value for a given opacity value.
        /// </summary>
        /// <param name="opacity"></param>
        /// <returns></returns>
        public static int GetTransparency(double opacity)
        {
            // Example: opacity 0.75 gives 25. The result is truncated rather than rounded, so a
            // value like 0.333 gives 66.
            return (int)(100.00 - (opacity * 100.00));
        }

        /// <summary>
        /// Gets the opacity value for a given display transparency.
        /// </summary>
        /// <param name="transparency"></param>
        /// <returns></returns>
        public static double GetOpacity(int transparency)
        {
            // Example: transparency 25 gives 0.75; out-of-range input is not clamped.
            return 1.00 - ((transparency / 100.00));
        }

        /// <summary>
        /// Deep Clones the Symbol SymbolSettings.
        /// </summary>
        /// <param name="symbolSettings"></param>
        /// <returns></returns>
        public static SymbolSettings DeepClone(SymbolSettings symbolSettings)
        {
            // Goes through XmlSerializer, so only public read/write properties are copied;
            // anything not serialized is lost in the clone.
            using (MemoryStream ms = new MemoryStream())
            {
                Type t = typeof(SymbolSettings);
                XmlSerializer ser = new XmlSerializer(t);
                ser.Serialize(ms, symbolSettings);
                ms.Position = 0;

                SymbolSettings b = (SymbolSettings)ser.Deserialize(ms);
                return b;
            }
        }

        public static SymbolSettings New()
        {
            SymbolSettings symbolSettings = new SymbolSettings
            {
                Transparency = 0,
                Fill = ColorHelper.ToHexColorString(ColorHelper.GetRandomColor()),
                BorderColor = ColorHelper.ToHexColorString(Color.Black),
                BorderThickness = 1,
                SymbolType = SymbolType.Simple
            };

            return symbolSettings;
        }

        #endregion

        /// <summary>
        /// Returns whether the passed object is equal to this.
        /// </summary>
        /// <param name="obj">The passed object to compare against.</param>
        /// <returns>Returns true if the passed object equals this one. Otherwise, returns false.</returns>
        public override bool Equals(object obj)
        {
            // Objects of another type fall back to reference equality, which is false for any
            // non-SymbolSettings object.
            if (!(obj is SymbolSettings))
                return base.Equals(obj);

            var other = (SymbolSettings) obj;

            // Only the fill, border color and border thickness are compared; two settings that
            // differ only in symbol type, size, icon, image or transparency count as equal.
            if (!string.Equals(other.Fill, Fill))
            {
                return false;
            }

            if (other.BorderThickness != BorderThickness)
            {
                return false;
            }

            if (!string.Equals(other.BorderColor, BorderColor))
            {
                return false;
            }

            return true;
        }
    }
}
