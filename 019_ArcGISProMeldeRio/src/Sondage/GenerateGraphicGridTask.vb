' Draws a line grid on the active map for each result held by a survey-plan task.
' ExecuteProcessAsync walks the task's ListOfResults in order and passes each result's polygon,
' grid spacings, offset and angle to GenerateGrid. GenerateGrid gets the grid polylines from
' SondageManager.GetPolylineGridFromPolygon and adds them to a newly created graphics layer as
' black line graphics.
Imports System.Collections.Generic
Imports System.Threading.Tasks
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing

Namespace Sondage
Public Class GenerateGraphicGridTask
    Inherits ProcessingTask

    Private ReadOnly _planSondage As PlanSondageTask

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.Resources.GénérationDeLaGrille
        End Get
    End Property

    Public Sub New(planSondage As PlanSondageTask, callerWindow As Windows.Window)
        MyBase.New(callerWindow, False)
        _planSondage = planSondage
    End Sub

    Protected Overrides Sub Validate()
        If _planSondage Is Nothing Then Throw New ArgumentNullException("listOfPlacettePlacementResult")
    End Sub

    Protected Overrides Function ExecuteProcessAsync() As Task
        For Each result In _planSondage.ListOfResults
            GenerateGrid(result.Polygon, result.GridSizeX, result.GridSizeY, result.Offset, result.Angle)
        Next
        ' All grids are drawn synchronously inside the loop, so the returned task is already
        ' complete.
        Return Task.CompletedTask
    End Function

    Private Sub GenerateGrid(polygon As Polygon, gridSizeX As Double, gridSizeY As Double, offset As Windows.Vector, angle As Double)
        Const graphicsLayerName As String = "Graphics"
        Dim layerParams = New GraphicsLayerCreationParams With {
            .Name = graphicsLayerName
        }
        ' A new layer is created on every call, so three results yield three separate layers, each
        ' named Graphics.
        Dim graphicsLayer As GraphicsLayer = LayerFactory.Instance.CreateLayer(Of GraphicsLayer)(layerParams, MapView.Active.Map)

        ' One solid black symbol of width 1.0 is built per grid, and every line in that grid
        ' references it.
        Dim simplelinesymbol = SymbolFactory.Instance.ConstructLineSymbol(ColorFactory.Instance.BlackRGB, 1.0, SimpleLineStyle.Solid)

        'Add list of graphics to the graphics layer
        Dim graphics As New List(Of CIMGraphic)
        For Each line As Polyline In SondageManager.GetPolylineGridFromPolygon(polygon, gridSizeX, gridSizeY, offset, angle)
            graphics.Add(New CIMLineGraphic With {
                     .Line = line,
                     .Symbol = simplelinesymbol.MakeSymbolReference()
                })
        Next
        ' The whole grid is added in a single call rather than line by line.
        graphicsLayer.AddElementsWithLimitCheck(graphics)
    End Sub

    Protected Overrides Sub CleanUpAfterException()
    End Sub
End Class

End Namespace
