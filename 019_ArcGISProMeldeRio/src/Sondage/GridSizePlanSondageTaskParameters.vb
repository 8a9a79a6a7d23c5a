' Carries the grid spacing for a sondage plan driven by cell size, in addition to the feature
' layer and selection flag that the base class receives.
Imports ArcGIS.Desktop.Mapping

Namespace Sondage
Public Class GridSizePlanSondageTaskParameters
    Inherits PlanSondageTaskParameters

    Private ReadOnly _gridX As Double
    Private ReadOnly _gridY As Double

    Public ReadOnly Property GridX As Double
        Get
            Return _gridX
        End Get
    End Property

    Public ReadOnly Property GridY As Double
        Get
            Return _gridY
        End Get
    End Property

    ''' <summary>
    ''' Both spacings are stored as given, with no range check.
    ''' </summary>
    Public Sub New(peuplementLayer As FeatureLayer, peuplementLayerUseSelection As Boolean, gridX As Double, gridY As Double)
        MyBase.New(peuplementLayer, peuplementLayerUseSelection)
        _gridX = gridX
        _gridY = gridY
    End Sub

End Class
End Namespace
