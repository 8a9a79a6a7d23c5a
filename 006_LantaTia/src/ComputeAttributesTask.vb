' Classifies a time-ordered track of GPS points as Production, Pause, Traction or GPS inactif, and
' writes speed, distance, angle, density and a reason text back to each source record. Input comes
' either from a DataTable, whose rows are sorted by Time_ and keyed by an added ROW_INDEX, or from
' arbitrary features handled through two conversion callbacks. Execute first builds a linked list
' of PointEntry objects, estimates how many points arrive per hour, and computes sliding-window
' densities and density thresholds. A producer task then classifies each entry and streams it
' through four bounded filter stages, each on its own task, which regroup runs of equal Fonction;
' a single consumer task writes the results back. When a stage fails it drains its input so
' upstream stages can finish, and Execute rethrows the first task exception.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks

Friend Class ComputeAttributesTask

    ''' <summary>
    ''' Gap in seconds between consecutive points. It is the upper bound for samples used to
    ''' estimate the point frequency, and any gap above it marks a point as GPS inactif.
    ''' </summary>
    Private Const MAXIMUM_INTERVAL As Integer = 500
    ''' <summary>
    ''' Points closer than this, in coordinate units, count toward each other's density.
    ''' </summary>
    Private Const DENSITY_DISTANCE As Double = 3.5

    Private ReadOnly _dataTable As DataTable

    ''' <summary>
    ''' Not ReadOnly because Execute replaces both with the time-sorted rows and the row converter
    ''' when a DataTable is given.
    ''' </summary>
    Private _features As IEnumerable(Of Object)
    Private _getPointEntryFromFeature As Func(Of Object, PointEntry)
    Private ReadOnly _updateFeatureFromPointEntry As Action(Of PointEntry, Object)

    ''' <summary>
    ''' Minutes: ApplyPauseFilterToFeatures multiplies it by 60 before comparing it with a total in
    ''' seconds.
    ''' </summary>
    Private ReadOnly _tempsPause As Double
    Private ReadOnly _vitesseTraction As Double
    ''' <summary>
    ''' Compared directly with a total in seconds by ApplyTractionFilterToRows.
    ''' </summary>
    Private ReadOnly _tempsTraction As Integer
    Private ReadOnly _cancellationToken As CancellationToken

    ''' <summary>
    ''' Time-ordered entries shared by every stage; each entry's Index is its position here.
    ''' </summary>
    Private _pointEntries As New List(Of PointEntry)
    ''' <summary>
    ''' Expected points per hour, set by DetermineDensitySequentialCount; half of it is the density
    ''' window on each side of an entry.
    ''' </summary>
    Private _densitySequentialCount As Integer

    ''' <summary>
    ''' Raised from the processing task's thread, not from the thread that called Execute.
    ''' </summary>
    Public Event ProgressChanged As EventHandler(Of ProgressChangedEventArgs)

    ''' <summary>
    ''' Filled by ApplyFilter so that Execute can wait on every stage.
    ''' </summary>
    Private _filterTasks As New List(Of Task)

    ''' <summary>
    ''' DataTable mode; Execute fills in the features and converter before the entries are built.
    ''' </summary>
    Public Sub New(dataTable As DataTable, tempsPause As Double, vitesseTraction As Double, tempsTraction As Integer, cancellationToken As CancellationToken)

        _dataTable = dataTable
        _tempsPause = tempsPause
        _vitesseTraction = vitesseTraction
        _tempsTraction = tempsTraction
        _cancellationToken = cancellationToken

    End Sub

    ''' <summary>
    ''' Feature mode; results are written back through updateFeatureFromPointEntry.
    ''' </summary>
    Public Sub New(features As IEnumerable(Of Object), getPointEntryFromFeature As Func(Of Object, PointEntry), updateFeatureFromPointEntry As Action(Of PointEntry, Object), tempsPause As Double, vitesseTraction As Double, tempsTraction As Integer, cancellationToken As CancellationToken)

        _features = features
        _getPointEntryFromFeature = getPointEntryFromFeature
        _updateFeatureFromPointEntry = updateFeatureFromPointEntry
        _tempsPause = tempsPause
        _vitesseTraction = vitesseTraction
        _tempsTraction = tempsTraction
        _cancellationToken = cancellationToken

    End Sub

    ''' <summary>
    ''' Whichever source was given is checked. An empty source fails here, before any column is
    ''' added or any task is started.
    ''' </summary>
    Private Sub Validate()

        'VALIDATE INPUT DATA.
        If _dataTable IsNot Nothing Then
            If _dataTable.Rows.Count = 0 Then
                Throw New ApplicationException("La table est vide.")
            End If
            For Each columnName In {"X_coord", "Y_coord", "Time_"}
                If _dataTable.Columns(columnName) Is Nothing Then
                    Throw New ApplicationException(String.Format("La colonne {0} est manquante dans la table.", columnName))
                End If
            Next
        ElseIf _features IsNot Nothing Then
            If Not _features.Any Then
                Throw New ApplicationException("La table est vide.")
            End If
        End If

    End Sub

    Public Sub Execute()

        Validate()

        If _dataTable IsNot Nothing Then

            'PREPARE INPUT DATA.
            InitializeDataTable()
            ' Same Time_ ordering that InitializeDataTable used to number ROW_INDEX, so list
            ' position matches the key.
            _features = _dataTable.Select("", "Time_ ASC")
            _getPointEntryFromFeature = AddressOf GetPointEntryFromDataRow

        End If

        'CALCULATE VERIFICATION ATTRIBUTES.
        InitializePointEntries()
        ' Must run before CalculateAttributes, because the density window size depends on the
        ' sequential count.
        DetermineDensitySequentialCount()
        CalculateAttributes()

        'PROCESS POINT ENTRIES.
        Dim inputEntries As New BlockingCollection(Of PointEntry)(2500)
        Dim processingTask = Task.Factory.StartNew(Sub() ProcessPointEntries(inputEntries))

        'FILTER OUT ISOLATED VALUES.
        Dim filteredEntries = ApplyFilter(inputEntries, Sub(i, o) FilterIsolatedValues(i, o, "Pause", 2))
        filteredEntries = ApplyFilter(filteredEntries, Sub(i, o) FilterIsolatedValues(i, o, "Production", 2))
        filteredEntries = ApplyFilter(filteredEntries, AddressOf FilterPause)
        filteredEntries = ApplyFilter(filteredEntries, AddressOf FilterTraction)

        'UPDATE RESULTS.
        Dim updateResultsTask = Task.Factory.StartNew(Sub()
                                                          Try
                                                              For Each filteredEntry In filteredEntries.GetConsumingEnumerable(_cancellationToken)
                                                                  UpdateResult(filteredEntry)
                                                              Next
                                                          Catch
                                                              ' Keeps consuming so upstream stages can finish
                                                              ' adding to their bounded queues.
                                                              For Each discardedEntry In filteredEntries.GetConsumingEnumerable(_cancellationToken)
                                                              Next
                                                              Throw
                                                          End Try
                                                      End Sub)

        'WAIT TASKS COMPLETION.
        Try
            ' Waits for the producer, all filter stages and the consumer together; an exception in
            ' any of them surfaces as an AggregateException.
            Task.WaitAll(New Task() {processingTask}.Concat(_filterTasks).Concat({updateResultsTask}).ToArray)
        Catch ex As AggregateException
            If ex.InnerExceptions.Any Then
                ' Only the first inner exception reaches the caller.
                Throw ex.InnerExceptions.First
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Entries are found by Index, which equals ROW_INDEX. Entries that ProcessPointEntry rejected
    ''' never get here, so their rows keep their prior values.
    ''' </summary>
    Private Sub UpdateResult(updatedEntry As PointEntry)

        If _dataTable IsNot Nothing Then

            Dim dataRow = _dataTable.Rows.Find(updatedEntry.Index)
            dataRow("Speed") = updatedEntry.Speed
            dataRow("Distance") = updatedEntry.Distance
            dataRow("Frequence") = updatedEntry.Frequence
            dataRow("Fonction") = updatedEntry.Fonction
            dataRow("Raison") = updatedEntry.Raison
            dataRow("Angle") = updatedEntry.Angle
            dataRow("DENSITE") = updatedEntry.Density
            If _dataTable.Columns("Shake") IsNot Nothing Then
                dataRow("Shake") = updatedEntry.Shake
            End If

        Else

            _updateFeatureFromPointEntry.Invoke(updatedEntry, updatedEntry.OriginalFeature)

        End If

    End Sub

    Private Sub InitializePointEntries()

        Dim options As New ParallelOptions With {
            .MaxDegreeOfParallelism = Environment.ProcessorCount
        }

        ' AsOrdered keeps the source order while conversion runs in parallel, so the chain built
        ' below follows time order.
        _pointEntries = _features.AsParallel.AsOrdered.Select(Function(feature)
                                                                  Dim pointEntry = _getPointEntryFromFeature.Invoke(feature)
                                                                  pointEntry.OriginalFeature = feature
                                                                  Return pointEntry
                                                              End Function).ToList

        Dim index = 0
        Dim previousPointEntry As PointEntry = Nothing
        ' Links each entry to its predecessor and numbers it. The first entry has no predecessor,
        ' so it is never classified.
        For Each pointEntry In _pointEntries
            pointEntry.PreviousPointEntry = previousPointEntry
            pointEntry.Index = index
            previousPointEntry = pointEntry
            index += 1
        Next

    End Sub

    ''' <summary>
    ''' Adds the output columns that UpdateResult writes, so those writes never meet a missing
    ''' column; Shake stays optional.
    ''' </summary>
    Private Sub InitializeDataTable()

        'ADD VALIDATION COLUMNS IF MISSING.
        If _dataTable.Columns("DENSITE") Is Nothing Then
            _dataTable.Columns.Add("DENSITE", GetType(Integer))
        End If
        For Each columnName In {"Speed", "Distance", "Angle"}
            If _dataTable.Columns(columnName) Is Nothing Then
                _dataTable.Columns.Add(columnName, GetType(Double))
            End If
        Next
        For Each columnName In {"Frequence", "Fonction", "Raison"}
            If _dataTable.Columns(columnName) Is Nothing Then
                _dataTable.Columns.Add(columnName, GetType(String))
            End If
        Next

        'ADD ROW_INDEX COLUMN (PRIMARY KEY).
        If _dataTable.Columns("ROW_INDEX") Is Nothing Then
            _dataTable.Columns.Add("ROW_INDEX", GetType(Integer))
        End If
        ' ROW_INDEX is added only when missing; an existing column is reused.
        Dim rowIndex = 0
        ' Numbered in the time order Execute reads the rows in, so an entry's Index is its row's
        ' ROW_INDEX.
        For Each row As DataRow In _dataTable.Select("", "Time_ ASC")
            row("ROW_INDEX") = rowIndex
            rowIndex += 1
        Next
        ' Valid as a key because every row has just been given a distinct number.
        _dataTable.PrimaryKey = {_dataTable.Columns("ROW_INDEX")}

    End Sub

    Private Function GetPointEntryFromDataRow(dataRow As Object) As PointEntry
        Dim horaire As Nullable(Of Date) = Nothing
        Dim parsedDate As Date
        ' The value is converted to text and parsed with the invariant culture. A null or
        ' unparseable time leaves the time empty, and ProcessPointEntry then skips both this entry
        ' and the next one.
        If Date.TryParse(GetAttribute(dataRow, "Time_"), CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
            horaire = parsedDate
        End If
        Dim shake As String = Nothing
        If _dataTable.Columns("Shake") IsNot Nothing Then
            shake = GetAttribute(dataRow, "Shake")
        End If
        Return New PointEntry(GetAttribute(dataRow, "X_coord"),
                              GetAttribute(dataRow, "Y_coord"),
                              horaire,
                              shake)
    End Function

    Private Sub CalculateAttributes()

        'CALCULATE DENSITY.
        CalculateDensities()

        'CALCULATE DENSITY THRESHOLD.
        Dim densities = _pointEntries.Select(Function(p) p.Density).ToArray
        ' Each threshold takes up to 150 entries on either side of an entry, clipped to the list
        ' bounds.
        Dim maxDensityIndex = densities.Length - 1
        _pointEntries.AsParallel.ForAll(
            Sub(pointEntry)
                Dim minIndex = Math.Max(pointEntry.Index - 150, 0)
                Dim maxIndex = Math.Min(pointEntry.Index + 150, maxDensityIndex)
                Dim sample = New Integer(maxIndex - minIndex) {}
                For i As Integer = minIndex To maxIndex
                    sample(i - minIndex) = densities(i)
                Next
                Array.Sort(sample)
                ' Picks the value at 40 % of the sorted window and adds 5. In a full window of 301
                ' samples, 301 * 0.4 = 120.4 becomes index 120, the 121st smallest density; at the
                ' list start the window has 151 samples and 60.4 gives index 60.
                pointEntry.DensityThreshold = sample(sample.Length * 0.4) + 5
            End Sub
        )

    End Sub

    ''' <summary>
    ''' Sliding-window density. With 24 points per hour (a 150 s interval) the half window is 12:
    ''' the first entry becomes central when the 13th arrives. leftQueue then holds the next 12
    ''' entries and rightQueue up to 12 earlier ones. The central entry itself is never counted.
    ''' Entries still in leftQueue when the loop ends become central in turn after the loop.
    ''' </summary>
    Private Sub CalculateDensities()

        Dim leftQueue As New Queue(Of PointEntry)
        Dim centralEntry As PointEntry = Nothing
        Dim rightQueue As New Queue(Of PointEntry)
        For Each pointEntry In _pointEntries

            leftQueue.Enqueue(pointEntry)
            ' The half count is a Double. With a count of 24 the queue must exceed 12; with 25 it
            ' must exceed 12.5, that is reach 13.
            If leftQueue.Count > (_densitySequentialCount / 2) Then

                ' On the first shift there is no central entry yet, so rightQueue stays empty
                ' until the second shift.
                If centralEntry IsNot Nothing Then

                    rightQueue.Enqueue(centralEntry)
                    If rightQueue.Count > (_densitySequentialCount / 2) Then
                        rightQueue.Dequeue()
                    End If

                End If

                centralEntry = leftQueue.Dequeue

            End If

            If centralEntry IsNot Nothing Then

                ' Recomputed on each iteration while the same entry stays central and leftQueue is
                ' still growing. Once the window is full, the central entry changes every
                ' iteration, so its final value comes from its full neighbourhood.
                centralEntry.Density = CountNeighbors(centralEntry, leftQueue.Concat(rightQueue))

            End If
        Next

        ' Drains the lookahead. The last entries have fewer and fewer later neighbours; if the
        ' list is shorter than the half window, every density is computed here.
        Do While leftQueue.Count > 0

            If centralEntry IsNot Nothing Then

                rightQueue.Enqueue(centralEntry)
                If rightQueue.Count > (_densitySequentialCount / 2) Then
                    rightQueue.Dequeue()
                End If

            End If

            centralEntry = leftQueue.Dequeue
            centralEntry.Density = CountNeighbors(centralEntry, leftQueue.Concat(rightQueue))

        Loop

    End Sub

    ''' <summary>
    ''' The number of neighbor entries closer than DENSITY_DISTANCE to the central entry.
    ''' </summary>
    Private Shared Function CountNeighbors(centralEntry As PointEntry, neighborEntries As IEnumerable(Of PointEntry)) As Integer

        ' Strict distance comparison: a neighbour exactly 3.5 away is not counted.
        Dim pointEntryDensity = 0
        For Each neighborEntry In neighborEntries

            Dim dx As Double = (neighborEntry.XCoord - centralEntry.XCoord)
            Dim dy As Double = (neighborEntry.YCoord - centralEntry.YCoord)
            Dim d As Double = Math.Sqrt(dx * dx + dy * dy)
            If d < DENSITY_DISTANCE Then

                pointEntryDensity += 1

            End If
        Next
        Return pointEntryDensity

    End Function

    Private Sub DetermineDensitySequentialCount()

        Dim frequencyInSeconds As New ConcurrentQueue(Of Integer)
        ' Only the first 1000 entries are sampled. Gaps of zero, gaps of 500 s or more and entries
        ' without times are left out.
        _pointEntries.Take(1000).AsParallel.ForAll(Sub(p)
                                                       If p.PreviousPointEntry IsNot Nothing AndAlso p.Time IsNot Nothing AndAlso p.PreviousPointEntry.Time IsNot Nothing Then
                                                           Dim seconds = (p.Time.Value - p.PreviousPointEntry.Time.Value).TotalSeconds
                                                           If seconds > 0 AndAlso seconds < MAXIMUM_INTERVAL Then
                                                               frequencyInSeconds.Enqueue(seconds)
                                                           End If
                                                       End If
                                                   End Sub)
        Dim frequence As Integer
        If frequencyInSeconds.Any Then
            ' Takes the middle sorted gap. Count / 2 is rounded to an Integer, so 5 samples skip 2
            ' and give the 3rd smallest gap.
            frequence = frequencyInSeconds.OrderBy(Function(f) f).Skip(frequencyInSeconds.Count / 2).Take(1).Single
        Else
            ' With no usable gap, 150 s is assumed, which gives 24 points per hour.
            frequence = 150
        End If

        ' For example, a median gap of 150 s gives 3600 / 150 = 24, so the density window is 12
        ' entries on each side.
        _densitySequentialCount = TimeSpan.FromHours(1).TotalSeconds / frequence

    End Sub

    Private Function GetAttribute(dataRow As DataRow, columnName As String) As Object
        Dim attribute = dataRow(columnName)
        ' Null database values become Nothing, so the converters can treat them as missing.
        If IsDBNull(attribute) Then
            Return Nothing
        End If
        Return attribute
    End Function

    Private Sub CalculateDensity(pointEntry As PointEntry)

        Dim count = 0
        Dim index = pointEntry.Index
        Dim seqToSkip As Integer = Math.Max(0, index - (_densitySequentialCount / 2))
        For Each neighbor In _pointEntries.Skip(seqToSkip).Take(_densitySequentialCount)
            Dim dx = neighbor.XCoord - pointEntry.XCoord
            Dim dy = neighbor.YCoord - pointEntry.YCoord
            Dim d As Double = Math.Sqrt(dx * dx + dy * dy)
            If d < DENSITY_DISTANCE Then
                count += 1
            End If
        Next
        pointEntry.Density = count

    End Sub

    Private Sub ProcessPointEntries(entries As BlockingCollection(Of PointEntry))

        ' The Finally block always completes the queue, so the first filter stage ends even after
        ' a cancellation or failure.
        Try

            Dim percentageProgress = 0
            Dim index = 0
            For Each pointEntry In _pointEntries

                _cancellationToken.ThrowIfCancellationRequested()

                ' Rejected entries (no predecessor or no usable time) are not queued and are never
                ' written back.
                If ProcessPointEntry(pointEntry) Then

                    entries.Add(pointEntry, _cancellationToken)

                End If

                ' Rounded to an Integer; the event fires only when the rounded value changes, so
                ' index 0 raises nothing.
                Dim newPercentage As Integer = index / _pointEntries.Count * 100
                If percentageProgress <> newPercentage Then

                    RaiseEvent ProgressChanged(Me, New ProgressChangedEventArgs(newPercentage, Nothing))
                    percentageProgress = newPercentage

                End If

                index += 1

            Next

        Finally
            entries.CompleteAdding()
        End Try

    End Sub

    Private Function ProcessPointEntry(pointEntry As PointEntry) As Boolean

        ' Speed and frequency need two timed points, so these entries get no Fonction and stay out
        ' of the pipeline.
        If pointEntry.PreviousPointEntry Is Nothing OrElse pointEntry.Time Is Nothing OrElse pointEntry.PreviousPointEntry.Time Is Nothing Then
            Return False
        End If

        Dim timeDifference = pointEntry.Time.Value - pointEntry.PreviousPointEntry.Time.Value
        Dim timeDifferenceInHours As Double = timeDifference.TotalHours
        ' A point at the same time as, or earlier than, its predecessor would divide by zero or
        ' give a negative speed.
        If timeDifferenceInHours <= 0 Then
            Return False
        End If

        ' Calculate distance using Pythagoras Theorem.
        Dim deltaX = pointEntry.XCoord - pointEntry.PreviousPointEntry.XCoord
        Dim deltaY = pointEntry.YCoord - pointEntry.PreviousPointEntry.YCoord
        Dim distance = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        pointEntry.Distance = distance

        ' Calculate speed (KM/H).
        Dim speedInKPH = Math.Round(distance / 1000 / timeDifferenceInHours, 3)
        pointEntry.Speed = speedInKPH

        ' Reset here because every check and filter below appends to this text with " | "
        ' separators.
        pointEntry.Raison = ""
        Dim frequence = timeDifference.TotalSeconds
        ' GetTotalSeconds later reads this text back by taking the number before the space; a
        ' fractional value fails its Integer parse and counts as 0.
        pointEntry.Frequence = frequence.ToString & " sec."

        'DETERMINE FONCTION (PAUSE, TRACTION OR PRODUCTION).
        If IsGpsInactif(frequence) Then

            SetGpsInactif(pointEntry, frequence)

        ElseIf IsTraction(speedInKPH) Then

            SetTraction(pointEntry, speedInKPH)

        ElseIf IsShakeValid(pointEntry) Then

            If IsShakePause(pointEntry, frequence) Then

                SetShakePause(pointEntry, frequence)

            Else

                SetProduction(pointEntry)

            End If

        Else

            'iF SHAKE IS NOT VALID, DETERMINE PAUSE OR PRODUCTION BASED ON DENSITY VALUES.
            If IsDensityPause(pointEntry) Then

                SetDensityPause(pointEntry)

            Else

                SetProduction(pointEntry)

            End If

        End If

        ' Calculate angle of movement.
        Dim angle = Math.Atan2(deltaY, deltaX)
        pointEntry.Angle = angle / Math.PI * 180

        Return True

    End Function

