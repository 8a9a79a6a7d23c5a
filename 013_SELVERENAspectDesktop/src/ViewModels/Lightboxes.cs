namespace SELVEREN.Aspect.Desktop.ViewModels
{
	/// <summary>
	/// An enumeration of the various lightboxes that exist in the application.
	/// </summary>
	public enum Lightboxes
	{
		/// <summary>
		/// None means no lightbox is shown.
		/// </summary>
		ExportCatalog,
		ExportProjectLightbox,
		ImportCatalog,
		AttributesEditor,
		LabelColor,
		ImportFile,
		ImportCad,
		GenerateReport,
		None,
		FreeVersionOnlyLightbox,
		FilterEditor,
		FilterCopier
	}
}
