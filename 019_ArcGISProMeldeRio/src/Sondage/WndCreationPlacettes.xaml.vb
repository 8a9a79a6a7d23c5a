Imports System.Windows
Imports System.Windows.Controls
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace Sondage
''' <summary>
''' Sample plots: points on a grid in each stand polygon (a fixed grid, or the grid that gives a
''' number of plots in each stand), numbered, written into a point layer of the map; the grid can
''' be drawn as graphics.
''' </summary>
Public Class WndCreationPlacettes
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        cboPeuplements.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryPolygon)
        cboOutput.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryPoint)
        If cboPeuplements.SelectedItem Is Nothing Then cboPeuplements.SelectedIndex = 0
        If cboOutput.SelectedItem Is Nothing Then cboOutput.SelectedIndex = 0
        Return Task.CompletedTask
    End Function

    ''' <summary>The grouping fields are those of the stand layer, or none.</summary>
    Private Sub cboPeuplements_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPeuplements.SelectionChanged
        Dim fields As New List(Of String) From {""}
        Dim layer = TryCast(cboPeuplements.SelectedItem, FeatureLayer)
        If layer IsNot Nothing Then
            fields.AddRange(layer.GetTable().GetDefinition().GetFields().
                            Where(Function(f) f.FieldType <> FieldType.Geometry AndAlso f.FieldType <> FieldType.OID).Select(Function(f) f.Name))
        End If
        cboGroupBy.ItemsSource = fields
        cboGroupBy.SelectedIndex = 0
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    Private Shared Function Number(box As TextBox) As Double
        Dim value As Double
        If Not Double.TryParse(box.Text, value) Then Throw New ApplicationException(My.Resources.ParamètresGéométriquesDesTraitements & " : " & box.Text)
        Return value
    End Function

    ''' <summary>The task's parameters from the window's choices.</summary>
    Private Function BuildParameters(peuplements As FeatureLayer) As PlanSondageTaskParameters
        Dim useSelection = chkSelection.IsChecked = True
        Dim parameters As PlanSondageTaskParameters
        If radNbPlacettes.IsChecked = True Then
            Dim target = CInt(Number(txtNbPlacettes))
            If target <= 0 Then Throw New ApplicationException(My.Resources.NbPlacettesParPolygone & " : " & txtNbPlacettes.Text)
            parameters = New NbPlacettePlanSondageTaskParameters(peuplements, useSelection, target)
        Else
            Dim gridX = Number(txtGridX)
            Dim gridY = Number(txtGridY)
            If gridX <= 0 OrElse gridY <= 0 Then Throw New ApplicationException(My.Resources.ParamètresGéométriquesDesTraitements & " : " & txtGridX.Text & " " & txtGridY.Text)
            parameters = New GridSizePlanSondageTaskParameters(peuplements, useSelection, gridX, gridY)
        End If
        parameters.GroupByPeuplementFieldName = If(CStr(cboGroupBy.SelectedItem), "")
        parameters.Angle = Number(txtAngle)
        parameters.BufferWidth = Number(txtBuffer)
        parameters.MinimumPolygonArea = Number(txtMinArea)
        parameters.MinimumGridSize = Number(txtMinGrid)
        parameters.FormatPE = chkFormatPE.IsChecked = True
        parameters.NumerotationType = If(chkBidirectional.IsChecked = True, SondageManager.NumerotationType.BiDirectionnelle, SondageManager.NumerotationType.UniDirectionnelle)
        parameters.NumerotationDirection = If(chkNordSud.IsChecked = True, SondageManager.NumerotationDirection.NordSud, SondageManager.NumerotationDirection.OuestEst)
        Return parameters
    End Function

    ''' <summary>Runs the job with the window's choices; the outcome is told to the user.</summary>
    Public Async Function RunAsync() As Task
        Try
            Dim peuplements = TryCast(cboPeuplements.SelectedItem, FeatureLayer)
            Dim output = TryCast(cboOutput.SelectedItem, FeatureLayer)
            If peuplements Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezAvoirAuMoinsUneCoucheDePolygonesDansLaCartePourUtiliserCetOutil)
            If output Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDeLaCoucheRésultat)
            Dim parameters = BuildParameters(peuplements)
            IsEnabled = False
            Dim plan As New PlanSondageTask(parameters, output, Me, MapView.Active.Map)
            Await plan.Execute()
            If chkGrid.IsChecked = True Then Await New GenerateGraphicGridTask(plan, Me).Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title)
        Catch ex As OperationCanceledException
            MessageBox.Show(Me, My.Resources.OpérationInterrompue, Title)
        Catch ex As Exception
            Exceptions.WndUnexpectedException.Show(ex, Me, Nothing)
        Finally
            IsEnabled = True
        End Try
    End Function

End Class
End Namespace
