Imports System.Threading
Imports Xunit

Public Class ClassificationTests

    Private Shared ReadOnly Start As New Date(2021, 6, 1, 7, 0, 0)

    ''' <summary>
    ''' Shake text with 15 fields, each "name:value".
    ''' </summary>
    Private Shared Function Shake(value As String) As String
        Return String.Join("|", Enumerable.Repeat("s:" & value, 15))
    End Function

    ''' <summary>
    ''' A feature as a host hands it in: a bag of named values, read and written through callbacks.
    ''' Each fix is (x, y, seconds since the previous fix, shake).
    ''' </summary>
    Private Shared Function MakeFeatures(ParamArray fixes As Object()()) As List(Of Dictionary(Of String, Object))
        Dim time = Start
        Return fixes.Select(Function(f)
                                time = time.AddSeconds(f(2))
                                Return New Dictionary(Of String, Object) From {{"X", f(0)}, {"Y", f(1)}, {"T", time}, {"Shake", f(3)}}
                            End Function).ToList
    End Function

    Private Shared Sub Classify(features As List(Of Dictionary(Of String, Object)), tempsPause As Double, vitesseTraction As Double, tempsTraction As Integer, Optional cancellation As Func(Of Boolean) = Nothing)
        Global.LantaTia.LantaTia.CalculateAttributes(features.Cast(Of Object),
            Function(f)
                Dim feature = DirectCast(f, Dictionary(Of String, Object))
                Return New Global.LantaTia.PointEntry(feature("X"), feature("Y"), feature("T"), feature("Shake"))
            End Function,
            Sub(entry, f)
                Dim feature = DirectCast(f, Dictionary(Of String, Object))
                feature("Fonction") = entry.Fonction
                feature("Frequence") = entry.Frequence
                feature("Raison") = entry.Raison
            End Sub,
            tempsPause, vitesseTraction, tempsTraction, If(cancellation, Function() False))
    End Sub

    <Fact>
    Public Sub DataTable_ClassifiesProductionPauseAndTractionInTimeOrder()
        ' 150 s between fixes: 20 moving 10 m a fix, 20 standing still, 5 pulling 100 m a fix
        ' northward, 30 moving again. Rows are added newest first; the task sorts them by time.
        Dim table As New DataTable()
        table.Columns.Add("X_coord", GetType(Double))
        table.Columns.Add("Y_coord", GetType(Double))
        table.Columns.Add("Time_", GetType(String))
        Dim fixes As New List(Of Object())
        For i = 0 To 74
            Dim x = If(i < 20, i * 10, If(i < 45, 200, 200 + (i - 44) * 10))
            Dim y = If(i < 40, 0, Math.Min(i - 39, 5) * 100)
            fixes.Add({CDbl(x), CDbl(y), Start.AddSeconds(i * 150).ToString("yyyy MM dd HH:mm:ss")})
        Next
        fixes.Reverse()
        For Each row In fixes
            table.Rows.Add(row)
        Next

        Dim result = Global.LantaTia.LantaTia.CalculateAttributes(table, 5, 1, 300)
        Dim watch = Stopwatch.StartNew()
        While Not result.IsCompleted AndAlso watch.Elapsed.TotalSeconds < 30
            Thread.Sleep(20)
        End While
        Assert.True(result.IsCompleted)

        Dim rows = table.Select("", "Time_ ASC")
        ' The first fix has no predecessor and gets nothing.
        Assert.True(IsDBNull(rows(0)("Fonction")))
        Dim expected = Enumerable.Range(1, 74).Select(Function(i) If(i < 20 OrElse i >= 45, "Production", If(i < 40, "Pause", "Traction")))
        Assert.Equal(expected, rows.Skip(1).Select(Function(r) CStr(r("Fonction"))))

        Assert.Equal(10.0, rows(1)("Distance"))
        Assert.Equal(0.24, rows(1)("Speed"))
        Assert.Equal("150 sec.", rows(1)("Frequence"))
        Assert.Equal(0.0, rows(1)("Angle"))
        Assert.Equal(2.4, rows(41)("Speed"))
        Assert.Equal(90.0, rows(41)("Angle"))
        ' The density window is one hour, 12 fixes each side: fix 30 has fixes 20 to 39 near it.
        Assert.Equal(19, rows(30)("DENSITE"))
    End Sub

    ''' <summary>
    ''' A table of fixes 150 s apart, in time order: moving 10 m a fix, then standing still.
    ''' </summary>
    Private Shared Function MakeTable(moving As Integer, still As Integer) As DataTable
        Dim table As New DataTable()
        table.Columns.Add("X_coord", GetType(Double))
        table.Columns.Add("Y_coord", GetType(Double))
        table.Columns.Add("Time_", GetType(String))
        For i = 0 To moving + still - 1
            table.Rows.Add(CDbl(Math.Min(i, moving) * 10), 0.0, Start.AddSeconds(i * 150).ToString("yyyy MM dd HH:mm:ss"))
        Next
        Return table
    End Function

    Private Shared Function Compute(table As DataTable, tempsPause As Double) As Global.LantaTia.LantaTia.TaskResult
        Dim result = Global.LantaTia.LantaTia.CalculateAttributes(table, tempsPause, 1, 300)
        Dim watch = Stopwatch.StartNew()
        While Not result.IsCompleted AndAlso watch.Elapsed.TotalSeconds < 30
            Thread.Sleep(20)
        End While
        Return result
    End Function

    <Fact>
    Public Sub DataTable_StopAtTheEndIsAPauseAndASecondRunUsesItsOwnSettings()
        ' 40 moving fixes, then 20 standing still (3000 s) up to the end of the track: the last
        ' half density window stands still too and is a pause like the rest of the stop.
        Dim table = MakeTable(40, 20)
        Assert.True(Compute(table, 5).IsCompleted)
        Dim rows = table.Select("", "Time_ ASC")
        Assert.All(rows.Skip(40), Sub(r) Assert.Equal("Pause", r("Fonction")))
        Assert.Equal(12, rows(59)("DENSITE"))

        ' Run again on the same table with a minimum pause of 60 min: the stop is too short now.
        Assert.True(Compute(table, 60).IsCompleted)
        Assert.All(table.Select("", "Time_ ASC").Skip(1), Sub(r) Assert.Equal("Production", r("Fonction")))
    End Sub

    <Fact>
    Public Sub Errors_EndTheRunInsteadOfHanging()
        ' An empty table is refused; the run still completes.
        Assert.True(Compute(MakeTable(0, 0), 5).IsCompleted)

        ' The host fails to write the first feature of a track longer than the queues between
        ' the stages: the run ends with that error.
        Dim gaveUp = False
        Dim features = MakeFeatures(Enumerable.Range(0, 3000).Select(Function(i) New Object() {i * 10.0, 0.0, 150, Nothing}).ToArray)
        Dim run = Task.Run(Sub() Global.LantaTia.LantaTia.CalculateAttributes(features.Cast(Of Object),
                               Function(f)
                                   Dim feature = DirectCast(f, Dictionary(Of String, Object))
                                   Return New Global.LantaTia.PointEntry(feature("X"), feature("Y"), feature("T"), Nothing)
                               End Function,
                               Sub(entry, f) Throw New InvalidOperationException("Écriture refusée"),
                               5, 1, 300, Function() gaveUp))
        Dim finished = Task.WhenAny(run, Task.Delay(30000)).Result Is run
        gaveUp = True
        Assert.True(finished)
        Assert.Equal("Écriture refusée", Assert.Throws(Of AggregateException)(Sub() run.Wait()).InnerException.Message)
    End Sub

    <Fact>
    Public Sub Shake_DecidesPauseOrProductionAndGpsGapsJoinPauses()
        Dim high = Shake("10"), still = Shake("0"), unreadable = Shake("x")
        ' Shake total 0 is under the limit (pause), 90 is over it (production); a shake that
        ' cannot be read is no pause. The 600 s gap is GPS inactif, and the pauses on both sides
        ' of it add up to the 600 s minimum pause; each alone would be too short.
        Dim features = Classify_(New Object()() {
            New Object() {0.0, 0.0, 0, high},
            New Object() {0.0, 0.0, 150, high}, New Object() {0.0, 0.0, 150, high},
            New Object() {0.0, 0.0, 150, still}, New Object() {5.0, 0.0, 150, still},
            New Object() {5.0, 0.0, 600, still},
            New Object() {5.0, 0.0, 150, still}, New Object() {5.0, 0.0, 150, still},
            New Object() {5.0, 0.0, 150, unreadable}, New Object() {5.0, 0.0, 150, unreadable}})
        Assert.Equal({Nothing, "Production", "Production", "Pause", "Pause", "GPS inactif", "Pause", "Pause", "Production", "Production"},
                     features.Select(Function(f) If(f.ContainsKey("Fonction"), CStr(f("Fonction")), Nothing)))
        Assert.Null(features(5)("Frequence"))
        Assert.Contains("600>500", CStr(features(5)("Raison")))
    End Sub

    <Fact>
    Public Sub Shake_EachFieldCountsOnce()
        ' Only the sixth field (index 5) moves: 15 is under the limit of 20 at 150 s, so the
        ' machine is paused.
        Dim fields = Enumerable.Repeat("s:0", 15).ToArray
        fields(5) = "s:15"
        Dim shake = String.Join("|", fields)
        Dim features = Classify_(Enumerable.Range(0, 8).Select(Function(i) New Object() {0.0, 0.0, If(i = 0, 0, 150), shake}).ToArray)
        Assert.All(features.Skip(1), Sub(f) Assert.Equal("Pause", f("Fonction")))
        Assert.Contains("(15>=20)", CStr(features(1)("Raison")))
    End Sub

    Private Shared Function Classify_(fixes As Object()()) As List(Of Dictionary(Of String, Object))
        Dim list = MakeFeatures(fixes)
        Classify(list, 10, 1, 300)
        Return list
    End Function

    <Fact>
    Public Sub Filters_RelabelIsolatedValuesShortPausesAndShortTractions()
        Dim work = Shake("10"), still = Shake("0")
        ' Labels before filtering: Production run, a lone Pause, a Pause run broken by a lone
        ' Production (5 x 150 s), a short Pause run (3 x 150 s), a lone Traction (150 s) and a
        ' Traction run of 3 x 150 s. Traction wins over a still shake.
        Dim labels = "PPPPSPPPPSSPSSPPSSSPPTPPTTTPP"
        Dim x = 0.0
        Dim fixes As New List(Of Object()) From {New Object() {x, 0.0, 0, work}}
        For Each c In labels
            If c = "T"c Then x += 100
            fixes.Add(New Object() {x, 0.0, 150, If(c = "P"c, work, still)})
        Next
        Dim features = Classify_(fixes.ToArray)
        Dim expected = "PPPPPPPPPSSSSSPPPPPPPPPPTTTPP"
        Assert.Equal(expected.Select(Function(c) If(c = "P"c, "Production", If(c = "S"c, "Pause", "Traction"))),
                     features.Skip(1).Select(Function(f) CStr(f("Fonction"))))
        Assert.Contains("valeur{s} isolé{s} : Pause -> Production", CStr(features(5)("Raison")))
        Assert.Contains("durée totale pause < temps pause min 450<600", CStr(features(17)("Raison")))
        Assert.Contains("durée totale traction < temps traction min 150<300", CStr(features(22)("Raison")))
    End Sub

    <Fact>
    Public Sub Features_EmptyInputAndCancellationStopTheWork()
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() Classify(New List(Of Dictionary(Of String, Object)), 5, 1, 300))
        Assert.Equal("La table est vide.", ex.Message)

        ' The watcher asks for cancellation before the fixes are read; nothing gets classified.
        Dim asked As New ManualResetEventSlim()
        Dim features = MakeFeatures(Enumerable.Range(0, 50).Select(Function(i) New Object() {i * 10.0, 0.0, 150, Nothing}).ToArray)
        Assert.ThrowsAny(Of OperationCanceledException)(
            Sub()
                Global.LantaTia.LantaTia.CalculateAttributes(features.Cast(Of Object),
                    Function(f)
                        asked.Wait(5000)
                        Thread.Sleep(50)
                        Dim feature = DirectCast(f, Dictionary(Of String, Object))
                        Return New Global.LantaTia.PointEntry(feature("X"), feature("Y"), feature("T"), Nothing)
                    End Function,
                    Sub(entry, f) DirectCast(f, Dictionary(Of String, Object))("Fonction") = entry.Fonction,
                    5, 1, 300,
                    Function()
                        asked.Set()
                        Return True
                    End Function)
            End Sub)
        Assert.All(features, Sub(f) Assert.False(f.ContainsKey("Fonction")))
    End Sub

End Class
