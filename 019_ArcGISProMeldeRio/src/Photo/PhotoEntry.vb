' Holds one photo's name, date, two coordinate pairs and a spatial reference as an immutable
' record: the constructor sets every field once and the read-only properties only return them.
Namespace Photo
Public Class PhotoEntry

    Private _photoName As String
    ''' <summary>
    ''' Kept as text, so no date parsing or validation happens here.
    ''' </summary>
    Private _photoDate As String
    ''' <summary>
    ''' Nullable so a photo can lack a position; each coordinate may be Nothing independently, so
    ''' callers should check HasValue before reading Value.
    ''' </summary>
    Private _xCoord As Double?
    Private _yCoord As Double?
    ''' <summary>
    ''' No conversion happens here; this pair is stored exactly as passed, independent of XCoord and
    ''' YCoord.
    ''' </summary>
    Private _xProjectedCoord As Double?
    Private _yProjectedCoord As Double?
    Private _spatialReferenceWkid As Integer
    Private _spatialReferenceName As String

    Public ReadOnly Property PhotoName() As String
        Get
            Return _photoName
        End Get
    End Property

    Public ReadOnly Property PhotoDate() As String
        Get
            Return _photoDate
        End Get
    End Property

    Public ReadOnly Property XCoord() As Double?
        Get
            Return _xCoord
        End Get
    End Property

    Public ReadOnly Property YCoord() As Double?
        Get
            Return _yCoord
        End Get
    End Property

    Public ReadOnly Property XProjectedCoord() As Double?
        Get
            Return _xProjectedCoord
        End Get
    End Property

    Public ReadOnly Property YProjectedCoord() As Double?
        Get
            Return _yProjectedCoord
        End Get
    End Property

    Public ReadOnly Property SpatialReferenceWkid() As Integer
        Get
            Return _spatialReferenceWkid
        End Get
    End Property

    Public ReadOnly Property SpatialReferenceName() As String
        Get
            Return _spatialReferenceName
        End Get
    End Property

    ''' <summary>
    ''' Copies arguments straight into fields without validation; Nothing strings and coordinates
    ''' are accepted.
    ''' </summary>
    Public Sub New(photoName As String, photoDate As String, xCoord As Double?, yCoord As Double?, xProjectedCoord As Double?, yProjectedCoord As Double?, spatialReferenceWkid As Integer, spatialReferenceName As String)
        _photoName = photoName
        _photoDate = photoDate
        _xCoord = xCoord
        _yCoord = yCoord
        _xProjectedCoord = xProjectedCoord
        _yProjectedCoord = yProjectedCoord
        _spatialReferenceWkid = spatialReferenceWkid
        _spatialReferenceName = spatialReferenceName
    End Sub

End Class
End Namespace
