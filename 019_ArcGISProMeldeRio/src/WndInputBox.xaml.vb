' Modal text-entry dialog. The shared Show method builds the window centred on the given owner and
' runs it with ShowDialog. It returns the Value property only when the user confirms with OK;
' Cancel or closing the window returns Nothing. An optional multiline mode makes the input box
' taller, wrapping and able to accept line breaks.
Imports System.Windows
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Controls

Public Class WndInputBox
#Region "Variables"
    Private _prompt As String

    Private _value As String
#End Region

#Region "Constructeur"
    Public Shared Function Show(ownerWindow As System.Windows.Window, prompt As String, title As String, Optional defaultValue As String = "", Optional allowMultiline As Boolean = False) As String
        Dim promptBox As New WndInputBox(prompt, title, defaultValue, allowMultiline) With {.Owner = ownerWindow}
        ' ShowDialog returns a nullable Boolean, and GetValueOrDefault turns a null result into
        ' False, so only an explicit OK returns Value.
        Return If(promptBox.ShowDialog.GetValueOrDefault, promptBox.Value, Nothing)
    End Function
#End Region

#Region "Propriétés"
    Public ReadOnly Property Prompt As String
        Get
            Return _prompt
        End Get
    End Property

    Public Property Value As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property
#End Region

#Region "Fonctions"
    Private Sub New(prompt As String, title As String, defaultValue As String, allowMultiline As Boolean)
        _prompt = prompt
        _value = defaultValue

        ' The title is set before InitializeComponent, while the constructor arguments are stored.
        Me.Title = title

        InitializeComponent()

        SaveWindowPosition = False
        WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner


        If allowMultiline Then
            label.VerticalAlignment = VerticalAlignment.Top
            txtValue.VerticalContentAlignment = VerticalAlignment.Top
            txtValue.TextWrapping = TextWrapping.Wrap
            txtValue.AcceptsReturn = True
            ' Triples the height the box got from InitializeComponent, so a height of 25 becomes
            ' 75.
            txtValue.Height *= 3
            txtValue.VerticalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Auto
        End If

        txtValue.Focus()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        ' Setting DialogResult to True is what makes the ShowDialog call in Show return True.
        DialogResult = True
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
        Close()
    End Sub
#End Region

End Class
