namespace SELVEREN.Aspect.Desktop.ViewModels
{
	/// <summary>
	/// Current mouse action on the map.
	/// </summary>
	public enum MapMode
	{
		Select,		// Select
		Pan,		// Pan
		ZoomIn,		// Zoom in
		ZoomOut,	// Zoom out
		Add,		// Add
		Edit,		// Edit
		AddArea,	// Add Area
		AddCoverage,    // Add Coverage
	}
}
