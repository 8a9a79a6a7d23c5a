' Checks only the input feature layers of an export task that has no output target of its own.
' Validate runs the base checks, then the layer checks, then the selection checks only when
' useSelection is true. It invokes each check unless its condition is listed in
' IgnoredValidations.
Imports ArcGis.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing
Namespace OutilsProTask
Public Class ExportToTask
    Inherits BaseTask

    Protected Property InputLayers As List(Of FeatureLayer)

    Protected _useSelection As Boolean

    Public Sub New(window As CustomProWindow,
                   inputLayers As List(Of FeatureLayer),
                   processingTasks As List(Of ProcessingTask),
                   useSelection As Boolean,
                   Optional ignoredValidations As IEnumerable(Of TaskValidation) _
                                            = Nothing)

        MyBase.New(window, processingTasks, ignoredValidations, 0)

        ' Nothing becomes an empty list, so Validate always hands the builders a list.
        Me.InputLayers = If(inputLayers, New List(Of FeatureLayer))
        _useSelection = useSelection

    End Sub

    Protected Overrides Sub Validate()
        MyBase.Validate()

        'Build Task Validations
        Dim taskValidations As List(Of ExecuteTaskValidation) = BuildAllInputFeatureLayerValidations(InputLayers)
        ' With useSelection False, the layers are checked but their selections are not.
        If _useSelection Then
            taskValidations.AddRange(BuildAllInputFeatureLayerSelectionValidations(InputLayers))
        End If

        'Process Validation
        For Each taskValidation In taskValidations
            ' A check whose condition is in IgnoredValidations is skipped and never invoked.
            If IgnoredValidations.Contains(taskValidation.validationCondition) Then
                Continue For
            End If

            taskValidation.action.Invoke()
        Next
    End Sub

End Class
End Namespace
