Namespace ValvobexAndroid.JSON
Public Class JsonSimpleFillSymbol
    Inherits JsonSymbol

    Public type As String ' Esri SFS (Simple Fill symbol)
    Public style As String ' esriSFSNull, esriSFSSolid, esriSFSBackwardDiagonal, esriSFSForwardDiagonal, esriSFSCross, esriSFSDiagonalCross, esriSFSHorizontal, esriSFSVertical
    Public color() As Integer ' (255,255,0,64) as (R, G, B, A) 0-255
    Public outline As JsonSimpleLineSymbol ' An esriSLS simple line symbol
    Sub New()

        Me.type = "esriSFS"
        ' An upper bound of 3 gives four elements, indices 0 to 3, all zero, so color starts as
        ' (0,0,0,0) until set.
        ReDim Me.color(3)

    End Sub

End Class
End Namespace
