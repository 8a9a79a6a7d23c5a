' Two bindable entries for mobile export files, each offering a list of processing outputs and a
' selected output. MobileFtpEntry takes the log time, device and geometry kind from a file name
' through GetMobileEntry, keeps only the feature layers of the matching shape type, and builds a
' new-layer output followed by one existing-layer output per kept layer. MobileFileEntry wraps an
' IFile. Its first constructor starts an asynchronous read of the file that later fills
' FeatureCount, GeometryType and the outputs. Its second constructor only copies the layer list
' and the selected output from a MobileFtpEntry. Both raise PropertyChanged so bound views refresh
' as values arrive.
Imports System.ComponentModel
Imports System.IO
Imports ArcGIS.Core
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FileHelper
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports ArcGISPro_MeldeRio.Processing

Public Class MobileFtpEntry
    Implements INotifyPropertyChanged

#Region "Properties"
    Public ReadOnly Property FullPath As String

    Public ReadOnly Property FileName As String

    Public ReadOnly Property FileDate As Date

    Public ReadOnly Property FileSize As Long

    Public ReadOnly Property LogDate As Date

    Public ReadOnly Property Device As String

    Public ReadOnly Property ListOfLayers As List(Of FeatureLayer)

    Public ReadOnly Property GeometryType As GeometryType

    ''' <summary>
    ''' Returns a localized label, and any kind other than point, polyline or polygon gets the
    ''' unknown label; the lowercase label also becomes part of the new-layer name.
    ''' </summary>
    Public ReadOnly Property GeometryTypeLabel As String
        Get
            Select Case GeometryType
                Case GeometryType.Point
                    Return My.Resources.Point
                Case GeometryType.Polyline
                    Return My.Resources.Polyligne
                Case GeometryType.Polygon
                    Return My.Resources.Polygone
                Case Else
                    Return My.Resources.Inconnu
            End Select
        End Get
    End Property

    Private _isChecked As Boolean = False

    Public Property IsChecked As Boolean
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            _isChecked = value
            RaisePropertyChanged()
        End Set
    End Property

    'HybridProcessing export options
    Private _processingOutputs As New List(Of ProcessingOutput)

    ''' <summary>
    ''' Returns the same plain List instance, which does not notify views of additions, so it is
    ''' filled once in the constructor.
    ''' </summary>
    Public ReadOnly Property ProcessingOutputs As List(Of ProcessingOutput)
        Get
            Return _processingOutputs
        End Get
    End Property

    Private _processingOutput As ProcessingOutput

    Public Property ProcessingOutput As ProcessingOutput
        Get
            Return _processingOutput
        End Get
        Set(value As ProcessingOutput)
            _processingOutput = value
            RaisePropertyChanged()
        End Set
    End Property
#End Region

#Region "Processing"
    Private Sub UpdateProcessingOutputs()
        ' Without an active map view, ProcessingOutputs stays empty and ProcessingOutput stays
        ' Nothing.
        If MapView.Active Is Nothing Then Exit Sub

        'add new layer methode
        Dim poNewLayer As New ProcessingOutputNewLayer($"{LogDate.ToString("yyyy_MM_dd")}_{Device}_{GeometryTypeLabel.ToLower}", "")
        ' The new-layer output is added first and selected as the default; its name joins the date
        ' as yyyy_MM_dd, the device and the lowercase geometry label with underscores.
        ProcessingOutputs.Add(poNewLayer)
        ProcessingOutput = poNewLayer

        'Existing layer methode
        For Each lyr In ListOfLayers
            ' ListOfLayers was already narrowed to the entry's shape type by GetMobileEntry.
            ProcessingOutputs.Add(New ProcessingOutputExistingLayer(lyr))
        Next
    End Sub

