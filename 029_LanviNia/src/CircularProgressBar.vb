Imports System.Windows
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

    ''' <summary>Brush of the arc; StartColor and EndColor, when both set, replace it with a gradient.</summary>
    Public Shared ReadOnly StrokeProperty As DependencyProperty = DependencyProperty.Register(NameOf(Stroke), GetType(Brush), GetType(CircularProgressBar), New PropertyMetadata(Brushes.SteelBlue, AddressOf OnLookChanged))
    ''' <summary>
    ''' Nullable colours defaulting to Nothing: the gradient replaces Stroke only once both
    ''' StartColor and EndColor have a value, and clearing either goes back to Stroke.
    ''' </summary>
    Public Shared ReadOnly StartColorProperty As DependencyProperty = DependencyProperty.Register(NameOf(StartColor), GetType(Color?), GetType(CircularProgressBar), New PropertyMetadata(Nothing, AddressOf OnLookChanged))
    Public Shared ReadOnly EndColorProperty As DependencyProperty = DependencyProperty.Register(NameOf(EndColor), GetType(Color?), GetType(CircularProgressBar), New PropertyMetadata(Nothing, AddressOf OnLookChanged))
    ''' <summary>Share of the circle (percent) the arc covers.</summary>
    Public Shared ReadOnly CirclePercentProperty As DependencyProperty = DependencyProperty.Register(NameOf(CirclePercent), GetType(Double), GetType(CircularProgressBar), New PropertyMetadata(60.0, AddressOf OnLookChanged))

    ''' <summary>
    ''' Each wrapper reads and writes its dependency property, so a change made through binding or
    ''' SetValue runs OnLookChanged too.
    ''' </summary>
    Public Property Stroke As Brush
        Get
            Return CType(GetValue(StrokeProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(StrokeProperty, value)
        End Set
    End Property

    Public Property StartColor As Color?
        Get
            Return CType(GetValue(StartColorProperty), Color?)
        End Get
        Set(value As Color?)
            SetValue(StartColorProperty, value)
        End Set
    End Property

    Public Property EndColor As Color?
        Get
            Return CType(GetValue(EndColorProperty), Color?)
        End Get
        Set(value As Color?)
            SetValue(EndColorProperty, value)
        End Set
    End Property

    Public Property CirclePercent As Double
        Get
            Return CDbl(GetValue(CirclePercentProperty))
        End Get
        Set(value As Double)
            SetValue(CirclePercentProperty, value)
        End Set
    End Property

    Private ReadOnly _arc As Ellipse

    ''' <summary>
    ''' One callback serves all four properties and recomputes both the brush and the dash pattern
    ''' from the current values, so their order of setting doesn't matter. WPF does not call it for
    ''' default values, so a bar whose properties are never set keeps the constructor's 3, 2 dash.
    ''' </summary>
    Private Shared Sub OnLookChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim bar = CType(d, CircularProgressBar)
        ' A gradient angle of 0 runs horizontally, from StartColor on the left to EndColor on the
        ' right.
        bar._arc.Stroke = If(bar.StartColor.HasValue AndAlso bar.EndColor.HasValue, New LinearGradientBrush(bar.StartColor.Value, bar.EndColor.Value, 0), bar.Stroke)
        ' The dash pattern is in stroke widths: one dash over the share of the circle, then the gap.
        Dim circle = Math.PI * Math.Max(1, Math.Min(bar.Width, bar.Height)) / Math.Max(1, bar._arc.StrokeThickness)
        ' CirclePercent is clamped to 1 to 100. For example, Width and Height 40 with thickness 2
        ' give circle = π·40/2 ≈ 62.8 stroke widths; 60 percent gives a dash of 37.7 and a gap of
        ' 25.1.
        Dim share = Math.Max(1, Math.Min(100, bar.CirclePercent)) / 100
        bar._arc.StrokeDashArray = New DoubleCollection({circle * share, circle * (1 - share)})
    End Sub

    ''' <summary>
    ''' The arc is created here and kept in _arc so that OnLookChanged can restyle it later.
    ''' </summary>
    Public Sub New()
        ' A centred RenderTransformOrigin makes the rotation turn the ellipse about its middle
        ' rather than its top-left corner.
        Dim arc As New Ellipse With {
            .Stroke = Brushes.SteelBlue,
            .StrokeThickness = 2,
            .StrokeDashArray = New DoubleCollection({3, 2}),
            .RenderTransformOrigin = New Point(0.5, 0.5)
        }
        _arc = arc
        Dim rotation As New RotateTransform()
        arc.RenderTransform = rotation
        Content = arc
        ' The animation starts in the constructor and makes one full turn each second, repeated
        ' without end.
        rotation.BeginAnimation(RotateTransform.AngleProperty,
                                New DoubleAnimation(0, 360, New Duration(TimeSpan.FromSeconds(1))) With {.RepeatBehavior = RepeatBehavior.Forever})
    End Sub

End Class
End Namespace
