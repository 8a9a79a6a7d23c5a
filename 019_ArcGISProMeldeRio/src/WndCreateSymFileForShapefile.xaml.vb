Imports System.Windows
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FileHelper
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports System.Collections.ObjectModel
Imports LanviNia
Imports File = ArcGISPro_MeldeRio.FileHelper.File

Public Class WndCreateSymFileForShapefile
    Implements System.ComponentModel.INotifyPropertyChanged

    Public ReadOnly Property ListOfLayers As New ObservableCollection(Of AndroidLayer)
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public ReadOnly Property AppTheme As ApplicationTheme
        Get
            Return FrameworkApplication.ApplicationTheme
        End Get
    End Property

    ''' <summary>Constructeur de la classe WndCreateSymFileForShapefile</summary>
    Public Sub New()

        Me.InitializeComponent()
        Me.DataContext = Me
        'Populate list of layers
        For Each layer As FeatureLayer In MapView.Active.Map.GetLayersAsFlattenedList().OfType(Of FeatureLayer)()
            If layer.URI.EndsWith(".shp") Then
                Dim shapefileLayer = New AndroidLayer(layer.IsVisible, layer, False, False)
                ' Any property change on an item recomputes the header's three-state value.
                AddHandler shapefileLayer.PropertyChanged, Sub() UpdateHeaderCheckBox()
                ListOfLayers.Add(shapefileLayer)
            End If
        Next
    End Sub

    Private Sub UpdateHeaderCheckBox()

        ' With an empty list, All returns True here, so the header shows as checked.
        If ListOfLayers.All(Function(androidLayer) androidLayer.IsExported) Then
            Me.ChkExportHeader.IsChecked = True
        ElseIf ListOfLayers.All(Function(androidLayer) Not androidLayer.IsExported) Then
            Me.ChkExportHeader.IsChecked = False
        Else
            ' Nothing puts the header in its indeterminate state when only some layers are ticked.
            Me.ChkExportHeader.IsChecked = Nothing
        End If
    End Sub


    Private Sub ChkExportHeader_Click(sender As Object, e As RoutedEventArgs) Handles ChkExportHeader.Click

        ' An indeterminate header reads as False, so a click from that state unticks every layer.
        Dim newSelectionState As Boolean = Me.ChkExportHeader.IsChecked.GetValueOrDefault()
        For Each layer In Me.ListOfLayers
            layer.IsExported = newSelectionState
        Next
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click

        Me.Close()
    End Sub


    Private Sub CustomProWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' Runs once the window is shown, so the header matches the initial IsExported values.
        UpdateHeaderCheckBox()
        'Default values for interface
        Me.TxtOutputPath.Text = If(My.Settings.LastSymOutputPath <> "", File.GetUniqueOutputPath(My.Settings.LastSymOutputPath), "")

    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click

        ' An invalid license ends the click silently, before any validation or file writing.
        If LicenseManager.Instance("MeldeRioPro").ValidateLicense = False Then Return
        Try
            Me.Validate()

            ' Blocks further clicks while files are written. The Finally block turns the window
            ' back on after any outcome.
            Me.IsEnabled = False

            Dim outputFolder As String = Me.TxtOutputPath.Text
            ' ApplicationException is caught below and its message is shown as an information box.
            If Not IO.Directory.Exists(outputFolder) Then Throw New ApplicationException(My.Resources.ImpossibleDeTrouverLeRépertoirePourLeRésultat & vbNewLine & outputFolder)
            For Each shapefileLayer In ListOfLayers.Where(Function(l) l.IsExported)
                ' The selection option applies to every exported layer alike.
                WriteSymFile(shapefileLayer.FeatureLayer, outputFolder, chkUseSelection.IsChecked = True)
            Next

            MessageBox.Show(Me, "Opération terminée.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            ' Reached only when every file was written, so a failed run keeps the previous folder.
            My.Settings.LastSymOutputPath = Me.TxtOutputPath.Text
            Me.Close()

        Catch ex As OperationCanceledException
            MessageBox.Show(Me, "Opération interrompue.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            Exceptions.WndUnexpectedException.Show(ex, Me)
        Finally
            Me.IsEnabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Writes the symbology of a shapefile's layer as its .sym file (the shapefile's name) in the
    ''' folder: the layer's renderer as JSON (unique values of one field, or one symbol), each symbol
    ''' a simple marker, line or fill symbol with its RGBA colour. With useSelection, only the values
    ''' found in the selected features are written. Returns the file's path.
    ''' </summary>
    Public Shared Function WriteSymFile(layer As FeatureLayer, outputFolder As String, useSelection As Boolean) As String
        Dim renderer = layer.GetRenderer()
        Dim sym As New JsonUniqueValueRenderer With {.fieldDelimiter = ","}
        ' Polygons map to the fill type, polylines to the line type, and every other shape type to
        ' the marker type.
        sym.type = If(layer.ShapeType = esriGeometryType.esriGeometryPolygon, "esriSFS", If(layer.ShapeType = esriGeometryType.esriGeometryPolyline, "esriSLS", "esriSMS"))
        If TypeOf renderer Is CIMUniqueValueRenderer Then
            Dim uniqueValues = CType(renderer, CIMUniqueValueRenderer)
            sym.field1 = uniqueValues.Fields.FirstOrDefault()
            sym.defaultLabel = uniqueValues.DefaultLabel
            sym.defaultSymbol = ToJsonSymbol(uniqueValues.DefaultSymbol?.Symbol)
            ' Stays Nothing unless filtering by selection, which means every class value is
            ' written.
            Dim present As HashSet(Of String) = Nothing
            If useSelection AndAlso sym.field1 IsNot Nothing Then
                present = New HashSet(Of String)
                Using cursor = layer.GetSelection().Search()
                    While cursor.MoveNext()
                        ' Only field1 is read, in invariant culture, so a number is written the
                        ' same way whatever the user's locale is.
                        present.Add(Convert.ToString(cursor.Current(sym.field1), Globalization.CultureInfo.InvariantCulture))
                    End While
                End Using
            End If
            For Each valueClass In uniqueValues.Groups.SelectMany(Function(g) g.Classes)
                For Each value In valueClass.Values.Select(Function(v) String.Join(sym.fieldDelimiter, v.FieldValues))
                    ' If the selection is empty, present is empty too, so no value infos are
                    ' written and only the default symbol remains.
                    If present IsNot Nothing AndAlso Not present.Contains(value) Then Continue For
                    ' A class with several values gives one entry per value, each with the class's
                    ' label and symbol.
                    sym.uniqueValueInfos.Add(New JsonUniqueValueInfo With {.value = value, .label = valueClass.Label, .description = "", .symbol = ToJsonSymbol(valueClass.Symbol?.Symbol)})
                Next
            Next
        ElseIf TypeOf renderer Is CIMSimpleRenderer Then
            sym.defaultLabel = CType(renderer, CIMSimpleRenderer).Label
            sym.defaultSymbol = ToJsonSymbol(CType(renderer, CIMSimpleRenderer).Symbol?.Symbol)
        End If
        ' For example, a layer whose URI ends in roads.shp gives roads.sym in the output folder.
        ' WriteAllText replaces any existing file of that name.
        Dim path = IO.Path.Combine(outputFolder, IO.Path.GetFileNameWithoutExtension(layer.URI) & ".sym")
        IO.File.WriteAllText(path, Newtonsoft.Json.JsonConvert.SerializeObject(sym, Newtonsoft.Json.Formatting.Indented))
        Return path
    End Function

    ''' <summary>A host symbol as a simple marker, line or fill symbol (a fill's outline as its line); Nothing for none.</summary>
    Private Shared Function ToJsonSymbol(symbol As CIMSymbol) As JsonSymbol
        ' A Nothing or non-multilayer symbol gives an empty layer array, so each lookup below
        ' yields Nothing.
        Dim layers = If(TryCast(symbol, CIMMultiLayerSymbol)?.SymbolLayers, New CIMSymbolLayer() {})
        Dim stroke = layers.OfType(Of CIMStroke).FirstOrDefault()
        ' Only the first stroke is used, drawn solid. It serves as the line symbol and as a
        ' polygon's outline.
        Dim line = If(stroke Is Nothing, Nothing, New JsonSimpleLineSymbol With {.style = "esriSLSSolid", .color = Rgba(stroke.Color), .width = CSng(stroke.Width)})
        If TypeOf symbol Is CIMPointSymbol Then
            Dim marker = layers.OfType(Of CIMMarker).FirstOrDefault()
            ' With no marker layer, the colour is (0, 0, 0, 0) and the size is 0. The style is
            ' always a circle.
            Return New JsonSimpleMarkerSymbol With {.style = "esriSMSCircle", .color = Rgba(marker?.Color), .size = CInt(If(marker?.Size, 0))}
        ElseIf TypeOf symbol Is CIMLineSymbol Then
            ' A line symbol without a stroke layer returns Nothing.
            Return line
        ElseIf TypeOf symbol Is CIMPolygonSymbol Then
            Dim fill = layers.OfType(Of CIMFill).FirstOrDefault()
            ' A fill with no colour gets the null style, so only its outline draws.
            Return New JsonSimpleFillSymbol With {.style = If(fill?.Color Is Nothing, "esriSFSNull", "esriSFSSolid"), .color = Rgba(fill?.Color), .outline = line}
        End If
        ' Reached for Nothing, text or other symbol types.
        Return Nothing
    End Function

    ''' <summary>(R, G, B, A) from 0 to 255; no colour gives (0, 0, 0, 0).</summary>
    Private Shared Function Rgba(color As CIMColor) As Integer()
        Dim rgb = TryCast(color, CIMRGBColor)
        If rgb Is Nothing Then Return New Integer() {0, 0, 0, 0}
        ' Alpha is scaled from 0 to 100 into 0 to 255. For example, alpha 50 gives 127.5, which
        ' Math.Round rounds to even as 128.
        Return New Integer() {CInt(rgb.R), CInt(rgb.G), CInt(rgb.B), CInt(Math.Round(rgb.Alpha * 255 / 100))}
    End Function

    Private Function Validate() As Task

        'Check that there are layer to export
        If Not Me.ListOfLayers.Any(Function(Shapefile) Shapefile.IsExported = True) Then
            Throw New ApplicationException("Vous devez spécifier au moins une couche à exporter.")
        End If

    End Function
End Class
