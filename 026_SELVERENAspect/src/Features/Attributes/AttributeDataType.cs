using System;

namespace SELVEREN.Aspect.Features.Attributes {

	/// <summary>
	/// Represents the data types of feature attribute values.
	/// </summary>
	public enum AttributeDataType {
		String, Int, Double, DateTime, JpgImage, BmpImage, GifImage, PngImage, Geometry,

		// Names the programs use; the image and geometry names stand for the stored types above.
		// Kinds with no storage of their own follow them.
		Text = String,
		Character = String,
		Integer = Int,
		Numeric = Double,
		Float = Double,
		Date = DateTime,
		Jpeg = JpgImage,
		JPEGImageFile = JpgImage,
		Bmp = BmpImage,
		BitmapImageFile = BmpImage,
		Gif = GifImage,
		GIFImageFile = GifImage,
		Png = PngImage,
		PNGImageFile = PngImage,
		GeometryGdb = Geometry,
		Boolean = 9,
		Decimal = 10,
		Image = 11,
		Note = 12,
		List = 13,
		Lookup = List,
		Discreet = List,
		Audio = 14,
		File = 15,
		Header = 16,
		Url = 17,
	}

}
