Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Windows
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper
Imports ArcGISPro_MeldeRio.Processing

Namespace DALNOREL.GPS
''' <summary>
''' Writes machine track points (rows of the Tracklog table of handheld .geogsf files) as points of
''' an output layer, in time order, with what each machine was doing at each fix (production, pause,
''' traction, GPS off: classification of part 006 from the fixes' distances and times).
''' </summary>
Public Class ImportGPSTask
    Inherits CreateOrUpdateFeatureLayerProcessingTask

    ''' <summary>
    ''' The rows are copied into a list at construction, so Validate can count them and the build
    ''' step can enumerate them without running the caller's query again.
    ''' </summary>
    Private ReadOnly _rows As List(Of DataRow)
    ''' <summary>
    ''' The three thresholds are handed unchanged to the classification, in whatever units it
    ''' expects.
    ''' </summary>
    Private ReadOnly _tempsPause As Double
    Private ReadOnly _vitesseTraction As Double
    Private ReadOnly _tempsTraction As Integer

    ''' <summary>Into a new layer of the geodatabase.</summary>
    Public Sub New(rows As IEnumerable(Of DataRow), tempsPause As Double, vitesseTraction As Double, tempsTraction As Integer, outputName As String, geodatabasePath As String, callerWindow As Window)
        MyBase.New(outputName, geodatabasePath, callerWindow)
        _rows = rows.ToList()
        _tempsPause = tempsPause
        _vitesseTraction = vitesseTraction
        _tempsTraction = tempsTraction
    End Sub

    ''' <summary>Into a layer of the map.</summary>
    Public Sub New(rows As IEnumerable(Of DataRow), tempsPause As Double, vitesseTraction As Double, tempsTraction As Integer, outputLayer As FeatureLayer, callerWindow As Window)
        MyBase.New(outputLayer, callerWindow)
        _rows = rows.ToList()
        _tempsPause = tempsPause
        _vitesseTraction = vitesseTraction
        _tempsTraction = tempsTraction
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.ImportationDeTracés
        End Get
    End Property

    Protected Overrides ReadOnly Property OutputGeometry As Geometry.Geometry
        Get
            ' The output layer holds points.
            Return New Geometry.Geometry(ArcGIS.Core.CIM.esriGeometryType.esriGeometryPoint)
        End Get
    End Property

    Protected Overrides ReadOnly Property FieldsToCreate As List(Of FeatureClassFieldPairing)
        Get
            ' The time is stored as text, exactly as read from the row. Fonction, Frequence and
            ' Raison are filled by the classification, and the other fields come from the row.
            Return New List(Of FeatureClassFieldPairing) From {
                New FeatureClassFieldPairing(FieldType.String, LantaTia.Constants.MACHINE_COLUMN_NAME, 255),
                New FeatureClassFieldPairing(FieldType.String, "Machine_ID", 255),
                New FeatureClassFieldPairing(FieldType.String, LantaTia.Constants.OPERATEUR_COLUMN_NAME, 255),
                New FeatureClassFieldPairing(FieldType.String, LantaTia.Constants.TIME_COLUMN_NAME, 255),
                New FeatureClassFieldPairing(FieldType.Double, LantaTia.Constants.X_COORD_COLUMN_NAME),
                New FeatureClassFieldPairing(FieldType.Double, LantaTia.Constants.Y_COORD_COLUMN_NAME),
                New FeatureClassFieldPairing(FieldType.String, LantaTia.Constants.FONCTION_COLUMN_NAME, 255),
                New FeatureClassFieldPairing(FieldType.String, LantaTia.Constants.FREQUENCE_COLUMN_NAME, 255),
                New FeatureClassFieldPairing(FieldType.String, LantaTia.Constants.RAISON_COLUMN_NAME, 255)}
        End Get
    End Property

    Protected Overrides Sub Validate()
        MyBase.Validate()
        ' An empty row list is refused.
        If _rows.Count = 0 Then Throw New ApplicationException(My.Resources.VousDevezSpécifierAuMoinsUnFichierÀImporter)
    End Sub

    Protected Overrides Sub CleanUpAfterException()
        MyBase.CleanUpAfterException()
    End Sub

    Protected Overrides Function BuildListOfOutputFeatures() As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
        ' This is the name of the shape field; each feature dictionary keeps its point under this
        ' key.
        Dim shapeField = OutputFeatureClass.GetDefinition().GetShapeField()
        ' This maps the column-name keys used below to the field names of the output layer. Keys
        ' missing from this map are dropped before output.
        Dim fields = FeatureClassHelper.FeatureClassHelper.GetFieldsToWrite(ValidatedFields, OutputFeatureLayer).ToDictionary(Function(f) f.InputFieldName, Function(f) f.OutputFieldName)
        Dim outputSpatialReference = OutputFeatureLayer.GetSpatialReference()
        TaskProgress.Status = TaskDisplayName
        ' No count is known in advance, so progress is shown as indeterminate.
        TaskProgress.SetIndeterminate()

        ' Each fix in the layer's spatial reference (metres for the distances of the classification), in time order.
        Dim features As New List(Of Dictionary(Of String, Object))
        For Each row In _rows
            Dim time As Date
            ' A row whose time text does not match TIME_FORMAT exactly, in the invariant culture,
            ' is dropped and gets no point.
            If Not Date.TryParseExact(CStr(row(LantaTia.Constants.TIME_COLUMN_NAME)), LantaTia.Constants.TIME_FORMAT, CultureInfo.InvariantCulture, DateTimeStyles.None, time) Then Continue For
            ' The source spatial reference comes from the row's valvobex_prj_wkid when that column
            ' exists and is not null. Otherwise WGS 84 (4326) is assumed.
            Dim wkid = If(row.Table.Columns.Contains("valvobex_prj_wkid") AndAlso Not IsDBNull(row("valvobex_prj_wkid")), CInt(row("valvobex_prj_wkid")), 4326)
            Dim fix As ArcGIS.Core.Geometry.Geometry = MapPointBuilderEx.CreateMapPoint(CDbl(row("X_coord")), CDbl(row("Y_coord")), SpatialReferenceBuilder.CreateSpatialReference(wkid))
            ' The point is projected only when the output layer has a spatial reference with
            ' another WKID; otherwise it keeps the one it was read in.
            If outputSpatialReference IsNot Nothing AndAlso wkid <> outputSpatialReference.Wkid Then fix = GeometryEngine.Instance.Project(fix, outputSpatialReference)
            ' The Machine column may hold "name;operator".
            Dim machine = CStr(If(row("Machine"), ""))
            ' With "M12; op7" the machine is "M12" and the operator is "op7". With "M12" alone the
            ' operator is empty. With more than one semicolon, the operator is the last piece.
            Dim feature As New Dictionary(Of String, Object) From {
                {LantaTia.Constants.MACHINE_COLUMN_NAME, machine.Split(";"c).First().Trim()},
                {"Machine_ID", If(row.Table.Columns.Contains("Machine_ID"), row("Machine_ID"), Nothing)},
                {LantaTia.Constants.OPERATEUR_COLUMN_NAME, If(machine.Contains(";"), machine.Split(";"c).Last().Trim(), "")},
                {LantaTia.Constants.TIME_COLUMN_NAME, row(LantaTia.Constants.TIME_COLUMN_NAME)},
                {LantaTia.Constants.X_COORD_COLUMN_NAME, row("X_coord")},
                {LantaTia.Constants.Y_COORD_COLUMN_NAME, row("Y_coord")},
                {shapeField, fix}}
            ' The parsed Date is kept under "time" for sorting and for the classification.
            feature("time") = time
            features.Add(feature)
        Next
        ' OrderBy is stable, so fixes with the same time keep the order of their rows.
        features = features.OrderBy(Function(f) CDate(f("time"))).ToList()

        ' Features are passed in as objects. The first lambda turns each one into a PointEntry,
        ' the second writes the entry's results back into the same dictionary, and the last lets
        ' the classification see a cancel request (it gives Nothing when there is no token
        ' source).
        LantaTia.LantaTia.CalculateAttributes(features.Cast(Of Object),
            Function(f)
                Dim point = CType(CType(f, Dictionary(Of String, Object))(shapeField), MapPoint)
                ' X and Y are taken from the point after projection, not from the raw X_coord and
                ' Y_coord. No shake value is given.
                Return New LantaTia.PointEntry(point.X, point.Y, CDate(CType(f, Dictionary(Of String, Object))("time")), Nothing)
            End Function,
            Sub(entry, f)
                Dim feature = CType(f, Dictionary(Of String, Object))
                feature(LantaTia.Constants.FONCTION_COLUMN_NAME) = entry.Fonction
                feature(LantaTia.Constants.FREQUENCE_COLUMN_NAME) = entry.Frequence
                feature(LantaTia.Constants.RAISON_COLUMN_NAME) = entry.Raison
            End Sub,
            _tempsPause, _vitesseTraction, _tempsTraction, Function() TaskProgress.CancellationTokenSource?.IsCancellationRequested)

        Dim output As New ConcurrentQueue(Of Dictionary(Of String, Object))
        For Each feature In features
            ' Each feature keeps its shape plus every key that has an output field, renamed to
            ' that field. Helper keys such as "time" are left out unless the map contains them.
            output.Enqueue(feature.Where(Function(kv) kv.Key = shapeField OrElse fields.ContainsKey(kv.Key)).
                           ToDictionary(Function(kv) If(kv.Key = shapeField, shapeField, fields(kv.Key)), Function(kv) kv.Value))
        Next
        ' The work is done synchronously, and the result is wrapped in a finished task.
        Return Task.FromResult(output)
    End Function

End Class
End Namespace
