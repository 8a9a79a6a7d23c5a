Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping

Namespace Sondage
''' <summary>
''' Grids of sample plots: a grid of cells gridSizeX by gridSizeY, turned by an angle (degrees,
''' counter-clockwise) around the centre of the polygon's extent and shifted by an offset, and its
''' nodes inside the polygon, numbered row by row.
''' </summary>
Public Class SondageManager

    ''' <summary>Row by row always in the same direction, or turning back at each row (bidirectional).</summary>
    Public Enum NumerotationType
        UniDirectionnelle
        BiDirectionnelle
    End Enum

    ''' <summary>Rows run west to east, taken north to south; or columns run north to south, taken west to east.</summary>
    Public Enum NumerotationDirection
        OuestEst
        NordSud
    End Enum

    ''' <summary>
    ''' The grid nodes inside the polygon, in numbering order, in the map's spatial reference.
    ''' </summary>
    Public Shared Function GetPointsOnGridInPolygon(polygon As Polygon, gridSizeX As Double, gridSizeY As Double, offset As Windows.Vector, parameters As PlanSondageTaskParameters, map As Map) As List(Of MapPoint)
        Dim spatialReference = If(map?.SpatialReference, polygon.SpatialReference)
        Dim center = polygon.Extent.Center
        Dim radius = Math.Sqrt(polygon.Extent.Width ^ 2 + polygon.Extent.Height ^ 2) / 2 + Math.Max(Math.Abs(offset.X), Math.Abs(offset.Y))
        Dim countX = CInt(Math.Ceiling(radius / gridSizeX))
        Dim countY = CInt(Math.Ceiling(radius / gridSizeY))

        ' Rows from north (high j) to south, columns from west to east, in the grid's own frame.
        Dim rows As New List(Of List(Of MapPoint))
        Dim byColumns = parameters IsNot Nothing AndAlso parameters.NumerotationDirection = NumerotationDirection.NordSud
        Dim outerCount = If(byColumns, countX, countY)
        Dim innerCount = If(byColumns, countY, countX)
        For outer = -outerCount To outerCount
            Dim row As New List(Of MapPoint)
            For inner = -innerCount To innerCount
                Dim i = If(byColumns, outer, inner)
                Dim j = If(byColumns, -inner, -outer)
                Dim node = GridNode(center, i * gridSizeX + offset.X, j * gridSizeY + offset.Y, If(parameters?.Angle, 0), spatialReference)
                If GeometryEngine.Instance.Contains(polygon, node) Then row.Add(node)
            Next
            If row.Count > 0 Then rows.Add(row)
        Next

        Dim bidirectional = parameters IsNot Nothing AndAlso parameters.NumerotationType = NumerotationType.BiDirectionnelle
        Dim result As New List(Of MapPoint)
        For index = 0 To rows.Count - 1
            If bidirectional AndAlso index Mod 2 = 1 Then rows(index).Reverse()
            result.AddRange(rows(index))
        Next
        Return result
    End Function

    ''' <summary>The grid's lines across the polygon's extent, both directions.</summary>
    Public Shared Function GetPolylineGridFromPolygon(polygon As Polygon, gridSizeX As Double, gridSizeY As Double, offset As Windows.Vector, angle As Double) As List(Of Polyline)
        Dim center = polygon.Extent.Center
        Dim radius = Math.Sqrt(polygon.Extent.Width ^ 2 + polygon.Extent.Height ^ 2) / 2 + Math.Max(Math.Abs(offset.X), Math.Abs(offset.Y))
        Dim countX = CInt(Math.Ceiling(radius / gridSizeX))
        Dim countY = CInt(Math.Ceiling(radius / gridSizeY))
        Dim lines As New List(Of Polyline)
        ' Lines between nodes: each line runs along the cell edges, half a cell off the nodes.
        For i = -countX To countX + 1
            Dim x = (i - 0.5) * gridSizeX + offset.X
            lines.Add(PolylineBuilderEx.CreatePolyline({GridNode(center, x, -radius + offset.Y, angle, polygon.SpatialReference),
                                                        GridNode(center, x, radius + offset.Y, angle, polygon.SpatialReference)}, polygon.SpatialReference))
        Next
        For j = -countY To countY + 1
            Dim y = (j - 0.5) * gridSizeY + offset.Y
            lines.Add(PolylineBuilderEx.CreatePolyline({GridNode(center, -radius + offset.X, y, angle, polygon.SpatialReference),
                                                        GridNode(center, radius + offset.X, y, angle, polygon.SpatialReference)}, polygon.SpatialReference))
        Next
        Return lines
    End Function

    ''' <summary>Point at (x, y) of the grid's frame, turned by angle degrees around center.</summary>
    Private Shared Function GridNode(center As MapPoint, x As Double, y As Double, angle As Double, spatialReference As SpatialReference) As MapPoint
        Dim radians = angle * Math.PI / 180
        Return MapPointBuilderEx.CreateMapPoint(center.X + x * Math.Cos(radians) - y * Math.Sin(radians),
                                                center.Y + x * Math.Sin(radians) + y * Math.Cos(radians), spatialReference)
    End Function

End Class
End Namespace
