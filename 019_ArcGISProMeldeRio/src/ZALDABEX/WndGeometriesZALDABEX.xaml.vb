Imports System.Windows
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace ZALDABEX
''' <summary>
''' Geometry checks of a line or polygon layer: minimum interior angle, features too close to one
''' another, parts of one feature too close to each other. The errors are listed in the window and,
''' when asked, drawn on the map.
''' </summary>
Public Class WndGeometriesZALDABEX
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        cboLayer.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryAny).
            Where(Function(l) l.ShapeType = esriGeometryType.esriGeometryPolygon OrElse l.ShapeType = esriGeometryType.esriGeometryPolyline).ToList()
        If cboLayer.SelectedItem Is Nothing Then cboLayer.SelectedIndex = 0
        Return Task.CompletedTask
    End Function

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    Private Shared Function Number(box As Controls.TextBox) As Double
        Dim value = ParseNumber(box)
        If value < 0 Then Throw New ApplicationException(My.Resources.ParamètresGéométriquesDesTraitements & " : " & box.Text)
        Return value
    End Function

    ''' <summary>Runs the chosen checks in turn and lists what each found.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            Dim layer = TryCast(cboLayer.SelectedItem, FeatureLayer)
            If layer Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezChoisirUneCouchePourEffectuerLeTraitement)
            Dim small = Number(txtSmall)
            Dim graphics = chkGraphics.IsChecked = True
            Dim checks As New List(Of IRATFTask)
            If chkAngle.IsChecked = True Then checks.Add(New AngleInterneTask(layer, Number(txtAngle), small, graphics, Me))
            If chkInter.IsChecked = True Then checks.Add(New ProximiteInterGeometrieTask(layer, Number(txtInter), small, graphics, Me))
            If chkIntra.IsChecked = True Then checks.Add(New ProximiteIntraGeometrieTask(layer, Number(txtIntra), small, graphics, Me))
            If checks.Count = 0 Then Throw New ApplicationException(My.Resources.VousDevezChoisirUneOptionPourLaCoucheRésultat)
            IsEnabled = False
            txtResults.Text = ""
            For Each check In checks
                Await CType(check, Processing.ProcessingTask).Execute()
                txtResults.Text &= check.Messages & vbNewLine
            Next
        End Function)
    End Function

End Class
End Namespace
