Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' Public classes and interface to launch computation.
''' </summary>
Public Class LantaTia
    ''' <summary>
    ''' Class represents result of asynchronous task.
    ''' </summary>
    Public Class TaskResult
        ''' <summary>
        ''' Backing field
        ''' </summary>
        Private _isCompleted As Boolean

        ''' <summary>
        ''' Is calculation complete
        ''' </summary>
        ''' <value>True if computing is done</value>
        ''' <returns>True if computing is done</returns>
        Public Property IsCompleted() As Boolean
            Get
                Return _isCompleted
            End Get
            Friend Set(value As Boolean)
                ' The setters are Friend so only this library can mark completion or report
                ' progress.
                _isCompleted = value
            End Set
        End Property

        ''' <summary>
        ''' Backing field
        ''' </summary>
        Private _progress As Integer

        ''' <summary>
        ''' Calculation progress.
        ''' </summary>
        ''' <value>Percent of complition of calculation.</value>
        ''' <returns>Percent of complition of calculation.</returns>
        Public Property Progress() As Integer
            Get
                Return _progress
            End Get
            Friend Set(value As Integer)
                _progress = value
            End Set
        End Property

        ''' <summary>
        ''' Cancellation token.
        ''' </summary>
        Private ReadOnly _cancellationTokenSource As New CancellationTokenSource()

        ''' <summary>
        ''' Cancellation token.
        ''' </summary>
        ''' <returns>Cancellation token.</returns>
        Friend ReadOnly Property CancellationToken As CancellationToken
            Get
                Return Me._cancellationTokenSource.Token
            End Get
        End Property

        ''' <summary>
        ''' Cancel computation.
        ''' </summary>
        Public Sub Cancel()
            ' Cancellation is cooperative: this only signals the token handed to the compute task.
            Me._cancellationTokenSource.Cancel()
        End Sub
    End Class


    ''' <summary>
    ''' Compute attributes in specified DataTable.
    ''' </summary>
    ''' <param name="dataTable">Data table already filled with fixes information.</param>
    ''' <param name="tempsPause">Time to determine if vehicle is resting.</param>
    ''' <param name="vitesseTraction">Speed to determine if vehicle is winching something.</param>
    ''' <param name="tempsTraction">Time to determine if vehicle is winching something.</param>
    ''' <returns>Object to monitor computation.</returns>
    Public Shared Function CalculateAttributes(dataTable As DataTable, tempsPause As Double, vitesseTraction As Double, tempsTraction As Integer) As TaskResult
        ' Each call gets its own result and token source, so cancelling one run leaves the others
        ' untouched.
        Dim result = New TaskResult()
        Dim computeTask = New ComputeAttributesTask(dataTable, tempsPause, vitesseTraction, tempsTraction, result.CancellationToken)
        ' Progress is copied into the result on each report, from the worker thread, so readers
        ' see the latest percentage by polling.
        AddHandler computeTask.ProgressChanged, Sub(sender As Object, e As ProgressChangedEventArgs) result.Progress = e.ProgressPercentage
        ' Execute runs on a thread-pool thread so this call returns at once, and IsCompleted
        ' becomes True only after Execute ends, whether it returns or throws.
        Dim taskMonitor = Task.Factory.StartNew(Sub()
                                                    Try
                                                        computeTask.Execute()
                                                    Finally
                                                        result.IsCompleted = True
                                                    End Try
                                                End Sub)
        ' The result comes back while work may still be running; callers poll IsCompleted and
        ' Progress and may call Cancel.
        Return result
    End Function


    ''' <summary>
    ''' Compute attributes in features provided.
    ''' </summary>
    ''' <param name="features">Collection of features to popylate with computed values.</param>
    ''' <param name="getPointEntryFromFeature">Function convert feature to PointEntry.</param>
    ''' <param name="updateFeatureFromPointEntry">Action update feature with PointEntry information.</param>
    ''' <param name="tempsPause">Time to determine if vehicle is resting.</param>
    ''' <param name="vitesseTraction">Speed to determine if vehicle is winching something.</param>
    ''' <param name="tempsTraction">Time to determine if vehicle is winching something.</param>
    ''' <param name="cancellation">Function returns true if progress should be cancelled.</param>
    Public Shared Sub CalculateAttributes(features As IEnumerable(Of Object), getPointEntryFromFeature As Func(Of Object, PointEntry), updateFeatureFromPointEntry As Action(Of PointEntry, Object), tempsPause As Double, vitesseTraction As Double, tempsTraction As Integer, cancellation As Func(Of Boolean))
        Dim cancellationTokenSource = New CancellationTokenSource()
        Dim isCompleted = False
        ' A watcher thread calls the caller's cancellation function every 500 ms and turns a True
        ' answer into a token cancel. Cancellation can therefore lag by up to half a second, and
        ' the function is called off the caller's thread.
        Dim taskMonitor = Task.Factory.StartNew(Sub()
                                                    While (Not isCompleted)
                                                        If (cancellation()) Then
                                                            cancellationTokenSource.Cancel()
                                                            Exit Sub
                                                        End If
                                                        Thread.Sleep(500)
                                                    End While
                                                End Sub)
        ' Unlike the DataTable overload, this one runs Execute on the calling thread and blocks
        ' until it finishes.
        Try
            Dim computeTask = New ComputeAttributesTask(features, getPointEntryFromFeature, updateFeatureFromPointEntry, tempsPause, vitesseTraction, tempsTraction, cancellationTokenSource.Token)
            computeTask.Execute()
        Finally
            ' This is set in Finally so the watcher loop ends even when Execute throws or stops on
            ' cancellation.
            isCompleted = True
        End Try
    End Sub

    ''' <summary>
    ''' Create rapport file.
    ''' </summary>
    ''' <param name="dataTable">Data table to populate into excel file.</param>
    ''' <param name="outputPath">Path to save file to.</param>
    ''' <param name="templatePath">Path to template file.</param>
    Public Shared Sub CreateRapport(dataTable As DataTable, outputPath As String, templatePath As String)
        Dim rapportTask = New CreateRapportTask(dataTable, outputPath, templatePath)
        ' This runs on the calling thread, with no progress reporting or cancellation.
        rapportTask.Execute()
    End Sub

    ''' <summary>
    ''' Replace fonctions in excel file for specified groups of rows.
    ''' </summary>
    ''' <param name="groupsToUpdate">List of groups to update.</param>
    ''' <param name="newFonction">New fonction value.</param>
    ''' <param name="dataTable">Data table to update.</param>
    ''' <param name="xlsFilePath">Path to excel file to modify.</param>
    Public Shared Sub UpdateGroupsFonctionInRapport(groupsToUpdate As List(Of GroupEntry), newFonction As String, dataTable As DataTable, xlsFilePath As String)
        CreateRapportTask.UpdateFonctionInGroups(groupsToUpdate, newFonction, dataTable, xlsFilePath)
    End Sub


End Class
