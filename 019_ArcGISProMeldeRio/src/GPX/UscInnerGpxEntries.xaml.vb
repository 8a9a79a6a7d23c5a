Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports ArcGIS.Core.Data
Imports ArcGISPro_MeldeRio.FileHelper
Namespace GPX
''' <summary>
''' A WPF control that shows file entries as tickable rows in a data grid, with a header checkbox
''' and buttons to tick all or none. Each item present when the DataContext is set has its
''' PropertyChanged event routed to a single handler, which works out the header's state again from
''' the grid's items. The button and header clicks write IsChecked on each row and leave any header
''' update to those item events. The header logic reads dataGrid.ItemsSource, so that must be set
''' before the grid loads or any event arrives.
''' </summary>
Public Class UscInnerGpxEntries

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()


        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        AddHandler Me.DataContextChanged, Sub(sender As Object, e As DependencyPropertyChangedEventArgs)
                                              ' Only items present when DataContext changes are
                                              ' subscribed. Any property change on them
                                              ' re-evaluates the header.
                                              If e.OldValue IsNot Nothing AndAlso TypeOf e.OldValue Is IEnumerable(Of CheckedItem(Of IFile)) Then
                                                  For Each oldItem As CheckedItem(Of IFile) In DirectCast(e.OldValue, IEnumerable(Of CheckedItem(Of IFile)))
                                                      RemoveHandler oldItem.PropertyChanged, AddressOf CheckedItem_PropertyChanged
                                                  Next
                                              End If
                                              If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is IEnumerable(Of CheckedItem(Of IFile)) Then
                                                  For Each checkedItem As CheckedItem(Of IFile) In DirectCast(Me.DataContext, IEnumerable(Of CheckedItem(Of IFile)))
                                                      ' Removing before adding keeps each item at one
                                                      ' subscription even if the same collection is
                                                      ' assigned again, because RemoveHandler on a handler
                                                      ' that isn't attached does nothing.
                                                      RemoveHandler checkedItem.PropertyChanged, AddressOf CheckedItem_PropertyChanged
                                                      AddHandler checkedItem.PropertyChanged, AddressOf CheckedItem_PropertyChanged
                                                  Next
                                              End If
                                          End Sub
        ' Sets the header's initial state once the grid has loaded.
        AddHandler dataGrid.Loaded, Sub() UpdateHeaderCheckBox()

    End Sub

    Private Sub CheckedItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        UpdateHeaderCheckBox()
    End Sub

    ''' <summary>
    ''' OfType skips elements that aren't CheckedItem(Of IFile). For example, with two items where
    ''' only one is ticked, both All tests fail and the header gets Nothing.
    ''' </summary>
    Private Sub UpdateHeaderCheckBox()
        ' All ticked gives checked, none gives unchecked, and a mix gives indeterminate. An empty
        ' list counts as all ticked.
        If dataGrid.ItemsSource.OfType(Of CheckedItem(Of IFile))().All(Function(checkedItem) checkedItem.IsChecked) Then
            chkHeader.IsChecked = True
        ElseIf dataGrid.ItemsSource.OfType(Of CheckedItem(Of IFile))().All(Function(checkedItem) Not checkedItem.IsChecked) Then
            chkHeader.IsChecked = False
        Else
            chkHeader.IsChecked = Nothing
        End If
    End Sub
    Private Sub btnSelectAll_Click(sender As Object, e As RoutedEventArgs)
        ' The typed loop variable casts each element, so an element of another type throws here
        ' rather than being skipped.
        For Each item As CheckedItem(Of IFile) In dataGrid.ItemsSource
            item.IsChecked = True
        Next
    End Sub

    Private Sub btnSelectNone_Click(sender As Object, e As RoutedEventArgs)
        For Each item As CheckedItem(Of IFile) In dataGrid.ItemsSource
            item.IsChecked = False
        Next
    End Sub

    ''' <summary>
    ''' Click fires after the checkbox has toggled, so IsChecked already holds the state the user
    ''' just chose.
    ''' </summary>
    Private Sub chkHeader_Click(sender As Object, e As RoutedEventArgs) Handles chkHeader.Click
        ' An indeterminate state counts as False.
        Dim headerChecked As Boolean = chkHeader.IsChecked.GetValueOrDefault()
        For Each item As CheckedItem(Of IFile) In dataGrid.ItemsSource
            item.IsChecked = headerChecked
        Next
    End Sub
End Class
End Namespace
