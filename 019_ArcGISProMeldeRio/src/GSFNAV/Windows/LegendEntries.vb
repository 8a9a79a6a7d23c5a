Namespace GSFNAV.Windows

''' <summary>
''' A symbol of the handheld (Windows) legend; each kind holds its own colour and size.
''' </summary>
Public MustInherit Class Symbol
End Class

''' <summary>
''' A choice of label for an exported layer, shown by its Label.
''' </summary>
Public MustInherit Class LabelEntry
    Public MustOverride ReadOnly Property Label As String
End Class

''' <summary>
''' No label field.
''' </summary>
Public Class NoneLabelEntry
    Inherits LabelEntry
    Public Overrides ReadOnly Property Label As String
        Get
            Return My.Resources.Aucune
        End Get
    End Property
End Class

''' <summary>
''' A choice of display scale for an exported layer, shown by its Label.
''' </summary>
Public MustInherit Class ScaleEntry
    Public MustOverride ReadOnly Property Label As String
End Class

''' <summary>
''' No scale limit.
''' </summary>
Public Class NoneScaleEntry
    Inherits ScaleEntry
    Public Overrides ReadOnly Property Label As String
        Get
            Return My.Resources.Aucune
        End Get
    End Property
End Class

End Namespace
