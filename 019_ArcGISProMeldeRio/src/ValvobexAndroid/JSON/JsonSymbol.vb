Namespace ValvobexAndroid.JSON
''' <summary>
''' Base of the symbols written in a layer's JSON renderer (marker, line, fill or composite).
''' </summary>
Public MustInherit Class JsonSymbol
End Class

''' <summary>
''' One value of a unique-value renderer: the value, its legend label and description, and its symbol.
''' </summary>
Public Class JsonUniqueValueInfo
    Public value As String
    Public label As String
    Public description As String
    Public symbol As JsonSymbol
End Class
End Namespace
