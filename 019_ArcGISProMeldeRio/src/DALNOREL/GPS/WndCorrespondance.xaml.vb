' Builds one correspondence item per machine name and lets the user pick, for each, a new layer or
' an existing point layer in the map. Each item offers a new layer named from the cleaned machine
' name, plus every map point feature layer not listed in tempLayers, and preselects a match by
' name. The OK handler closes only when no chosen new layer has an empty name, and sets
' DialogResult so the caller can read CorrespondanceItems.
Imports System.Windows.Controls
Imports ArcGIS.Desktop.Framework.Controls
Imports System.Windows
Imports ArcGISPro_MeldeRio.Processing
Imports ArcGIS.Desktop.Mapping
Imports ArcGIS.Core.CIM
Namespace DALNOREL.GPS
''' <summary>
''' Logique d'interaction pour WndCorrespondance.xaml
''' </summary>
Public Class WndCorrespondance
    Inherits CustomProWindow

    Private _CorrespondanceItems As New List(Of MachineLayerCorrespondance)

    Public ReadOnly Property CorrespondanceItems As List(Of MachineLayerCorrespondance)
        Get
            Return _CorrespondanceItems
        End Get
    End Property

    Public Sub New(machineNames As List(Of String), tempLayers As List(Of String))
        MyBase.New
        Me.DataContext = Me
        For Each machine In machineNames

            ' Trims spaces, then trailing semicolons, then spaces again, so " Drill1; " becomes
            ' "Drill1" before it is turned into a feature class name.
            Dim layerName = FeatureClassHelper.FeatureClassHelper.GetValidFeatureClassName(machine.Trim.TrimEnd(";"c).Trim, False)

            Dim listOfFCProcessingOutput As New List(Of ProcessingOutput)
            ' The new-layer option is added first, so the FirstOrDefault fallback below selects it
            ' when no existing layer matches.
            listOfFCProcessingOutput.Add(New ProcessingOutputNewLayer(layerName, ""))
            For Each layer In MapLayerManager.GetMapFeatureLayers(esriGeometryType.esriGeometryPoint)
                If tempLayers.Contains(layer.Name) Then
                    'layer de travail, on saute
                Else
                    listOfFCProcessingOutput.Add(New ProcessingOutputExistingLayer(layer))
                End If

            Next

            Dim newItem As New MachineLayerCorrespondance(machine, layerName, listOfFCProcessingOutput)
            ' A case-insensitive exact name match is tried first; only if none exists does the
            ' contains test apply, so "drill" can select "Drill_A". Among several matches, the
            ' first in map layer order wins.
            Dim propOutputByName = listOfFCProcessingOutput.OfType(Of ProcessingOutputExistingLayer)().FirstOrDefault(Function(p) p.FeatureLayer.Name.ToLower = layerName.ToLower)

            If propOutputByName Is Nothing Then
                propOutputByName = listOfFCProcessingOutput.OfType(Of ProcessingOutputExistingLayer)().FirstOrDefault(Function(p) p.FeatureLayer.Name.ToLower.Contains(layerName.ToLower))
            End If

            If propOutputByName IsNot Nothing Then
                newItem.SelectedProcessingOutput = propOutputByName
            Else
                newItem.SelectedProcessingOutput = listOfFCProcessingOutput.FirstOrDefault
            End If

            Me.CorrespondanceItems.Add(newItem)

        Next

        InitializeComponent()
    End Sub

    Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)

        ' Only a selected new-layer option with a null or empty name blocks closing; existing
        ' layers are accepted as chosen.
        If Me.CorrespondanceItems.Any(Function(c) TypeOf c.SelectedProcessingOutput Is ProcessingOutputNewLayer AndAlso String.IsNullOrEmpty(CType(c.SelectedProcessingOutput, ProcessingOutputNewLayer).LayerName)) Then
            MessageBox.Show(Me, My.Resources.VousDevezSpécifierLeNomDeLaNouvelleCouche, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If


        Me.DialogResult = True
        Me.Close()

    End Sub
    Private Sub BtnCancel_OnClick(sender As Object, e As RoutedEventArgs)

        Me.DialogResult = False
        Me.Close()

    End Sub
End Class

End Namespace
