' Splits the part of a raster layer visible in the active map view into fixed-size image tiles,
' then puts them in a folder or on an Android device over MTP. The preview and the split both clip
' the raster extent to the map extent, reprojecting it into the map's spatial reference when
' needed. Both lay tiles of TILE_SIZE cells from the lower-left corner of that overlap, so the
' yellow preview rectangles line up with the split tiles. CopyRasterAsync removes the preview
' layer and writes tiles into a temporary folder, and ExportRasterAsync must follow, since it
' reads that folder. A failed geoprocessing run ends in CheckResults, which turns the tool's
' messages into an exception.
Imports System.IO
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Data.Raster
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Catalog
Imports ArcGIS.Desktop.Core.Geoprocessing
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Layouts
Imports ArcGIS.Desktop.Mapping
Imports System.Windows
Imports System.Windows.Media
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports ArcGISPro_MeldeRio.GSFNAV.Raster
Imports ArcGISPro_MeldeRio.MTP
Imports Microsoft.VisualBasic.FileIO

Namespace GSFNAV.Raster
    Public Class Raster

        ''' <summary>
        ''' Always ends by throwing, so it is called only after a failed result. Warnings and errors
        ''' are each concatenated with " et " after every message, and the French fallback texts
        ''' appear only when the matching collections are empty.
        ''' </summary>
        Private Shared Sub CheckResults(geoprocessing As String, results As IGPResult)

            Dim warnings = (From it In results.Messages Where it.Type = GPMessageType.Warning)

            Dim warningText As String = String.Empty

            If warnings.Count = 0 Then
                warningText = "Aucun avertissement."
            Else
                For Each Item In warnings
                    warningText = warningText + Item.Text + " et "
                Next
            End If

            Dim errors = (From it In results.Messages Where it.Type = GPMessageType.Error)

            Dim errorText As String = String.Empty

            ' The error fallback needs both sources empty. If either has entries, the error-type
            ' messages are appended first and ErrorMessages after them.
            If errors.Count = 0 AndAlso results.ErrorMessages.Count = 0 Then
                errorText = "Aucune erreur."
            Else
                For Each Item In errors
                    errorText = errorText + Item.Text + " et "
                Next
                For Each Item In results.ErrorMessages
                    errorText = errorText + Item.Text + " et "
                Next
            End If


            Dim errorCode = results.ErrorCode


            ' The exception text has four lines: tool name, warnings, errors and the numeric error
            ' code.
            Throw New ApplicationException("Géotraitement:  " + geoprocessing + vbNewLine +
                                            "Avertissement: " + warningText.ToString() + vbNewLine +
                                            "Erreurs: " + errorText.ToString() + vbNewLine +
                                            "Code d'erreur: " & errorCode)

        End Sub

        ''' <summary>
        ''' Cap on preview rectangles. Drawing stops once the graphics layer holds more than this
        ''' many elements.
        ''' </summary>
        Private Const TILE_LIMIT As Integer = 4000
        ''' <summary>
        ''' Tile edge in raster cells. The preview uses it times cellSize as map units, and Split
        ''' Raster uses it as its tile size in pixels.
        ''' </summary>
        Private Const TILE_SIZE As Integer = 20000
        Private Const TILE_MAX_SIZE As Integer = 1500
        ''' <summary>
        ''' Draws the tile grid the split would produce for the current view and returns how many
        ''' rectangles the new preview layer holds, or 0 when view and raster do not overlap. The
        ''' incoming tileCount is read only before the first rectangle; after that it is replaced by
        ''' the layer's element count.
        ''' </summary>
        Friend Shared Async Function UpdatePreviewGraphicsAsync(rasterlayer As RasterLayer, cellSize As Double, tileCount As Integer) As Task(Of Integer)

            Dim mapExtent As Envelope = MapView.Active.Extent

            Dim rasterExtent As Envelope = Nothing

            ' GetRaster and GetExtent must run on the ArcGIS Pro main CIM thread, so they go
            ' through QueuedTask.Run, and the extent leaves the lambda through the captured
            ' variable.
            Await QueuedTask.Run(
                Sub()

                    Using rstDataset = rasterlayer.GetRaster()

                        'get the extents of the Raster Layer

                        rasterExtent = rstDataset.GetExtent()

                    End Using

                End Sub)

            ' Extents in different spatial references cannot be compared coordinate by coordinate,
            ' so the raster extent is brought into the map's reference before the overlap is
            ' taken.
            If Not rasterExtent.SpatialReference.IsEqual(mapExtent.SpatialReference) Then

                rasterExtent = GeometryEngine.Instance.Project(rasterExtent, mapExtent.SpatialReference) 'reproject

            End If


            'get the common extent of the map View and the raster layer

            'get the common extent
            ' left
            Dim rasterIntersect_xLeft As Double = Math.Max(mapExtent.XMin, rasterExtent.XMin)
            'bottom
            Dim rasterIntersect_xBottom As Double = Math.Max(mapExtent.YMin, rasterExtent.YMin)
            'right
            Dim rasterIntersect_xRight As Double = Math.Min(mapExtent.XMax, rasterExtent.XMax)
            'top
            Dim rasterIntersect_xTop As Double = Math.Min(mapExtent.YMax, rasterExtent.YMax)


            'Create an envelope using the min/max points of that intersect.
            Dim rasterIntersect As Envelope = EnvelopeBuilderEx.CreateEnvelope(rasterIntersect_xLeft,
                                                             rasterIntersect_xBottom,
                                                             rasterIntersect_xRight,
                                                             rasterIntersect_xTop,
                                                             mapExtent.SpatialReference)


            ' if the common extent is null or empty the map view lies outside the Raster
            If rasterIntersect Is Nothing OrElse rasterIntersect_xLeft >= rasterIntersect_xRight OrElse rasterIntersect_xBottom >= rasterIntersect_xTop Then
                'show the user there are no overlaps between the mapview an the layer extents
                Return 0
            End If


            ' The scan starts at the lower-left corner of the overlap. Both variables are captured
            ' by the lambda below and advanced inside its loop.
            Dim left As Double = rasterIntersect.XMin
            Dim BOTTOM As Double = rasterIntersect.YMin


            'draw the extent rectangles

            Dim graphicLayer As GraphicsLayer = Nothing

            ' Each call adds a new graphics layer at the top of the map. Earlier previews are
            ' removed only by ClearGraphicsAsync, which finds them by this same name.
            Await QueuedTask.Run(Sub()
                                     ' Create a new graphics layer and add it to the current map
                                     Dim gLayerParams As New GraphicsLayerCreationParams With {.Name = "Tuiles pour fond de carte", .MapMemberPosition = MapMemberPosition.AddToTop}

                                     ' Create a new graphic layer
                                     graphicLayer = LayerFactory.Instance.CreateLayer(Of GraphicsLayer)(
                                                          gLayerParams, MapView.Active.Map)


                                     ' Tiles are laid row by row from the bottom, each TILE_SIZE *
                                     ' cellSize wide and tall. Example: cellSize 0.5 gives
                                     ' 10000-unit tiles. An overlap 25000 wide and 15000 tall
                                     ' yields columns at 0, 10000 and 20000 and rows at 0 and
                                     ' 10000, six rectangles, with the right column and top row
                                     ' clipped to 5000.
                                     While left < rasterIntersect.XMax AndAlso BOTTOM < rasterIntersect.YMax


                                         ' Get the size of a tile
                                         'Then use that value for the polygon's size
                                         Dim xMinSub As Double = left
                                         Dim yMinSub As Double = BOTTOM
                                         ' Clipping to the overlap keeps edge tiles from reaching
                                         ' past the visible raster.
                                         Dim xMaxSub As Double = Math.Min(left + TILE_SIZE * cellSize, rasterIntersect.XMax)
                                         Dim yMaxSub As Double = Math.Min(BOTTOM + TILE_SIZE * cellSize, rasterIntersect.YMax)
                                         Dim envPolySub As Envelope = EnvelopeBuilderEx.CreateEnvelope(xMinSub, yMinSub, xMaxSub, yMaxSub, MapView.Active.Map.SpatialReference)

                                         ' Create a polygon symbol outline to show the tile
                                         Dim polSymbol As CIMPolygonSymbol = SymbolFactory.Instance.ConstructPolygonSymbol(
                                             ColorFactory.Instance.CreateColor(System.Drawing.Color.Yellow), SimpleFillStyle.Null,
                                             SymbolFactory.Instance.ConstructStroke(
                                                 ColorFactory.Instance.CreateColor(System.Drawing.Color.Yellow)))

                                         ' Add the polygon for the tile to the graphic layer
                                         If tileCount <= TILE_LIMIT Then

                                             ' Once the count passes TILE_LIMIT, no further
                                             ' rectangles are added.
                                             graphicLayer.AddElement(envPolySub, polSymbol)

                                         End If

                                         ' Recounting the layer's elements instead of incrementing
                                         ' keeps tileCount equal to what is actually drawn.
                                         tileCount = graphicLayer.GetElements().Count


                                         left += TILE_SIZE * cellSize

                                         ' At or past the right edge, the scan wraps to the left side of
                                         ' the next row up.
                                         If left >= rasterIntersect.XMax Then
                                             left = rasterIntersect.XMin
                                             BOTTOM += TILE_SIZE * cellSize

                                         End If

                                         ' Exiting here bounds the loop for small cell sizes. The
                                         ' element that pushed the count over the limit is already
                                         ' added, so a truncated preview returns 4001.
                                         If tileCount > TILE_LIMIT Then

                                             Exit While

                                         End If

                                     End While

                                 End Sub)

            Return tileCount

        End Function


        ''' <summary>
        ''' Removes every preview layer made by UpdatePreviewGraphicsAsync, including ones nested in
        ''' group layers, since FindLayers is called with recursion on.
        ''' </summary>
        Friend Shared Async Function ClearGraphicsAsync() As Task

            Await QueuedTask.Run(Sub()

                                     If MapView.Active.Map.FindLayers("Tuiles pour fond de carte", True).Count > 0 Then

                                         MapView.Active.Map.RemoveLayers(MapView.Active.Map.FindLayers("Tuiles pour fond de carte", True))

                                     End If

                                 End Sub)

        End Function

        ''' <summary>
        ''' Runs Split Raster on the part of the raster visible in the active view and writes the
        ''' tiles into outTempFolder. The tile base name and format both come from tilesOutputPath.
        ''' </summary>
        Friend Shared Async Function CopyRasterAsync(rasterLayer As RasterLayer, cellSize As Double, tilesOutputPath As String, outTempFolder As String, Status As ProgressorSource) As Task

            Status.Progressor.Message = "Copie du raster"

            Await Task.Delay(1000)

            Await ClearGraphicsAsync()

            Dim mapExtent As Envelope = MapView.Active.Extent

            Dim rasterExtent As Envelope = Nothing

            Await QueuedTask.Run(Sub()

                                     Using rstDataset = rasterLayer.GetRaster()

                                         'get the extents of the Raster Layer

                                         rasterExtent = rstDataset.GetExtent()

                                     End Using

                                 End Sub)

            If Not rasterExtent.SpatialReference.IsEqual(mapExtent.SpatialReference) Then

                rasterExtent = GeometryEngine.Instance.Project(rasterExtent, mapExtent.SpatialReference) 'reproject

            End If


            'get the common extent of the map View and the raster layer

            'get the common extent
            'x left
            Dim rasterIntersect_xLeft = Math.Max(mapExtent.XMin, rasterExtent.XMin)
            'y bottom
            Dim rasterIntersect_xBottom = Math.Max(mapExtent.YMin, rasterExtent.YMin)
            'x right
            Dim rasterIntersect_xRight = Math.Min(mapExtent.XMax, rasterExtent.XMax)
            'y top
            Dim rasterIntersect_xTop = Math.Min(mapExtent.YMax, rasterExtent.YMax)


            'Create an envelope using the min/max points of that intersect.
            Dim rasterIntersect = EnvelopeBuilderEx.CreateEnvelope(rasterIntersect_xLeft,
                                                             rasterIntersect_xBottom,
                                                             rasterIntersect_xRight,
                                                             rasterIntersect_xTop,
                                                             mapExtent.SpatialReference)

            ' The tile base name is the output file name without its extension; the extension only
            ' selects the format below.
            Dim OutnameNoExt As String = System.IO.Path.GetFileNameWithoutExtension(tilesOutputPath)
            Dim sizeOfTile As String = "SIZE_OF_TILE"

            Dim extension As String = IO.Path.GetExtension(tilesOutputPath)
            Dim tileFormatRASTER As String
            ' Only ".jpg" and ".jpeg", in any letter case, give JPEG tiles; any other extension
            ' gives PNG.
            If extension.Equals(".jpg", StringComparison.OrdinalIgnoreCase) OrElse extension.Equals(".jpeg", StringComparison.OrdinalIgnoreCase) Then
                tileFormatRASTER = "JPEG"
            Else
                tileFormatRASTER = "PNG"
            End If

            Dim resamplingTechnique_method As String = "NEAREST"
            ' Tile size is given in pixels as "20000 20000", which matches the preview's TILE_SIZE
            ' * cellSize squares when the output cell size is cellSize.
            Dim pixelsize As String = TILE_SIZE & " " & TILE_SIZE
            ' Adjacent tiles overlap by 5 pixels, which the preview rectangles do not show.
            Dim tileoverlap As Double = 5
            Dim unitsoftileoverlap As String = "PIXELS"
            ' Invariant culture keeps a period as decimal separator, so under a French culture the
            ' point reads "12.5 40.25" rather than "12,5 40,25", whose commas would clash with the
            ' coordinate format.
            Dim ORIGIN As String = rasterIntersect.XMin.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & rasterIntersect.YMin.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' EXTENT clips the output to the template extent passed last, the overlap envelope.
            ' Values are positional, with empty strings for the tile count and split polygon,
            ' which the SIZE_OF_TILE method does not use.
            Dim extenttype As String = "EXTENT"


            ' Set the gp tool parameters for splitraster
            Dim parameters = Geoprocessing.MakeValueArray(rasterLayer, outTempFolder, OutnameNoExt, sizeOfTile, tileFormatRASTER, resamplingTechnique_method,
                                                          "", pixelsize, tileoverlap, unitsoftileoverlap, cellSize, ORIGIN,
                                                          "", extenttype, rasterIntersect)

            ' Tiles are written in the map's spatial reference, the same one the overlap and
            ' origin were computed in.
            Dim environments = Geoprocessing.MakeEnvironmentArray(outputCoordinateSystem:=MapView.Active.Map.SpatialReference)

            Dim gpTool As String = "management.SplitRaster"


            Geoprocessing.OpenToolDialog(gpTool, parameters) 'is a current Workaround to run Split Successfully

            ' A failed run goes to CheckResults, which throws, so the returned task faults with
            ' the tool's messages. On success the tiles are left in outTempFolder.
            Dim result = Await Geoprocessing.ExecuteToolAsync(gpTool, parameters, environments)

            ' Checks for general success in running the tool
            If result.IsFailed Then CheckResults(gpTool, result)

        End Function


        ''' <summary>
        ''' Collects the tiles Split Raster left in outTempFolder and delivers them. With MTP the
        ''' result is the list AndroidTilesTransferTask reports. Otherwise the folder is copied into
        ''' the output path's directory, overwriting same-named files, and the returned paths are
        ''' still the temporary ones.
        ''' </summary>
        Friend Shared Async Function ExportRasterAsync(outTempFolder As String, tilesOutputPath As String, status As ProgressorSource, callerWindow As Window, IsMTPChecked As Boolean, Optional MtpDrive As MtpDrive = Nothing) As Task(Of List(Of String)) 'used for the raster


            status.Progressor.Message = "Exportation du raster"

            Await Task.Delay(1000)

            ' Only files directly in the folder are listed, not those in subfolders.
            Dim Tiles = Directory.GetFiles(outTempFolder)

            Dim ExportedfilesList As New List(Of String)
            For Each file In Tiles
                ExportedfilesList.Add(file)
            Next

            If IsMTPChecked Then

                Dim transferTask As New AndroidTilesTransferTask(MtpDrive, ExportedfilesList, callerWindow)

                Await transferTask.Execute

                Return transferTask.ListOfFiles

            Else

                ' CopyDirectory copies the whole folder tree, so anything else in outTempFolder
                ' goes along with the tiles.
                FileIO.FileSystem.CopyDirectory(outTempFolder, IO.Path.GetDirectoryName(tilesOutputPath), True)

                Return ExportedfilesList

            End If

        End Function


    End Class

End Namespace
