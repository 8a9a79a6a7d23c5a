' Shows a layer entry's obstacle fields as checkable entries, pre-checking those whose label is
' already among the entry's exported attributes. OK recomputes the checked names and keeps the
' window open with a warning when more than four are checked; otherwise it closes with a true
' dialog result. Cancel closes with false.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports ArcGISPro_MeldeRio.GSFNAV
Imports ArcGISPro_MeldeRio.WpfHelpers

Namespace GSFNAV.Windows
Public Class WndEditExportedAttributes
    Inherits CustomProWindow
    Implements INotifyPropertyChanged
    Public Class Entry
        Public Sub New(_name As String, Optional export As Boolean = False)
            Name = _name
            IsExported = export
        End Sub

        Public Property IsExported As Boolean = False
        Public Property Name As String
    End Class

    Public ReadOnly Property SelectedAttributes As List(Of String)
        Get

            ' Rebuilt from the list items on every read, in field order, so it reflects the
            ' current checkboxes and is empty when nothing is checked.
            Return checkListBox.Items.Cast(Of Entry)().Where(Function(x) x.IsExported).Select(Function(x) x.Name).ToList()

        End Get
    End Property

    Public Sub New(exportFeatureLayerEntry As GSFNAVWindowsLayerEntry)
        InitializeComponent()
        For Each obstacleAttribute As LabeledItem In exportFeatureLayerEntry.ObstacleFields
            ' Matching is by label text, so exported names must equal field labels exactly.
            If exportFeatureLayerEntry.ExportedAttributes.Contains(obstacleAttribute.Label) Then
                checkListBox.Items.Add(New Entry(obstacleAttribute.Label, True))
            Else
                checkListBox.Items.Add(New Entry(obstacleAttribute.Label))
            End If
        Next
    End Sub
    Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)
        ' With five checked, the message appears and DialogResult stays unset.
        If Me.SelectedAttributes.Count > 4 Then
            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, "Vous devez sélectionner un maximum de 4 champs.", "Attention")
            Return
        End If
        DialogResult = True
        Me.Close()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    Private Sub BtnCancel_OnClick(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Me.Close()
    End Sub
End Class
End Namespace
