Namespace WMS
''' <summary>
''' Adds the slope WMS layers (LIDAR slope model, numeric slope classes) to the active map. The
''' services' addresses are not known here, so this is not written yet.
''' </summary>
Public Class WmsManager

    Public Shared Sub AddPentesLidarToMap()
        Throw New NotImplementedException("The slope WMS services are not written yet.")
    End Sub

    Public Shared Sub AddPentesNumeriquesToMap()
        Throw New NotImplementedException("The slope WMS services are not written yet.")
    End Sub

End Class
End Namespace
