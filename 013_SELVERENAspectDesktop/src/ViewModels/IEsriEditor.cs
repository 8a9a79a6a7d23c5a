/*
 * Contract exposing an ArcGIS Editor, the layer ids it works on, and commands for selecting,
 * adding, deleting, clearing and editing vertices, plus an EditCompleted event.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using ESRI.ArcGIS.Client;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public interface IEsriEditor
	{
		Editor NativeEditor { get; }

		ICommand EditVertices { get; }
		ICommand Select { get; }
		ICommand CancelActive { get; }

		IEnumerable<string> LayerIDs { get; set; }

		ICommand ClearSelection { get; }
		ICommand Add { get; }
		ICommand DeleteSelected { get; }
		event EventHandler<Editor.EditEventArgs> EditCompleted;
	}
}
