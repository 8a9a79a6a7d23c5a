Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing

Namespace OutilsProTask
    ''' <summary>
    ''' A job of a window: checks its inputs and outputs (each check can be skipped through
    ''' IgnoredValidations), then runs its processing tasks in order. A failed check throws an
    ''' ApplicationException carrying the message for the user.
    ''' </summary>
    Public MustInherit Class BaseTask

        ''' <summary>
        ''' Each built check is tagged with one of these values. A value listed in
        ''' IgnoredValidations marks that check as one to skip.
        ''' </summary>
        Public Enum TaskValidation
            Selection
            EditMode
            InputLayersProjected
            InputLayerNotEmpty
            InputLayersZM
            LayersEditable
            OutputLocation
        End Enum

        Protected ReadOnly Window As CustomProWindow
        Protected ReadOnly ProcessingTasks As List(Of ProcessingTask)
        Protected ReadOnly IgnoredValidations As List(Of TaskValidation)
        ''' <summary>
        ''' Number of leading ProcessingTasks that ExecuteAsync skips; EndOperations still visits
        ''' all of them. Zero runs every task, and a value at or past the count runs none.
        ''' </summary>
        Private ReadOnly _firstTaskIndex As Integer

        Public Sub New(window As CustomProWindow, processingTasks As List(Of ProcessingTask), ignoredValidations As IEnumerable(Of TaskValidation), firstTaskIndex As Integer)
            Me.Window = window
            ' Null arguments become empty lists, so the loops below never meet Nothing.
            Me.ProcessingTasks = If(processingTasks, New List(Of ProcessingTask))
            ' Copied into a list so that a lazy sequence is read only once.
            Me.IgnoredValidations = If(ignoredValidations, Enumerable.Empty(Of TaskValidation)).ToList()
            _firstTaskIndex = firstTaskIndex
        End Sub

        ''' <summary>
        ''' The edit-mode check is the only one made by the base class. With no current project it
        ''' passes.
        ''' </summary>
        Protected Overridable Sub Validate()
            If Not IgnoredValidations.Contains(TaskValidation.EditMode) AndAlso Project.Current IsNot Nothing AndAlso Not Project.Current.IsEditingEnabled Then
                Throw New ApplicationException(My.Resources.LeModeÉditionDuProjetEstDésactivé)
            End If
        End Sub

        Public Async Function ExecuteAsync() As Task
            ' Validate runs on the QueuedTask thread because it reads project state. An exception
            ' thrown there comes back through the Await, and no processing task starts.
            Await QueuedTask.Run(Sub() Validate())
            ' Tasks run one after another, each awaited before the next starts, so a throwing task
            ' stops the rest.
            For Each processingTask In ProcessingTasks.Skip(_firstTaskIndex)
                Await processingTask.Execute()
            Next
        End Function

        ''' <summary>Closes what the tasks left open (progress windows) once the job is over, whatever its outcome.</summary>
        Public Sub EndOperations()
            For Each processingTask In ProcessingTasks
                ' Tasks without progress, or without a progress window, are passed over.
                If processingTask.TaskProgress?.TaskProgressWindow IsNot Nothing Then processingTask.TaskProgress.TaskProgressWindow.ForceClose()
            Next
        End Sub

        ''' <summary>
        ''' The check is deferred: the layers are tested only when the ExecuteTaskValidation runs
        ''' its action, not when it is built. Every failing layer is named in one message, one per
        ''' line. For example, empty layers A and B give the message, then A, then B.
        ''' </summary>
        Private Shared Function Check(validation As TaskValidation, layers As IEnumerable(Of FeatureLayer), failing As Func(Of FeatureLayer, Boolean), message As String) As ExecuteTaskValidation
            Return New ExecuteTaskValidation(Sub()
                                                 Dim names = layers.Where(failing).Select(Function(l) l.Name).ToList()
                                                 If names.Count > 0 Then Throw New ApplicationException(message & vbCrLf & String.Join(vbCrLf, names))
                                             End Sub, validation)
        End Function

        Protected Function BuildAllInputFeatureLayerValidations(layers As List(Of FeatureLayer)) As List(Of ExecuteTaskValidation)
            layers = If(layers, New List(Of FeatureLayer))
            ' Three checks in this order: empty table, unprojected, and Z or M values. A missing
            ' spatial reference counts as not projected.
            Return New List(Of ExecuteTaskValidation) From {
                Check(TaskValidation.InputLayerNotEmpty, layers, Function(l) l.GetTable().GetCount() = 0, My.Resources.LesCouchesSélectionnéesSuivantesSontVides),
                Check(TaskValidation.InputLayersProjected, layers, Function(l) l.GetSpatialReference() Is Nothing OrElse Not l.GetSpatialReference().IsProjected, My.Resources.LesCouchesSélectionnéesSuivantesNeSontPasProjetées),
                Check(TaskValidation.InputLayersZM, layers, Function(l) l.GetFeatureClass().GetDefinition().HasZ() OrElse l.GetFeatureClass().GetDefinition().HasM(), My.Resources.LesCouchesSélectionnéesSuivantesOntUneGéométrieZM)
            }
        End Function

        Protected Function BuildAllInputFeatureLayerSelectionValidations(layers As List(Of FeatureLayer)) As List(Of ExecuteTaskValidation)
            ' A layer with features but none selected would export nothing.
            Return If(layers, New List(Of FeatureLayer)).Select(Function(layer) New ExecuteTaskValidation(Sub()
                                                                                                              ' A layer with 10 features and none selected throws.
                                                                                                              ' An empty layer passes here and is left to the
                                                                                                              ' InputLayerNotEmpty check.
                                                                                                              If layer.SelectionCount = 0 AndAlso layer.GetTable().GetCount() > 0 Then
                                                                                                                  Throw New ApplicationException(String.Format(My.Resources.LaCoucheXNaAucunÉlémentDeSélectionné, layer.Name))
                                                                                                              End If
                                                                                                          End Sub, TaskValidation.Selection)).ToList()
        End Function

        ''' <summary>
        ''' Lists every output layer that is not editable.
        ''' </summary>
        Protected Function BuildAllOutputFeatureLayerValidations(layers As List(Of FeatureLayer)) As List(Of ExecuteTaskValidation)
            Return New List(Of ExecuteTaskValidation) From {
                Check(TaskValidation.LayersEditable, If(layers, New List(Of FeatureLayer)), Function(l) Not l.IsEditable, My.Resources.LesCouchesSélectionnéesSuivantesNeSontPasÉditable)
            }
        End Function

        Protected Function BuildAllOutputFoldersValidations(outputPath As String) As List(Of ExecuteTaskValidation)
            Return New List(Of ExecuteTaskValidation) From {New ExecuteTaskValidation(Sub() CheckFolder(outputPath), TaskValidation.OutputLocation)}
        End Function

        Protected Function BuildAllOutputFilesValidations(outputPath As String, outputFilename As String) As List(Of ExecuteTaskValidation)
            Return New List(Of ExecuteTaskValidation) From {New ExecuteTaskValidation(Sub()
                                                                                          ' The folder is checked before the file name, so
                                                                                          ' when both are blank the folder's message is the
                                                                                          ' one shown. A blank name reuses the same "cannot be
                                                                                          ' empty" message.
                                                                                          CheckFolder(outputPath)
                                                                                          If String.IsNullOrWhiteSpace(outputFilename) Then Throw New ApplicationException(My.Resources.LEmplacementDesRésultatsNePeutPasÊtreVideChoisirUnAutreEmplacement)
                                                                                      End Sub, TaskValidation.OutputLocation)}
        End Function

        Private Shared Sub CheckFolder(outputPath As String)
            ' A blank or whitespace path is refused first, so Directory.Exists is only asked about
            ' a real path.
            If String.IsNullOrWhiteSpace(outputPath) Then Throw New ApplicationException(My.Resources.LEmplacementDesRésultatsNePeutPasÊtreVideChoisirUnAutreEmplacement)
            If Not IO.Directory.Exists(outputPath) Then Throw New ApplicationException(My.Resources.LEmplacementDesRésultatsNExistePasChoisirUnAutreEmplacement)
        End Sub

    End Class
End Namespace
