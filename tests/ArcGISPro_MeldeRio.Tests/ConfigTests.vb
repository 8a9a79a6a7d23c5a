Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports ArcGISPro_MeldeRio.Calcul
Imports Xunit

''' <summary>The configuration window, from its gallery item: what it saves is what the tools use.</summary>
Public Class ConfigTests

    ''' <summary>
    ''' Opens the configuration window from the first item of its gallery, types the field name and
    ''' presses OK. It does not check whether the window closed, because a refused name keeps it
    ''' open and each caller asserts on that itself.
    ''' </summary>
    Private Shared Async Function SaveAreaField(name As String) As Task
        Dim wnd = Await ClickGalleryItem(Of WndConfig)("ArcGISPro_MeldeRio_ConfigGallery", 0)
        Element(Of TextBox)(wnd, "txtAreaField").Text = name
        Await Click(Element(Of Button)(wnd, "BtnOK"))
    End Function

    ''' <summary>
    ''' Reports which area field the area tool would use. It adds a polygon layer to a fresh map,
    ''' opens the calculation window and reads the field given to its single layer. It then closes
    ''' that window so the next call opens a new one.
    ''' </summary>
    Private Shared Async Function AreaFieldUsed() As Task(Of String)
        AddLayer(NewMap(), "peuplements", ArcGIS.Core.Geometry.GeometryType.Polygon, New List(Of ArcGIS.Core.Data.Field))
        Dim wnd = Await ClickGalleryItem(Of WndCalculSupPerim)("ArcGISPro_MeldeRio_CalculationsGallery", 0)
        Dim used = wnd.Layers.Single().AreaField
        wnd.Close()
        Return used
    End Function

    ''' <summary>
    ''' Starts from the defaults, SUPERFICIE and 12. It saves SUP_HA and sees the tool use it, then
    ''' tries a reserved name and checks that the earlier value survives.
    ''' </summary>
    <Fact>
    Public Async Function AreaFieldName_SavedByOK_UsedByTheAreaTool_AReservedNameIsRefused() As Task
        Await OnUi(Async Function()
                       NewMap()
                       Dim wnd = Await ClickGalleryItem(Of WndConfig)("ArcGISPro_MeldeRio_ConfigGallery", 0)
                       ' The window shows the saved settings.
                       Assert.Equal("SUPERFICIE", Element(Of TextBox)(wnd, "txtAreaField").Text)
                       Assert.Equal("12", Element(Of TextBox)(wnd, "txtAreaLen").Text)
                       wnd.Close()

                       Await SaveAreaField("SUP_HA")
                       Assert.Empty(Application.Current.Windows.OfType(Of WndConfig))
                       Assert.Equal("SUP_HA", Await AreaFieldUsed())

                       ' A field name the geodatabase keeps for itself is not saved; the window stays open.
                       Await SaveAreaField("shape")
                       ' Assert.Single proves the window stayed open after the refused OK, and the
                       ' Close on its result clears it so the next gallery click starts fresh.
                       Assert.Single(Application.Current.Windows.OfType(Of WndConfig)).Close()
                       Assert.Equal("SUP_HA", Await AreaFieldUsed())

                       ' Puts the default back, so tests that run afterwards read SUPERFICIE
                       ' again.
                       Await SaveAreaField("SUPERFICIE")
                   End Function)
    End Function

    <Fact>
    Public Async Function ALengthLeftEmpty_ByAnInvalidValue_KeepsItsSavedValue_TheOtherSettingsAreSaved() As Task
        Await OnUi(Async Function()
                       NewMap()
                       Dim wnd = Await ClickGalleryItem(Of WndConfig)("ArcGISPro_MeldeRio_ConfigGallery", 0)
                       Dim length = Element(Of TextBox)(wnd, "txtAreaLen")
                       length.Text = "douze"
                       ' LostFocus is raised by hand because no real focus change happens here.
                       ' Leaving the box with a non-number clears it, as the next assert shows.
                       length.RaiseEvent(New RoutedEventArgs(System.Windows.UIElement.LostFocusEvent))
                       Assert.Equal("", length.Text)
                       Element(Of TextBox)(wnd, "txtAreaField").Text = "SUP_HA"
                       Await Click(Element(Of Button)(wnd, "BtnOK"))
                       Assert.Empty(Application.Current.Windows.OfType(Of WndConfig))
                       Assert.Equal("SUP_HA", Await AreaFieldUsed())

                       wnd = Await ClickGalleryItem(Of WndConfig)("ArcGISPro_MeldeRio_ConfigGallery", 0)
                       ' The reopened window shows 12. The cleared length was not saved, while the
                       ' field name sent with the same OK was.
                       Assert.Equal("12", Element(Of TextBox)(wnd, "txtAreaLen").Text)
                       wnd.Close()
                       Await SaveAreaField("SUPERFICIE")
                   End Function)
    End Function

End Class
