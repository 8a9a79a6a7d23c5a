' Copies the features of an input feature layer, either all of them or only the current selection,
' into row dictionaries for the output layer handled by the base processing task. The output
' schema is derived lazily from the input feature class's fields. Each row carries every paired
' field that exists in the input table, plus the shape. Progress and cancellation run through the
' inherited TaskProgress, with one step per input row.
Imports VALVOBEX_GeometriesZALDABEX
Imports ArcGIS
Imports ArcGISPro_MeldeRio.FeatureClassHelper
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Editing
Imports ArcGIS.Desktop.Mapping
Imports ArcGIS.Core.Geometry
Imports ArcGISPro_MeldeRio.Geometry
Imports ArcGISPro_MeldeRio.Processing
Namespace Processing
    Public Class Template
        Inherits CreateOrUpdateFeatureLayerProcessingTask
        Private _fields As List(Of FeatureClassFieldPairing)
        Private inputFeatureLayer As FeatureLayer
        Private _useSelection As Boolean

        ''' <summary>
        ''' The list is built from the input schema on first access and cached in _fields, so later
        ''' changes to the input schema are not picked up.
        ''' </summary>
        Protected Overrides ReadOnly Property FieldsToCreate As List(Of FeatureClassFieldPairing)
            Get

                If _fields Is Nothing Then
                    _fields = GetFieldsFromInput()
                End If
                Return _fields
            End Get
        End Property

        Public Sub New(inputFeatureLayer As FeatureLayer, outputLayer As FeatureLayer, useSelection As Boolean, callerWindow As Window)
            MyBase.New(outputLayer, callerWindow)
            Me.inputFeatureLayer = inputFeatureLayer
            _useSelection = useSelection
        End Sub

        Private Function GetFieldsFromInput() As List(Of FeatureClassFieldPairing)
            Dim fieldPairings = New List(Of FeatureClassFieldPairing)
            Dim esriFields = New List(Of Field)
            Dim definition As FeatureClassDefinition = inputFeatureLayer.GetFeatureClass().GetDefinition()
            For Each definitionField As Field In definition.GetFields()
                esriFields.Add(definitionField)
            Next
            Dim inputFieldPairings = New List(Of FeatureClassFieldPairing)
            For Each inputField As Field In esriFields
                inputFieldPairings.Add(New FeatureClassFieldPairing(inputField.FieldType, inputField.Name, inputField.Length, -1))
            Next
            ' A Union with an empty list only drops pairings that the comparer treats as equal,
            ' keeping the first occurrence in input field order.
            fieldPairings = fieldPairings.Union(inputFieldPairings, New FeatureClassHelper.FeatureClassFieldPairingComparer).ToList
            Return fieldPairings

        End Function
        Protected Overrides Async Function BuildListOfOutputFeatures() As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
            Dim listOfOutputFeatures As New ConcurrentQueue(Of Dictionary(Of String, Object))()
            TaskProgress.Status = inputFeatureLayer.Name
            ' Prepare field list
            Dim definition As FeatureClassDefinition = OutputFeatureClass.GetDefinition
            Dim shapeField = definition.GetShapeField
            Dim fieldsToRepairingCollection As List(Of FeatureClassFieldPairing) = GetFieldsToWrite(ValidatedFields, OutputFeatureLayer)
            Dim fieldCollection As IReadOnlyList(Of Field) = inputFeatureLayer.GetTable().GetDefinition().GetFields()
            Dim rowCount As Integer
            Dim inputCursor As RowCursor
            ' rowCount becomes the progress maximum, so it is taken from the same source that the
            ' cursor reads.
            If _useSelection Then
                ' Handle Selected Features
                rowCount = inputFeatureLayer.SelectionCount
                inputCursor = inputFeatureLayer.GetSelection.Search()
            Else
                ' Handle all Features
                rowCount = inputFeatureLayer.GetTable().GetCount()
                inputCursor = inputFeatureLayer.GetFeatureClass.Search()
            End If
            ' ResetStep runs before the new maximum is set. With 400 rows, each PerformStep adds
            ' 0.25 percent, so only about one step in four passes the change filter in
            ' ReportProgress. A row count of 0 makes the divisor fall back to 100.
            TaskProgress.ResetStep()
            TaskProgress.MaxNumberOfSteps = rowCount
            'Get Geometries to Process
            Using inputCursor
                While inputCursor.MoveNext()
                    ' Cancellation is checked once per row, so cancelling stops at the next row
                    ' and throws OperationCanceledException out of this method. The check needs a
                    ' cancellation source from Build or UseExistingProgress.
                    TaskProgress.CancellationTokenSource.Token.ThrowIfCancellationRequested()
                    TaskProgress.PerformStep()
                    Dim inputFeature As ArcGIS.Core.Data.Feature = CType(inputCursor.Current, ArcGIS.Core.Data.Feature)
                    Dim outputFeature As New Dictionary(Of String, Object)
                    For Each fieldPair As FeatureClassFieldPairing In fieldsToRepairingCollection
                        ' Pairings whose input field is absent from the input table are skipped
                        ' instead of being written as empty values.
                        If Not fieldCollection.Any(Function(x) x.Name = fieldPair.InputFieldName) Then Continue For
                        ' Add throws if two pairings map to the same output field name.
                        outputFeature.Add(fieldPair.OutputFieldName, inputFeature.ItemNotNull(fieldPair.InputFieldName, fieldPair.FieldType))
                    Next
                    ' Indexer assignment overwrites any value that a pairing already stored under
                    ' the shape field name, instead of throwing.
                    outputFeature(shapeField) = inputFeature.GetShape
                    listOfOutputFeatures.Enqueue(outputFeature)

                End While
            End Using
            Return listOfOutputFeatures

        End Function
    End Class
End Namespace
