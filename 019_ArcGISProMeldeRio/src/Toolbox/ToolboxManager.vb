Imports System.Threading
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core.Geoprocessing

Namespace Toolbox
''' <summary>
''' Runs one geoprocessing tool of the host with its parameters, environment and flags. A failed
''' tool throws an ApplicationException carrying the tool's error messages.
''' </summary>
Public Class ToolboxManager

    ''' <summary>A host tool and the values it is called with, in the tool's order.</summary>
    Public MustInherit Class ToolParameters
        ''' <summary>
        ''' The name is the toolbox alias and the tool name joined by a dot, as ExecuteAsync hands
        ''' it to Geoprocessing.ExecuteToolAsync.
        ''' </summary>
        Public MustOverride ReadOnly Property ToolName As String
        ''' <summary>
        ''' The values must follow the tool's own parameter order, and an empty string leaves a
        ''' parameter at its default.
        ''' </summary>
        Public MustOverride Function GetValueArray() As IReadOnlyList(Of String)
    End Class

    Public Class CreateFileGDB
        Inherits ToolParameters
        Private ReadOnly _folder, _name, _version As String
        Public Sub New(folder As String, name As String, version As String)
            _folder = folder : _name = name : _version = version
        End Sub
        Public Overrides ReadOnly Property ToolName As String = "management.CreateFileGDB"
        Public Overrides Function GetValueArray() As IReadOnlyList(Of String)
            ' MakeValueArray converts each value to the string form the tool takes, keeping their
            ' order.
            Return Geoprocessing.MakeValueArray(_folder, _name, _version)
        End Function
    End Class

    Public Class CreateFeatureDataset
        Inherits ToolParameters
        Private ReadOnly _geodatabase, _name As String
        Private ReadOnly _spatialReference As SpatialReference
        Public Sub New(geodatabase As String, name As String, spatialReference As SpatialReference)
            _geodatabase = geodatabase : _name = name : _spatialReference = spatialReference
        End Sub
        Public Overrides ReadOnly Property ToolName As String = "management.CreateFeatureDataset"
        Public Overrides Function GetValueArray() As IReadOnlyList(Of String)
            ' The spatial reference object is passed as it is, and MakeValueArray turns it into
            ' the text the tool expects.
            Return Geoprocessing.MakeValueArray(_geodatabase, _name, _spatialReference)
        End Function
    End Class

    Public Class CreateFeatureclass
        Inherits ToolParameters
        Private ReadOnly _location, _name As String
        Private ReadOnly _geometryType As GeometryType
        Private ReadOnly _spatialReference As SpatialReference
        Public Sub New(location As String, name As String, geometryType As GeometryType, spatialReference As SpatialReference)
            _location = location : _name = name : _geometryType = geometryType : _spatialReference = spatialReference
        End Sub
        Public Overrides ReadOnly Property ToolName As String = "management.CreateFeatureclass"
        Public Overrides Function GetValueArray() As IReadOnlyList(Of String)
            ' The geometry type name is upper-cased to the tool's keyword, so Polygon becomes
            ' POLYGON. The empty value skips the template, and the two DISABLED values create the
            ' class without M and Z values.
            Return Geoprocessing.MakeValueArray(_location, _name, _geometryType.ToString().ToUpperInvariant(), "", "DISABLED", "DISABLED", _spatialReference)
        End Function
    End Class

    ''' <summary>Copies a layer's feature class (or the one at a path) into a geodatabase.</summary>
    Public Class FeatureClassToGeodatabase
        Inherits ToolParameters
        Private ReadOnly _input As Object
        Private ReadOnly _geodatabase As String
        Public Sub New(input As Object, geodatabase As String)
            _input = input : _geodatabase = geodatabase
        End Sub
        Public Overrides ReadOnly Property ToolName As String = "conversion.FeatureClassToGeodatabase"
        Public Overrides Function GetValueArray() As IReadOnlyList(Of String)
            Return Geoprocessing.MakeValueArray(_input, _geodatabase)
        End Function
    End Class

    ''' <summary>An empty GeoPackage at this path.</summary>
    Public Class CreateSQLiteDatabase
        Inherits ToolParameters
        Private ReadOnly _path As String
        Public Sub New(path As String)
            _path = path
        End Sub
        Public Overrides ReadOnly Property ToolName As String = "management.CreateSQLiteDatabase"
        Public Overrides Function GetValueArray() As IReadOnlyList(Of String)
            Return Geoprocessing.MakeValueArray(_path, "GEOPACKAGE")
        End Function
    End Class

    ''' <summary>Writes each layer's features, with their attributes, as a shapefile named after it in a folder.</summary>
    Public Class FeatureClassToShapefile
        Inherits ToolParameters
        Private ReadOnly _inputs As IEnumerable(Of Object)
        Private ReadOnly _folder As String
        Public Sub New(inputs As IEnumerable(Of Object), folder As String)
            _inputs = inputs : _folder = folder
        End Sub
        Public Overrides ReadOnly Property ToolName As String = "conversion.FeatureClassToShapefile"
        Public Overrides Function GetValueArray() As IReadOnlyList(Of String)
            ' The whole list goes in as the tool's first parameter, so every layer is converted in
            ' one tool run.
            Return Geoprocessing.MakeValueArray(_inputs, _folder)
        End Function
    End Class

    ''' <summary>Cuts a raster into tiles of width by height cells, written as TIFF files named from baseName.</summary>
    Public Class SplitRaster
        Inherits ToolParameters
        Private ReadOnly _raster As Object
        Private ReadOnly _outputFolder, _baseName As String
        Private ReadOnly _width, _height As Integer
        Public Sub New(raster As Object, outputFolder As String, baseName As String, width As Integer, height As Integer)
            _raster = raster : _outputFolder = outputFolder : _baseName = baseName : _width = width : _height = height
        End Sub
        Public Overrides ReadOnly Property ToolName As String = "management.SplitRaster"
        Public Overrides Function GetValueArray() As IReadOnlyList(Of String)
            ' SIZE_OF_TILE makes the tile size decide the split. The empty value is the tile
            ' count, which that method does not use. The last value is the size as width then
            ' height, so 512 by 256 gives "512 256". TIFF output and nearest-neighbour resampling
            ' are fixed.
            Return Geoprocessing.MakeValueArray(_raster, _outputFolder, _baseName, "SIZE_OF_TILE", "TIFF", "NEAREST", "", $"{_width} {_height}")
        End Function
    End Class

    Private ReadOnly _tool As ToolParameters
    Private ReadOnly _environment As IReadOnlyList(Of KeyValuePair(Of String, String))
    Private ReadOnly _cancellationToken As CancellationToken
    Private ReadOnly _flags As GPExecuteToolFlags

    ''' <summary>
    ''' Nothing may be given for the environment and for the token; a Nothing token in Visual Basic
    ''' is the default token, which is never cancelled.
    ''' </summary>
    Public Sub New(tool As ToolParameters, environment As IReadOnlyList(Of KeyValuePair(Of String, String)), cancellationToken As CancellationToken, flags As GPExecuteToolFlags)
        _tool = tool
        _environment = environment
        _cancellationToken = cancellationToken
        _flags = flags
    End Sub

    Public Async Function ExecuteAsync() As Task(Of IGPResult)
        ' The token is checked before and after the tool but is not handed to it, so a running
        ' tool is not stopped. A cancellation made during the run is noticed when the run ends,
        ' and the result is dropped with an OperationCanceledException, even if the tool failed.
        _cancellationToken.ThrowIfCancellationRequested()
        Dim result = Await Geoprocessing.ExecuteToolAsync(_tool.ToolName, _tool.GetValueArray(), _environment, Nothing, _flags)
        _cancellationToken.ThrowIfCancellationRequested()
        ' A failed run becomes an ApplicationException with the tool name on the first line and
        ' each error message on its own line. Callers such as CreateOutputFeatureLayerAsync catch
        ' that type to add their own context.
        If result.IsFailed Then
            Throw New ApplicationException(_tool.ToolName & vbNewLine & String.Join(vbNewLine, result.ErrorMessages.Select(Function(m) m.Text)))
        End If
        ' Only a successful result reaches the caller, which can read the tool's outputs and
        ' messages from it.
        Return result
    End Function

End Class
End Namespace
