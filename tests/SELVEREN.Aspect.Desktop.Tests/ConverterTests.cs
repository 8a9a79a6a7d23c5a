/*
 * Checks the catalog editor's symbology converters and icon helpers against fixed values. Each
 * IconSize maps to a pixel count and to a label, and both map back; SymbolTypeConverter
 * round-trips three symbol types and passes through other text. GetResizedCustomImage scales a
 * bitmap to fit the size's square while keeping its aspect ratio, and a picker model built over an
 * attached line opens on the colour and width loaded into that line.
 */
using System.Globalization;
using SELVEREN.Aspect.Desktop.Converters;
using SELVEREN.Aspect.Symbology;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// The catalog editor's symbology pickers: a size or symbol type shown in a picker comes back
    /// as the same value when the user picks it; a custom point image is fitted to the picked size.
    /// </summary>
    public class ConverterTests
    {
        /// <summary>
        /// Each row gives a size with its pixels and its label; for example, Small converts to 16
        /// and to "Small", and both 16 and "Small" convert back to Small.
        /// </summary>
        [Theory]
        [InlineData(IconSize.Tiny, 10, "Extra Small")]
        [InlineData(IconSize.Small, 16, "Small")]
        [InlineData(IconSize.Medium, 24, "Medium")]
        [InlineData(IconSize.Large, 48, "Large")]
        public void Symbol_size_shown_as_pixels_or_text_comes_back_as_the_same_size(IconSize size, int pixels, string text)
        {
            var sizeConverter = new SymbolSizeConverter();
            var textConverter = new IconSizeConverter();

            Assert.Equal(pixels, sizeConverter.Convert(size, typeof(int), null, CultureInfo.InvariantCulture));
            Assert.Equal(size, sizeConverter.ConvertBack(pixels, typeof(IconSize), null, CultureInfo.InvariantCulture));
            Assert.Equal(text, textConverter.Convert(size, typeof(string), null, CultureInfo.InvariantCulture));
            Assert.Equal(size, textConverter.ConvertBack(text, typeof(IconSize), null, CultureInfo.InvariantCulture));
            // The size picker's pixel values are read back by the text converter too.
            Assert.Equal(size, textConverter.ConvertBack(pixels, typeof(IconSize), null, CultureInfo.InvariantCulture));
            // The map draws the symbol at the size the picker shows.
            Assert.Equal(pixels, LegendIconMaker.ConvertIconSizeToInt(size));
        }

        [Fact]
        public void Symbol_type_names_come_back_as_the_same_type_and_other_text_is_kept()
        {
            var converter = new SymbolTypeConverter();

            // Each type's name as the converter writes it must convert back to that same type.
            foreach (var type in new[] { SymbolType.Simple, SymbolType.Icon, SymbolType.Custom })
            {
                var name = converter.Convert(type, typeof(string), null, CultureInfo.InvariantCulture);
                Assert.Equal(type, converter.ConvertBack(name, typeof(SymbolType), null, CultureInfo.InvariantCulture));
            }

            // Text that ConvertBack does not match, here a lowercase type name, comes back
            // unchanged and not as a SymbolType.
            Assert.Equal("simple", converter.ConvertBack("simple", typeof(SymbolType), null, CultureInfo.InvariantCulture));
        }

        [Fact]
        public void A_custom_point_image_keeps_its_shape_within_the_picked_size()
        {
            using (var wide = new System.Drawing.Bitmap(200, 100))
            using (var tall = new System.Drawing.Bitmap(100, 200))
            using (var wideIcon = LegendIconMaker.GetResizedCustomImage(wide, IconSize.Small))
            using (var tallIcon = LegendIconMaker.GetResizedCustomImage(tall, IconSize.Small))
            {
                // Small is 16 pixels: the longer side scales to 16 and the shorter side keeps the
                // 2:1 ratio, so 200x100 becomes 16x8 and 100x200 becomes 8x16.
                Assert.Equal(new System.Drawing.Size(16, 8), wideIcon.Size);
                Assert.Equal(new System.Drawing.Size(8, 16), tallIcon.Size);
            }
        }

        [Fact]
        public void The_symbology_picker_of_an_attached_line_opens_on_the_colour_and_width_the_line_is_drawn_with()
        {
            var posts = new SELVEREN.Aspect.Features.SpatialFeatureType("Posts", ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point, System.Guid.NewGuid());
            var post = new SELVEREN.Aspect.Features.SpatialFeature(posts, SELVEREN.Aspect.DataStorage.Key.Empty, new ESRI.ArcGIS.Mobile.Geometries.Point(0, 0));
            // The fence is a polyline graphic attached to a point feature that has an empty key.
            var fence = new SELVEREN.Aspect.Desktop.ArcGIS.AttachedGeometryGraphic(post, new ESRI.ArcGIS.Client.Geometry.Polyline(), ESRI.ArcGIS.Mobile.Geometries.GeometryType.Polyline, "Fence", "Posts");
            var settings = SymbolSettings.New();
            settings.BorderColor = ColorHelper.ToHexColorString(System.Windows.Media.Colors.CornflowerBlue);
            // The border colour is stored as a hex string and the thickness as a number, and the
            // picker should read them back as LineColor and LineWidth.
            settings.BorderThickness = 3;
            fence.LoadSymbolSettings(settings);

            // The picker is built only after the settings are loaded, and the asserts check that
            // it opened on those settings.
            var picker = new SELVEREN.Aspect.Desktop.ViewModels.SymbolSettingsViewModel(fence);

            Assert.Equal(System.Windows.Media.Colors.CornflowerBlue, picker.LineColor);
            Assert.Equal(3, picker.LineWidth);
        }
    }
}
