' Runs one GIS processing task, chosen by the first command-line argument, and reports any failure
' through exit code 1 plus the full exception chain on standard error. Raster tasks go through
' GDAL. Input rasters are grouped by connected footprint, and each group is rendered to an MBTiles
' SQLite file. Zoom levels are then filled in both directions so every file reaches the same
' maximum, and the files are merged into the first one, which is copied to the output path. Vector
' tasks copy layers between a file and a database through GDAL/OGR, and GDAL configuration options
' set here are process-wide, affecting datasets opened after them.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports GdalWrapper.GdalWrapper
Imports OSGeo.GDAL
Imports OSGeo.OGR
Imports OSGeo.OSR

Public Module MainModule

    ''' <summary>
    ''' Task names matched exactly by Main against the first argument after the executable path.
    ''' </summary>
    Public Const BUILD_PYRAMIDS_TASK_NAME As String = "buildPyramids"
    Public Const BUILD_MVT_TASK_NAME As String = "buildMVT"
    Public Const BUILD_TILES_TASK_NAME As String = "buildTiles"
    Public Const VALIDATE_FILES_TASK_NAME As String = "validateFiles"
    Public Const CONVERT_TO_SHAPEFILE_TASK_NAME As String = "convertToShp"
    Public Const EXPORT_LAYER_TO_POSTGIS As String = "exportLayerToPostGIS"
    Public Const EXPORT_LAYER_FROM_POSTGIS As String = "exportLayerFromPostGIS"

    Public Sub Main()
        Try
            ' GetCommandLineArgs puts the executable path at index 0, so the task name is index 1
            ' and task parameters start at index 2. A missing argument throws
            ' IndexOutOfRangeException, which the outer Catch turns into exit code 1.
            Dim args As String() = Environment.GetCommandLineArgs()
            Dim task As String = args(1)
            If task = BUILD_PYRAMIDS_TASK_NAME Then
                BuildPyramids(args)
            ElseIf task = BUILD_MVT_TASK_NAME Then
                Dim tilesPath As String = Environment.GetCommandLineArgs()(2).Trim()
                Dim layerName As String = Environment.GetCommandLineArgs()(3).Trim()
                Dim outputFile As String = Environment.GetCommandLineArgs()(4).Trim()
                Dim maxZoom As Integer? = Nothing
                ' The maximum zoom is optional and read only when index 5 exists. A non-numeric
                ' value is rethrown with the offending text, so the error output names it.
                If Environment.GetCommandLineArgs().Length >= 6 Then
                    Try
                        maxZoom = Integer.Parse(Environment.GetCommandLineArgs()(5))
                    Catch e As Exception
                        Throw New Exception("invalid max level parameter " + Environment.GetCommandLineArgs()(5))
                    End Try
                End If
                MVTGenerator.Generate(tilesPath, layerName, outputFile, maxZoom)
            ElseIf task = BUILD_TILES_TASK_NAME Then
                ' Several inputs arrive as one argument separated by pipe characters, so
                ' "a.tif|b.tif" gives two paths; a trailing pipe adds an empty entry.
                Dim inputFiles As List(Of String) = Environment.GetCommandLineArgs()(2).Trim().Split("|"c).ToList()
                Dim outputPath As String = Environment.GetCommandLineArgs()(3).Trim
                BuildTiles(inputFiles, outputPath)
            ElseIf task = VALIDATE_FILES_TASK_NAME Then
                Dim inputFiles As List(Of String) = Environment.GetCommandLineArgs()(2).Trim().Split("|"c).ToList()
                ValidateGeoreferenced(inputFiles)
            ElseIf task = CONVERT_TO_SHAPEFILE_TASK_NAME Then
                Dim inputFile As String = Environment.GetCommandLineArgs()(2).Trim()
                Dim inputEpsg As Integer
                ' TryParse leaves inputEpsg at 0 on failure; only a message is written, and the
                ' conversion below still runs with that 0.
                If Not Integer.TryParse(Environment.GetCommandLineArgs()(3).Trim(), inputEpsg) Then
                    Console.Error.WriteLine("invalid epsg format, expected format is 32198, 32187, etc...")
                End If
                Dim outputFile As String = Environment.GetCommandLineArgs()(4).Trim()
                ' Wait blocks until the returned task ends, so Main does not exit early. An
                ' exception inside the task surfaces as AggregateException, whose inner exceptions
                ' the outer Catch also prints.
                MachineFileConverter.ConvertToShapefile(inputFile, inputEpsg, outputFile).Wait()
            ElseIf task = EXPORT_LAYER_TO_POSTGIS Then
                ' Both raster and vector drivers are configured before any dataset is opened,
                ' since OpenEx here handles a vector source and a database target.
                GdalConfiguration.ConfigureGdal()
                GdalConfiguration.ConfigureOgr()
                Dim inputFilePath As String = Environment.GetCommandLineArgs()(2).Trim()
                Dim connectionString As String = Environment.GetCommandLineArgs()(3).Trim()
                ' Open and translate options each arrive as a single argument; GetArgumentAsArray
                ' splits them into GDAL option tokens, letting pipe-enclosed text keep its spaces.
                Dim openOptions As String() = GetArgumentAsArray(Environment.GetCommandLineArgs()(4).Trim())
                Dim translateOptions As String() = GetArgumentAsArray(Environment.GetCommandLineArgs()(5).Trim())
                Using inDs As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.OpenEx(inputFilePath, 0, Nothing, Nothing, Nothing)
                    ' The target is opened as an existing vector datasource in update mode with
                    ' the caller's open options, so the translation writes into it rather than
                    ' creating a new one.
                    Using outDs As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.OpenEx(connectionString, GdalConst.OF_VECTOR Or GdalConst.OF_UPDATE, Nothing, openOptions,
                                                                               Nothing)
                        Dim options As New GDALVectorTranslateOptions(translateOptions)
                        ' Translates the input into the already open target using the parsed
                        ' translate options. Returning 1 from the progress callback tells GDAL to
                        ' continue, while 0 would cancel.
                        Gdal.wrapper_GDALVectorTranslateDestDS(outDs, inDs, options,
                            Function(complete As Double, message As IntPtr, data As IntPtr) As Integer
                                Console.WriteLine(message)
                                Return 1
                            End Function, Nothing)
                    End Using
                End Using
            ElseIf task = EXPORT_LAYER_FROM_POSTGIS Then
                GdalConfiguration.ConfigureGdal()
                GdalConfiguration.ConfigureOgr()
                Dim connectionString As String = Environment.GetCommandLineArgs()(2).Trim()
                Dim outputFile As String = Environment.GetCommandLineArgs()(3).Trim()
                ' The layer name is an optional seventh argument, after the options. Without it, cutover_by_machine is read.
                Dim layerName As String = If(Environment.GetCommandLineArgs().Length >= 7, Environment.GetCommandLineArgs()(6).Trim(), "cutover_by_machine")
                Dim openOptions As String() = GetArgumentAsArray(Environment.GetCommandLineArgs()(4).Trim())
                Dim translateOptions As String() = GetArgumentAsArray(Environment.GetCommandLineArgs()(5).Trim())
                ' The source is opened with the update flag set. The shapefile driver creates a
                ' new datasource at outputFile, and CopyLayer duplicates the named layer under its
                ' own name.
                Using pgDataSource As DataSource = OSGeo.OGR.Ogr.Open(connectionString, 1)
                    Using outDataSource As DataSource = OSGeo.OGR.Ogr.GetDriverByName("ESRI Shapefile").CreateDataSource(outputFile, Nothing)
                        ' GetLayerByName returns Nothing for an unknown name, so the next line
                        ' then throws and the task exits with code 1.
                        Dim layer As Layer = pgDataSource.GetLayerByName(layerName)
                        outDataSource.CopyLayer(layer, layer.GetName(), Nothing)
                    End Using
                End Using

            End If
            ' Reached after any task, including an unrecognized task name, which does nothing and
            ' still exits with code 0.
            Environment.Exit(0)
        Catch e As Exception
            Console.Error.WriteLine(GetExceptionMessage(e))
            Environment.Exit(1)
        End Try
    End Sub

    ''' <summary>
    ''' Splits an option string into tokens on spaces, where each pipe toggles a mode in which
    ''' spaces are kept and the pipe itself is dropped. Example: "-nln |my layer| -overwrite" gives
    ''' "-nln", "my layer", "-overwrite". Runs of spaces produce no empty tokens, and an empty
    ''' string yields an empty array. Text touching a pipe joins the enclosed part, so "a|b c|d"
    ''' becomes the single token "ab cd".
    ''' </summary>
    Private Function GetArgumentAsArray(argument As String) As String()
        Dim results As New List(Of String)()
        ' currentPart starts as Nothing; IsNullOrEmpty and VB string concatenation both treat it
        ' like an empty string.
        Dim currentPart As String
        Dim isSubPart = False
        For i As Integer = 0 To argument.Length - 1 Step 1
            Dim currentChar As Char = argument(i)
            If currentChar = "|" Then
                isSubPart = Not (isSubPart)
            ElseIf currentChar = " " AndAlso Not isSubPart Then
                If Not String.IsNullOrEmpty(currentPart) Then
                    results.Add(currentPart)
                    currentPart = ""
                End If
            Else
                currentPart += currentChar
            End If
        Next
        ' Flushes the last token, which has no trailing space to trigger the add above.
        If Not String.IsNullOrEmpty(currentPart) Then
            results.Add(currentPart)
        End If
        Return results.ToArray()
    End Function

    ''' <summary>
    ''' Opens each file read-only and collects every one whose projection string is empty. It then
    ''' throws once with all of them listed, so a single run reports every ungeoreferenced file
    ''' rather than only the first.
    ''' </summary>
    Private Sub ValidateGeoreferenced(inputFiles As List(Of String))
        GdalConfiguration.ConfigureGdal()
        ' The same process-wide GDAL options are set in BuildTiles; they tune the SQLite-based
        ' drivers, threading and the block cache for datasets opened afterwards.
        Gdal.SetConfigOption("OGR_SQLITE_CACHE", "512")
        Gdal.SetConfigOption("OGR_SQLITE_SYNCHRONOUS", "OFF")
        Gdal.SetConfigOption("GDAL_NUM_THREADS", "ALL_CPUS")
        Gdal.SetConfigOption("GDAL_CACHEMAX", "6000")
        Dim err As New List(Of String)
        For Each inputFile As String In inputFiles
            Using ds As Dataset = Gdal.Open(inputFile, Access.GA_ReadOnly)
                Dim prj = ds.GetProjection()
                If prj = "" Then
                    err.Add(inputFile)
                End If
            End Using
        Next
        If err.Count > 0 Then
            Throw New Exception("ERROR GEOREFERENCE" + vbCrLf + String.Join(vbCrLf, err))
        End If
    End Sub

    ''' <summary>
    ''' Builds one text from an exception and its whole InnerException chain, outermost first, each
    ''' as message, line break and stack trace. Recursion ends when the inner exception is Nothing,
    ''' which contributes an empty string; no separator is placed between one stack trace and the
    ''' next message.
    ''' </summary>
    Private Function GetExceptionMessage(exception As Exception) As String
        If exception Is Nothing Then
            Return ""
        Else
            Dim message as string = exception.Message+vbCrLf+exception.StackTrace
            message +=GetExceptionMessage(exception.InnerException)
            Return message
        End If
    End Function

    ''' <summary>
    ''' Builds nearest-neighbour overviews at reduction factors 2, 4, 8 and 16 for the file in
    ''' args(2), with surrounding double quotes trimmed from the path. Because the dataset is opened
    ''' read-only, GDAL stores the overviews in an external .ovr file beside the raster.
    ''' </summary>
    Private Sub BuildPyramids(args As String())
        GdalConfiguration.ConfigureGdal()
        Dim inputFile As String = args(2).Trim(""""c)
        Using ds As OSGeo.GDAL.Dataset = Gdal.Open(inputFile, Access.GA_ReadOnly)
            ds.BuildOverviews("nearest", {2, 4, 8, 16},
                Function(complete As Double, message As IntPtr, data As IntPtr) As Integer
                    ' complete runs from 0 to 1, so 0.375 prints 38, since CInt rounds 37.5 to the
                    ' even neighbour.
                    Dim percentage As Integer = CInt(complete * 100)
                    Console.WriteLine(percentage)
                    Return 1
                End Function, "")
        End Using
    End Sub

    ''' <summary>
    ''' Returns False as soon as any file is wider or taller than 8000 pixels at the driver's
    ''' default resolution, and True otherwise. BuildTiles uses the answer to decide whether to
    ''' render PDFs at 300 DPI. Example: a 9000 by 6000 page gives False and keeps the default DPI.
    ''' Every input file is checked here, not only the PDFs.
    ''' </summary>
    Private Function ShouldUseHighDpi(pdfFiles As List(Of String))
        For Each pdfFile As String In pdfFiles
            Using ds As Dataset = Gdal.Open(pdfFile, Access.GA_ReadOnly)
                If ds.RasterXSize > 8000 OrElse ds.RasterYSize > 8000 Then
                    Return False
                End If
            End Using
        Next
        Return True
    End Function

    Private Sub BuildTiles(inputFiles As List(Of String), outputPath As String)
        GdalConfiguration.ConfigureGdal()
        Gdal.SetConfigOption("OGR_SQLITE_CACHE", "512")
        Gdal.SetConfigOption("OGR_SQLITE_SYNCHRONOUS", "OFF")
        Gdal.SetConfigOption("GDAL_NUM_THREADS", "ALL_CPUS")
        Gdal.SetConfigOption("GDAL_CACHEMAX", "6000")
        ' GDAL_PDF_DPI is set before the PDFs are opened for tiling, since it decides the pixel
        ' size they are rendered at. ShouldUseHighDpi opens them before the option is set, so its
        ' size test sees the default DPI.
        If inputFiles.Any(Function(f) IO.Path.GetExtension(f).ToLower() = ".pdf") Then
            If ShouldUseHighDpi(inputFiles) Then
                Gdal.SetConfigOption("GDAL_PDF_DPI", "300")
            End If
        End If
        Dim mbtilesFiles As List(Of String)
        ' A single PDF is tiled directly; every other case, including a single non-PDF raster,
        ' goes through the grouping and VRT path.
        If inputFiles.Count = 1 AndAlso IO.Path.GetExtension(inputFiles.Single()).ToLower() = ".pdf" Then
            mbtilesFiles = {BuildTilesWithoutVRT(inputFiles.Single())}.ToList()
        Else
            mbtilesFiles = BuildTilesUsingVRT(inputFiles)
        End If
        ' Takes the highest maxzoom recorded in the metadata of all tile files, starting from 0;
        ' files at 15 and 17 give 17.
        Dim maxZoom = 0
        For Each mbtilesFile As String In mbtilesFiles
            Dim builder As New SQLiteConnectionStringBuilder()
            builder.DataSource = mbtilesFile
            Using tilesConnection As SQLiteConnection = New SQLiteConnection(builder.ToString())
                tilesConnection.Open()
                Using selectCommand As New SQLiteCommand("SELECT value FROM metadata WHERE name='maxzoom'",
                                                          tilesConnection)
                    Using tilesReader As SQLiteDataReader = selectCommand.ExecuteReader()
                        ' If a file has no maxzoom metadata row, Read returns False and GetString
                        ' throws, ending the task with exit code 1.
                        tilesReader.Read()
                        Dim level = Integer.Parse(tilesReader.GetString(0))
                        maxZoom = math.max(level, maxZoom)
                    End Using
                End Using
            End Using
        Next

        ' Brings every file up to the common maxZoom before merging, so the merge combines tiles
        ' at the same levels; with 15 and 17, the first file gains levels 16 and 17 by upsampling.
        For Each mbtilesFile As String In mbtilesFiles
            BuildMissingZoomLevels(mbtilesFile, maxZoom)
        Next

        ' MergeMBTiles writes into the first file in the list, so this path is one of the
        ' temporary files. Its metadata still holds that file's own maxzoom, which is overwritten
        ' with the common value here.
        Dim mbtilesFilePath = MergeMBTiles(mbtilesFiles)
        Dim builder2 As New SQLiteConnectionStringBuilder()
        builder2.DataSource = mbtilesFilePath
        Using tilesConnection As SQLiteConnection = New SQLiteConnection(builder2.ToString())
            tilesConnection.Open()
            Using updateCommand = New SQLiteCommand("UPDATE metadata SET value=@value WHERE name='maxzoom'",
                                                     tilesConnection)
                updateCommand.Parameters.AddWithValue("@value", maxZoom.ToString())
                updateCommand.ExecuteNonQuery()
            End Using
        End Using
        ' File.Copy without the overwrite flag throws if outputPath already exists, which ends the
        ' task with exit code 1.
        IO.File.Copy(mbtilesFilePath, outputPath)
    End Sub

    ''' <summary>
    ''' Computes a padded footprint per raster and gathers rasters whose footprints connect,
    ''' directly or through others, into groups. It then builds one VRT mosaic per group and
    ''' translates it to a temporary MBTiles file with lower zoom levels added, returning one path
    ''' per group in group order.
    ''' </summary>
    Private Function BuildTilesUsingVRT(inputFiles As List(Of String)) As List(Of String)
        Dim current As Double
        Dim total As Double

        Dim callbackData = ""
        Dim boundingBoxes As New Dictionary(Of String, Rectangle)()
        For Each inputFile As String In inputFiles
            Using ds As OSGeo.GDAL.Dataset = Gdal.Open(inputFile, Access.GA_ReadOnly)
                ' Geotransform elements 0 and 3 are the upper-left origin, and 1 and 5 the pixel
                ' width and height. Right and bottom are therefore origin plus pixel size times
                ' raster size; for a north-up raster element 5 is negative, putting bottom below
                ' top.
                Dim trans(6) As Double
                ds.GetGeoTransform(trans)
                Dim left As Double = trans(0)
                Dim top As Double = trans(3)
                Dim right As Double = trans(0) + trans(1) * ds.RasterXSize
                Dim bottom As Double = trans(3) + trans(5) * ds.RasterYSize
                ' Each side is widened by 50 georeferenced units, so two rasters separated by a
                ' gap smaller than about 100 units still count as intersecting and share one
                ' mosaic.
                left -= 50
                top += 50
                right += 50
                bottom -= 50
                Dim width = right - left
                Dim height = top - bottom
                ' Keys are file paths, so a path listed twice is kept once with its last computed
                ' box.
                boundingBoxes(inputFile) = New Rectangle(CInt(left), CInt(top), CInt(width), CInt(height))
            End Using
        Next
        Dim groups As New List(Of List(Of KeyValuePair(Of String, Rectangle)))
        ' In the first pass, each raster joins the first group holding any raster it intersects,
        ' or else starts a new group. This can split a connected set: with A touching C and B
        ' touching C but not A, A and C land in one group and B in another, which the merge loop
        ' below joins.
        For Each bb As KeyValuePair(Of String, Rectangle) In boundingBoxes
            Dim foundGroup As Boolean = False
            For Each group As List(Of KeyValuePair(Of String, Rectangle)) In groups
                If (group.Any(Function(otherRaster) bb.Value.IntersectsWith(otherRaster.Value))) Then
                    group.Add(bb)
                    foundGroup = True
                    Exit For
                End If
            Next
            If Not foundGroup Then
                groups.Add(New List(Of KeyValuePair(Of String, Rectangle))({bb}))
            End If
        Next
        Dim groupsChanged As Boolean
        ' Merges any two groups that have an intersecting pair of rasters, moving B's rasters into
        ' A and emptying B. Adding to groupA changes a list being enumerated, so GoTo leaves all
        ' loops at once and the Do restarts the scan. The loop ends after a full pass with no
        ' merge.
        Do
            groupsChanged = False
            For Each groupA As List(Of KeyValuePair(Of String, Rectangle)) In groups
                For Each groupB As List(Of KeyValuePair(Of String, Rectangle)) In groups
                    ' Equals on a List is reference equality, so this only skips comparing a group
                    ' with itself.
                    If groupA.Equals(groupB) Then
                        Continue For
                    End If
                    For Each rasterA As KeyValuePair(Of String, Rectangle) In groupA
                        For Each rasterB As KeyValuePair(Of String, Rectangle) In groupB
                            If rasterA.Value.IntersectsWith(rasterB.Value) Then
                                groupA.AddRange(groupB)
                                groupB.Clear()
                                groupsChanged = True
                                GoTo Finished
                            End If
                        Next
                    Next
                Next
            Next
Finished:
        Loop While groupsChanged
        ' Groups emptied during merging stay in the list until they are removed here.
        Dim finalGroups As List(Of List(Of KeyValuePair(Of String, Rectangle))) _
                = groups.Where(Function(g) g.Any()).ToList()
        ' Each group has two reported phases, VRT building and translation, so total is twice the
        ' group count and progress runs from 0 to 1 across all groups. Example: with 3 groups,
        ' current 1 and translation half done prints (0.5 + 2 + 1) / 6, about 0.58.
        current = 0
        total = finalGroups.Count * 2
        Dim mbTilesFiles As New List(Of String)
        For Each group As List(Of KeyValuePair(Of String, Rectangle)) In finalGroups
            Dim tmpVrtPath = File.GetUniqueTempFile(".vrt")
            Dim vrtOptions As New GDALBuildVRTOptions(New String() {""})
            ' The VRT dataset stays open for the whole block because the translation reads from
            ' it.
            Using vrtDataset = Gdal.BuildVRT(tmpVrtPath, group.Select(Function(g) g.Key).ToArray(), vrtOptions, _
                Function(complete As Double, message As IntPtr, data As IntPtr) As Integer
                    Console.WriteLine((complete + current * 2) / total)
                    Return 1
                End Function, callbackData)
                ' Converts the mosaic to MBTiles; BuildTiles later reads the maxzoom metadata
                ' stored in this file.
                Dim options As New GDALTranslateOptions(New String() _
                        {"-of", "MBTILES", "GDAL_NUM_THREADS=ALL_CPUS"})
                Dim tmpMbtilesPath = File.GetUniqueTempFile(".mbtiles")
                Using mbtilesDataset = Gdal.wrapper_GDALTranslate(tmpMbtilesPath, vrtDataset, options,
                    Function(complete As Double, message As IntPtr, data As IntPtr) As Integer
                        Console.WriteLine((complete + current * 2 + 1) / total)
                        Return 1
                    End Function, callbackData)
                    Try
                        ' Requests overview factors 2 through 2^22 with average resampling,
                        ' without reporting progress. Any exception from this step is discarded,
                        ' and BuildRemainingOverviews then builds whatever levels below the lowest
                        ' stored one are still absent.
                        mbtilesDataset.BuildOverviews("average", Enumerable.Range(1, 22).Select(Function(i) _
                            Convert.ToInt32(2 ^ i)).ToArray(), _
                            Function(complete As Double, message As IntPtr, data As IntPtr) As Integer
                                Return 1
                            End Function, callbackData)
                    Catch ex As Exception

                    End Try
                End Using
                ' Runs after the Using block has disposed the GDAL dataset, so GDAL has closed the
                ' file before SQLite opens it again.
                BuildRemainingOverviews(tmpMbtilesPath)
                mbTilesFiles.Add(tmpMbtilesPath)
            End Using
            ' current counts finished groups; the progress lambdas read it when called, so they
            ' see the index of the group in progress.
            current += 1
        Next

        Return mbTilesFiles

    End Function

    ''' <summary>
    ''' Tiles one georeferenced PDF straight to a temporary MBTiles file without grouping, and
    ''' throws when the file has no projection. With current 0 and total 2, the callback maps
    ''' translation progress onto 0.5 to 1; for example, complete 0.4 prints 0.7.
    ''' </summary>
    Private Function BuildTilesWithoutVRT(inputFile As String) As String
        Dim current As Double = 0
        Dim total As Double = 2.0
        Dim callbackData = ""
        Using pdfDataset As Dataset = Gdal.Open(inputFile, Access.GA_ReadOnly)
            If String.IsNullOrEmpty(pdfDataset.GetProjection()) Then
                Throw New Exception("File is not georeferenced")
            Else
                Dim translateOptions As New GDALTranslateOptions(New String() {"-of", "MBTILES", "GDAL_NUM_THREADS=ALL_CPUS"})
                Dim tmpMBTilesPath As String = File.GetUniqueTempFile(".mbtiles")
                Using mbtilesDataset As Dataset = Gdal.wrapper_GDALTranslate(tmpMBTilesPath, pdfDataset, translateOptions, _
                        Function(complete As Double, message As IntPtr, data As IntPtr) As Integer
                            Console.WriteLine((complete + current * 2 + 1) / total)
                            Return 1
                        End Function, callbackData)
                    ' Same overview step as in BuildTilesUsingVRT: failures are discarded, and
                    ' BuildRemainingOverviews covers the levels still missing.
                    Try
                        mbtilesDataset.BuildOverviews("average", Enumerable.Range(1, 22).Select(Function(i) Convert.ToInt32(2 ^ i)).ToArray(), _
                            Function(complete As Double, message As IntPtr, data As IntPtr) As Integer
                                Return 1
                            End Function, callbackData)
                    Catch e As Exception

                    End Try
                End Using
                BuildRemainingOverviews(tmpMBTilesPath)

                Return tmpMBTilesPath
            End If
        End Using
    End Function

    ''' <summary>
    ''' Merges every tile file into the first one in place and returns its path; a single file is
    ''' returned unchanged. Later files are read in list order. Where the target has no tile at a
    ''' position, the tile is inserted as is; where it has one, the new tile is drawn over the
    ''' existing image, so non-transparent pixels of later files win. All writes share one
    ''' transaction committed at the end, so a failure rolls the target back.
    ''' </summary>
    Public Function MergeMBTiles(files As List(Of String)) As String
        If files.Count() = 1 Then
            Return files.Single()
        End If
        Dim outputFilePath = files.First()
        ' The builder is reused below for each source file. Changing its DataSource afterwards
        ' does not affect outputConnection, which was created from the string built here.
        Dim builder As New SQLiteConnectionStringBuilder()
        builder.DataSource = outputFilePath
        Using outputConnection As SQLiteConnection = New SQLiteConnection(builder.ToString())

            outputConnection.Open()
            Using transaction = outputConnection.BeginTransaction()
                ' The three commands are prepared once against the output connection and
                ' transaction, then reused for every source tile by changing only parameter
                ' values. The name Tiles matches tiles, since SQLite identifiers are
                ' case-insensitive.
                Dim selectCommand As New SQLiteCommand("SELECT tile_data " &
                                                        "FROM Tiles " &
                                                        "WHERE zoom_level=@zoom_level " &
                                                        "AND tile_row=@tile_row " &
                                                        "AND tile_column=@tile_column", outputConnection, transaction)
                Dim zoomLevel As SQLiteParameter = selectCommand.Parameters.Add("@zoom_level", DbType.Int32)
                Dim tileRow As SQLiteParameter = selectCommand.Parameters.Add("@tile_row", DbType.Int32)
                Dim tileColumn As SQLiteParameter = selectCommand.Parameters.Add("@tile_column", DbType.Int32)
                selectCommand.Prepare()

                Dim insertCommand As New SQLiteCommand("INSERT INTO Tiles(zoom_level, tile_row, tile_column, tile_data) " &
                                        "VALUES(@zoom_level, @tile_row ,@tile_column, @tile_data)", outputConnection, transaction)
                Dim zoomLevelInsert As SQLiteParameter = insertCommand.Parameters.Add("@zoom_level", DbType.Int32)
                Dim tileRowInsert As SQLiteParameter = insertCommand.Parameters.Add("@tile_row", DbType.Int32)
                Dim tileColumnInsert As SQLiteParameter = insertCommand.Parameters.Add("@tile_column", DbType.Int32)
                Dim tileDataInsert As SQLiteParameter = insertCommand.Parameters.Add("@tile_data", DbType.Binary)
                insertCommand.Prepare()

                Dim updateCommand = New SQLiteCommand("UPDATE Tiles " &
                                         "SET tile_data=@tile_data " &
                                         "WHERE " &
                                         " zoom_level=@zoom_level " &
                                         "AND tile_row=@tile_row " &
                                         "AND tile_column=@tile_column", outputConnection, transaction)
                Dim zoomLevelUpdate As SQLiteParameter = updateCommand.Parameters.Add("@zoom_level", DbType.Int32)
                Dim tileRowUpdate As SQLiteParameter = updateCommand.Parameters.Add("@tile_row", DbType.Int32)
                Dim tileColumnUpdate As SQLiteParameter = updateCommand.Parameters.Add("@tile_column", DbType.Int32)
                Dim tileDataUpdate As SQLiteParameter = updateCommand.Parameters.Add("@tile_data", DbType.Binary)
                updateCommand.Prepare()

                For Each file As String In files.Skip(1)
                    builder.DataSource = file
                    Using tilesConnection As SQLiteConnection = New SQLiteConnection(builder.ToString())
                        tilesConnection.Open()
                        ' Source files are read on their own connections outside the transaction;
                        ' only the target is written.
                        Using sourceTilesCommand As New SQLiteCommand("SELECT * FROM Tiles", tilesConnection)
                            Using sourceTilesReader As SQLiteDataReader = sourceTilesCommand.ExecuteReader()
                                While sourceTilesReader.Read()
                                    Dim sourceZoomLevel As Integer = sourceTilesReader("zoom_level")
                                    Dim sourceTileRow As Integer = sourceTilesReader("tile_row")
                                    Dim sourceTileColumn As Integer = sourceTilesReader("tile_column")
                                    Dim tileData As Byte() = sourceTilesReader("tile_data")

                                    zoomLevel.Value = sourceZoomLevel
                                    tileRow.Value = sourceTileRow
                                    tileColumn.Value = sourceTileColumn

                                    Using reader As SQLiteDataReader = selectCommand.ExecuteReader()
                                        ' A row at the same zoom, row and column means both files
                                        ' cover this tile. The composite keeps the existing pixels
                                        ' wherever the new tile is transparent.
                                        If reader.Read() Then
                                            Dim existingTileData As Byte() = reader("tile_data")
                                            Dim existingTileBitmap As Bitmap
                                            existingTileBitmap = New Bitmap(New MemoryStream(existingTileData))
                                            Dim newTileBitmap As Bitmap
                                            newTileBitmap = New Bitmap(New MemoryStream(tileData))
                                            Using g As Graphics = Graphics.FromImage(existingTileBitmap)
                                                ' The new tile is drawn at its own pixel size from
                                                ' the origin, so tiles of equal size overlay pixel
                                                ' for pixel.
                                                g.DrawImage(newTileBitmap, New Rectangle(0, 0, newTileBitmap.Width, newTileBitmap.Height))
                                            End Using
                                            zoomLevelUpdate.Value = sourceZoomLevel
                                            tileRowUpdate.Value = sourceTileRow
                                            tileColumnUpdate.Value = sourceTileColumn
                                            ' The composite is re-encoded as PNG, whatever format
                                            ' was stored before.
                                            tileDataUpdate.Value = BitmapToBlob(existingTileBitmap)
                                            updateCommand.ExecuteNonQuery()
                                        Else
                                            zoomLevelInsert.Value = sourceZoomLevel
                                            tileRowInsert.Value = sourceTileRow
                                            tileColumnInsert.Value = sourceTileColumn
                                            ' Tiles with no counterpart are copied byte for byte
                                            ' without decoding.
                                            tileDataInsert.Value = tileData

                                            insertCommand.ExecuteNonQuery()
                                        End If
                                    End Using
                                End While
                            End Using
                        End Using
                    End Using
                Next
                transaction.Commit()
            End Using
        End Using
        Return outputFilePath
    End Function

    ''' <summary>
    ''' Fills zoom levels below the lowest stored one, down to level 0, by halving. Each parent tile
    ''' is a 256 by 256 image made from up to four children at the next level, each scaled into a
    ''' 128 by 128 quadrant. Levels are built in descending order because each pass reads the level
    ''' written by the previous one. Inserts run without an explicit transaction, so each is
    ''' committed on its own, and a lowest level of 0 makes the loop run zero times.
    ''' </summary>
    Public Sub BuildRemainingOverviews(path As String)
        Dim builder As New SQLiteConnectionStringBuilder()
        builder.DataSource = path
        Using cn As SQLiteConnection = New SQLiteConnection(builder.ToString())
            cn.Open()
            Dim minZoom As Integer
            Using minZoomCommand As New SQLiteCommand("SELECT min(zoom_level) from tiles", cn)
                Using reader As SQLiteDataReader = minZoomCommand.ExecuteReader()
                    If Not reader.Read() Then
                        Return
                    End If
                    minZoom = reader(0)
                End Using
            End Using
            For z As Integer = minZoom - 1 To 0 Step -1
                Dim tiles As New List(Of Tile)
                Using selectCommand As New SQLiteCommand(
                    $"SELECT tile_column, tile_row, tile_data from tiles WHERE zoom_level = {z + 1}", cn)
                    Using reader As SQLiteDataReader = selectCommand.ExecuteReader()
                        While reader.Read()
                            Dim tileData As Byte() = reader("tile_data")
                            Dim bitmap As Bitmap
                            bitmap = New Bitmap(New MemoryStream(tileData))
                            Dim row As Object = reader("tile_row")
                            Dim col As Object = reader("tile_column")
                            tiles.Add(New Tile(row, col, bitmap))
                        End While
                    End Using
                End Using
                Dim parentTiles As New List(Of ParentTile)()
                For Each tile As Tile In tiles
                    ' A child at row r and column c belongs to the parent at floor(r/2),
                    ' floor(c/2); for example, row 5, column 6 maps to parent row 2, column 3.
                    Dim parentTileRow As Integer = Math.Floor(tile.Row / 2)
                    Dim parentTileCol As Double = Math.Floor(tile.Col / 2)
                    ' Parents are looked up by linear search and created the first time a child
                    ' names them; Single then fetches the unique match.
                    If Not parentTiles.Any(Function(p) p.Row = parentTileRow AndAlso p.Col = parentTileCol) Then
                        parentTiles.Add(New ParentTile(parentTileRow, parentTileCol))
                    End If
                    Dim parentTile = parentTiles.Single(Function(p) p.Row = parentTileRow AndAlso p.Col = parentTileCol)
                    parentTile.ChildTiles.Add(tile)
                Next
                For Each parentTile As ParentTile In parentTiles
                    ' A new Bitmap starts fully transparent, so quadrants whose child tile is
                    ' absent stay transparent.
                    Dim bitmap = New System.Drawing.Bitmap(256, 256)
                    Using graphics As Graphics = Graphics.FromImage(bitmap)
                        For Each tile As Tile In parentTile.ChildTiles
                            Dim x = 0
                            ' MBTiles numbers rows from the bottom, so the odd row of a pair is
                            ' the northern child and goes in the top half (y 0); odd columns go
                            ' right. Example: row 5, column 6 is drawn at x 0, y 0.
                            If tile.Col Mod 2 <> 0 Then x = 128
                            Dim y = 128
                            If tile.Row Mod 2 <> 0 Then y = 0
                            graphics.DrawImage(tile.Bitmap, New Rectangle(x, y, 128, 128))
                        Next
                    End Using
                    Using InsertCommand As New SQLiteCommand("INSERT INTO tiles (zoom_level, tile_column, tile_row, tile_data) VALUES (@zoom_level, @tile_column, @tile_row, @tile_data) ", cn)
                        InsertCommand.Parameters.AddWithValue("@zoom_level", z)
                        InsertCommand.Parameters.AddWithValue("@tile_column", parentTile.Col)
                        InsertCommand.Parameters.AddWithValue("@tile_row", parentTile.Row)
                        InsertCommand.Parameters.AddWithValue("@tile_data", BitmapToBlob(bitmap))
                        InsertCommand.ExecuteNonQuery()
                    End Using
                Next

            Next
        End Using
    End Sub

    ''' <summary>
    ''' Adds zoom levels above the file's highest stored level, up to maxZoom, by upsampling. Each
    ''' tile at level z yields four tiles at z+1, each made by stretching one 128 by 128 quadrant of
    ''' the parent to 256 by 256. Levels are produced in ascending order inside one transaction, and
    ''' each pass reads the level inserted by the previous pass. If the stored maximum already
    ''' reaches maxZoom, the loop body never runs.
    ''' </summary>
    Public Sub BuildMissingZoomLevels(path As String, maxZoom As Integer)
        Dim builder As New SQLiteConnectionStringBuilder()
        builder.DataSource = path
        Using cn As SQLiteConnection = New SQLiteConnection(builder.ToString())
            cn.Open()
            Dim storedMaxZoom As Integer
            Using maxZoomCommand As New SQLiteCommand("SELECT max(zoom_level) from tiles", cn)
                Using reader As SQLiteDataReader = maxZoomCommand.ExecuteReader()
                    If Not reader.Read() Then
                        Return
                    End If
                    storedMaxZoom = reader(0)
                End Using
            End Using
            Using transaction = cn.BeginTransaction()
                Using insertCommand As New SQLiteCommand("INSERT INTO tiles (zoom_level, tile_column, tile_row, tile_data) VALUES (@zoom_level, @tile_column, @tile_row, @tile_data) ", cn)
                    Dim zoomLevel As SQLiteParameter = insertCommand.Parameters.Add("@zoom_level", DbType.Int32)
                    Dim tileColumn As SQLiteParameter = insertCommand.Parameters.Add("@tile_column", DbType.Int32)
                    Dim tileRow As SQLiteParameter = insertCommand.Parameters.Add("@tile_row", DbType.Int32)
                    Dim tileData As SQLiteParameter = insertCommand.Parameters.Add("@tile_data", DbType.Binary)
                    insertCommand.Prepare()

                    For z As Integer = storedMaxZoom To maxZoom - 1
                        zoomLevel.Value = z + 1
                        Using selectCommand As New SQLiteCommand(
                            $"SELECT tile_column, tile_row, tile_data from tiles WHERE zoom_level = {z}", cn, transaction)
                            Using reader As SQLiteDataReader = selectCommand.ExecuteReader()
                                While reader.Read()
                                    Dim tileDatavalue As Byte() = reader("tile_data")
                                    Dim innerBitmap As Bitmap
                                    innerBitmap = New Bitmap(New MemoryStream(tileDatavalue))
                                    Dim row As Object = reader("tile_row")
                                    Dim col As Object = reader("tile_column")
                                    ' Each pair is the (row offset, column offset) of a child
                                    ' relative to twice the parent position.
                                    Dim children(3) As ValueTuple(Of Integer, Integer)
                                    children(0) = New ValueTuple(Of Integer, Integer)(0, 0)
                                    children(1) = New ValueTuple(Of Integer, Integer)(1, 0)
                                    children(2) = New ValueTuple(Of Integer, Integer)(0, 1)
                                    children(3) = New ValueTuple(Of Integer, Integer)(1, 1)
                                    For Each child In children
                                        ' The child column is col * 2 + column offset and the
                                        ' child row is row * 2 + row offset; parent column 3, row
                                        ' 4 with pair (1, 0) gives column 6, row 9.
                                        tileColumn.Value = col * 2 + child.Item2
                                        tileRow.Value = row * 2 + child.Item1
                                        Using bitmap = New System.Drawing.Bitmap(256, 256)
                                            Using graphics As Graphics = Graphics.FromImage(bitmap)
                                                ' The source quadrant follows the row order used in
                                                ' BuildRemainingOverviews: row offset 1 is the upper
                                                ' half (y 0) and column offset 1 the right half, so
                                                ' pair (1, 0) crops x 0, y 0.
                                                Dim x = 0
                                                If child.Item2 = 1 Then x = 128
                                                Dim y = 128
                                                If child.Item1 = 1 Then y = 0
                                                ' This overload takes destination and source
                                                ' rectangles in pixels and stretches the 128 by 128
                                                ' crop over the whole 256 by 256 child, doubling
                                                ' each pixel in both directions.
                                                graphics.DrawImage(innerBitmap, New Rectangle(0, 0, 256, 256), New Rectangle(x, y, 128, 128), GraphicsUnit.Pixel)
                                            End Using
                                            tileData.Value = BitmapToBlob(bitmap)
                                            insertCommand.ExecuteNonQuery()
                                        End Using
                                    Next
                                End While
                            End Using
                        End Using
                    Next
                End Using
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Encodes a bitmap as PNG bytes for a tiles blob column, so every tile this module creates or
    ''' composites is stored as PNG.
    ''' </summary>
    Public Function BitmapToBlob(bitmap As Bitmap) As Byte()
        Using stream = New MemoryStream()
            bitmap.Save(stream, ImageFormat.Png)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Decoded tile at a child level, with the row and column it had there; used only while
    ''' building the next lower zoom level.
    ''' </summary>
    Private Class Tile
        Sub New(row As Integer, col As Integer, bitmap As Bitmap)
            Me.Row = row
            Me.Col = col
            Me.Bitmap = bitmap
        End Sub

        Public ReadOnly Property Row As Integer

        Public ReadOnly Property Col As Integer

        Public ReadOnly Property Bitmap As Bitmap
    End Class

    ''' <summary>
    ''' Parent position one level down that collects the up to four Tile objects whose halved row
    ''' and column equal it; ChildTiles is created with each instance.
    ''' </summary>
    Private Class ParentTile
        Sub New(row As Integer, col As Integer)
            Me.Row = row
            Me.Col = col
        End Sub

        Public ReadOnly Property Row As Integer

        Public ReadOnly Property Col As Integer

        Public ReadOnly Property ChildTiles() As New List(Of Tile)()
    End Class

End Module
