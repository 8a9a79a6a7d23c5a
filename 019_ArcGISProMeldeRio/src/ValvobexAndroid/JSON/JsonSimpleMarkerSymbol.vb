Namespace ValvobexAndroid.JSON
Public Class JsonSimpleMarkerSymbol
    Inherits JsonSymbol

    Public type As String  ' Esri SMS (Simple Marker Symbol)
    Public xoffset As Single
    Public yoffset As Single
    Public width As Single
    Public height As Single
    Public angle As Single

    Public color() As Integer ' (0,0,0,255) as (R, G, B, A) 0-255, (255,255,0,64) as (R, G, B, A) 0-255
    Public size As Integer
    Public style As String ' The style values are esriSMSCircle, esriSMSCross, esriSMSDiamond, esriSMSSquare, esriSMSX
    Sub New()

        Me.type = "esriSMS"
        ' An upper bound of 3 means four color elements. These start at zero, as do the offsets,
        ' width, height, angle and size.
        ReDim Me.color(3)
    End Sub

End Class
End Namespace
