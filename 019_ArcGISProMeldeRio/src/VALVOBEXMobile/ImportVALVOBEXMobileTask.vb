' Specialises the Android import task for VALVOBEXMobile. Both constructors pass their arguments
' unchanged to the base class: one passes an output name and geodatabase path, the other an
' existing feature layer.
Imports System.Windows
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.GSFNAV.Android

Namespace VALVOBEXMobile
Public Class ImportVALVOBEXMobileTask
    Inherits ImportAndroidTask
    Public Sub New(taskParameters As ImportAndroidTaskParameters, outputName As String, geodatabasePath As String, callerWindow As Window)
        MyBase.New(taskParameters, outputName, geodatabasePath, callerWindow)
    End Sub

    Public Sub New(taskParameters As ImportAndroidTaskParameters, outputFeatureLayerReference As FeatureLayer, callerWindow As Window)
        MyBase.New(taskParameters, outputFeatureLayerReference, callerWindow)
    End Sub

    ''' <summary>
    ''' This is the only override, and the title comes from the localized resources.
    ''' </summary>
    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.Resources.ImportationDeCouchesVALVOBEXMobile
        End Get
    End Property
End Class

End Namespace
