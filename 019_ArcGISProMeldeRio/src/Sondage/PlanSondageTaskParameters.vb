' Holds a task's settings: a feature layer and its use-selection flag, fixed at construction, plus
' settable grouping, geometry and numbering options.
Imports ArcGIS.Desktop.Mapping

Namespace Sondage
''' <summary>
''' Can't be created directly; a derived class must pass the layer and selection flag through New.
''' </summary>
Public MustInherit Class PlanSondageTaskParameters
    Public ReadOnly Property PeuplementLayer As FeatureLayer
    Public ReadOnly Property PeuplementLayerUseSelection As Boolean
    Public Property FormatPE As Boolean
    Public Property GroupByPeuplementFieldName As String
    Public Property Angle As Double
    Public Property BufferWidth As Double
    Public Property MinimumPolygonArea As Double
    Public Property MinimumGridSize As Double
    Public Property NumerotationType As SondageManager.NumerotationType
    Public Property NumerotationDirection As SondageManager.NumerotationDirection

    Public Sub New(peuplementLayer As FeatureLayer,
                   peuplementLayerUseSelection As Boolean)

        ' ReadOnly auto-properties can only be set here, through their implicit
        ' underscore-prefixed backing fields.
        Me._PeuplementLayer = peuplementLayer
        Me._PeuplementLayerUseSelection = peuplementLayerUseSelection
    End Sub
End Class
End Namespace
