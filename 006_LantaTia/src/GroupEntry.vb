''' <summary>
''' Holds one timed entry: Couche, Machine and Operateur are fixed by the constructor through their
''' backing fields, while Fonction, StartTime and EndTime stay writable after creation.
''' </summary>
Public Class GroupEntry

    Public ReadOnly Property Couche As String
    Public ReadOnly Property Machine As String
    Public ReadOnly Property Operateur As String
    Public Property Fonction As String
    Public Property StartTime As DateTime
    Public Property EndTime As DateTime

    Sub New(couche As String, machine As String, operateur As String, fonction As String, startTime As DateTime, endTime As DateTime)
        _Couche = couche
        _Machine = machine
        _Operateur = operateur
        Me.StartTime = startTime
        Me.EndTime = endTime
        Me.Fonction = fonction
    End Sub

End Class