#End Region

    Public Sub New(fileName As String, fullPath As String, fileSize As Long, fileDate As Date, device As String, logDate As Date, geometryType As GeometryType, filteredLayers As List(Of FeatureLayer))
        _FileName = fileName
        _FullPath = fullPath
        _FileSize = fileSize
        _FileDate = fileDate
        _Device = device
        _LogDate = logDate
        _GeometryType = geometryType
        _ListOfLayers = filteredLayers

        ' Must run after all fields are set, because the output name and the existing-layer
        ' outputs read LogDate, Device, GeometryType and ListOfLayers.
        UpdateProcessingOutputs()
    End Sub

    Public Shared Function GetMobileEntry(filePath As String, fileSize As Long, fileDate As Date, listOfLayers As List(Of FeatureLayer)) As MobileFtpEntry
        Dim entryFileName = Path.GetFileName(filePath)
        ' Anchored and case-sensitive: YYYY_MM_DD_hhmmss, then the device, then waypoint, line or
        ' polyg, then _export.gsfmobile. The greedy device group keeps inner underscores, so
        ' "..._tab_a_line_export.gsfmobile" gives the device "tab_a".
        Dim m = Text.RegularExpressions.Regex.Match(entryFileName, "^(\d\d\d\d)_(\d\d)_(\d\d)_(\d\d)(\d\d)(\d\d)_(.*)_(waypoint|line|polyg)_export\.gsfmobile$")
        ' Non-matching names yield Nothing, so callers can skip unrelated files.
        If Not m.Success Then Return Nothing

        Dim year = Integer.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
        Dim month = Integer.Parse(m.Groups(2).Value, Globalization.CultureInfo.InvariantCulture)
        Dim day = Integer.Parse(m.Groups(3).Value, Globalization.CultureInfo.InvariantCulture)
        Dim hour = Integer.Parse(m.Groups(4).Value, Globalization.CultureInfo.InvariantCulture)
        Dim minute = Integer.Parse(m.Groups(5).Value, Globalization.CultureInfo.InvariantCulture)
        Dim second = Integer.Parse(m.Groups(6).Value, Globalization.CultureInfo.InvariantCulture)
        Dim deviceName = m.Groups(7).Value
        Dim esriGeometryType As CIM.esriGeometryType
        Dim entryGeometryType As GeometryType
        Dim layerEsriGeometryType = m.Groups(8).Value
        ' Maps the file-name kind both to a geometry type for display and to the CIM shape type
        ' used to filter layers.
        Select Case layerEsriGeometryType
            Case "waypoint"
                entryGeometryType = GeometryType.Point
                esriGeometryType = CIM.esriGeometryType.esriGeometryPoint
            Case "line"
                entryGeometryType = GeometryType.Polyline
                esriGeometryType = CIM.esriGeometryType.esriGeometryPolyline
            Case "polyg"
                entryGeometryType = GeometryType.Polygon
                esriGeometryType = CIM.esriGeometryType.esriGeometryPolygon
            Case Else
                ' The regex admits only the three kinds, so this branch only guards the Select.
                Return Nothing
        End Select

        ' A line file keeps only polyline layers; if none match, the list is empty and only the
        ' new-layer output is offered.
        Dim filteredLayers As List(Of FeatureLayer) = listOfLayers.Where(Function(x) x.ShapeType = esriGeometryType).ToList()
        ' Digits that pass the regex can still form an impossible time, such as month 13, and the
        ' DateTime constructor then throws.
        Return New MobileFtpEntry(entryFileName, filePath, fileSize, fileDate, deviceName, New DateTime(year, month, day, hour, minute, second), entryGeometryType, filteredLayers)
    End Function

#Region "PropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional name As String = Nothing)
        ' CallerMemberName fills name with the calling property, such as "IsChecked".
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
#End Region
End Class


Public Class MobileFileEntry
    Implements INotifyPropertyChanged