#Region "Verification Checks"

    Private Sub SetProduction(pointEntry As PointEntry)
        pointEntry.Fonction = "Production"
        pointEntry.Raison &= "Production : pas en pause/traction/arret | "
    End Sub

    Private Function IsDensityPause(pointEntry As PointEntry) As Boolean
        ' A density equal to the threshold already counts as a pause.
        Return pointEntry.Density >= pointEntry.DensityThreshold
    End Function

    Private Sub SetShakePause(pointEntry As PointEntry, frequence As Integer)
        pointEntry.Fonction = "Pause"
        pointEntry.Raison &= $"Pause : shake < limite ({GetShakeTotal(pointEntry)}>={GetShakeLimit(frequence)}) | "
    End Sub

    Private Sub SetDensityPause(pointEntry As PointEntry)
        pointEntry.Fonction = "Pause"
        pointEntry.Raison &= $"Pause : densité > limite ({pointEntry.Density}>={pointEntry.DensityThreshold}) | "
    End Sub

    Private Function IsShakeValid(entry As PointEntry) As Boolean
        Dim shakeData = entry.Shake
        If String.IsNullOrEmpty(shakeData) Then
            Return False
        End If
        Dim shakes = shakeData.Split("|"c)
        ' Exactly 15 "|"-separated fields are required. GetShakeTotal reads the value after the
        ' last ":" in fields 3 to 11.
        Return (shakes.Count = Constants.SHAKE_COLUMN_COUNT)
    End Function

    Private Function IsShakePause(entry As PointEntry, frequence As Double) As Boolean
        Dim shakeTotal = GetShakeTotal(entry)
        ' -1 signals unparseable shake fields, which then fall through to Production rather than
        ' Pause.
        If shakeTotal = -1 Then
            Return False
        End If
        Return shakeTotal < GetShakeLimit(frequence)
    End Function

    Private Function GetShakeLimit(frequence As Double) As Double
        ' Scales 20 per 150 s of gap: a 300 s gap gives a limit of 40.
        Return 20 * (frequence / 150)
    End Function

    Private Function GetShakeTotal(entry As PointEntry) As Integer
        Try
            Dim shakeData = entry.Shake
            Dim shakes = shakeData.Split("|"c)
            Dim diX2 = Integer.Parse(shakes(3).Split(":"c).Last)
            Dim diY2 = Integer.Parse(shakes(4).Split(":"c).Last)
            Dim diZ2 = Integer.Parse(shakes(5).Split(":"c).Last)
            Dim horOuverture = Integer.Parse(shakes(6).Split(":"c).Last)
            Dim horFermeture = Integer.Parse(shakes(7).Split(":"c).Last)
            Dim vitAtteinte10Tours = Integer.Parse(shakes(8).Split(":"c).Last)
            Dim nbToursFaibleAmplitude = Integer.Parse(shakes(9).Split(":"c).Last)
            Dim nbToursFaibleAmplitudeConsecutive = Integer.Parse(shakes(10).Split(":"c).Last)
            Dim diXY2 = Integer.Parse(shakes(11).Split(":"c).Last)
            ' Sum of the nine numeric fields. Any missing field or bad integer makes the Catch
            ' return -1.
            Return {diX2, diY2, diZ2, horOuverture, horFermeture, vitAtteinte10Tours, nbToursFaibleAmplitude, nbToursFaibleAmplitudeConsecutive, diXY2}.Sum
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Sub SetTraction(entry As PointEntry, speedInKPH As Double)
        entry.Fonction = "Traction"
        entry.Raison &= $"Traction : vitesse > vitesse traction ({speedInKPH}>{_vitesseTraction}) | "
    End Sub

    Private Function IsGpsInactif(frequence As Double) As Boolean
        ' Strictly greater: a gap of exactly 500 s is still classified normally.
        Return frequence > MAXIMUM_INTERVAL
    End Function

    Private Function IsTraction(speedInKPH As Double) As Boolean
        Return speedInKPH > _vitesseTraction
    End Function

    Private Shared Sub SetGpsInactif(entry As PointEntry, frequence As Double)
        ' Cleared so GetTotalSeconds counts these entries as 0 seconds in pause totals.
        entry.Frequence = Nothing
        entry.Fonction = "GPS inactif"
        entry.Raison &= $"GPS inactif : frequence > interval max ({frequence}>{MAXIMUM_INTERVAL}) | "
    End Sub

