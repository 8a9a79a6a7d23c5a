/*
 * Contract for the map's view model. It covers the map mode and its commands, the layer manager
 * and the selected graphic. It also covers editing with an edit tracker and save command, lightbox
 * visibility, and the add-area and valve-coverage modes with checks on whether a graphic qualifies
 * for each. It raises GenerateReport and can reset the mode, show a feature's attributes and load
 * the map layers.
 */
using System;
using System.Windows.Input;
using ESRI.ArcGIS.Client;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Desktop.ArcGIS.Editing;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public interface IMapViewModel
	{
		PartBrowserViewModel PartBrowser { get; }
		bool EditingEnabled { get; }
		bool InValveCoverageMode { get; }
		Graphic SelectedGraphic { get; set; }
		bool InAddAreaMode { get; }
		bool ReportHasChanges { get; set; }

		void ResetMapMode();
		MapMode MapMode { get; }
		ICommand SetMapModeCommand { get; }
		ICommand SymbologySelectedCommand { get; }
		MultiLayerManager LayerManager { get; }
		ICommand ShowLabelColorLightboxCommand { get; }
		bool IsAddAreaButtonVisible { get; }
		ICommand DeleteSelectedCommand { get; }
		ICommand InitializeMapCommand { get; }
		ICommand ZoomToProjectExtentCommand { get; }
		EditsTracker EditTracker { get; }
		ICommand SaveEditsCommand { get; }
		bool IsLightboxVisible { get; }
		event EventHandler<GenerateReportEventArgs> GenerateReport;

		bool CheckIfSelectedPartCanHaveValveCoverage(Graphic currentGraphic);

		bool CanGraphicHaveAdditionalArea(Graphic currentGraphic);

		void ShowAttributes(SpatialFeatureGraphic spatialFeatureGraphic);

		void LoadMapLayers();
	}
}
