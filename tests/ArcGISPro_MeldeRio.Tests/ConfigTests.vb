Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports ArcGISPro_MeldeRio.Calcul
Imports Xunit

''' <summary>The configuration window, from its gallery item: what it saves is what the tools use.</summary>
Public Class ConfigTests

    Private Shared Sub SaveAreaField(name As String)
        Dim wnd = ClickGalleryItem(Of WndConfig)("ArcGISPro_MeldeRio_ConfigGallery", 0)
        Element(Of TextBox)(wnd, "txtAreaField").Text = name
        Element(Of Button)(wnd, "BtnOK").RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))
    End Sub

    Private Shared Function AreaFieldUsed() As String
        AddLayer(NewMap(), "peuplements", ArcGIS.Core.Geometry.GeometryType.Polygon, New List(Of ArcGIS.Core.Data.Field))
        Dim wnd = ClickGalleryItem(Of WndCalculSupPerim)("ArcGISPro_MeldeRio_CalculationsGallery", 0)
        Dim used = wnd.Layers.Single().AreaField
        wnd.Close()
        Return used
    End Function

    <Fact>
    Public Async Function AreaFieldName_SavedByOK_UsedByTheAreaTool_AReservedNameIsRefused() As Task
        Await OnUi(Async Function()
                       NewMap()
                       Dim wnd = ClickGalleryItem(Of WndConfig)("ArcGISPro_MeldeRio_ConfigGallery", 0)
                       ' The window shows the saved settings.
                       Assert.Equal("SUPERFICIE", Element(Of TextBox)(wnd, "txtAreaField").Text)
                       Assert.Equal("12", Element(Of TextBox)(wnd, "txtAreaLen").Text)
                       wnd.Close()

                       SaveAreaField("SUP_HA")
                       Assert.Empty(Application.Current.Windows.OfType(Of WndConfig))
                       Assert.Equal("SUP_HA", AreaFieldUsed())

                       ' A field name the geodatabase keeps for itself is not saved; the window stays open.
                       SaveAreaField("shape")
                       Assert.Single(Application.Current.Windows.OfType(Of WndConfig)).Close()
                       Assert.Equal("SUP_HA", AreaFieldUsed())

                       SaveAreaField("SUPERFICIE")
                       Await Task.CompletedTask
                   End Function)
    End Function

End Class
