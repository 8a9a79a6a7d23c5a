' Shows a list of text lines in a window and lets the user save them to a text file. The list
' given to the constructor is kept as is, bound to the list box when the window loads, and written
' out on save.
Imports System.Windows
Imports ArcGISPro_MeldeRio.BrowserDialogs.BrowserDialogs

Namespace TroueeSuperposition
Public Class WndDetectionSuperpOutput
    Private output As List(Of String)

    Public Sub New(output As List(Of String))

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Me.output = output
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Dim fileType = "Fichier texte"
        Dim fileExt = ".txt"
        Dim path As String
        Dim Title As String = ""
        path = GetGenericSaveFileDialog(fileType, fileExt, Title, Me.Title)
        ' An empty path means the save dialog returned no file, so nothing is written.
        If path = "" Then Exit Sub
        ' Writes one line per list entry, creating or overwriting the chosen file.
        IO.File.WriteAllLines(path, output)
    End Sub

    Private Sub CustomProWindow_Loaded(sender As Object, e As RoutedEventArgs)
        lstOutput.ItemsSource = output
    End Sub
End Class
End Namespace
