Imports System.ComponentModel
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Mapping

Namespace UIElement.LayerEntries

    ''' <summary>
    ''' A feature layer as a row of a window's layer list: its name, its feature count and selected
    ''' count (with or without the layer's definition query, as the settings say), with change
    ''' notification for the row's bindings.
    ''' </summary>
    Public Class LayerEntry
        Implements INotifyPropertyChanged

        Public ReadOnly Property FeatureLayer As FeatureLayer

        Private _featureCount As Long
        Private _selectedFeatureCount As Long

        ''' <summary>With countFeatures, the counts are read now (on the host's worker thread when called from it).</summary>
        Public Sub New(featureLayer As FeatureLayer, countFeatures As Boolean)
            Me.FeatureLayer = featureLayer
            If countFeatures Then RefreshCounts()
        End Sub

        Public Overridable Property Name As String
            Get
                Return FeatureLayer.Name
            End Get
            Set(value As String)
                FeatureLayer.SetName(value)
                RaisePropertyChanged("Name")
            End Set
        End Property

        Public ReadOnly Property FeatureCount As Long
            Get
                Return _featureCount
            End Get
        End Property

        Public ReadOnly Property SelectedFeatureCount As Long
            Get
                Return _selectedFeatureCount
            End Get
        End Property

        Public Sub RefreshCounts()
            Dim filter As New QueryFilter()
            If My.Settings.useDefQueryForFeatureCount Then filter.WhereClause = FeatureLayer.DefinitionQuery
            _featureCount = FeatureLayer.GetTable().GetCount(filter)
            _selectedFeatureCount = FeatureLayer.SelectionCount
            RaisePropertyChanged("FeatureCount")
            RaisePropertyChanged("SelectedFeatureCount")
        End Sub

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace
