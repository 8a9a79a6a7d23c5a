' Carries the target number of placettes per peuplement for a sondage plan, in addition to the
' feature layer and selection flag held by the base class.
Imports ArcGIS.Desktop.Mapping

Namespace Sondage
Public Class NbPlacettePlanSondageTaskParameters
    Inherits PlanSondageTaskParameters

    Private ReadOnly _targetNumberInEachPeuplement As Integer

    Public ReadOnly Property TargetNumberInEachPeuplement As Integer
        Get
            Return _targetNumberInEachPeuplement
        End Get
    End Property

    ''' <summary>
    ''' The target is stored as given, and zero or negative values are not rejected here.
    ''' </summary>
    Public Sub New(peuplementLayer As FeatureLayer, peuplementLayerUseSelection As Boolean, targetNumberInEachPeuplement As Integer)
        MyBase.New(peuplementLayer, peuplementLayerUseSelection)
        _targetNumberInEachPeuplement = targetNumberInEachPeuplement
    End Sub

End Class
End Namespace
