' A layer entry for a feature layer that also gives its feature counts as text ratios.
Imports System.ComponentModel
Imports ArcGIS.Desktop.Internal.Mapping
Imports ArcGIS.Desktop.Mapping

Namespace UIElement.LayerEntries

    Public Class DetailedSelectionEntry
        Inherits LayerEntry

        Public Sub New(ByVal featureLayer As FeatureLayer)
            MyBase.New(featureLayer, True)
        End Sub

        Public ReadOnly Property SelectionRatio() As String
            Get
                ' With 3 of 10 features selected, this yields "3/10".
                Return SelectedFeatureCount.ToString & "/" & FeatureCount.ToString
            End Get
        End Property

        Public ReadOnly Property FullRatio() As String
            Get
                ' Uses the total on both sides, so 10 features give "10/10" whatever is selected.
                Return FeatureCount.ToString & "/" & FeatureCount.ToString
            End Get
        End Property

    End Class
End Namespace
