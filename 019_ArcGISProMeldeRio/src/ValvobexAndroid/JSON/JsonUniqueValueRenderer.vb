Namespace ValvobexAndroid.JSON
Public Class JsonUniqueValueRenderer

    Public type As String ' 'esriSMS' = Simple Marker Symbol /Picture Marker Symbol, 'esriSLS' =  Simple Line Symbol , 'esriSFS' = Simple Fill Symbol - Was Picture Fill Symbol (unsupported)

    ' Get the single field using the field name.
    Public field1 As String ' ArcGIS desktop can have up to 3 fields, our tablets always one
    Public fieldDelimiter As String ' Either a comma or a semicolon whilst holding the multiple values "Completed;Problem" or "Completed,Pending"


    ''' <summary>
    ''' Typed as the base JsonSymbol so a marker, line, fill or composite symbol can be assigned.
    ''' </summary>
    Public defaultSymbol As JsonSymbol ' A single symbol image string defining how everything will be rendered
    Public defaultLabel As String ' e.g. 'All other Values'

    ' With our tablets, there is one element to the array.  ArcGIS Desktop map documents can have thousands.
    Public uniqueValueInfos As List(Of JsonUniqueValueInfo)
    Sub New()
        ' Starts empty rather than Nothing so infos can be appended directly. The type, field
        ' names and defaultSymbol stay Nothing until assigned.
        Me.uniqueValueInfos = New List(Of JsonUniqueValueInfo)
    End Sub
End Class
End Namespace
