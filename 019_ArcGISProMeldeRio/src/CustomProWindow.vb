' ProWindow subclass that adjusts its look in two steps. After Loaded, it shrinks the first Image
' found in its visual tree to 16x16 with no margin and turns on layout rounding. Once the native
' window handle exists, it clears the maximize and minimize box bits from the Win32 window style
' through user32.
Imports System.Runtime.InteropServices
Imports System
Imports ArcGIS.Desktop.Framework.Controls

'''<summary>This class is inheriting ProWindow.</summary>
Public Class CustomProWindow
    Inherits ProWindow

    ''' <summary>
    ''' Index passed to GetWindowLong/SetWindowLong to read or write the window's style bits.
    ''' </summary>
    Private Const GWL_STYLE As Integer = (-16)

    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_MINIMIZEBOX As Integer = &H20000

    Private Sub OnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim Img As System.Windows.Controls.Image = ArcGIS.Desktop.Internal.Core.WpfUtil.GetChildOfType(Of System.Windows.Controls.Image)(Me)
        If Not IsNothing(Img) Then
            Img.Width = 16
            Img.Height = 16
            Img.Margin = New System.Windows.Thickness(0, 0, 0, 0)
        End If
        UseLayoutRounding = True
    End Sub


    ''' <summary> To disable minimizeBox and expandbox
    '''<remarks>This disables double click on the caption which will restore the window to original size</remarks>  </summary>
    Private Sub Window_SourceInitialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SourceInitialized
        ' SourceInitialized is the first event at which the HWND exists, so the style cannot be
        ' changed any earlier.
        Dim ptr As IntPtr = New System.Windows.Interop.WindowInteropHelper(sender).Handle
        Dim i As Integer = GetWindowLong(ptr, GWL_STYLE)
        ' "And Not" clears only the two box bits and keeps every other style bit as it was read.
        SetWindowLong(ptr, GWL_STYLE, (i And Not WS_MAXIMIZEBOX And Not WS_MINIMIZEBOX))
    End Sub

    <DllImport("user32.dll")>
    Private Shared Function GetWindowLong(
    ByVal hWnd As IntPtr,
    ByVal nIndex As Integer) _
As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetWindowLong(
    ByVal hWnd As IntPtr,
    ByVal nIndex As Integer,
    ByVal dwNewLong As Integer) _
As Integer
    End Function

End Class
