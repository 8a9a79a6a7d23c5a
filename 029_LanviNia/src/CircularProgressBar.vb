Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

Namespace LanviNia
''' <summary>
''' Small spinner shown while WndAbout looks for a new version: an open arc turning without end.
''' </summary>
Public Class CircularProgressBar
    Inherits UserControl

    Public Sub New()
        Dim arc As New Ellipse With {
            .Stroke = Brushes.SteelBlue,
            .StrokeThickness = 2,
            .StrokeDashArray = New DoubleCollection({3, 2}),
            .RenderTransformOrigin = New Point(0.5, 0.5)
        }
        Dim rotation As New RotateTransform()
        arc.RenderTransform = rotation
        Content = arc
        rotation.BeginAnimation(RotateTransform.AngleProperty,
                                New DoubleAnimation(0, 360, New Duration(TimeSpan.FromSeconds(1))) With {.RepeatBehavior = RepeatBehavior.Forever})
    End Sub

End Class
End Namespace
