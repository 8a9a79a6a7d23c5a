' Holds one geometry kind in three linked forms: a display name, a CIM esriGeometryType and an
' ArcGIS.Core GeometryType, covering Point, Polyline and Polygon. Each RefreshGeometry overload
' stores the form it receives, derives the other two through a Select Case, then raises
' PropertyChanged for all three properties. The constructor and the GeometryName setter go through
' these overloads. The CIMGeometry and GeometryGeometry setters write only their own field and
' raise no event, so the three forms can drift apart when those setters are used.
Imports System.ComponentModel
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Geometry

Namespace Geometry
Public Class Geometry
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Declared as Object but only ever assigned strings; the GeometryName getter converts it back
    ''' to String.
    ''' </summary>
    Private _geometryName As Object
    Private _cimGeometryType As esriGeometryType
    Private _geometryGeometry As GeometryType

    Public Property GeometryName As String
        Get
            Return _geometryName
        End Get
        Set(value As String)
            _geometryName = value
            ' The field was already stored above; RefreshGeometry stores it again, updates the
            ' other two forms and notifies listeners.
            RefreshGeometry(_geometryName)
        End Set
    End Property

    Public Property CIMGeometry As esriGeometryType
        Get
            Return _cimGeometryType
        End Get
        Set(value As esriGeometryType)
            ' Sets only this field, leaving the name and core type as they were.
            _cimGeometryType = value
        End Set
    End Property

    Public Property GeometryGeometry As ArcGIS.Core.Geometry.GeometryType
        Get
            Return _geometryGeometry
        End Get
        Set(value As ArcGIS.Core.Geometry.GeometryType)
            _geometryGeometry = value
        End Set
    End Property

    Public Sub New(cimGeometryType As esriGeometryType)
        ' For a type other than the three handled, the name stays Nothing and GeometryGeometry
        ' keeps the enum's default value.
        RefreshGeometry(cimGeometryType)
    End Sub

    Public ReadOnly Property ListOfGeometryTypeNames As List(Of String)
        Get
            ' A new list is built on every read; its entries are exactly the strings matched by
            ' RefreshGeometry(String).
            Return New List(Of String) From {"Point", "Polyline", "Polygon"}
        End Get
    End Property

    Public Sub RefreshGeometry(newGeometryName As String)
        _geometryName = newGeometryName

        ' An unmatched name is still stored, but the other two fields keep their previous values
        ' and the events are still raised.
        Select Case newGeometryName
            Case "Point"
                _cimGeometryType = ArcGIS.Core.CIM.esriGeometryType.esriGeometryPoint
                _geometryGeometry = ArcGIS.Core.Geometry.GeometryType.Point
            Case "Polyline"
                _cimGeometryType = ArcGIS.Core.CIM.esriGeometryType.esriGeometryPolyline
                _geometryGeometry = ArcGIS.Core.Geometry.GeometryType.Polyline
            Case "Polygon"
                _cimGeometryType = ArcGIS.Core.CIM.esriGeometryType.esriGeometryPolygon
                _geometryGeometry = ArcGIS.Core.Geometry.GeometryType.Polygon
        End Select

        ' Raised unconditionally for all three properties, even when no value actually changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CIMGeometry"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GeometryGeometry"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GeometryName"))
    End Sub

    Public Sub RefreshGeometry(cimGeometryType As esriGeometryType)
        _cimGeometryType = cimGeometryType

        Select Case cimGeometryType
            Case ArcGIS.Core.CIM.esriGeometryType.esriGeometryPoint
                _geometryName = "Point"
                _geometryGeometry = ArcGIS.Core.Geometry.GeometryType.Point
            Case ArcGIS.Core.CIM.esriGeometryType.esriGeometryPolyline
                _geometryName = "Polyline"
                _geometryGeometry = ArcGIS.Core.Geometry.GeometryType.Polyline
            Case ArcGIS.Core.CIM.esriGeometryType.esriGeometryPolygon
                _geometryName = "Polygon"
                _geometryGeometry = ArcGIS.Core.Geometry.GeometryType.Polygon
        End Select

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CIMGeometry"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GeometryGeometry"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GeometryName"))
    End Sub

    Public Sub RefreshGeometry(coreGeometryType As ArcGIS.Core.Geometry.GeometryType)
        _geometryGeometry = coreGeometryType

        Select Case coreGeometryType
            Case ArcGIS.Core.Geometry.GeometryType.Point
                _cimGeometryType = ArcGIS.Core.CIM.esriGeometryType.esriGeometryPoint
                _geometryName = "Point"
            Case ArcGIS.Core.Geometry.GeometryType.Polyline
                _cimGeometryType = ArcGIS.Core.CIM.esriGeometryType.esriGeometryPolyline
                _geometryName = "Polyline"
            Case ArcGIS.Core.Geometry.GeometryType.Polygon
                _cimGeometryType = ArcGIS.Core.CIM.esriGeometryType.esriGeometryPolygon
                _geometryName = "Polygon"
        End Select

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CIMGeometry"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GeometryGeometry"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GeometryName"))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
