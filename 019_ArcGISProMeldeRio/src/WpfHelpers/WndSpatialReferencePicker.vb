Imports System.Windows
Imports System.Windows.Controls
Imports ArcGIS.Core.Geometry

Namespace WpfHelpers
''' <summary>
''' Modal choice of a spatial reference among the given WKIDs; OK closes with the choice in
''' SelectedSpatialReference, Cancel with none.
''' </summary>
Public Class WndSpatialReferencePicker
    Inherits CustomProWindow

    ''' <summary>
    ''' The list's items are the SpatialReference objects themselves, so the OK handler can read the
    ''' choice straight back from SelectedItem without a second lookup by WKID.
    ''' </summary>
    Private ReadOnly _list As New ListBox() With {.Height = 200, .Margin = New Thickness(5)}

    Public ReadOnly Property SelectedSpatialReference As SpatialReference

    Public Sub New(wkids As IEnumerable(Of Integer))
        Title = My.Resources.VeuillezChoisirLaProjectionPourLeRésultat
        SizeToContent = SizeToContent.WidthAndHeight
        ' Each WKID becomes a SpatialReference once, up front; ToList runs the query a single
        ' time, and a WKID given twice appears twice in the list.
        _list.ItemsSource = wkids.Select(Function(w) SpatialReferenceBuilder.CreateSpatialReference(w)).ToList()
        Dim ok As New Button() With {.Content = My.Resources.OK, .Width = 60, .Margin = New Thickness(5), .IsDefault = True}
        ' IsCancel lets this button and the Escape key close the modal window with DialogResult
        ' False, so it needs no handler; SelectedSpatialReference then stays Nothing unless OK had
        ' set it.
        Dim cancel As New Button() With {.Content = My.Resources.Annuler, .Width = 60, .Margin = New Thickness(5), .IsCancel = True}
        AddHandler ok.Click, Sub()
                                 ' With no row selected, OK only stores Nothing and leaves
                                 ' DialogResult unset, so the window stays open until a row is
                                 ' chosen or Cancel is pressed.
                                 _SelectedSpatialReference = TryCast(_list.SelectedItem, SpatialReference)
                                 If _SelectedSpatialReference IsNot Nothing Then DialogResult = True
                             End Sub
        Dim buttons As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        buttons.Children.Add(ok)
        buttons.Children.Add(cancel)
        Dim panel As New StackPanel()
        panel.Children.Add(_list)
        panel.Children.Add(buttons)
        Content = panel
    End Sub

End Class
End Namespace
