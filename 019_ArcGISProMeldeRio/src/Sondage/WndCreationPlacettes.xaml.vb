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

    ''' <summary>
    ''' Stands come from the map's polygon layers and the output from its point layers. After the
    ''' lists are refilled, the first entry is picked only when no item is selected.
    ''' </summary>
    Protected Overrides Function ReloadLayers() As Task
        cboPeuplements.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryPolygon)
        cboOutput.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryPoint)
        If cboPeuplements.SelectedItem Is Nothing Then cboPeuplements.SelectedIndex = 0
        If cboOutput.SelectedItem Is Nothing Then cboOutput.SelectedIndex = 0
        Return Task.CompletedTask
    End Function

    ''' <summary>The grouping fields are those of the stand layer, or none.</summary>
    Private Sub cboPeuplements_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPeuplements.SelectionChanged
        ' TryCast yields Nothing when the selected item is not a feature layer. The grouping
        ' choice goes back to the first entry whenever the stand layer changes, since a field of
        ' the previous layer may not exist in the new one.
        cboGroupBy.ItemsSource = AttributeFieldChoices(TryCast(cboPeuplements.SelectedItem, FeatureLayer))
        cboGroupBy.SelectedIndex = 0
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    ''' <summary>The task's parameters from the window's choices.</summary>
    Private Function BuildParameters(peuplements As FeatureLayer) As PlanSondageTaskParameters
        ' IsChecked is a nullable Boolean. An unset box compares as Nothing, which If treats as
        ' false, so the fixed grid is used unless the plot-count option is checked.
        Dim useSelection = chkSelection.IsChecked = True
        Dim parameters As PlanSondageTaskParameters
        If radNbPlacettes.IsChecked = True Then
            ' CInt rounds to the nearest whole number, with halves going to even: 0.4 gives 0 and
            ' 2.5 gives 2, so an entry under one half is refused by the next check.
            Dim target = CInt(ParseNumber(txtNbPlacettes))
            If target <= 0 Then Throw New ApplicationException(My.Resources.NbPlacettesParPolygone & " : " & txtNbPlacettes.Text)
            parameters = New NbPlacettePlanSondageTaskParameters(peuplements, useSelection, target)
        Else
            Dim gridX = ParseNumber(txtGridX)
            Dim gridY = ParseNumber(txtGridY)
            ' Both cell sides must be strictly positive, and the message quotes the two entries as
            ' typed.
            If gridX <= 0 OrElse gridY <= 0 Then Throw New ApplicationException(My.Resources.ParamètresGéométriquesDesTraitements & " : " & txtGridX.Text & " " & txtGridY.Text)
            parameters = New GridSizePlanSondageTaskParameters(peuplements, useSelection, gridX, gridY)
        End If
        ' CStr of no selection is Nothing, so the task gets an empty name rather than Nothing when
        ' no grouping field is chosen.
        parameters.GroupByPeuplementFieldName = If(CStr(cboGroupBy.SelectedItem), "")
        ' SondageManager reads the angle in degrees and turns the grid counter-clockwise around
        ' the centre of each polygon's extent.
        parameters.Angle = ParseNumber(txtAngle)
        parameters.BufferWidth = ParseNumber(txtBuffer)
        parameters.MinimumPolygonArea = ParseNumber(txtMinArea)
        parameters.MinimumGridSize = ParseNumber(txtMinGrid)
        parameters.FormatPE = chkFormatPE.IsChecked = True
        ' Unchecked boxes give numbering in one direction only, with rows running west to east.
        parameters.NumerotationType = If(chkBidirectional.IsChecked = True, SondageManager.NumerotationType.BiDirectionnelle, SondageManager.NumerotationType.UniDirectionnelle)
        parameters.NumerotationDirection = If(chkNordSud.IsChecked = True, SondageManager.NumerotationDirection.NordSud, SondageManager.NumerotationDirection.OuestEst)
        Return parameters
    End Function

    ''' <summary>Runs the job with the window's choices; the outcome is told to the user.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            Dim peuplements = TryCast(cboPeuplements.SelectedItem, FeatureLayer)
            Dim output = TryCast(cboOutput.SelectedItem, FeatureLayer)
            If peuplements Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezAvoirAuMoinsUneCoucheDePolygonesDansLaCartePourUtiliserCetOutil)
            If output Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDeLaCoucheRésultat)
            Dim parameters = BuildParameters(peuplements)
            ' The window is disabled only after every entry has been checked, so an invalid entry
            ' throws while the window is still usable.
            IsEnabled = False
            Dim plan As New PlanSondageTask(parameters, output, Me, MapView.Active.Map)
            Await plan.Execute()
            ' The graphic grid is drawn from the finished plan, so it starts only after the plots
            ' have been written, and only when the box is checked.
            If chkGrid.IsChecked = True Then Await New GenerateGraphicGridTask(plan, Me).Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
