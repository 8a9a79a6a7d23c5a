/*
 * Drawing tool contract with an enable flag, fill symbol, draw mode and a DrawComplete event.
 */
using System;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Symbols;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public interface IDraw
	{
		event EventHandler<DrawEventArgs> DrawComplete;
		bool IsEnabled { get; set; }
		ESRI.ArcGIS.Client.Symbols.FillSymbol FillSymbol { get; set; }
		DrawMode DrawMode { get; set; }
	}
}
