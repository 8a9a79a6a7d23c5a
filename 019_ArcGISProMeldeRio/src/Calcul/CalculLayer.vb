' Holds, for one feature layer entry, whether area and perimeter should be calculated, whether the
' layer is a polygon layer, and the names of the area, perimeter and length fields. The two option
' properties raise change notifications when set, while the constructor fills their backing fields
' directly.
Imports ArcGIS.Desktop.Catalog
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Editing
Imports ArcGIS.Desktop.Framework.Contracts
Imports ArcGIS.Desktop.Layouts
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.UIElement.LayerEntries
Imports System.ComponentModel

Namespace Calcul
    Public Class CalculLayer
        Inherits LayerEntry

        Private _Superficie As Boolean
        Private _perimetre As Boolean
        Private _isPolygon As Boolean = False
        ''' <summary>
        ''' These field names are plain public fields, so changing them raises no change
        ''' notification.
        ''' </summary>
        Public AreaField As String
        Public PerimField As String
        Public LengthField As String

        Public Property Superficie As Boolean
            Get
                Return _Superficie
            End Get
            Set(value As Boolean)
                _Superficie = value
                ' The string must match the property name exactly, or bound controls will not
                ' refresh.
                Me.RaisePropertyChanged("Superficie")
            End Set
        End Property

        Public Property Perimetre As Boolean
            Get
                Return _perimetre
            End Get
            Set(value As Boolean)
                _perimetre = value
                Me.RaisePropertyChanged("Perimetre")
            End Set
        End Property

        ''' <summary>
        ''' There is no setter, so this value stays as the constructor set it.
        ''' </summary>
        Public ReadOnly Property IsPolygon As Boolean
            Get
                Return _isPolygon
            End Get
        End Property

        Public Sub New(featureLayer As FeatureLayer, sup As Boolean, perim As Boolean, IsPolygon As Boolean)
            MyBase.New(featureLayer, True)
            ' Backing fields are assigned directly, so no change notification is raised during
            ' construction.
            _Superficie = sup
            _perimetre = perim
            _isPolygon = IsPolygon
        End Sub

    End Class
End Namespace
