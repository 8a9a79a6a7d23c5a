' Checks the feature layers and an output folder of an export task. Validate runs the base checks,
' then the input layer checks, then the selection checks only if useSelection is set, then the
' folder checks. It invokes each check whose condition is not listed in IgnoredValidations.
Imports ArcGis.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing
Namespace OutilsProTask
Public Class ExportToFolderTask
    Inherits BaseTask

    Protected Property InputLayers As List(Of FeatureLayer)

    Protected outputPath As String

    Protected _useSelection As Boolean
    Public Sub New(window As CustomProWindow,
                   inputLayers As List(Of FeatureLayer),
                   outputPath As String,
                   processingTasks As List(Of ProcessingTask),
                   useSelection As Boolean,
                   Optional ignoredValidations As IEnumerable(Of TaskValidation) _
                                            = Nothing)

        MyBase.New(window, processingTasks, ignoredValidations, 0)

        ' The list is stored as given; unlike ExportToTask and ExportToFileTask, Nothing is not
        ' replaced with an empty list here.
        Me.InputLayers = inputLayers
        Me.outputPath = outputPath

        _useSelection = useSelection

    End Sub

    Protected Overrides Sub Validate()
        MyBase.Validate()

        'Build Task Validations
        Dim taskValidations As List(Of ExecuteTaskValidation) = BuildAllInputFeatureLayerValidations(InputLayers)
        If _useSelection Then
            taskValidations.AddRange(BuildAllInputFeatureLayerSelectionValidations(InputLayers))
        End If
        ' Only the path is checked here, since this task has no file name.
        taskValidations.AddRange(BuildAllOutputFoldersValidations(outputPath))

        'Process Validation
        For Each taskValidation In taskValidations
            If IgnoredValidations.Contains(taskValidation.validationCondition) Then
                Continue For
            End If

            ' Checks run one at a time in list order, so if one throws, the checks after it are
            ' not invoked.
            taskValidation.action.Invoke()
        Next
    End Sub

End Class
End Namespace
