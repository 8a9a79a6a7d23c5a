' Checks the feature layers and an output file target of an export task. Validate runs the base
' checks first. It then gathers the input layer checks, the selection checks only when
' useSelection is set, and the checks on the output path and file name. Each gathered check whose
' condition is not in IgnoredValidations is invoked, in that order.
Imports ArcGis.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing
Namespace OutilsProTask
Public Class ExportToFileTask
    Inherits BaseTask

    Protected Property InputLayers As List(Of FeatureLayer)

    Protected outputPath As String
    Protected outputFilename As String

    Protected _useSelection As Boolean

    Protected _noUnderscore As Boolean

    Public Sub New(window As CustomProWindow,
                   inputLayers As List(Of FeatureLayer),
                   outputPath As String,
                   outputFilename As String,
                   processingTasks As List(Of ProcessingTask),
                   useSelection As Boolean,
                   Optional ignoredValidations As IEnumerable(Of TaskValidation) _
                                            = Nothing, Optional noUnderscoreFirstChar As Boolean = False)

        MyBase.New(window, processingTasks, ignoredValidations, 0)

        ' A Nothing layer list is replaced by an empty list, so the builders in Validate receive a
        ' list rather than Nothing.
        Me.InputLayers = If(inputLayers, New List(Of FeatureLayer))

        Me.outputPath = outputPath
        Me.outputFilename = outputFilename

        _useSelection = useSelection
        _noUnderscore = noUnderscoreFirstChar

    End Sub

    Protected Overrides Sub Validate()
        MyBase.Validate()

        'Build Task Validations
        Dim taskValidations As List(Of ExecuteTaskValidation) = BuildAllInputFeatureLayerValidations(InputLayers)
        ' Selection checks are added after the layer checks, so they run only once the basic layer
        ' checks have passed without throwing.
        If _useSelection Then
            taskValidations.AddRange(BuildAllInputFeatureLayerSelectionValidations(InputLayers))
        End If
        ' The output checks get both the folder path and the file name, and they run last.
        taskValidations.AddRange(BuildAllOutputFilesValidations(outputPath, outputFilename))

        'Process Validation
        For Each taskValidation In taskValidations
            ' Skipping is decided per check by its condition value, so one ignored value drops
            ' every gathered check that carries it.
            If IgnoredValidations.Contains(taskValidation.validationCondition) Then
                Continue For
            End If

            taskValidation.action.Invoke()
        Next
    End Sub

End Class
End Namespace
