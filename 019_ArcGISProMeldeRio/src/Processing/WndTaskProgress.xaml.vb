' Code-behind for a progress window with a main bar and an optional second bar, each with its own
' status text and maximum. The window cannot be closed by the user: every close attempt is
' cancelled until ForceClose sets its flag. The cancel button becomes enabled once a
' CancellationTokenSource is assigned, and clicking it cancels that source.
Imports System.ComponentModel
Imports System.Threading

Namespace Processing
Public Class WndTaskProgress
    Private _isMultiProgress As Boolean
    Public Property IsMultiProgress As Boolean
        Get
            Return _isMultiProgress
        End Get
        Set(value As Boolean)
            _isMultiProgress = value
            ' Collapsed rather than Hidden, so the second bar and its label take no layout space
            ' in single-progress mode.
            progressBar2.Visibility = If(value = True, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
            lblOperation2.Visibility = If(value = True, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        End Set
    End Property

    Public Property Progress As Integer
        Get
            Return CInt(progressBar.Value)
        End Get
        Set(value As Integer)
            ' Setting the value to 0 turns indeterminate mode off. Setting it to exactly Maximum
            ' turns it on. With Maximum 10, Progress = 10 starts the indeterminate animation,
            ' while values 1 to 9 keep whatever mode was set before. Set MaxNumberOfSteps before
            ' Progress so the comparison uses the intended maximum.
            progressBar.Value = value
            If value = 0 Then
                progressBar.IsIndeterminate = False
            ElseIf value = progressBar.Maximum Then
                progressBar.IsIndeterminate = True
            End If
        End Set
    End Property

    Public Property SubProgress As Integer
        Get
            Return CInt(progressBar2.Value)
        End Get
        Set(value As Integer)
            ' Same rule as Progress, applied to the second bar and MaxNumberOfSubSteps.
            progressBar2.Value = value
            If value = 0 Then
                progressBar2.IsIndeterminate = False
            ElseIf value = progressBar2.Maximum Then
                progressBar2.IsIndeterminate = True
            End If
        End Set
    End Property

    Public Property Status As String
        Get
            Return txtOperation.Text
        End Get
        Set(value As String)
            txtOperation.Text = value
        End Set
    End Property

    Public Property SubStatus As String
        Get
            Return txtOperation2.Text
        End Get
        Set(value As String)
            txtOperation2.Text = value
        End Set
    End Property

    Public Property MaxNumberOfSteps As Double
        Get
            Return progressBar.Maximum
        End Get
        Set(value As Double)
            progressBar.Maximum = value
        End Set
    End Property

    Public Property MaxNumberOfSubSteps As Double
        Get
            Return progressBar2.Maximum
        End Get
        Set(value As Double)
            progressBar2.Maximum = value
        End Set
    End Property


    Private _cancellationTokenSource As CancellationTokenSource

    Public Property CancellationTokenSource As CancellationTokenSource
        Get
            Return _cancellationTokenSource
        End Get
        Set(ByVal value As CancellationTokenSource)
            _cancellationTokenSource = value
            ' Assigning Nothing leaves the button's enabled state unchanged.
            If _cancellationTokenSource IsNot Nothing Then
                btnAnnuler.IsEnabled = True
            End If
        End Set
    End Property

    Private _forceClose As Boolean = False

    ''' <summary>
    ''' The flag must be set before Close, because Window_Closing checks it to decide whether to
    ''' allow the close.
    ''' </summary>
    Public Sub ForceClose()
        _forceClose = True
        Me.Close()
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        If _forceClose = False Then
            ' This blocks the title-bar close button and any other close request until ForceClose
            ' is called.
            e.Cancel = True
        End If

    End Sub

    Private Sub btnAnnuler_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnAnnuler.Click
        _cancellationTokenSource.Cancel()
        ' The button is disabled after one click, so the source is cancelled only once from here.
        btnAnnuler.IsEnabled = False
    End Sub
End Class
End Namespace
