' Holds the export choices for one feature layer: whether it is exported, which field labels it,
' the scale threshold, the priority, the obstacle field, the exported attributes and the renderer.
' The constructor fills these from the layer's current state. The scale is matched against the
' caller's scale list, and the priority starts at the entry whose Value is PriorityValue.None.
' Label entries are filled on the ArcGIS Pro worker thread, so bindings see LabelEntries grow and
' LabelEntry change after construction. Each setter raises PropertyChanged through the base class
' so bound controls refresh.
Imports System.Collections.ObjectModel
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.GSFNAV.Windows
Imports ArcGISPro_MeldeRio.UIElement.LayerEntries
Imports ArcGISPro_MeldeRio.WpfHelpers
Imports System.Text.RegularExpressions

Public Class GSFNAVWindowsLayerEntry
    Inherits LayerEntry

    ''' <summary>
    ''' scaleEntries and prioritiesEntries are lists supplied by the caller. The scale and priority
    ''' chosen here are elements of those lists, so they match the items of a bound list by
    ''' reference.
    ''' </summary>
    Public Sub New(featureLayer As FeatureLayer, scaleEntries As List(Of ScaleEntry), prioritiesEntries As List(Of PriorityEntry), isExported As Boolean)
        MyBase.New(featureLayer, True)
        Me._isExported = isExported

        'LA LISTE DES SCALE ENTRIES DOIT ÊTRE DÉFINIE AVANT LE SCALE ENTRY
        Me.DefineLabelEntry()
        Me.DefineScaleEntry(scaleEntries)
        ' If no priority entry has Value None, FirstOrDefault leaves PriorityEntry as Nothing. The
        ' field is written directly, so no PropertyChanged is raised during construction.
        Me._priorityEntry = prioritiesEntries.FirstOrDefault(Function(priorityEntry) priorityEntry.Value = PriorityValue.None)
    End Sub

    ''' <summary>
    ''' The initializer True is overwritten by the constructor argument, because field initializers
    ''' run before the constructor body.
    ''' </summary>
    Private _isExported As Boolean = True
    Public Property IsExported() As Boolean
        Get
            Return Me._isExported
        End Get
        Set(ByVal value As Boolean)
            Me._isExported = value
            MyBase.RaisePropertyChanged("IsExported")
        End Set
    End Property

    Private _symbolEntry As SymbolEntry
    Public Property SymbolEntry() As SymbolEntry
        Get
            Return Me._symbolEntry
        End Get
        Set(ByVal value As SymbolEntry)
            Me._symbolEntry = value
            MyBase.RaisePropertyChanged("SymbolEntry")
        End Set
    End Property

    Private ReadOnly _window As System.Windows.Window
    ''' <summary>
    ''' After construction this holds the NoneLabelEntry first, followed by one FieldLabelEntry for
    ''' each name returned by GetFieldsForLabel, in that order.
    ''' </summary>
    Private _labelEntries As New ObservableCollection(Of LabelEntry)
    Public ReadOnly Property LabelEntries As ObservableCollection(Of LabelEntry)
        Get
            Return _labelEntries
        End Get
    End Property

    Private _labelEntry As LabelEntry
    Public Property LabelEntry() As LabelEntry
        Get
            Return Me._labelEntry
        End Get
        Set(ByVal value As LabelEntry)
            Me._labelEntry = value
            MyBase.RaisePropertyChanged("LabelEntry")
        End Set
    End Property


    ''' <summary>
    ''' Picks the label entry from the layer's first label class. When labels are visible, the first
    ''' field name in its expression is extracted and matched against the FieldLabelEntry labels. If
    ''' labels are hidden, nothing is extracted or no entry matches, the NoneLabelEntry is chosen.
    ''' Calling this again appends another None entry and another set of field entries.
    ''' </summary>
    Public Sub DefineLabelEntry()

        Dim fields As List(Of String)
        Dim noneEntry = New NoneLabelEntry()
        LabelEntries.Add(noneEntry)
        ' This task is not awaited, so the constructor returns before the field entries exist and
        ' before LabelEntry is chosen. Until then LabelEntry is Nothing. The result is set through
        ' the LabelEntry property, so PropertyChanged is raised for LabelEntry.
        QueuedTask.Run(Sub()

                           fields = GetFieldsForLabel(Me.FeatureLayer, Nothing)
                           For Each field In fields
                               LabelEntries.Add(New FieldLabelEntry(field))
                           Next
                           If Me.FeatureLayer.IsLabelVisible Then
                               Dim labelValue As String

                               ' Only the first label class is examined, so other label classes
                               ' never affect the choice.
                               If Me.FeatureLayer.LabelClasses.First().ExpressionEngine = LabelExpressionEngine.Arcade Then
                                   ' Group 2 is the text after $feature and one more character, up
                                   ' to the first space. Example: for $feature.NOM + ' ' +
                                   ' $feature.NO the match yields NOM.
                                   Dim labelRegex = New Regex("(\$feature.([^\ ]*))")
                                   Dim mLabel As Match = labelRegex.Match(Me.FeatureLayer.LabelClasses.FirstOrDefault().Expression)
                                   If mLabel.Success Then
                                       labelValue = mLabel.Groups(2).Value
                                   Else
                                       labelValue = String.Empty
                                   End If
                               Else
                                   ' Non-Arcade expressions use bracketed field names, and the
                                   ' first one wins. Example: [NOM] & " " & [NO] gives NOM in
                                   ' group 1.
                                   Dim labelRegex = New Regex("\[([^\]]*)\]")
                                   Dim mLabel As Match = labelRegex.Match(Me.FeatureLayer.LabelClasses.FirstOrDefault().Expression)
                                   If mLabel.Success Then
                                       labelValue = mLabel.Groups(1).Value
                                   Else
                                       labelValue = String.Empty
                                   End If
                               End If

                               ' An empty result skips matching, so the None fallback below
                               ' applies. A name that is not among the field entries makes
                               ' FirstOrDefault return Nothing, and the next check also turns that
                               ' into None.
                               If Not labelValue = "" Then
                                   Me.LabelEntry = Me._labelEntries.OfType(Of FieldLabelEntry).FirstOrDefault(Function(entry) entry.Label = labelValue)
                               End If
                           End If
                           If Me._labelEntry Is Nothing Then
                               Me.LabelEntry = noneEntry
                           End If
                       End Sub)

    End Sub

    Private _scaleEntry As ScaleEntry
    Public Property ScaleEntry() As ScaleEntry
        Get
            Return Me._scaleEntry
        End Get
        Set(ByVal value As ScaleEntry)
            Me._scaleEntry = value
            MyBase.RaisePropertyChanged("ScaleEntry")
        End Set
    End Property

    ''' <summary>
    ''' Writes the field directly, so no PropertyChanged is raised. Either branch yields Nothing
    ''' when the list has no entry of the wanted kind.
    ''' </summary>
    Public Sub DefineScaleEntry(scaleEntries As List(Of ScaleEntry))
        If Me.FeatureLayer.MinScale > 0 Then
            ' Picks the ValueScaleEntry closest in value to MinScale, and the stable OrderBy keeps
            ' the earlier entry on a tie. Example: values 10000, 20000 and 50000 with MinScale
            ' 24000 give distances 14000, 4000 and 26000, so 20000 is chosen. A MinScale of 0 or
            ' below takes the NoneScaleEntry.
            Me._scaleEntry = scaleEntries.OfType(Of ValueScaleEntry).OrderBy(Function(entry) Math.Abs(entry.Value - Me.FeatureLayer.MinScale)).FirstOrDefault
        Else
            Me._scaleEntry = scaleEntries.OfType(Of NoneScaleEntry).FirstOrDefault
        End If
    End Sub

    Private _priorityEntry As PriorityEntry
    Public Property PriorityEntry() As PriorityEntry
        Get
            Return Me._priorityEntry
        End Get
        Set(ByVal value As PriorityEntry)
            Me._priorityEntry = value
            MyBase.RaisePropertyChanged("PriorityEntry")
        End Set
    End Property

    ''' <summary>
    ''' This is a plain List, so changes to its contents raise no notification. Bound controls only
    ''' see the items present when they read it.
    ''' </summary>
    Private ReadOnly _obstacleFields As New List(Of LabeledItem)
    Public ReadOnly Property ObstacleFields As List(Of LabeledItem)
        Get
            Return Me._obstacleFields
        End Get
    End Property

    Private _obstacleField As String = Nothing
    Public Property ObstacleField() As String
        Get
            Return Me._obstacleField
        End Get
        Set(ByVal value As String)
            Me._obstacleField = value
            MyBase.RaisePropertyChanged("ObstacleField")
        End Set
    End Property

    ''' <summary>
    ''' WithEvents lets the Handles clause below attach to this collection. The field is assigned
    ''' only here, so the handler stays attached for the object's lifetime.
    ''' </summary>
    Private WithEvents _exportedAttributes As ObservableCollection(Of String) = New ObservableCollection(Of String)

    ''' <summary>
    ''' Any change to the collection re-raises ExportedAttributesLabel, because that text depends on
    ''' the count.
    ''' </summary>
    Private Sub ExportedAttributes_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _exportedAttributes.CollectionChanged
        MyBase.RaisePropertyChanged("ExportedAttributesLabel")
    End Sub


    Public ReadOnly Property ExportedAttributes As ObservableCollection(Of String)
        Get
            Return Me._exportedAttributes
        End Get
    End Property


    ''' <summary>
    ''' Example: 0 items gives Aucun, 1 gives 1 attribut, and 3 gives 3 attributs.
    ''' </summary>
    Public ReadOnly Property ExportedAttributesLabel As String
        Get
            If Me.ExportedAttributes.Count = 0 Then
                Return "Aucun"
            ElseIf Me.ExportedAttributes.Count = 1 Then
                Return "1 attribut"
            Else
                Return Me.ExportedAttributes.Count.ToString + " attributs"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other settable properties, this one raises no PropertyChanged.
    ''' </summary>
    Public Property Renderer As CIMRenderer

End Class