#Region "Properties"

    Public ReadOnly Property File As IFile

    ''' <summary>
    ''' Starts checked and is cleared when the file cannot be reached or parsed.
    ''' </summary>
    Private _isChecked As Boolean = True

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

    ''' <summary>
    ''' Stays Nothing until the asynchronous read completes, and is never set by the constructor
    ''' that takes a MobileFtpEntry.
    ''' </summary>
    Private _featureCount As Long?

    Public Property FeatureCount As Long?
        Get
            Return _featureCount
        End Get
        Private Set(value As Long?)
            _featureCount = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FeatureCount"))
        End Set
    End Property

    Private _geometryType As GeometryType?

    Public Property GeometryType As GeometryType?
        Get
            Return _geometryType
        End Get
        Private Set(value As GeometryType?)
            _geometryType = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GeometryType"))
        End Set
    End Property

    ''' <summary>
    ''' Gets the list of layers.
    ''' </summary>
    Public ReadOnly Property ListOfLayers As List(Of FeatureLayer)

    'HybridProcessing export options
    Private ReadOnly _processingOutputs As New System.Collections.ObjectModel.ObservableCollection(Of ProcessingOutput)

    ''' <summary>
    ''' An ObservableCollection, so outputs added after the asynchronous read still appear in bound
    ''' lists.
    ''' </summary>
    Public ReadOnly Property ProcessingOutputs As System.Collections.ObjectModel.ObservableCollection(Of ProcessingOutput)
        Get
            Return _processingOutputs
        End Get
    End Property

    Private _processingOutput As ProcessingOutput

    Public Property ProcessingOutput As ProcessingOutput
        Get
            Return _processingOutput
        End Get
        Set(value As ProcessingOutput)
            _processingOutput = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProcessingOutput"))
        End Set
    End Property

    Private _fileError As String

    Public Property FileError As String
        Get
            Return _fileError
        End Get
        Set(value As String)
            _fileError = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileError"))
        End Set
    End Property

#End Region

#Region "Processing"
    Private Sub UpdateProcessingOutputs()
        If MapView.Active Is Nothing Then Exit Sub
        ' Reads _geometryType.Value, so it works only after GeometryType has been set; each
        ' layer's ShapeType is compared with what GeometryConverter.ToEsriGeometry returns for
        ' that type.
        For Each lyr In ListOfLayers.Where(Function(x) x.ShapeType = Geometry.GeometryConverter.ToEsriGeometry(_geometryType.Value))
            ProcessingOutputs.Add(New ProcessingOutputExistingLayer(lyr))
        Next
    End Sub
#End Region

    Public Sub New(file As IFile, allLayers As List(Of FeatureLayer))
        _File = file
        _layerName = file.Name
        ' All layers without filtering
        _ListOfLayers = allLayers
        ' UpdateGeogsfInfo is Async Sub, so the constructor returns before the file is read, and
        ' results arrive later through property notifications.
        UpdateGeogsfInfo()
    End Sub

    ''' <summary>
    ''' Does not read the file: FeatureCount and GeometryType stay Nothing, and ProcessingOutputs
    ''' stays empty even though a selected output is copied.
    ''' </summary>
    Public Sub New(file As IFile, FTPentry As MobileFtpEntry)
        _File = file
        _layerName = file.Name
        ' All layers without filtering
        _ListOfLayers = FTPentry.ListOfLayers

        'Repair processing settings...
        ProcessingOutput = FTPentry.ProcessingOutput
    End Sub

    Private Async Sub UpdateGeogsfInfo()
        Dim localPath As String
        Dim geogsf As (layerName As String, featureCount As Integer, geometryType As GeometryType)
        ' When the local path cannot be obtained, the exception's own message is shown and the
        ' entry is unchecked.
        Try
            localPath = Await File.GetPath()
        Catch ex As Exception
            FileError = ex.Message
            IsChecked = False
            Exit Sub
        End Try

        Try
            FileHelper.File.RemoveReadOnly(localPath)
            geogsf = Await GSFNAV.Android.AndroidGeogsfManager.GetGeogsfInfo(localPath)
            ' Unlike MobileFtpEntry, the new-layer output is added even without an active map
            ' view; it is named after the layer name the file reports and is selected by default.
            Dim newLayerOutput = New ProcessingOutputNewLayer(geogsf.layerName, "")
            ProcessingOutputs.Add(newLayerOutput)
            ProcessingOutput = newLayerOutput
            FeatureCount = geogsf.featureCount
            GeometryType = geogsf.geometryType

            ' Called only after GeometryType is assigned, because it dereferences _geometryType.
            UpdateProcessingOutputs()
        Catch ex As Exception
            FileError = My.Resources.LeFormatDuFichierGeogsfEstIncompatible
            IsChecked = False
        End Try
    End Sub


#Region "PropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region
End Class
