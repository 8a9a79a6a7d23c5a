namespace SELVEREN.Aspect {
	/// <summary>
	/// Represents the image formats that can be stored.
	/// </summary>
	public enum StorableImageFormat {
		Bmp, Gif, Jpeg, Png,

		// Names the programs use.
		Jpg = Jpeg,
	}

}
