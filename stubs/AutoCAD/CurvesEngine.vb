' Stand-in for the CAD program's API (stubs/README.md): the shared piecewise line/arc model behind curve evaluation,
' intersections, extents, regions and hatches (internal helpers, not part of the vendor's API).
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ' One straight or circular piece of a curve in the XY plane (Z follows linearly), with its parameter range.
    Friend Class Seg
        Friend IsArc As Boolean
        Friend P0, P1 As Point3d
        Friend C As Point3d
        Friend R, A0, Sw As Double
        Friend Pa, Pb As Double
        Friend ExtStart, ExtEnd As Boolean

        Friend Shared Function MakeLine(p0 As Point3d, p1 As Point3d, pa As Double, pb As Double) As Seg
            Return New Seg With {.P0 = p0, .P1 = p1, .Pa = pa, .Pb = pb}
        End Function
        ' arc about center c from angle a0 through signed sweep sw (positive = counterclockwise seen from +Z)
        Friend Shared Function MakeArc(c As Point3d, r As Double, a0 As Double, sw As Double, pa As Double, pb As Double) As Seg
            Dim s As New Seg With {.IsArc = True, .C = c, .R = r, .A0 = a0, .Sw = sw, .Pa = pa, .Pb = pb}
            s.P0 = s.PointAt(0) : s.P1 = s.PointAt(1)
            Return s
        End Function
        ' the piece between two polyline vertices with the given bulge (tan of a quarter of the included angle)
        Friend Shared Function FromBulge(p0 As Point3d, p1 As Point3d, bulge As Double, pa As Double, pb As Double) As Seg
            Dim c = Math.Sqrt((p1.X - p0.X) ^ 2 + (p1.Y - p0.Y) ^ 2)
            If Math.Abs(bulge) < 0.000000000001 OrElse c < 0.000000000001 Then Return MakeLine(p0, p1, pa, pb)
            Dim th = 4 * Math.Atan(bulge)
            Dim dx = (p1.X - p0.X) / c, dy = (p1.Y - p0.Y) / c
            Dim h = (c / 2) / Math.Tan(th / 2)
            Dim cen As New Point3d((p0.X + p1.X) / 2 - dy * h, (p0.Y + p1.Y) / 2 + dx * h, p0.Z)
            Dim r = c / (2 * Math.Abs(Math.Sin(th / 2)))
            Dim s = MakeArc(cen, r, Math.Atan2(p0.Y - cen.Y, p0.X - cen.X), th, pa, pb)
            s.P0 = p0 : s.P1 = p1
            Return s
        End Function

        Friend ReadOnly Property Length As Double
            Get
                If IsArc Then Return R * Math.Abs(Sw)
                Return P0.DistanceTo(P1)
            End Get
        End Property
        Friend ReadOnly Property Bulge As Double
            Get
                Return If(IsArc, Math.Tan(Sw / 4), 0.0)
            End Get
        End Property
        Friend Function PointAt(t As Double) As Point3d
            If IsArc Then
                Dim a = A0 + t * Sw
                Return New Point3d(C.X + R * Math.Cos(a), C.Y + R * Math.Sin(a), C.Z)
            End If
            Return New Point3d(P0.X + t * (P1.X - P0.X), P0.Y + t * (P1.Y - P0.Y), P0.Z + t * (P1.Z - P0.Z))
        End Function
        ' unit tangent in the direction of travel
        Friend Function TangentAt(t As Double) As Vector3d
            If IsArc Then
                Dim a = A0 + t * Sw
                Dim sg = Math.Sign(Sw)
                Return New Vector3d(-Math.Sin(a) * sg, Math.Cos(a) * sg, 0)
            End If
            Return P0.GetVectorTo(P1).GetNormal()
        End Function
        Friend Function ParamAt(t As Double) As Double
            Return Pa + t * (Pb - Pa)
        End Function
        ' the fraction along this piece of the point (on or near the piece); may lie outside 0..1
        Friend Function FracOf(p As Point3d) As Double
            If IsArc Then
                If Math.Abs(Sw) < 1.0E-300 Then Return 0
                Dim a = Math.Atan2(p.Y - C.Y, p.X - C.X) - A0
                Dim full = 2 * Math.PI
                If Sw > 0 Then
                    a = a - Math.Floor(a / full) * full
                Else
                    a = -a : a = a - Math.Floor(a / full) * full : a = -a
                End If
                Dim t = a / Sw
                ' points just before the start come out near the full turn: bring them back
                If t > 1 Then
                    Dim tAlt = (a - Math.Sign(Sw) * full) / Sw
                    If Math.Abs(tAlt) < Math.Abs(t - 1) Then t = tAlt
                End If
                Return t
            End If
            Dim d = P0.GetVectorTo(P1)
            Dim l2 = d.X * d.X + d.Y * d.Y + d.Z * d.Z
            If l2 = 0 Then Return 0
            Return P0.GetVectorTo(p).DotProduct(d) / l2
        End Function
        Friend Function ClosestFrac(p As Point3d) As Double
            Dim t = FracOf(p)
            If t >= 0 AndAlso t <= 1 Then Return t
            Return If(p.DistanceTo(P0) <= p.DistanceTo(P1), 0.0, 1.0)
        End Function
        ' is the fraction on the piece, allowing for this piece's extensions
        Friend Function Accepts(t As Double, p As Point3d) As Boolean
            Dim eps = 0.0000000001 + 0.000000001 / Math.Max(Length, 0.000000001)
            If IsArc Then
                If ExtStart OrElse ExtEnd Then Return True
                If t >= -eps AndAlso t <= 1 + eps Then Return True
                Return p.DistanceTo(P0) < 0.00000001 OrElse p.DistanceTo(P1) < 0.00000001
            End If
            If t < -eps AndAlso Not ExtStart Then Return False
            If t > 1 + eps AndAlso Not ExtEnd Then Return False
            Return True
        End Function
        Friend Function ZAt(p As Point3d) As Double
            If IsArc Then Return C.Z
            Return PointAt(FracOf(p)).Z
        End Function
        ' extreme points for extents
        Friend Function ExtentPoints() As List(Of Point3d)
            Dim l As New List(Of Point3d) From {P0, P1}
            If IsArc Then
                For k = 0 To 3
                    Dim a = k * Math.PI / 2
                    Dim p As New Point3d(C.X + R * Math.Cos(a), C.Y + R * Math.Sin(a), C.Z)
                    Dim t = FracOf(p)
                    If t > 0 AndAlso t < 1 Then l.Add(p)
                Next
            End If
            Return l
        End Function
        Friend Function Copy() As Seg
            Return CType(MemberwiseClone(), Seg)
        End Function
    End Class

    Friend Module SegMath
        ' intersections of two pieces, honoring their extension flags
        Friend Function Intersect(a As Seg, b As Seg) As List(Of Point3d)
            Dim cand As New List(Of Point3d)
            If Not a.IsArc AndAlso Not b.IsArc Then
                Dim d1x = a.P1.X - a.P0.X, d1y = a.P1.Y - a.P0.Y
                Dim d2x = b.P1.X - b.P0.X, d2y = b.P1.Y - b.P0.Y
                Dim den = d1x * d2y - d1y * d2x
                Dim scale = Math.Sqrt(d1x * d1x + d1y * d1y) * Math.Sqrt(d2x * d2x + d2y * d2y)
                If scale = 0 OrElse Math.Abs(den) <= 0.000000000001 * scale Then
                    ' parallel: touching end points of collinear pieces count
                    For Each p In {a.P0, a.P1}
                        If b.PointAt(b.ClosestFrac(p)).DistanceTo(p) < 0.00000001 Then cand.Add(p)
                    Next
                    For Each p In {b.P0, b.P1}
                        If a.PointAt(a.ClosestFrac(p)).DistanceTo(p) < 0.00000001 Then cand.Add(p)
                    Next
                Else
                    Dim wx = b.P0.X - a.P0.X, wy = b.P0.Y - a.P0.Y
                    Dim t = (wx * d2y - wy * d2x) / den
                    cand.Add(New Point3d(a.P0.X + t * d1x, a.P0.Y + t * d1y, 0))
                End If
            ElseIf a.IsArc AndAlso b.IsArc Then
                Dim dx = b.C.X - a.C.X, dy = b.C.Y - a.C.Y
                Dim d = Math.Sqrt(dx * dx + dy * dy)
                If d > 0.000000000001 AndAlso d <= a.R + b.R + 0.000000001 AndAlso d >= Math.Abs(a.R - b.R) - 0.000000001 Then
                    Dim l = (a.R * a.R - b.R * b.R + d * d) / (2 * d)
                    Dim h2 = a.R * a.R - l * l
                    Dim h = If(h2 > 0, Math.Sqrt(h2), 0.0)
                    Dim mx = a.C.X + l * dx / d, my = a.C.Y + l * dy / d
                    cand.Add(New Point3d(mx - h * dy / d, my + h * dx / d, 0))
                    If h > 0.000000001 Then cand.Add(New Point3d(mx + h * dy / d, my - h * dx / d, 0))
                End If
            Else
                Dim ln = If(a.IsArc, b, a), ar = If(a.IsArc, a, b)
                Dim dx = ln.P1.X - ln.P0.X, dy = ln.P1.Y - ln.P0.Y
                Dim fx = ln.P0.X - ar.C.X, fy = ln.P0.Y - ar.C.Y
                Dim qa = dx * dx + dy * dy, qb = 2 * (fx * dx + fy * dy), qc = fx * fx + fy * fy - ar.R * ar.R
                If qa > 0 Then
                    Dim disc = qb * qb - 4 * qa * qc
                    If disc >= -0.000000001 * qa * ar.R * ar.R Then
                        Dim sq = Math.Sqrt(Math.Max(disc, 0))
                        Dim t1 = (-qb - sq) / (2 * qa), t2 = (-qb + sq) / (2 * qa)
                        cand.Add(New Point3d(ln.P0.X + t1 * dx, ln.P0.Y + t1 * dy, 0))
                        If sq > 0.000000001 * Math.Sqrt(qa) Then cand.Add(New Point3d(ln.P0.X + t2 * dx, ln.P0.Y + t2 * dy, 0))
                    End If
                End If
            End If
            Dim res As New List(Of Point3d)
            For Each p In cand
                If a.Accepts(a.FracOf(p), p) AndAlso b.Accepts(b.FracOf(p), p) Then
                    res.Add(New Point3d(p.X, p.Y, a.ZAt(p)))
                End If
            Next
            Return res
        End Function

        Friend Function AllIntersections(sa As List(Of Seg), sb As List(Of Seg)) As List(Of Point3d)
            Dim res As New List(Of Point3d)
            For Each a In sa
                For Each b In sb
                    For Each p In Intersect(a, b)
                        If Not res.Any(Function(q) q.DistanceTo(p) < 0.00000001) Then res.Add(p)
                    Next
                Next
            Next
            Return res
        End Function

        Friend Function ExtentsOf(segs As IEnumerable(Of Seg)) As Extents3d
            Return Extents3d.FromPoints(segs.SelectMany(Function(s) s.ExtentPoints()))
        End Function

        ' the vertices and bulges of an open chain of pieces (the last vertex gets bulge 0)
        Friend Sub VerticesFromSegs(segs As List(Of Seg), pts As List(Of Point2d), bulges As List(Of Double))
            pts.Clear() : bulges.Clear()
            For Each s In segs
                pts.Add(New Point2d(s.P0.X, s.P0.Y)) : bulges.Add(s.Bulge)
            Next
            If segs.Count > 0 Then pts.Add(New Point2d(segs(segs.Count - 1).P1.X, segs(segs.Count - 1).P1.Y)) : bulges.Add(0)
        End Sub
        ' pieces from polyline-like vertex data (2d points at an elevation, bulges), parameters 0,1,2...
        Friend Function SegsFromVertices(pts As List(Of Point2d), bulges As List(Of Double), closed As Boolean, elevation As Double) As List(Of Seg)
            Dim res As New List(Of Seg)
            Dim n = pts.Count
            If n < 2 Then Return res
            Dim last = If(closed, n - 1, n - 2)
            For i = 0 To last
                Dim j = (i + 1) Mod n
                Dim p0 As New Point3d(pts(i).X, pts(i).Y, elevation), p1 As New Point3d(pts(j).X, pts(j).Y, elevation)
                If closed AndAlso i = n - 1 AndAlso p0.DistanceTo(p1) < 0.000000000001 Then Exit For
                res.Add(Seg.FromBulge(p0, p1, If(i < bulges.Count, bulges(i), 0.0), i, i + 1))
            Next
            Return res
        End Function

        ' signed area enclosed by a closed chain of pieces (counterclockwise positive)
        Friend Function SignedArea(segs As List(Of Seg)) As Double
            Dim a = 0.0
            For Each s In segs
                a += (s.P0.X * s.P1.Y - s.P1.X * s.P0.Y) / 2
                If s.IsArc Then
                    ' circular segment between chord and arc
                    Dim th = s.Sw
                    a += s.R * s.R * (th - Math.Sin(th)) / 2
                End If
            Next
            Return a
        End Function

        ' a fine polygon approximating a closed chain of pieces
        Friend Function Flatten(segs As List(Of Seg)) As List(Of Point2d)
            Dim res As New List(Of Point2d)
            For Each s In segs
                If s.IsArc Then
                    Dim n = Math.Max(4, CInt(Math.Ceiling(Math.Abs(s.Sw) / (2 * Math.PI) * 128)))
                    For k = 0 To n - 1
                        Dim p = s.PointAt(k / n)
                        res.Add(New Point2d(p.X, p.Y))
                    Next
                Else
                    res.Add(New Point2d(s.P0.X, s.P0.Y))
                End If
            Next
            Return res
        End Function

        Friend Function WriteLoops(w As DwgFiler, key As String, loops As List(Of PolyLoop)) As Integer
            w.Write(key & ".n", loops.Count)
            For i = 0 To loops.Count - 1
                Dim k = key & "." & i
                w.Write(k & ".n", loops(i).Pts.Count)
                For j = 0 To loops(i).Pts.Count - 1
                    w.Write(k & "." & j, loops(i).Pts(j))
                    If loops(i).Bulges(j) <> 0 Then w.Write(k & ".b." & j, loops(i).Bulges(j))
                Next
            Next
            Return loops.Count
        End Function
        Friend Function ReadLoops(r As DwgFiler, key As String) As List(Of PolyLoop)
            Dim res As New List(Of PolyLoop)
            For i = 0 To r.ReadInt(key & ".n") - 1
                Dim k = key & "." & i
                Dim lp As New PolyLoop()
                For j = 0 To r.ReadInt(k & ".n") - 1
                    lp.Pts.Add(r.ReadPoint2d(k & "." & j))
                    lp.Bulges.Add(r.ReadDouble(k & ".b." & j))
                Next
                res.Add(lp)
            Next
            Return res
        End Function
    End Module

    ' A closed boundary loop: 2d vertices with the bulge of the piece leaving each vertex
    Friend Class PolyLoop
        Friend Pts As New List(Of Point2d)
        Friend Bulges As New List(Of Double)
        Friend Function Segs(elevation As Double) As List(Of Seg)
            Return SegsFromVertices(Pts, Bulges, True, elevation)
        End Function
        Friend Function Copy() As PolyLoop
            Dim l As New PolyLoop()
            l.Pts.AddRange(Pts) : l.Bulges.AddRange(Bulges)
            Return l
        End Function
        Friend Shared Function FromPolygon(pts As IEnumerable(Of Point2d)) As PolyLoop
            Dim l As New PolyLoop()
            For Each p In pts
                l.Pts.Add(p) : l.Bulges.Add(0)
            Next
            Return l
        End Function
        ' a loop from a closed chain of pieces (arcs kept as bulges)
        Friend Shared Function FromSegs(segs As List(Of Seg)) As PolyLoop
            Dim l As New PolyLoop()
            For Each s In segs
                If s.Length < 0.000000000001 Then Continue For
                l.Pts.Add(New Point2d(s.P0.X, s.P0.Y)) : l.Bulges.Add(s.Bulge)
            Next
            Return l
        End Function
        ' a full circle: two half arcs
        Friend Shared Function FullCircle(s As Seg) As PolyLoop
            Dim l As New PolyLoop()
            l.Pts.Add(New Point2d(s.C.X + s.R, s.C.Y)) : l.Bulges.Add(1)
            l.Pts.Add(New Point2d(s.C.X - s.R, s.C.Y)) : l.Bulges.Add(1)
            Return l
        End Function
        Friend Sub Transform(m As Matrix3d, elevation As Double)
            Dim mirror = m.Det3() < 0
            For i = 0 To Pts.Count - 1
                Dim p = New Point3d(Pts(i).X, Pts(i).Y, elevation).TransformBy(m)
                Pts(i) = New Point2d(p.X, p.Y)
                If mirror Then Bulges(i) = -Bulges(i)
            Next
        End Sub
    End Class

End Namespace
