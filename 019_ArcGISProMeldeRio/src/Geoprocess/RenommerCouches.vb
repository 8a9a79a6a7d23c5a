Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping

Namespace Geoprocess
''' <summary>
''' Tells apart the layers of the active map that share a name: after the user agrees, each of them
''' gets a number (Data becomes Data1, Data2, Data3 ...). Only the names in the map change, not the
''' data on disk.
''' </summary>
Public Class RenommerCouches

    Public Shared Async Sub Rename()
        Dim map = MapView.Active.Map
        Dim groups = Await QueuedTask.Run(Function() map.GetLayersAsFlattenedList().GroupBy(Function(l) l.Name).Where(Function(g) g.Count() > 1).ToList())
        If groups.Count = 0 Then
            MessageBox.Show(My.Resources.AucuneCoucheAyantLeMêmeNomDétectée, My.Resources.ProductName)
            Return
        End If

        Dim names = String.Join(vbCrLf, groups.Select(Function(g) g.Key))
        If MessageBox.Show(My.Resources.LesCouchesAyantLesNomsSuivantSerontDifférenciéesContinuer & vbCrLf & vbCrLf & names,
                           My.Resources.ProductName, Windows.MessageBoxButton.YesNo) <> Windows.MessageBoxResult.Yes Then Return

        Await QueuedTask.Run(Sub()
                                 For Each group In groups
                                     Dim number = 1
                                     For Each layer In group
                                         layer.SetName(group.Key & number.ToString())
                                         number += 1
                                     Next
                                 Next
                             End Sub)
    End Sub

End Class
End Namespace
