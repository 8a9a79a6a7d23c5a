' Accepts files dropped from the Catalog (ClipboardItem lists) or as plain file items and collects
' their paths. A drop is accepted only if every item is .img (any number of them) or it is exactly
' one .geogsf file. Any other mix shows a French message box and stops without passing anything
' on. Accepted paths go to the window that holds the drop target, and only if that window
' implements IDragDropHandler.
Imports System.Runtime.InteropServices
Imports System
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Catalog
Imports System.Windows.Media
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Contracts
Imports ArcGIS.Desktop.Framework.DragDrop

Public Class CustomFileDropHandler
    Inherits DropHandlerBase

    ''' <summary>
    ''' Every drag is shown as droppable. Filtering by extension happens only in OnDrop, so an
    ''' unsuitable file is rejected after release rather than during hover.
    ''' </summary>
    Public Overrides Sub OnDragOver(dropInfo As DropInfo)      'Now we can define what happens on DragOver
        dropInfo.Effects = DragDropEffects.All
    End Sub

    Public Overrides Sub OnDrop(dropInfo As DropInfo)
        Dim strPath As String
        Dim clipboardItems As New List(Of ArcGIS.Desktop.Core.ClipboardItem)
        Dim droppedPaths As New ObservableCollection(Of String)
        Dim win As Window

        If TypeOf dropInfo.Data Is List(Of ArcGIS.Desktop.Core.ClipboardItem) Then
            clipboardItems = TryCast(dropInfo.Data, List(Of ArcGIS.Desktop.Core.ClipboardItem))
            ' All returns True on an empty list, so an empty Catalog list takes this branch and
            ' passes on an empty path list. Among .img items, only those whose typeID is
            ' "raster_file_general" are added.
            If clipboardItems.All(Function(s) String.Equals(System.IO.Path.GetExtension(s.CatalogPath), ".img", StringComparison.OrdinalIgnoreCase)) Then
                For Each p In clipboardItems
                    Dim strFileType As String
                    strFileType = p.ItemInfoValue.typeID
                    Select Case strFileType
                        Case "raster_file_general"
                            strPath = p.CatalogPath
                            droppedPaths.Add(strPath)
                        Case Else
                            dropInfo.Handled = False
                    End Select
                Next

            Else
                ' Items that are neither all .img nor all .geogsf reach the error message below.
                ' For example, one .img plus one .geogsf fails both checks.
                If clipboardItems.All(Function(s) String.Equals(System.IO.Path.GetExtension(s.CatalogPath), ".geogsf", StringComparison.OrdinalIgnoreCase)) Then
                    If clipboardItems.Count = 1 Then
                        strPath = clipboardItems.FirstOrDefault.CatalogPath
                        droppedPaths.Add(strPath)
                    Else
                        MessageBox.Show("Vous ne pouvez ajouter qu'un seul fichier geogsf.")
                        Exit Sub
                    End If
                Else
                    MessageBox.Show("Mauvaise extension de fichier. Vérifier votre fichier.")
                    Exit Sub
                End If
            End If
        Else
            ' Each non-Catalog item's Data is turned into a string and treated as a file path. The
            ' drop must be all .geogsf or all .img, so a.img with b.geogsf is rejected.
            If dropInfo.Items.All(Function(s) String.Equals(Path.GetExtension(s.Data.ToString()), ".geogsf", StringComparison.OrdinalIgnoreCase)) OrElse dropInfo.Items.All(Function(s) String.Equals(Path.GetExtension(s.Data.ToString()), ".img", StringComparison.OrdinalIgnoreCase)) Then
                ' Only .geogsf drops are limited to one item; any number of .img files goes to the
                ' loop. An empty item list passes both All checks, has Count 0, and so gets the
                ' "only one geogsf" message.
                If dropInfo.Items.Count <> 1 AndAlso dropInfo.Items.All(Function(s) String.Equals(Path.GetExtension(s.Data.ToString()), ".geogsf", StringComparison.OrdinalIgnoreCase)) Then
                    MessageBox.Show("Vous ne pouvez ajouter qu'un seul fichier geogsf.")
                    Exit Sub
                Else
                    For Each it In dropInfo.Items
                        Dim fileInfo As FileInfo
                        strPath = it.Data.ToString()
                        fileInfo = New FileInfo(strPath)
                        droppedPaths.Add(strPath)
                    Next
                End If
            Else
                dropInfo.Handled = False
                MessageBox.Show("Mauvaise extension de fichier. Vérifier votre fichier.")
                Exit Sub
            End If
        End If

        ' If the window does not implement IDragDropHandler, the paths are dropped, but the drop
        ' is still marked handled below.
        win = GetParentWindow(dropInfo.VisualTarget)

        Dim winDropHandler = TryCast(win, IDragDropHandler)
        If winDropHandler IsNot Nothing Then
            winDropHandler.OnPathDrop(droppedPaths.ToList())
        End If

        dropInfo.Handled = True

    End Sub
End Class
