Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping

Namespace Calcul
''' <summary>
''' Interactive area display: the polygon and line layers of the map, each with its number of
''' features and their total area (polygons) or length (lines), of all features or of the
''' selection; the ticked layers are added up. Shown again when the layers, the units, the
''' selection option or a tick change, and on Refresh.
''' </summary>
Public Class WndSuperficie
    Inherits WpfHelpers.LayerWindow

    ''' <summary>Area units (in square map units) and length units (in map units).</summary>
    Private Shared ReadOnly AreaUnits As New List(Of KeyValuePair(Of String, Double)) From {
        New KeyValuePair(Of String, Double)("ha", 10000), New KeyValuePair(Of String, Double)("m²", 1), New KeyValuePair(Of String, Double)("km²", 1000000)}
    Private Shared ReadOnly LengthUnits As New List(Of KeyValuePair(Of String, Double)) From {
        New KeyValuePair(Of String, Double)("m", 1), New KeyValuePair(Of String, Double)("km", 1000)}

    Public ReadOnly Property Entries As New ObservableCollection(Of MeasureEntry)

    Public Sub New()
        InitializeComponent()
        DataContext = Me
        cboAreaUnit.ItemsSource = AreaUnits
        cboAreaUnit.SelectedIndex = 0
        cboLengthUnit.ItemsSource = LengthUnits
        cboLengthUnit.SelectedIndex = 0
    End Sub

    Protected Overrides Async Function ReloadLayers() As Task
        Dim ticked = Entries.Where(Function(e) e.IsChecked).Select(Function(e) e.Layer).ToList()
        For Each entry In Entries
            RemoveHandler entry.PropertyChanged, AddressOf Entry_PropertyChanged
        Next
        Entries.Clear()
        Dim layers = Await QueuedTask.Run(Function() MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryAny).
            Where(Function(l) l.ShapeType = esriGeometryType.esriGeometryPolygon OrElse l.ShapeType = esriGeometryType.esriGeometryPolyline).ToList())
        For Each layer In layers
            Dim entry As New MeasureEntry(layer) With {.IsChecked = ticked.Count = 0 OrElse ticked.Contains(layer)}
            AddHandler entry.PropertyChanged, AddressOf Entry_PropertyChanged
            Entries.Add(entry)
        Next
        Await RefreshAsync()
    End Function

    Private Async Sub Entry_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = NameOf(MeasureEntry.IsChecked) Then Await RefreshAsync()
    End Sub

    Private Async Sub Options_Changed(sender As Object, e As RoutedEventArgs) Handles chkSelection.Click, BtnRefresh.Click, cboAreaUnit.SelectionChanged, cboLengthUnit.SelectionChanged
        If IsLoaded Then Await RefreshAsync()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    ''' <summary>Measures every layer again and shows each one's value and the totals of the ticked ones.</summary>
    Public Async Function RefreshAsync() As Task
        Dim areaUnit = CType(cboAreaUnit.SelectedItem, KeyValuePair(Of String, Double))
        Dim lengthUnit = CType(cboLengthUnit.SelectedItem, KeyValuePair(Of String, Double))
        Dim selectionOnly = chkSelection.IsChecked = True
        For Each entry In Entries.ToList()
            Dim measured = Await QueuedTask.Run(Function() Measure(entry.Layer, selectionOnly))
            Dim unit = If(entry.IsPolygon, areaUnit, lengthUnit)
            entry.SetMeasure(measured.Count, measured.Total / unit.Value, unit.Key)
        Next
        Dim ticked = Entries.Where(Function(e) e.IsChecked).ToList()
        txtTotalArea.Text = $"{My.Resources.SuperficieTotale} : {ticked.Where(Function(e) e.IsPolygon).Sum(Function(e) e.Value):N3} {areaUnit.Key}"
        txtTotalLength.Text = $"{My.Resources.LongueurTotale} : {ticked.Where(Function(e) Not e.IsPolygon).Sum(Function(e) e.Value):N3} {lengthUnit.Key}"
    End Function

    ''' <summary>The number of features (of the selection only, when asked) and their total area (polygons) or length (lines), in map units.</summary>
    Public Shared Function Measure(layer As FeatureLayer, selectionOnly As Boolean) As (Count As Integer, Total As Double)
        Dim count = 0
        Dim total = 0.0
        Using cursor = If(selectionOnly, layer.GetSelection().Search(), layer.GetTable().Search())
            While cursor.MoveNext()
                Dim shape = CType(cursor.Current, Feature).GetShape()
                If shape Is Nothing Then Continue While
                count += 1
                total += If(layer.ShapeType = esriGeometryType.esriGeometryPolygon, GeometryEngine.Instance.Area(shape), GeometryEngine.Instance.Length(shape))
            End While
        End Using
        Return (count, total)
    End Function

End Class

''' <summary>A layer of the area display: ticked or not, its number of features and its area or length in the unit shown.</summary>
Public Class MeasureEntry
    Implements INotifyPropertyChanged

    Public ReadOnly Property Layer As FeatureLayer
    Public ReadOnly Property IsPolygon As Boolean
    Public ReadOnly Property Count As Integer
    Public ReadOnly Property Value As Double
    Public ReadOnly Property Text As String

    Private _isChecked As Boolean
    Public Property IsChecked As Boolean
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            _isChecked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsChecked)))
        End Set
    End Property

    Public ReadOnly Property Name As String
        Get
            Return Layer.Name
        End Get
    End Property

    Public Sub New(layer As FeatureLayer)
        Me.Layer = layer
        IsPolygon = layer.ShapeType = esriGeometryType.esriGeometryPolygon
    End Sub

    Friend Sub SetMeasure(count As Integer, value As Double, unit As String)
        _Count = count
        _Value = value
        _Text = $"{value:N3} {unit}"
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
