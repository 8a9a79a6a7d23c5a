Imports System.Globalization
Imports System.Net.Http
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core.Geoprocessing
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace WMS
''' <summary>
''' The LIDAR layers of the WMS service the settings name (WMSAddress): the slope model, the numeric
''' slope classes and the canopy height model. They are added to the active map, or read over an
''' extent and turned into polygons of equal value in a new layer.
''' </summary>
Public Class WmsManager

    ''' <summary>The size of a pixel read from the service (m).</summary>
    Public Const CELL_SIZE As Double = 1

    Public Shared Function PentesLidar() As WmsLayerDefinition
        Return New WmsLayerDefinition("LIDAR", My.Resources.ModèleNumériqueDePentes, My.Settings.WMSAddress, {"pentes_lidar"})
    End Function

    Public Shared Function PentesNumeriques() As WmsLayerDefinition
        Return New WmsLayerDefinition("LIDAR", My.Resources.ClasseDePenteNumérique, My.Settings.WMSAddress, {"classes_pentes"})
    End Function

    Public Shared Function HauteurCanopee() As WmsLayerDefinition
        Return New WmsLayerDefinition("LIDAR", My.Resources.ModèleDeHauteurDeCanopée, My.Settings.WMSAddress, {"hauteur_canopee"})
    End Function

    Public Shared Async Sub AddPentesLidarToMap()
        Await AddLayerToMap(PentesLidar())
    End Sub

    Public Shared Async Sub AddPentesNumeriquesToMap()
        Await AddLayerToMap(PentesNumeriques())
    End Sub

    ''' <summary>The service's layer on top of the active map; a service that does not answer is told to the user.</summary>
    Public Shared Async Function AddLayerToMap(definition As WmsLayerDefinition) As Task
        Try
            Await CheckService(definition)
        Catch ex As ApplicationException
            MessageBox.Show(ex.Message, My.Resources.ServiceWMS)
            Return
        End Try
        Await QueuedTask.Run(Sub()
                                 Dim connection As New CIMWMSServiceConnection With {.ServerConnection = New CIMInternetServerConnection With {.URL = definition.Url}, .LayerNames = definition.Layers, .Version = definition.Version}
                                 LayerFactory.Instance.CreateLayer(Of WMSLayer)(New LayerCreationParams(connection) With {.Name = definition.Text}, MapView.Active.Map)
                             End Sub)
    End Function

    ''' <summary>The service answers its capabilities and offers the layers.</summary>
    Private Shared Async Function CheckService(definition As WmsLayerDefinition) As Task
        Dim capabilities As String
        Try
            Using client As New HttpClient()
                capabilities = Await client.GetStringAsync($"{definition.Url}?SERVICE=WMS&REQUEST=GetCapabilities&VERSION={definition.Version}")
            End Using
        Catch ex As HttpRequestException
            Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuServiceWMSLeServiceEstPeutÊtreTemporairementIndisponibleSinonVérifiezVotreConnectionInternet, ex)
        End Try
        If Not definition.Layers.All(Function(l) capabilities.Contains("<Name>" & l & "</Name>")) Then Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuServiceWMSLeServiceEstPeutÊtreTemporairementIndisponibleSinonVérifiezVotreConnectionInternet)
    End Function

    ''' <summary>
    ''' The layer's values over the extent (a pixel of CELL_SIZE) as polygons of equal value (gridcode)
    ''' in a new feature class of the geodatabase, added to the active map; values under the minimum,
    ''' when one is given, are left out.
    ''' </summary>
    Public Shared Async Function ExtractToLayerAsync(definition As WmsLayerDefinition, extent As Envelope, minimum As Double?, outputLocation As String, outputName As String) As Task(Of FeatureLayer)
        Await CheckService(definition)
        Dim folder = FileHelper.File.CreateUniqueTempFolder()
        Dim image = IO.Path.Combine(folder, "wms.tif")
        Dim width = Math.Max(1, CInt(Math.Ceiling(extent.Width / CELL_SIZE)))
        Dim height = Math.Max(1, CInt(Math.Ceiling(extent.Height / CELL_SIZE)))
        Dim box = String.Join(",", {extent.XMin, extent.YMin, extent.XMin + width * CELL_SIZE, extent.YMin + height * CELL_SIZE}.Select(Function(v) v.ToString(CultureInfo.InvariantCulture)))
        Dim url = $"{definition.Url}?SERVICE=WMS&VERSION={definition.Version}&REQUEST=GetMap&LAYERS={String.Join(",", definition.Layers)}&STYLES=&CRS=EPSG:{extent.SpatialReference.Wkid}&BBOX={box}&WIDTH={width}&HEIGHT={height}&FORMAT=image/tiff"
        Using client As New HttpClient()
            Dim response = Await client.GetAsync(url)
            If Not response.IsSuccessStatusCode OrElse response.Content.Headers.ContentType?.MediaType <> "image/tiff" Then Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuServiceWMSLeServiceEstPeutÊtreTemporairementIndisponibleSinonVérifiezVotreConnectionInternet)
            IO.File.WriteAllBytes(image, Await response.Content.ReadAsByteArrayAsync())
        End Using

        If minimum.HasValue Then
            Dim kept = IO.Path.Combine(folder, "minimum.tif")
            Dim modification = Await Geoprocessing.ExecuteToolAsync("sa.SetNull", Geoprocessing.MakeValueArray(image, image, kept, "VALUE < " & minimum.Value.ToString(CultureInfo.InvariantCulture)))
            If modification.IsFailed Then Throw New ApplicationException(My.Resources.LaModificationDuRasterNAPasFonctionné)
            image = kept
        End If

        Dim output = IO.Path.Combine(outputLocation, outputName)
        Dim conversion = Await Geoprocessing.ExecuteToolAsync("conversion.RasterToPolygon", Geoprocessing.MakeValueArray(image, output, "NO_SIMPLIFY", "Value"))
        If conversion.IsFailed Then Throw New ApplicationException(My.Resources.LaConversionDeRasterVersPolygoneNAPasFonctionné)
        Return Await QueuedTask.Run(Function() CType(LayerFactory.Instance.CreateLayer(New Uri(output), MapView.Active.Map), FeatureLayer))
    End Function

End Class
End Namespace
