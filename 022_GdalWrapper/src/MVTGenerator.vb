Imports OSGeo.GDAL
Imports OSGeo.OGR

Namespace GdalWrapper

    ''' <summary>
    ''' Builds Mapbox vector tiles, stored in an MBTiles file, from the layers of a GeoPackage, through
    ''' GDAL's MBTiles driver (which reprojects to Web Mercator and cuts the tiles when it is closed).
    ''' </summary>
    Public Class MVTGenerator

        ''' <summary>
        ''' Writes the layer named layerName, or every layer of the package when it holds no layer of
        ''' that name (the add-in passes the package path there), into outputFile. maxZoom is the
        ''' deepest level; Nothing keeps the driver's default. One line is printed as each layer starts
        ''' and one when the tiles are written, so the caller can count the layers as progress steps.
        ''' </summary>
        Public Shared Sub Generate(tilesPath As String, layerName As String, outputFile As String, maxZoom As Integer?)
            GdalConfiguration.ConfigureGdal()
            GdalConfiguration.ConfigureOgr()
            Dim creationOptions As New List(Of String)
            If maxZoom.HasValue Then
                creationOptions.Add("MAXZOOM=" & maxZoom.Value)
            End If
            Using source As DataSource = Ogr.Open(tilesPath, 0)
                Dim layers As New List(Of Layer)
                Dim namedLayer As Layer = source.GetLayerByName(layerName)
                If namedLayer IsNot Nothing Then
                    layers.Add(namedLayer)
                Else
                    For i As Integer = 0 To source.GetLayerCount() - 1
                        layers.Add(source.GetLayerByIndex(i))
                    Next
                End If
                Using output As DataSource = Ogr.GetDriverByName("MBTiles").CreateDataSource(outputFile, creationOptions.ToArray())
                    For Each layer As Layer In layers
                        Console.WriteLine(layer.GetName())
                        output.CopyLayer(layer, layer.GetName(), Nothing)
                    Next
                End Using
            End Using
            Console.WriteLine(outputFile)
        End Sub

    End Class

End Namespace
