''' <summary>
''' Holds an ID and a name, both set once in the constructor. Equality, hashing and ordering all use
''' Name alone and ignore ID, so two instances with the same name but different IDs count as equal
''' and collapse into one in hashed sets. CompareTo returns -1 for any argument that is not a
''' LogMachine.
''' </summary>
Public Class LogMachine
    Implements IComparable
    Public ReadOnly Property ID As String
    Public ReadOnly Property Name As String

    Public Sub New(id As String, name As String)
        _ID = id
        _Name = name
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        If (TypeOf obj IsNot LogMachine) Then
            Return False
        End If
        Return Name = CType(obj, LogMachine).Name

    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim h As New HashCode
        h.Add(Name)
        Return h.ToHashCode()
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If (TypeOf obj IsNot LogMachine) Then
            Return -1
        End If
        Return Name.CompareTo(CType(obj, LogMachine).Name)

    End Function
End Class
