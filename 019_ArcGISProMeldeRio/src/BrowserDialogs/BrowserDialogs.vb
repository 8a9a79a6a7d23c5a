Imports ArcGIS.Desktop.Catalog

Namespace BrowserDialogs
''' <summary>
''' The host's browse dialogs, opened on a start location: a folder, a file to save, files to
''' load, a workspace. An empty result means nothing was chosen.
''' </summary>
Public Class BrowserDialogs

    Public Shared Function GetFolderDialog(title As String, description As String, startPath As String) As String
        ' A non-empty description replaces the title, which is used only when the description is
        ' Nothing or "". Only folders can be picked, and only one at a time.
        Dim dialog As New OpenItemDialog() With {.Title = If(String.IsNullOrEmpty(description), title, description), .InitialLocation = startPath,
                                                 .MultiSelect = False, .Filter = ItemFilters.Folders}
        ' A cancelled dialog gives the empty string, which is what callers test for.
        If dialog.ShowDialog() <> True Then Return ""
        ' Confirming with no item still yields "" rather than Nothing.
        Return If(dialog.Items.FirstOrDefault()?.Path, "")
    End Function

    Public Shared Function GetGenericSaveFileDialog(fileTypeName As String, extension As String, startPath As String, title As String) As String
        ' The extension is expected with its dot: "Excel" and ".xlsx" give the filter "Excel
        ' (*.xlsx)|*.xlsx". The user is asked before an existing file is replaced.
        Dim dialog As New SaveItemDialog() With {.Title = title, .InitialLocation = startPath, .DefaultExt = extension,
                                                 .Filter = $"{fileTypeName} (*{extension})|*{extension}", .OverwritePrompt = True}
        If dialog.ShowDialog() <> True Then Return ""
        Return If(dialog.FilePath, "")
    End Function

    Public Shared Function GetGenericLoadFileDialog(fileTypeName As String, extensions As List(Of String), startPath As String, title As String, multiSelect As Boolean) As List(Of String)
        ' The list {".geogsf", ".db"} gives "*.geogsf;*.db", which serves as both the label and
        ' the pattern of the filter.
        Dim patterns = String.Join(";", extensions.Select(Function(e) "*" & e))
        Dim dialog As New OpenItemDialog() With {.Title = title, .InitialLocation = startPath, .MultiSelect = multiSelect,
                                                 .Filter = $"{fileTypeName} ({patterns})|{patterns}"}
        ' A cancelled dialog gives an empty list, never Nothing, so callers can loop over the
        ' result directly.
        If dialog.ShowDialog() <> True Then Return New List(Of String)
        ' Chosen paths are checked again against the extensions, ignoring case, and any path
        ' ending in none of them is dropped.
        Return dialog.Items.Select(Function(i) i.Path).Where(Function(p) extensions.Any(Function(e) p.EndsWith(e, StringComparison.OrdinalIgnoreCase))).ToList()
    End Function

    ''' <summary>The dialog itself, for a geodatabase or folder where new layers go.</summary>
    Public Shared Function GetWorkspaceDialog(title As String, description As String) As OpenItemDialog
        ' Nothing is shown here: the caller opens the dialog and reads its items. No start
        ' location is set.
        Return New OpenItemDialog() With {.Title = If(String.IsNullOrEmpty(description), title, description), .MultiSelect = False, .Filter = ItemFilters.Workspaces}
    End Function

End Class
End Namespace
