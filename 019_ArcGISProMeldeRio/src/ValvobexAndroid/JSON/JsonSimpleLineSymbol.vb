Namespace ValvobexAndroid.JSON
Public Class JsonSimpleLineSymbol
    Inherits JsonSymbol

    Public type As String ' Esri SLS (Simple line symbol)
    Public style As String ' Color: (255,115,223,255) as (R, G, B, A) 0-255, Style: esriSLSDash, esriSLSDot, esriSLSDashDot, esriSLSDashDotDot, esriSLSSolid
    Public color() As Integer ' The (ARGB) color values from 0 to 255.  We assume that Transparency is set in Alpha
    Public width As Single ' e.g. 2.4

    Sub New()

        Me.type = "esriSLS"
        ' Four elements, indices 0 to 3, all zero until assigned. Width also stays 0 unless set.
        ReDim Me.color(3)

    End Sub

End Class
End Namespace
