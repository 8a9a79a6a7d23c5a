#region

using System;
using System.IO;
using System.Windows.Media;
using System.Xml.Serialization;
using SELVEREN.Aspect.DataStorage;

#endregion

namespace SELVEREN.Aspect.Symbology {
    /// <summary>Use <see cref="SymbolSettings" /> to store persistent information about symbol settings for <see cref="SELVEREN.Aspect.Features.Feature">Feature</see> class.</summary>
    [Serializable]
    public class SymbolSettings {
        /// <summary>The symbol type property name</summary>
        public const string SYMBOL_TYPE_PROPERTY_NAME = "SymbolType";
        /// <summary>The simple symbol type property name</summary>
        public const string SIMPLE_SYMBOL_TYPE_PROPERTY_NAME = "SimpleSymbolType";
        /// <summary>The symbol size property name</summary>
        public const string SYMBOL_SIZE_PROPERTY_NAME = "SymbolSize";
        /// <summary>The fill property name</summary>
        public const string FILL_PROPERTY_NAME = "Fill";
        /// <summary>The border color property name</summary>
        public const string BORDER_COLOR_PROPERTY_NAME = "BorderColor";
        /// <summary>The border thickness property name</summary>
        public const string BORDER_THICKNESS_PROPERTY_NAME = "BorderThickness";
        /// <summary>The custom image property name</summary>
        public const string CUSTOM_IMAGE_PROPERTY_NAME = "CustomImage";
        /// <summary>The icon index property name</summary>
        public const string ICON_INDEX_PROPERTY_NAME = "IconIndex";
        /// <summary>The transparency property name</summary>
        public const string TRANSPARENCY_PROPERTY_NAME = "Transparency";

        /// <summary>Initializes a new instance of the <see cref="SymbolSettings" /> class.</summary>
        public SymbolSettings() {
            // Defaults to a simple symbol so a settings object built without further values still
            // has a drawable type.
            SymbolType = SymbolType.Simple;
            // An empty key marks settings that have not yet been stored in a catalog.
            Key = Key.Empty;
        }

        /// <summary>Gets or sets the key to identify the query settings in a <see cref="SELVEREN.Aspect.Features.Catalog.CatalogInfo" />.</summary>
        /// <value>The key.</value>
        public Key Key { get; set; }

        /// <summary>Gets or sets the type of the symbol. <see cref="SymbolType" /></summary>
        /// <value>
        ///     The type of the symbol. <see cref="SymbolType" />
        /// </value>
        public SymbolType SymbolType { get; set; }

        /// <summary>Gets or sets the type of the simple symbol. <see cref="SimpleSymbolType" /></summary>
        /// <value>
        ///     The type of the simple symbol. <see cref="SimpleSymbolType" />
        /// </value>
        public SimpleSymbolType SimpleSymbolType { get; set; }

        /// <summary>Gets or sets the size of the Symbol. <see cref="IconSize" />.</summary>
        /// <value>The size of the symbol. <see cref="IconSize" />.</value>
        public IconSize SymbolSize { get; set; }

        /// <summary>Gets or sets the fill.</summary>
        /// <value>The fill.</value>
        public string Fill { get; set; }

        /// <summary>Gets or sets the color of the border.</summary>
        /// <value>The color of the border.</value>
        public string BorderColor { get; set; }

        /// <summary>Gets or sets the thickness of the border.</summary>
        /// <value>The thickness of the border.</value>
        public int BorderThickness { get; set; }

        /// <summary>Gets or sets the user defined image.</summary>
        /// <value>The user defined image.</value>
        public StorableImage UserDefinedImage { get; set; }

        /// <summary>
        ///     Gets or sets the index of the icon in the x,y combination of the ESRI Symbol Sample Icon Set (0..(no of
        ///     icons-1)
        /// </summary>
        /// <value>The index of the icon.</value>
        public int IconIndex { get; set; }

        /// <summary>Gets or sets the transparency.</summary>
        /// <value>The transparency.</value>
        public int Transparency { get; set; }

        /// <summary>Get the Transparency value from the Opacity one</summary>
        /// <param name="opacity"></param>
        /// <returns></returns>
        public static int GetTransparency(double opacity) {
            // Transparency is a whole percentage, the inverse of opacity: opacity 0.25 gives 75,
            // and 1.0 gives 0. The cast truncates, so 0.333 gives 66, not 67.
            return (int)(100 - (opacity * 100));
        }

        /// <summary>Get the Opacity value from the Transparency one</summary>
        /// <param name="transparency"></param>
        /// <returns></returns>
        public static double GetOpacity(int transparency) {
            // Inverse of GetTransparency: 75 gives 0.25. Values outside 0..100 yield opacity
            // outside 0..1.
            return (1.0 - (transparency / 100.0));
        }

        /// <summary>This method makes a deep copy through XML serialization</summary>
        /// <param name="symbolSettings"></param>
        /// <returns></returns>
        public static SymbolSettings DeepClone(SymbolSettings symbolSettings) {
            // A round trip through XmlSerializer copies only public read/write properties, so any
            // state not exposed that way is lost in the clone.
            using (MemoryStream stream = new MemoryStream()) {
                Type settingsType = typeof(SymbolSettings);
                XmlSerializer s = new XmlSerializer(settingsType);
                s.Serialize(stream, symbolSettings);
                // The stream must be rewound after writing, or Deserialize would start reading at
                // its end.
                stream.Position = 0;
                SymbolSettings ret = (SymbolSettings)s.Deserialize(stream);
                return ret;
            }
        }

        /// <summary>This method returns a SymbolSettings object with a random fill color</summary>
        /// <returns></returns>
        public static SymbolSettings New() {
            // Each call picks a new random fill, so two results from New usually differ in Fill
            // and do not compare equal.
            SymbolSettings settings = new SymbolSettings {
                                                             Transparency = 0,
                                                             BorderColor = ColorHelper.ToHexColorString(Colors.Black),
                                                             BorderThickness = 1,
                                                             Fill = ColorHelper.ToHexColorString(ColorHelper.GetRandomColor()),
                                                             SymbolType = SymbolType.Simple
                                                         };
            return settings;
        }

        /// <summary>Determines whether the specified <see cref="System.Object">object</see> is equal to the current <see cref="SymbolSettings">SymbolSettings</see>. </summary>
        /// <param name="obj">The object to compare with the current object.</param>
        /// <returns>true if the specified object is equal to the current object; otherwise, false.</returns>
        public override bool Equals(object obj) {
            // For anything that is not SymbolSettings, this falls back to reference equality.
            if (!(obj is SymbolSettings)) {
                return base.Equals(obj);
            }
            SymbolSettings ss = (SymbolSettings)obj;
            // Only Fill, BorderThickness and BorderColor take part in equality; type, size, image,
            // icon index, transparency and key are ignored. A null Fill or BorderColor equals only
            // a null value.
            if (!string.Equals(ss.Fill, Fill)) {
                return false;
            }
            if (ss.BorderThickness != BorderThickness) {
                return false;
            }
            if (!string.Equals(ss.BorderColor, BorderColor)) {
                return false;
            }
            return true;
        }
    }
}
