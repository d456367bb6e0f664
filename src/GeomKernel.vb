Namespace Global.TORTERIO.GeomKernel
    Public Class TORTERIOPoint
        Public x, y As Double

        Public Sub New(x As Double, y As Double)
            Me.x = x
            Me.y = y
        End Sub
    End Class

    Public Class TORTERIOPointList
        Inherits List(Of TORTERIOPoint)
    End Class

    ' A side up to the next side's StartPoint: straight for Bulge 0, else an arc.
    Public Class TORTERIOSegment
        Public StartPoint As TORTERIOPoint
        Public Bulge As Double
    End Class

    ' A ring, built from a closed point list (its last point repeats the first).
    Public Class TORTERIOPolygon
        Public ReadOnly Segments As New List(Of TORTERIOSegment)

        Public Sub New(points As TORTERIOPointList)
            For i = 0 To points.Count - 2
                Segments.Add(New TORTERIOSegment With {.StartPoint = points(i)})
            Next
        End Sub

        Public ReadOnly Property SegmentsCount As Integer
            Get
                Return Segments.Count
            End Get
        End Property

        ' The straight ring's area, positive either way round.
        Public ReadOnly Property area As Double
            Get
                Dim sum As Double = 0.0
                For i = 0 To SegmentsCount - 1
                    Dim p = Segments(i).StartPoint, q = Segments((i + 1) Mod SegmentsCount).StartPoint
                    sum += p.x * q.y - q.x * p.y
                Next
                Return Math.Abs(sum / 2)
            End Get
        End Property
    End Class

    Public Class TORTERIOMath
        Public Shared Tolerance As Double = 0.01

        ' The point inside polygon and outside holes farthest from their edges, to within Tolerance
        ' (a pole of inaccessibility search over ever finer cells); Nothing for a ring without area.
        Public Shared Function GetPolygonAnnpoint(polygon As TORTERIOPolygon, holes As List(Of TORTERIOPolygon)) As TORTERIOPoint
            If polygon.area = 0 Then Return Nothing
            Dim rings As New List(Of TORTERIOPolygon) From {polygon}
            If holes IsNot Nothing Then rings.AddRange(holes)
            Dim xs = polygon.Segments.Select(Function(s) s.StartPoint.x), ys = polygon.Segments.Select(Function(s) s.StartPoint.y)
            Dim size = Math.Min(xs.Max - xs.Min, ys.Max - ys.Min)
            ' A cell: {x, y, half its size, its centre's distance, the most any point in it can reach}.
            Dim cells As New List(Of Double()), best As Double() = Nothing
            Dim addCell = Sub(x As Double, y As Double, h As Double)
                              Dim d = EdgeDistance(x, y, rings)
                              Dim cell = {x, y, h, d, d + h * Math.Sqrt(2)}
                              cells.Add(cell)
                              If best Is Nothing OrElse d > best(3) Then best = cell
                          End Sub
            For x = xs.Min To xs.Max Step size
                For y = ys.Min To ys.Max Step size
                    addCell(x + size / 2, y + size / 2, size / 2)
                Next
            Next
            Do
                Dim cell = cells.Aggregate(Function(a, b) If(b(4) > a(4), b, a))
                If cell(4) - best(3) <= Tolerance Then Return New TORTERIOPoint(best(0), best(1))
                cells.Remove(cell)
                Dim h = cell(2) / 2
                For Each dx In {-h, h}
                    For Each dy In {-h, h}
                        addCell(cell(0) + dx, cell(1) + dy, h)
                    Next
                Next
            Loop
        End Function

        ' The distance to the rings' nearest edge, negative outside them (even-odd, so holes are outside).
        Private Shared Function EdgeDistance(x As Double, y As Double, rings As List(Of TORTERIOPolygon)) As Double
            Dim inside = False, distance = Double.MaxValue
            For Each ring In rings
                For i = 0 To ring.SegmentsCount - 1
                    Dim a = ring.Segments(i).StartPoint, b = ring.Segments((i + 1) Mod ring.SegmentsCount).StartPoint
                    Dim dx = b.x - a.x, dy = b.y - a.y
                    If (a.y > y) <> (b.y > y) AndAlso x < a.x + dx * (y - a.y) / dy Then inside = Not inside
                    Dim t = If(dx = 0 AndAlso dy = 0, 0, Math.Max(0, Math.Min(1, ((x - a.x) * dx + (y - a.y) * dy) / (dx * dx + dy * dy))))
                    distance = Math.Min(distance, Math.Sqrt((a.x + t * dx - x) ^ 2 + (a.y + t * dy - y) ^ 2))
                Next
            Next
            Return If(inside, distance, -distance)
        End Function
    End Class
End Namespace
