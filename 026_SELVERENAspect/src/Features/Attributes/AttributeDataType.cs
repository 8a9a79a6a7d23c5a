using System;

namespace SELVEREN.Aspect.Features.Attributes {

	/// <summary>
	/// Represents the data types of feature attribute values.
	/// </summary>
	public enum AttributeDataType { String, Int, Double, DateTime, JpgImage, BmpImage, GifImage, PngImage, Geometry }

}
