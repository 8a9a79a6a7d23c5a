Imports System.Windows
Imports ArcGISPro_MeldeRio.GSFNAV.Windows
Imports ArcGISPro_MeldeRio.SQLite
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace DALNOREL.GPS
''' <summary>
''' Machine tracks: the track points of handheld .geogsf files (their Tracklog table) imported as
''' point layers of a geodatabase (one layer, one by file or one by machine) or into the layer chosen
''' for each machine, each point classified
''' (production, pause, traction) from the fixes' distances and times.
''' </summary>
Public Class WndImportGPS
    Inherits WpfHelpers.LayerWindow

    Protected Overrides Function ReloadLayers() As Task
        ' There is nothing to load from the map here; existing layers are chosen in the
        ' correspondence window.
        Return Task.CompletedTask
    End Function

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        ' Several .geogsf files can be picked at once. A path already in the list, compared as
        ' exact text, is not added again.
        For Each path In BrowserDialogs.BrowserDialogs.GetGenericLoadFileDialog(My.Resources.SélectionnezUnFichierGPS, New List(Of String) From {".geogsf"}, "", Title, True)
            If Not lstFiles.Items.Contains(path) Then lstFiles.Items.Add(path)
        Next
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnRemove.Click
        ' Only the selected entry is removed, and nothing happens when no entry is selected.
        If lstFiles.SelectedItem IsNot Nothing Then lstFiles.Items.Remove(lstFiles.SelectedItem)
    End Sub

    Private Sub btnOutput_Click(sender As Object, e As RoutedEventArgs) Handles btnOutput.Click
        ' The same text is given as both title and description, so that text is what the dialog
        ' shows. Cancelling leaves the current path unchanged.
        Dim folder = BrowserDialogs.BrowserDialogs.GetFolderDialog(My.Resources.VousDevezSpécifierLEmplacementDeLaCoucheRésultat, My.Resources.VousDevezSpécifierLEmplacementDeLaCoucheRésultat, txtOutput.Text)
        If folder <> "" Then txtOutput.Text = folder
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    ''' <summary>
    ''' Zero or negative values are refused, with a message followed by the text that was typed.
    ''' </summary>
    Private Shared Function Number(box As Controls.TextBox) As Double
        Dim value = ParseNumber(box)
        If value <= 0 Then Throw New ApplicationException(My.Resources.ParamètresGéométriquesDesTraitements & " : " & box.Text)
        Return value
    End Function

    ''' <summary>The track points of a file, with the file's name.</summary>
    Private Shared Function ReadTracklog(path As String) As IEnumerable(Of Tuple(Of String, DataRow))
        ' The table name is compared with "Tracklog" ignoring case. A file without that table
        ' stops the whole import, and because every file is read before any layer is written,
        ' nothing is written.
        If Not SQLiteEditor.GetListOfTableNames(path).Any(Function(t) String.Equals(t, GeogsfType.Tracklog.ToString(), StringComparison.OrdinalIgnoreCase)) Then
            Throw New ApplicationException(My.Resources.LeFormatDuFichierGeogsfEstIncompatibleImpossibleDeTrouverLaTableTracklog & vbNewLine & path)
        End If
        Dim name = IO.Path.GetFileNameWithoutExtension(path)
        ' Each row is paired with the file's name without folder or extension, which becomes the
        ' layer name in the one-by-file mode. ToList reads the rows at once.
        Return SQLiteEditor.ExecuteReadOnlyQuery("SELECT * FROM " & GeogsfType.Tracklog.ToString(), path).Rows.Cast(Of DataRow).Select(Function(r) Tuple.Create(name, r)).ToList()
    End Function

    ''' <summary>Runs the import with the window's choices; the outcome is told to the user.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            ' These checks run before any file is read, in every mode. The output location is
            ' required even when each machine goes to an existing layer.
            If lstFiles.Items.Count = 0 Then Throw New ApplicationException(My.Resources.VousDevezSpécifierAuMoinsUnFichierÀImporter)
            If txtOutput.Text = "" Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLEmplacementDeLaCoucheRésultat)
            If radRegroup.IsChecked = True AndAlso String.IsNullOrWhiteSpace(txtLayerName.Text) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDeLaCoucheRegroupée)
            Dim tempsPause = Number(txtPause)
            Dim vitesse = Number(txtVitesse)
            ' CInt rounds a value ending in .5 to the nearest even integer: 2.5 gives 2 and 3.5
            ' gives 4.
            Dim traction = CInt(Number(txtTraction))
            ' Every file is read before anything is written.
            Dim points = lstFiles.Items.Cast(Of String).SelectMany(AddressOf ReadTracklog).ToList()

            If radCorrespondance.IsChecked = True Then
                ' The user chooses each machine's layer (an existing one of the map, or a new one).
                Dim byMachine = points.GroupBy(Function(p) CStr(p.Item2("Machine"))).ToList()
                ' Machines are keyed here by the full Machine text, operator included, so
                ' "M12;op7" and "M12;op8" are offered separately, unlike in the by-machine
                ' grouping below.
                Dim correspondance As New WndCorrespondance(byMachine.Select(Function(g) g.Key).ToList(), New List(Of String)) With {.Owner = Me}
                ' Closing the correspondence window without confirming stops the run before
                ' anything is written.
                If correspondance.ShowDialog() <> True Then Throw New OperationCanceledException()
                IsEnabled = False
                For Each item In correspondance.CorrespondanceItems
                    ' Each item's machine name must match exactly one group, or Single throws.
                    Dim rows = byMachine.Single(Function(g) g.Key = item.RealMachineName).Select(Function(p) p.Item2)
                    ' An existing map layer receives the rows directly; otherwise a new layer with
                    ' the item's name is made in the output location.
                    If TypeOf item.SelectedProcessingOutput Is Processing.ProcessingOutputExistingLayer Then
                        Await New ImportGPSTask(rows, tempsPause, vitesse, traction, CType(item.SelectedProcessingOutput, Processing.ProcessingOutputExistingLayer).FeatureLayer, Me).Execute()
                    Else
                        Await New ImportGPSTask(rows, tempsPause, vitesse, traction, CType(item.SelectedProcessingOutput, Processing.ProcessingOutputNewLayer).LayerName, txtOutput.Text, Me).Execute()
                    End If
                Next
                MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
                ' Returning here keeps the grouped import below from also running.
                Return
            End If

            ' The output layers and their points, as the grouping asks.
            Dim groups As IEnumerable(Of IGrouping(Of String, Tuple(Of String, DataRow)))
            If radUnParUn.IsChecked = True Then
                ' One layer is made per file name, so two files with the same name in different
                ' folders share a layer.
                groups = points.GroupBy(Function(p) p.Item1)
            ElseIf radGroupByMachine.IsChecked = True Then
                ' One layer is made per machine name, taken as the part before the first
                ' semicolon, so a machine's points from all files and all operators go together.
                groups = points.GroupBy(Function(p) CStr(p.Item2("Machine")).Split(";"c).First().Trim())
            Else
                ' Every point goes into one layer with the name as typed.
                groups = points.GroupBy(Function(p) txtLayerName.Text)
            End If

            ' The window is disabled only once all inputs have been read and checked.
            IsEnabled = False
            For Each group In groups
                ' Each group runs as a separate task, one after another with the same thresholds,
                ' so sorting and classification happen only within a group.
                Await New ImportGPSTask(group.Select(Function(p) p.Item2), tempsPause, vitesse, traction, group.Key, txtOutput.Text, Me).Execute()
            Next
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
