''' <summary>
''' One GPS fix with the attributes computed for it.
''' </summary>
Public Class PointEntry

    Public ReadOnly Property XCoord As Double
    Public ReadOnly Property YCoord As Double
    Public ReadOnly Property Time As Date?
    Public Property Shake As String

    ''' <summary>
    ''' Position of the entry in time order, and the entry just before it.
    ''' </summary>
    Public Property Index As Integer
    Public Property PreviousPointEntry As PointEntry
    ''' <summary>
    ''' Data row or feature the entry was made from.
    ''' </summary>
    Public Property OriginalFeature As Object

    Public Property Density As Integer
    Public Property DensityThreshold As Integer
    Public Property Distance As Double
    Public Property Speed As Double
    Public Property Frequence As String
    Public Property Fonction As String
    Public Property Raison As String
    Public Property Angle As Double

    Sub New(xCoord As Double, yCoord As Double, time As Date?, shake As String)
        _XCoord = xCoord
        _YCoord = yCoord
        _Time = time
        Me.Shake = shake
    End Sub

End Class
