Imports System.Windows.Controls
Imports ArcGIS.Desktop.Framework.Controls
Imports System.Windows

Namespace DALNOREL.GPS
''' <summary>
''' Logique d'interaction pour WndImportErrors.xaml
''' </summary>
Public Class WndImportErrors
    Inherits CustomProWindow

    Public Sub New(errors As Dictionary(Of String, Exception))

        ' Cet appel est requis par la conception.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        For Each item In errors
            ' One top-level node per key, with a single child holding the details.
            Dim parentItem As New TreeViewItem
            parentItem.Header = item.Key
            Dim child As New TreeViewItem
            ' Type, message and stack trace share one header, separated by a line break.
            child.Header = item.Value.GetType.ToString & ": " & item.Value.Message & vbNewLine & item.Value.StackTrace
            parentItem.Items.Add(child)
            Me.treeViewErrors.Items.Add(parentItem)
        Next


    End Sub

    Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)

        Me.Close()

    End Sub
End Class

End Namespace