#End Region

    Private Function ApplyFilter(inputEntries As BlockingCollection(Of PointEntry), filterFunction As Action(Of BlockingCollection(Of PointEntry), BlockingCollection(Of PointEntry))) As BlockingCollection(Of PointEntry)

        ' Each stage gets its own bounded output, which becomes the next stage's input.
        Dim outputEntries As New BlockingCollection(Of PointEntry)(2500)
        _filterTasks.Add(Task.Factory.StartNew(Sub()
                                                   Try
                                                       filterFunction.Invoke(inputEntries, outputEntries)
                                                   Catch
                                                       ' Keeps consuming the input so upstream stages
                                                       ' can finish adding to their bounded queues.
                                                       For Each discardedEntry In inputEntries.GetConsumingEnumerable(_cancellationToken)
                                                       Next
                                                       ' Rethrown after draining, so Task.WaitAll in
                                                       ' Execute still sees the failure.
                                                       Throw
                                                   Finally
                                                       ' Completing the output in every case lets the
                                                       ' downstream GetConsumingEnumerable end instead of
                                                       ' waiting forever.
                                                       outputEntries.CompleteAdding()
                                                   End Try
                                               End Sub))

        Return outputEntries

    End Function

    ''' <summary>
    ''' Grouping compares the Fonction values as they arrive from the previous stage.
    ''' </summary>
    Private Sub FilterIsolatedValues(inputEntries As BlockingCollection(Of PointEntry), outputEntries As BlockingCollection(Of PointEntry), fonctionValue As String, minimumGroupSize As Integer)

        'FILTER OUT ISOLATED VALUES:
        '- A group is isolated if it has fewer than a certain number of points

        Dim fonction As String = Nothing
        For Each entries In GroupFeaturesByFonction(inputEntries.GetConsumingEnumerable(_cancellationToken))

            _cancellationToken.ThrowIfCancellationRequested()

            ' A run with fewer entries than minimumGroupSize takes the previous run's Fonction.
            ' For example, Production, Production, Pause, Production turns the lone Pause into
            ' Production. The first run has no predecessor and is never changed, and a run
            ' following GPS inactif is kept.
            If fonction IsNot Nothing AndAlso
                fonction <> "GPS inactif" AndAlso
                entries.Count < minimumGroupSize AndAlso
                If(entries.First.Fonction, "").Equals(fonctionValue) Then

                For Each e In entries
                    e.Fonction = fonction
                    e.Raison &= $"{fonction} :{entries.Count} valeur{{s}} isolé{{s}} : {fonctionValue} -> {fonction} | "
                Next

            End If

            ' Reads the group's Fonction after any rewrite, so a rewritten run passes its new
            ' value on as the predecessor.
            fonction = entries.First.Fonction
            For Each entry In entries
                outputEntries.Add(entry, _cancellationToken)
            Next

        Next

    End Sub

    Private Sub FilterPause(inputEntries As BlockingCollection(Of PointEntry), outputEntries As BlockingCollection(Of PointEntry))
        ' Pause and GPS inactif are grouped together, so a pause interrupted by a signal gap is
        ' judged as one run.
        For Each entries In GroupFeaturesByFonction(inputEntries.GetConsumingEnumerable(_cancellationToken), "Pause", "GPS inactif")

            _cancellationToken.ThrowIfCancellationRequested()

            ApplyPauseFilterToFeatures(entries)
            For Each entry In entries
                outputEntries.Add(entry, _cancellationToken)
            Next
        Next
    End Sub

    Private Sub FilterTraction(inputEntries As BlockingCollection(Of PointEntry), outputEntries As BlockingCollection(Of PointEntry))
        For Each entries In GroupFeaturesByFonction(inputEntries.GetConsumingEnumerable(_cancellationToken))

            _cancellationToken.ThrowIfCancellationRequested()

            ApplyTractionFilterToRows(entries)
            For Each entry In entries
                outputEntries.Add(entry, _cancellationToken)
            Next

        Next
    End Sub

    Private Sub ApplyPauseFilterToFeatures(entries As IEnumerable(Of PointEntry))

        'SET PROPER VALUES FOR PAUSE FEATURES:
        ' - If the duration of the pause is too short, set production to all features involved

        If Not entries.Any Then
            Exit Sub
        End If

        ' A group that mixes in other functions only arises from entries with no Fonction; such a
        ' group is left unchanged.
        If entries.All(Function(e) e.Fonction = "Pause" Or e.Fonction = "GPS inactif") Then

            ' Holds seconds despite its name; GPS inactif entries add 0 because their Frequence
            ' was cleared. For example, three Pause entries of "150 sec." total 450 s, below a
            ' 10-minute minimum (600 s), so all three become Production.
            Dim dureeTotalPauseEnMinutes = GetTotalSeconds(entries)
            If dureeTotalPauseEnMinutes < _tempsPause * 60 Then

                ' Only Pause entries are converted; GPS inactif entries keep their function.
                For Each entry In entries
                    If entry.Fonction = "Pause" Then

                        entry.Fonction = "Production"
                        entry.Raison &= $"Production: durée totale pause < temps pause min {dureeTotalPauseEnMinutes}<{_tempsPause * 60} | "

                    End If
                Next

            End If

        End If

    End Sub

    Private Sub ApplyTractionFilterToRows(entries As IEnumerable(Of PointEntry))

        'SET PRODUCTION FOR TRACTION ENTRIES WHOSE DURATION IS TOO SHORT.

        If Not entries.Any Then
            Exit Sub
        End If

        If entries.All(Function(p) p.Fonction = "Traction") Then
            Dim dureeTractionEnMinutes = GetTotalSeconds(entries)
            ' Compared in seconds; a run of two "150 sec." Traction entries (300 s) becomes
            ' Production when _tempsTraction exceeds 300.
            If dureeTractionEnMinutes < _tempsTraction Then

                For Each entry In entries
                    entry.Fonction = "Production"
                    entry.Raison &= $"Production: durée totale traction < temps traction min {dureeTractionEnMinutes}<{_tempsTraction} | "
                Next

            End If
        End If

    End Sub

    Private Function GroupFeaturesByFonction(entries As IEnumerable(Of PointEntry), ParamArray fonctionsToGroupTogether As String()) As IEnumerable(Of IEnumerable(Of PointEntry))
        Return GroupWhile(entries, Function(f1, f2)

                                       'Group entries together if they have the same function, if they have no function, or if they both belongs to a list of functions to group together (eg: PAUSE and GPS INACTIF)
                                       Dim f1fonction = If(f1.Fonction, "").ToString
                                       Dim f2fonction = If(f2.Fonction, "").ToString

                                       If f1fonction = f2fonction Then Return True
                                       If fonctionsToGroupTogether.Contains(f1fonction) AndAlso fonctionsToGroupTogether.Contains(f2fonction) Then Return True

                                       Return False

                                   End Function)
    End Function

    Private Function GetTotalSeconds(entries As IEnumerable(Of PointEntry)) As Integer
        Return entries.Sum(Function(p)

                               ' Missing Frequence counts as "0 sec.".
                               Dim time = If(p.Frequence, "0 sec.").ToString
                               If Not time.Contains(" ") Then
                                   Return 0 'UNEXPECTED STRING FORMAT.
                               End If
                               Dim number As Integer
                               If Not Integer.TryParse(time.Split(" "c).First, number) Then
                                   Return 0 'UNEXPECTED STRING FORMAT.
                               End If
                               Return number

                           End Function)
    End Function

    ''' <summary>
    ''' Lazily splits a sequence into runs of consecutive items for which condition(previous, item)
    ''' holds. A run is yielded only when a non-matching item arrives or the source ends, so within
    ''' the pipeline a long run stays buffered until it closes.
    ''' </summary>
    Private Iterator Function GroupWhile(Of T)(source As IEnumerable(Of T), condition As Func(Of T, T, Boolean)) As IEnumerable(Of IEnumerable(Of T))
        Dim previous As T = Nothing
        Dim group As New List(Of T)
        For Each item In source
            ' The check against Nothing only skips the condition for the first item, since entries
            ' are never Nothing.
            If previous IsNot Nothing AndAlso Not condition.Invoke(previous, item) Then
                Yield group
                group = New List(Of T)
            End If
            group.Add(item)
            previous = item
        Next
        ' An empty source yields no group at all.
        If group.Any Then
            Yield group
        End If
    End Function

End Class
