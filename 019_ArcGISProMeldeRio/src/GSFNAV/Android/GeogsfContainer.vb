Namespace GSFNAV.Android
''' <summary>Project container of the .geogsf items (Geogsf); items name it as their type.</summary>
Public Class GeogsfContainer
    Public Const ContainerName As String = "GeogsfContainer"
End Class
End Namespace
