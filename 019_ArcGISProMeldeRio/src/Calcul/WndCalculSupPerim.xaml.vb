Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Editing
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace Calcul
''' <summary>
''' Area, perimeter and length into fields: for each chosen layer, the area (hectares) and the
''' perimeter of its polygons, or the length of its lines (metres), written into the fields the
''' configuration names (added to the layer when missing), for all its features or its selection.
''' </summary>
Public Class WndCalculSupPerim
    Inherits WpfHelpers.LayerWindow

    ''' <summary>
    ''' Each reload rebuilds this list with one entry for every polygon or line layer of the map.
    ''' The list box shows this same instance.
    ''' </summary>
    Public ReadOnly Property Layers As New List(Of CalculLayer)

    Protected Overrides Function ReloadLayers() As Task
        Layers.Clear()
        For Each layer In MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryAny)
            ' Points, multipoints and all other shape types are left out.
            If layer.ShapeType <> esriGeometryType.esriGeometryPolygon AndAlso layer.ShapeType <> esriGeometryType.esriGeometryPolyline Then Continue For
            Dim isPolygon = layer.ShapeType = esriGeometryType.esriGeometryPolygon
            ' Field names are read from the settings on every reload, so changes made in the list
            ' before a reload are lost along with the old entries.
            Layers.Add(New CalculLayer(layer, False, False, isPolygon) With {.AreaField = My.Settings.FieldArea, .PerimField = My.Settings.FieldPerimeter, .LengthField = My.Settings.FieldLength})
        Next
        ' Clearing the source first makes the list box show the refilled list. Handing it the same
        ' List instance again would not refresh it, because a List raises no change events.
        lstLayers.ItemsSource = Nothing
        lstLayers.ItemsSource = Layers
        Return Task.CompletedTask
    End Function

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    ''' <summary>Runs the job with the window's choices; the outcome is told to the user.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            ' Area counts only on polygons, so a line layer with only the area option ticked is
            ' not chosen. The perimeter option alone selects a layer of either kind.
            Dim chosen = Layers.Where(Function(l) (l.IsPolygon AndAlso l.Superficie) OrElse l.Perimetre).ToList()
            If chosen.Count = 0 Then Throw New ApplicationException(My.Resources.VousDevezSpécifierAuMoinsUneCoucheÀCalculer)
            IsEnabled = False
            For Each entry In chosen
                ' Layers are measured one after another, and an exception from one stops the loop,
                ' leaving the later layers untouched. IsChecked is nullable, so "= True" turns an
                ' undetermined box into False.
                Await CalculateAsync(entry, chkSelection.IsChecked = True)
            Next
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

    ''' <summary>Adds the missing fields, then writes each feature's measures, rounded to the fields' decimals.</summary>
    Public Shared Async Function CalculateAsync(entry As CalculLayer, useSelection As Boolean) As Task
        Dim layer = entry.FeatureLayer
        Dim area = entry.IsPolygon AndAlso entry.Superficie
        ' For lines, the perimeter option stands for length, with its own field, width and
        ' decimals.
        Dim lengthField = If(entry.IsPolygon, entry.PerimField, entry.LengthField)
        Dim lengthDecimals = If(entry.IsPolygon, My.Settings.FieldPerimeterPreci, My.Settings.FieldLengthPreci)
        Dim fields As New List(Of FeatureClassFieldPairing)
        If area Then fields.Add(New FeatureClassFieldPairing(FieldType.Double, entry.AreaField, My.Settings.FieldAreaLen, My.Settings.FieldAreaPreci))
        If entry.Perimetre Then fields.Add(New FeatureClassFieldPairing(FieldType.Double, lengthField, If(entry.IsPolygon, My.Settings.FieldPerimeterLen, My.Settings.FieldLengthLen), lengthDecimals))
        ' The measures go into the fields of the configured names.
        fields.ForEach(Sub(f) f.SetOutputFieldName(f.InputFieldName))
        Await FeatureClassHelper.FeatureClassHelper.AddFieldsToFeatureClass(fields, layer)

        ' Features are read and edited on the queued task thread. The lambda returns Nothing on
        ' success or the error text on failure.
        Dim failure = Await QueuedTask.Run(Function()
                                               ' One edit operation holds every feature of the
                                               ' layer, so the layer's changes form a single undo
                                               ' step. The modal failure message is turned off
                                               ' because the error is thrown to the caller instead.
                                               Dim edit As New EditOperation With {.Name = My.Resources.CalculerSuperficieEtLongueur, .ShowModalMessageAfterFailure = False}
                                               Using cursor = If(useSelection, layer.GetSelection().Search(), layer.GetTable().Search())
                                                   While cursor.MoveNext()
                                                       Dim feature = CType(cursor.Current, Feature)
                                                       Dim shape = feature.GetShape()
                                                       ' Features without a geometry are skipped and keep
                                                       ' their old values.
                                                       If shape Is Nothing Then Continue While
                                                       ' Area in square units of the spatial reference,
                                                       ' divided by 10 000, gives hectares when the units
                                                       ' are metres: 25 000 m² becomes 2.5 ha.
                                                       If area Then edit.Modify(feature, entry.AreaField, Math.Round(GeometryEngine.Instance.Area(shape) / 10000, My.Settings.FieldAreaPreci))
                                                       If entry.Perimetre Then edit.Modify(feature, lengthField, Math.Round(GeometryEngine.Instance.Length(shape), lengthDecimals))
                                                   End While
                                               End Using
                                               ' An empty operation (no feature, or none with a
                                               ' shape) is not executed and counts as success. A
                                               ' failed Execute returns its ErrorMessage.
                                               Return If(edit.IsEmpty OrElse edit.Execute(), Nothing, edit.ErrorMessage)
                                           End Function)
        ' The message starts with the layer name on its own line.
        If failure IsNot Nothing Then Throw New ApplicationException(layer.Name & vbNewLine & failure)
    End Function

End Class
End Namespace
