Imports System.Windows
Imports System.Windows.Controls
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace Geoprocess
''' <summary>
''' Transfer of features: the features of a layer (or its selection), shapes and attributes, copied
''' into another layer of the map of the same geometry type.
''' </summary>
Public Class WndTransferFeatures
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        cboInput.ItemsSource = MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryAny)
        If cboInput.SelectedItem Is Nothing Then cboInput.SelectedIndex = 0
        cboInput_SelectionChanged(Nothing, Nothing)
        Return Task.CompletedTask
    End Function

    ''' <summary>The target layers are the other layers of the same geometry type.</summary>
    Private Sub cboInput_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboInput.SelectionChanged
        Dim input = TryCast(cboInput.SelectedItem, FeatureLayer)
        cboOutput.ItemsSource = If(input Is Nothing, New List(Of FeatureLayer),
                                   MapLayerManager.GetMapFeatureLayers(input.ShapeType).Where(Function(l) l IsNot input).ToList())
        If cboOutput.SelectedItem Is Nothing Then cboOutput.SelectedIndex = 0
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    ''' <summary>Runs the job with the window's choices; the outcome is told to the user.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            Dim input = TryCast(cboInput.SelectedItem, FeatureLayer)
            Dim output = TryCast(cboOutput.SelectedItem, FeatureLayer)
            If input Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSélectionnerAuMoinsUneCoucheÀTransférer)
            If output Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSélectionnerUneCoucheQuiSeraMiseajour)
            IsEnabled = False
            Await New Processing.Template(input, output, chkSelection.IsChecked = True, Me).Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
