' Runs the split-raster geoprocessing tool as a processing task, cutting a raster layer into tiles
' written to an output folder. The constructor only stores its inputs. ExecuteProcessAsync shows
' indeterminate progress and resolves the extent, then builds the tool and its environment and
' awaits the ToolboxManager run. The tiles are refreshed in the project items and added to the
' map.
Imports System.Windows
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core.Geoprocessing
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing
Imports ArcGISPro_MeldeRio.Toolbox


Namespace GSFNAV.Android
Public Class SplitRasterTask : Inherits ProcessingTask


    Public Sub New(layer As RasterLayer,
                           outputFolder As String,
                           height As Integer,
                           width As Integer,
                           extent As Envelope,
                           projection As SpatialReference,
                           caller As Window,
                           Optional hideProgressWindow As Boolean = False)
        MyBase.New(caller, hideProgressWindow)

        _layer = layer
        _outputFolder = outputFolder

        _height = height
        _width = width
        _extent = extent

        _projection = projection
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.DivisierUneImageEnTuiles
        End Get
    End Property

    Protected Overrides Sub CleanUpAfterException()
    End Sub

    Protected Async Overrides Function ExecuteProcessAsync() As Task
        TaskProgress.SetIndeterminate()

        ' Si l'extent n'est pas spécifié, on utilise toute l'image
        If _extent Is Nothing Then _extent = _layer.QueryExtent()

        ' The tile base name comes from the layer's URI without its extension. For example, a URI
        ' ending in "dem.tif" gives "dem".
        Dim name = System.IO.Path.GetFileNameWithoutExtension(_layer.URI)

        ' Width is passed before height here, the reverse of this class's constructor order.
        Dim splitRaster As New ToolboxManager.SplitRaster(_layer,
                                                                      _outputFolder,
                                                                      name,
                                                                      _width,
                                                                      _height)

        ' Extent and projection are given as geoprocessing environment settings, not tool
        ' parameters. This limits processing to _extent and writes the outputs in _projection.
        Dim environment = Geoprocessing.MakeEnvironmentArray(
            outputCoordinateSystem:=_projection,
            extent:=_extent)

        ' The flags are combined with Or, so the project items are refreshed and the new tiles are
        ' also added to the active map.
        Dim mgr As New ToolboxManager(splitRaster, environment, Nothing, GPExecuteToolFlags.RefreshProjectItems Or GPExecuteToolFlags.AddOutputsToMap)
        Await mgr.ExecuteAsync()
    End Function

    Private ReadOnly _layer As RasterLayer
    Private ReadOnly _outputFolder As String
    Private ReadOnly _height, _width As Integer
    ''' <summary>
    ''' Not ReadOnly because execution replaces a Nothing extent with the layer's full extent.
    ''' </summary>
    Private _extent As Envelope
    Private ReadOnly _projection As SpatialReference
End Class

End Namespace
