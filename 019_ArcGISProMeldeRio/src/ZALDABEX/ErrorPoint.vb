' Holds a map location paired with a type label and message, all set only once by the constructor.
Imports ArcGIS.Core.Geometry

Namespace ZALDABEX
Public Class ErrorPoint

	Public ReadOnly Property Point As MapPoint
	Public ReadOnly Property Type As String
	Public ReadOnly Property Message As String

	Public Sub New(point As MapPoint, type As String, message As String)

		Me.Point = point
		Me.Type = type
		Me.Message = message

	End Sub

End Class
End Namespace
