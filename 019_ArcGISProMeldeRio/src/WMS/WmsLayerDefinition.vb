' Holds one WMS layer entry (group, display text, service URL, layer names, protocol version) as
' read-only properties set once by the constructor.
Namespace WMS


Public Class WmsLayerDefinition

    Public ReadOnly Property Group As String
    Public ReadOnly Property Text As String
    Public ReadOnly Property Url As String
    Public ReadOnly Property Layers As String()
    Public ReadOnly Property Version As String

    ''' <summary>
    ''' Version defaults to "1.3.0"; the layers array is kept by reference, so later changes by the
    ''' caller show through Layers.
    ''' </summary>
    Public Sub New(group As String, text As String, url As String, layers As String(), Optional version As String = "1.3.0")

        Me.Group = group
        Me.Text = text
        Me.Url = url
        Me.Layers = layers
        Me.Version = version

    End Sub 'New

End Class 'WmsLayerDefinition
End Namespace
