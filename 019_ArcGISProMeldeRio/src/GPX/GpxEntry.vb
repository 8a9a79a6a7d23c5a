' Represents one group of GPX files to import. It holds a checkable list of the files, a geometry
' kind taken from the layer name, and a filtered view of the map's feature layers from which an
' output layer is chosen. Setting GeometryType reloads the map layers, keeps only those whose
' shape type matches, and preselects one of them. Property changes are raised through
' PropertyChanged so bound views stay current.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Data
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FileHelper
Imports ArcGISPro_MeldeRio.Geometry

Namespace GPX
    Public Class GpxEntry
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public ReadOnly Property Type As GpxImportTask.GpxImportType

        Public ReadOnly Property ListOfFiles As ObservableCollection(Of CheckedItem(Of IFile)) = New ObservableCollection(Of CheckedItem(Of IFile))

        Private _isChecked As Boolean

        Public Property IsChecked As Boolean
            Get
                Return _isChecked
            End Get
            Set(value As Boolean)
                _isChecked = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
            End Set
        End Property


        Private _layerName As String
        Public ReadOnly Property LayerName As String
            Get
                Return _layerName
            End Get
        End Property

        Private ReadOnly _header As String

        Public ReadOnly Property Header As String
            Get
                ' An empty or Nothing header falls back to the layer name, because VB treats
                ' Nothing as equal to "" in this comparison.
                Return If(_header <> "", _header, _layerName)
            End Get
        End Property

        Private _geometryType As Geometry.Geometry
        Public Property GeometryType As Geometry.Geometry
            Get
                Return _geometryType
            End Get
            Set(value As Geometry.Geometry)
                _geometryType = value
                UpdateGpxOutputs()
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GeometryType"))
            End Set
        End Property

        Private WithEvents _layersCollectionViewSource As CollectionViewSource
        Public ReadOnly Property ListOfLayers As ICollectionView
            Get
                Return _layersCollectionViewSource.View
            End Get
        End Property

        ''' <summary>
        ''' Runs once for each source item whenever the view is refreshed. With no geometry set,
        ''' every layer is rejected and the view is empty.
        ''' </summary>
        Private Sub OnFilterLayersCollectionView(sender As Object, e As FilterEventArgs) Handles _layersCollectionViewSource.Filter
            If IsNothing(GeometryType) Then
                e.Accepted = False
                Return
            End If
            ' The cast expects every source item to be a FeatureLayer.
            e.Accepted = CType(e.Item, FeatureLayer).ShapeType = GeometryType.CIMGeometry
        End Sub

        Private _selectedOutputLayer As FeatureLayer

        Public Property SelectedOutputLayer As FeatureLayer
            Get
                Return _selectedOutputLayer
            End Get
            Set(value As FeatureLayer)
                _selectedOutputLayer = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedOutputLayer"))
            End Set
        End Property

        Public Sub New(layerName As String, type As GpxImportTask.GpxImportType, files As List(Of IFile), Optional header As String = "")
            ' The view source must exist before GeometryType is assigned below, since that setter
            ' calls UpdateGpxOutputs, which uses it.
            _layersCollectionViewSource = New CollectionViewSource With {.Source = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryAny)}
            _Type = type
            _layerName = layerName
            _header = header
            For Each f As IFile In files
                ' Each file starts checked.
                _ListOfFiles.Add(New CheckedItem(Of IFile)(f, True))
            Next

            ' Tracklog and Waypoint map to points, Line to polylines and Polyg to polygons. Any
            ' other name falls back to points. Assigning through the property also refreshes the
            ' layer list and preselects a layer.
            If _layerName = "Tracklog" Or _layerName = "Waypoint" Then
                GeometryType = New Geometry.Geometry(esriGeometryType.esriGeometryPoint)
            ElseIf _layerName = "Line" Then
                GeometryType = New Geometry.Geometry(esriGeometryType.esriGeometryPolyline)
            ElseIf _layerName = "Polyg" Then
                GeometryType = New Geometry.Geometry(esriGeometryType.esriGeometryPolygon)
            Else
                GeometryType = New Geometry.Geometry(esriGeometryType.esriGeometryPoint)
            End If
        End Sub

        Public Shared Function GetLayerNameAndroidFromFileName(fileName As String) As String
            ' The single capture group takes the text after the two digit blocks, up to the first
            ' hyphen or dot. For example, "0000_00_00 00_00_00 Walk-a.gpx" yields "Walk". The
            ' pattern is not anchored, so it can also match inside a longer name. A name that does
            ' not match returns the file name without its extension.
            Dim r As New Regex("\d\d\d\d_\d\d_\d\d \d\d_\d\d_\d\d ([^-\.]*).*\.gpx")

            Dim m As Match = r.Match(fileName)
            If m.Success AndAlso m.Groups.Count = 2 Then
                Return m.Groups(1).Value
            Else
                Return Path.GetFileNameWithoutExtension(fileName)
            End If
        End Function

        Public Async Function UpdateGpxOutputs(Optional newLayerName As String = "") As Task
            ' Reassigning Source re-reads the layers currently in the map. Refresh then reapplies
            ' the geometry filter.
            _layersCollectionViewSource.Source = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryAny)
            Me.ListOfLayers.Refresh()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ListOfLayers"))
            ' With a name, this selects the first filtered layer with that name, or Nothing if
            ' there is none. Otherwise it selects the first filtered layer. Since nothing is
            ' awaited, the whole method runs synchronously.
            If Not String.IsNullOrEmpty(newLayerName) Then
                Me.SelectedOutputLayer = Me.ListOfLayers.OfType(Of FeatureLayer).FirstOrDefault(Function(x) x.Name = newLayerName)
            Else
                Me.SelectedOutputLayer = Me.ListOfLayers.OfType(Of FeatureLayer).FirstOrDefault()
            End If

        End Function
    End Class
End Namespace
