' An open chain of points whose segments join consecutive points only, without the closing link
' that PolygonPart adds.
Namespace Geometry
Public Class PolylinePart
    Inherits Part

    ''' <summary>
    ''' The list is rebuilt on every read, so it follows InsertPoint and RemovePoint but returns new
    ''' Segment objects each time. n points give n-1 segments, and a single point gives none.
    ''' </summary>
    Public Overrides ReadOnly Property Segments As List(Of Segment)
        Get
            Return Points _
                    .[Select](Function(p, i)
                                  Dim index = i + 1
                                  ' The last point has no successor. Nothing marks it here, and
                                  ' the Where below drops it.
                                  If index >= Points.Count Then Return Nothing
                                  Return New Segment(p, Points(index))
                              End Function) _
                    .Where(Function(s) s IsNot Nothing) _
                    .ToList
        End Get
    End Property

    Public Overrides Function Clone() As Part
        Return New PolylinePart(Points.Select(Function(p) p.Clone).ToList())
    End Function

    Public Sub New(points As List(Of Point))
        MyBase.New(points)
    End Sub

End Class
End Namespace
