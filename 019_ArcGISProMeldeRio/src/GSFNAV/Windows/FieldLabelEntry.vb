' Supplies a fixed label text, stored once by the constructor, through an override of LabelEntry's
' Label property.
Namespace GSFNAV.Windows
Public Class FieldLabelEntry
    Inherits LabelEntry

    Public Overrides ReadOnly Property Label As String
        Get
            Return _label
        End Get
    End Property

    ''' <summary>
    ''' Read-only, so the label never changes after construction; any null passed in is returned as
    ''' is.
    ''' </summary>
    Private ReadOnly _label As String
    Public Sub New(label As String)
        _label = label
    End Sub

End Class
End Namespace
