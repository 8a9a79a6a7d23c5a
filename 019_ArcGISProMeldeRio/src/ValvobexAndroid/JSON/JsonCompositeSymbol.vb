' Represents a composite symbol, tagged "esriCS", holding a list of other symbols.
Namespace ValvobexAndroid.JSON
Public Class JsonCompositeSymbol
    Inherits JsonSymbol

    Public type


    Public symbols As List(Of JsonSymbol)

    Sub New()

        Me.type = "esriCS"
        ' Starts empty so callers can add symbols without creating the list.
        Me.symbols = New List(Of JsonSymbol)

    End Sub

End Class
End Namespace
