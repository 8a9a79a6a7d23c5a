' Plain data holder whose list fields start empty, while geodatabase and extent start as Nothing.
Namespace GSFNAV.Android

Public Class ProjectFile
    Public geodatabase As String
    Public additionalLayers As New List(Of String)
    Public hiddenLayers As New List(Of String)
    Public IPS_PE As String = ""
    Public nonEditableLayers As New List(Of String)
    Public extent As List(Of Double)

End Class
End Namespace
