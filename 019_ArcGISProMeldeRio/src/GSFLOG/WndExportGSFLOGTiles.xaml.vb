Imports System.Collections.ObjectModel
Imports System.Windows
Imports ArcGISPro_MeldeRio.Gdal
Imports ArcGISPro_MeldeRio.PortailVALVOBEX
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace GSFLOG
''' <summary>
''' Image tile basemap (for VALVOBEXLog, or DALNOREL Mobile Pro by FileType): georeferenced images
''' checked by GdalWrapper (validateFiles: those without georeference are left out once the user
''' agrees), built into one tiles file (buildTiles) named after the tile in the local copies
''' folder, then sent to the portal unless kept local only.
''' </summary>
Public Class WndExportGSFLOGTiles
    Inherits CustomProWindow

    ''' <summary>
    ''' Handed to SendToPortalAsync, where it decides which portal file the tiles are sent as.
    ''' </summary>
    Public ReadOnly Property FileType As FTPManager.FileType

    ''' <summary>The images to build the tiles from.</summary>
    Public ReadOnly Property Files As New ObservableCollection(Of String)

    Public Sub New(fileType As FTPManager.FileType)
        InitializeComponent()
        Me.FileType = fileType
        ' Bound once here; as Files is an ObservableCollection, adding or removing paths updates
        ' the list without rebinding.
        lstFiles.ItemsSource = Files
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        Dim chosen = BrowserDialogs.BrowserDialogs.GetGenericLoadFileDialog(My.Resources.RasterTifJpgJp2EcwPngSidTifEcwJpgJpegPngJp2Sid, New List(Of String) From {".tif", ".ecw", ".jpg", ".jpeg", ".png", ".jp2", ".sid"}, "", My.Resources.SélectionnerUnFichierRaster, True)
        ' A null result from the dialog is taken as no files, and a path already listed is not
        ' added twice.
        For Each file In If(chosen, New List(Of String)).Where(Function(f) Not Files.Contains(f))
            Files.Add(file)
        Next
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnRemove.Click
        ' The selected item is the path string itself, so it is removed from Files by value.
        If lstFiles.SelectedItem IsNot Nothing Then Files.Remove(CStr(lstFiles.SelectedItem))
    End Sub

    Private Sub btnOutput_Click(sender As Object, e As RoutedEventArgs) Handles btnOutput.Click
        Dim folder = BrowserDialogs.BrowserDialogs.GetFolderDialog(My.Resources.EmplacementEnSortie, My.Resources.EmplacementEnSortie, txtOutput.Text)
        ' An empty result from the dialog keeps the folder already entered.
        If folder <> "" Then txtOutput.Text = folder
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Try
            Await RunAsync()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        Catch ex As ApplicationException
            ' Checks of RunAsync throw ApplicationException, so their message is shown to the user
            ' as it stands.
            MessageBox.Show(Me, ex.Message, Title)
        Catch ex As OperationCanceledException
            MessageBox.Show(Me, My.Resources.OpérationInterrompue, Title)
        Catch ex As Exception
            ' Anything other than a refused choice or a cancellation goes to the unexpected error
            ' window.
            Exceptions.WndUnexpectedException.Show(ex, Me, Nothing)
        Finally
            ' RunAsync disables the window before the build, so it is re-enabled here whether the
            ' run succeeded, failed or was cancelled.
            IsEnabled = True
        End Try
    End Sub

    ''' <summary>Builds the tiles file and sends it; returns its path.</summary>
    Public Async Function RunAsync() As Task(Of String)
        If Files.Count = 0 Then Throw New ApplicationException(My.Resources.VousDevezSpécifierAuMoinsUnFichierÀImporter)
        If String.IsNullOrWhiteSpace(txtName.Text) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDuFondDeCarte)
        If Not IO.Directory.Exists(txtOutput.Text) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLEmplacementÀUtiliserPourLesCopiesLocales)
        ' The trimmed name gives the file: "Nord " in "C:\Cartes" becomes "C:\Cartes\Nord.tiles".
        Dim output = IO.Path.Combine(txtOutput.Text, txtName.Text.Trim() & ".tiles")
        ' An existing tiles file is refused rather than overwritten; the message shows its full
        ' path on a second line.
        If IO.File.Exists(output) Then Throw New ApplicationException(My.Resources.UnFichierExisteDéjàÀCetEndroit & vbNewLine & output)
        IsEnabled = False
        ' All image paths go to the wrapper as one argument joined by "|": "a.tif" and "b.jp2"
        ' give "a.tif|b.jp2".
        Dim images = String.Join("|", Files)
        ' Task.Run moves both wrapper calls off the window's thread; the validation must finish
        ' first, as its result is the build's input.
        Await Task.Run(Sub()
                           Dim georeferenced = GdalManager.ValidateFilesGdalWrapper(images)
                           GdalManager.StartGdalWrapperAndWaitForCompletion(GdalManager.BUILD_TILES_TASK_NAME, {georeferenced, output})
                       End Sub)
        ' An unchecked or indeterminate local only box sends the file; either way the path of the
        ' built file is returned.
        If chkLocalOnly.IsChecked <> True Then Await WndExportBasemapToPortail.SendToPortalAsync(output, FileType, Me)
        Return output
    End Function

End Class
End Namespace
