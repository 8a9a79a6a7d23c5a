' Checks the single target layer of an import task. Validate runs the base checks and then, only
' when an output layer was given, the output layer checks built for a one-item list. It skips any
' check whose condition is listed in IgnoredValidations.
Imports ArcGis.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Internal.CatalogControls

Namespace OutilsProTask
Public Class ImportTask
    Inherits BaseTask

    Private _outputLayer As FeatureLayer

    Public Sub New(window As CustomProWindow,
                   outputLayer As FeatureLayer,
                   processingTasks As List(Of ProcessingTask),
                   Optional ignoredValidations As IEnumerable(Of TaskValidation) = Nothing)
        MyBase.New(window, processingTasks, ignoredValidations, 0)

        _outputLayer = outputLayer
    End Sub

    Protected Overrides Sub Validate()
        MyBase.Validate()

        'Build Task Validations
        Dim taskValidations As New List(Of ExecuteTaskValidation)
        ' With no output layer the list stays empty, so only the base validation applies.
        If _outputLayer IsNot Nothing Then
            ' The builder takes a list, so the single layer is wrapped in a one-item list, and its
            ' result replaces the empty list.
            taskValidations = BuildAllOutputFeatureLayerValidations(New List(Of FeatureLayer) From {_outputLayer})
        End If
        'Process Validation
        For Each taskValidation In taskValidations
            If IgnoredValidations.Contains(taskValidation.validationCondition) Then
                Continue For
            End If

            taskValidation.action.Invoke()
        Next
    End Sub

End Class
End Namespace
