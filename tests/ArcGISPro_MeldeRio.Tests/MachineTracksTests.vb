Imports System.Data.SQLite
Imports System.IO
Imports System.Windows.Controls
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.DALNOREL.GPS
Imports Xunit

''' <summary>Machine tracks imported from handheld files, each point classified (part 006).</summary>
Public Class MachineTracksTests

    <Fact>
    Public Async Function ImportMachineTracks_OneLayerPerMachine_PointsInTimeOrderAndClassified() As Task
        ' Tracks are imported into a fresh project's map.
        Dim map = NewMap()
        Dim folder = Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "traces_" & Guid.NewGuid().ToString("N"))).FullName
        ' A handheld track file is an SQLite database; the Tracklog table below is what the import
        ' reads.
        Dim file = IO.Path.Combine(folder, "journee.geogsf")
        Dim start As New Date(2024, 5, 2, 7, 0, 0)
        Using connection As New SQLiteConnection("Data Source=" & file)
            connection.Open()
            ' Time_ is text, so the import must parse it in the "yyyy MM dd HH:mm:ss" form written
            ' below.
            Using command As New SQLiteCommand("CREATE TABLE Tracklog (Machine TEXT, Machine_ID TEXT, X_coord REAL, Y_coord REAL, Time_ TEXT, valvobex_prj_wkid INTEGER)", connection)
                command.ExecuteNonQuery()
            End Using
            ' An harvester moving 10 m every 150 s (written newest first), and a forwarder's two fixes.
            For i = 29 To 0 Step -1
                ' "Abatteuse 7;Luc" puts the operator after the semicolon: "Luc" is expected in
                ' the Operateur field and in the layer name "Abatteuse_7_Luc".
                Using command As New SQLiteCommand("INSERT INTO Tracklog VALUES ('Abatteuse 7;Luc', 'A7', @x, 5184000, @time, 32188)", connection)
                    ' x runs from 457290 (i = 29, written first) down to 457000 (i = 0), 10 m
                    ' between fixes.
                    command.Parameters.AddWithValue("@x", 457000 + i * 10)
                    ' Times run from 07:00:00 (i = 0) to 08:12:30 (i = 29, 4350 s later), so the
                    ' rows are stored newest first.
                    command.Parameters.AddWithValue("@time", start.AddSeconds(i * 150).ToString("yyyy MM dd HH:mm:ss"))
                    command.ExecuteNonQuery()
                End Using
            Next
            ' The forwarder's two fixes are 100 m and 150 s apart.
            Using command As New SQLiteCommand("INSERT INTO Tracklog VALUES ('Debardeur 2', 'D2', 458000, 5185000, '2024 05 02 08:00:00', 32188), ('Debardeur 2', 'D2', 458100, 5185000, '2024 05 02 08:02:30', 32188)", connection)
                command.ExecuteNonQuery()
            End Using
        End Using

        Await OnUi(Async Function()
                       ' Item 0 of the DALNOREL gallery opens the import window.
                       Dim wnd = Await ClickGalleryItem(Of WndImportGPS)("ArcGISPro_MeldeRio_DALNORELGallery", 0)
                       Element(Of ListBox)(wnd, "lstFiles").Items.Add(file)
                       ' Grouping by machine gives each machine its own layer.
                       Element(Of RadioButton)(wnd, "radGroupByMachine").IsChecked = True
                       ' The pause, speed and traction thresholds go in as text; the direct task
                       ' call at the end passes the same three values, 5, 1 and 300, by position.
                       Element(Of TextBox)(wnd, "txtPause").Text = "5"
                       Element(Of TextBox)(wnd, "txtVitesse").Text = "1"
                       Element(Of TextBox)(wnd, "txtTraction").Text = "300"
                       Element(Of TextBox)(wnd, "txtOutput").Text = folder
                       Await wnd.RunAsync()
                   End Function)

        ' ToDictionary throws on duplicate keys, so this also checks that no two layers share a
        ' name.
        Dim layers = map.GetLayersAsFlattenedList().OfType(Of FeatureLayer).ToDictionary(Function(l) l.Name)
        Dim harvester = layers.Values.Single(Function(l) l.Name.StartsWith("Abatteuse"))
        Assert.Equal(30, Values(harvester, "Time_").Count)
        ' The first value is the earliest time, although it was written last, so the points are
        ' stored in time order.
        Assert.Equal("2024 05 02 07:00:00", Values(harvester, "Time_").First())
        Assert.All(Values(harvester, "Operateur"), Sub(o) Assert.Equal("Luc", o))
        ' Each fix after the first (which has none before it to compare with) is classified.
        Assert.All(Values(harvester, "Fonction").Skip(1), Sub(f) Assert.False(String.IsNullOrEmpty(CStr(f))))
        ' The forwarder's layer holds just its own two fixes.
        Assert.Equal(2, Values(layers.Values.Single(Function(l) l.Name.StartsWith("Debardeur")), "Machine").Count)

        ' Again, each machine into the layer the correspondence window proposes: the layer of its
        ' name (the forwarder's), else a new one named after it (the harvester's, with its operator).
        Windows.OnShown = Sub(w) If TypeOf w Is WndCorrespondance Then w.DialogResult = True
        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndImportGPS)("ArcGISPro_MeldeRio_DALNORELGallery", 0)
                       Element(Of ListBox)(wnd, "lstFiles").Items.Add(file)
                       Element(Of RadioButton)(wnd, "radCorrespondance").IsChecked = True
                       For Each setting In {("txtPause", "5"), ("txtVitesse", "1"), ("txtTraction", "300"), ("txtOutput", folder)}
                           Element(Of TextBox)(wnd, setting.Item1).Text = setting.Item2
                       Next
                       Await wnd.RunAsync()
                   End Function)
        ' Clearing the hook stops correspondence windows in later tests from being accepted on
        ' their own.
        Windows.OnShown = Nothing
        ' Four rows means the second import added its 2 fixes to the existing forwarder layer
        ' rather than making a new one.
        Assert.Equal(4, Values(layers.Values.Single(Function(l) l.Name.StartsWith("Debardeur")), "Machine").Count)
        ' The harvester's layer name comes from "Abatteuse 7;Luc" with the space and the semicolon
        ' each turned into an underscore.
        Assert.Equal(30, Values(map.GetLayersAsFlattenedList().OfType(Of FeatureLayer).Single(Function(l) l.Name = "Abatteuse_7_Luc"), "Machine").Count)

        ' No track point, no import.
        Dim empty As New ImportGPSTask(New List(Of DataRow), 5, 1, 300, "vide", folder, Nothing)
        ' Execute must refuse this with an ApplicationException.
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() empty.Execute())
    End Function

End Class
