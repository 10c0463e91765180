' Stand-in for the CAD program's API (stubs/README.md): Curve and the curve entities Line, Arc, Circle, Polyline, Polyline2d
' (evaluation by parameter and distance, closest point, derivative, splitting, transforms, persistence).
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum Poly2dType
        SimplePoly = 0
    End Enum

    Partial Public MustInherit Class Curve
        Inherits Entity

        ' the curve as straight and circular pieces with their parameter ranges
        Friend MustOverride Function GetSegs() As List(Of Seg)
        ' a new curve of the same kind covering the parameters p0 .. p1 (p1 < p0 wraps round a closed curve)
        Friend MustOverride Function MakePiece(p0 As Double, p1 As Double) As Curve

        Friend Overrides Function GeomSegs() As List(Of Seg)
            Return GetSegs()
        End Function
        Friend Overridable Function IsClosedCore() As Boolean
            Return False
        End Function

        Public ReadOnly Property Closed As Boolean
            Get
                Return IsClosedCore()
            End Get
        End Property
        Public Overridable ReadOnly Property IsPeriodic As Boolean
            Get
                ' Every curve in this stub reports False, Circle included, because no subclass
                ' here overrides it; the real Circle reports True.
                Return False
            End Get
        End Property
        Public Overridable Property StartPoint As Point3d
            Get
                Dim s = GetSegs()
                If s.Count = 0 Then Throw New InvalidOperationException("eDegenerateGeometry")
                Return s(0).P0
            End Get
            Set(value As Point3d)
                Throw New InvalidOperationException("eNotApplicable")
            End Set
        End Property
        Public Overridable Property EndPoint As Point3d
            Get
                Dim s = GetSegs()
                If s.Count = 0 Then Throw New InvalidOperationException("eDegenerateGeometry")
                Return s(s.Count - 1).P1
            End Get
            Set(value As Point3d)
                Throw New InvalidOperationException("eNotApplicable")
            End Set
        End Property
        Public Overridable ReadOnly Property StartParam As Double
            Get
                Dim s = GetSegs()
                Return If(s.Count = 0, 0.0, s(0).Pa)
            End Get
        End Property
        Public Overridable ReadOnly Property EndParam As Double
            Get
                Dim s = GetSegs()
                Return If(s.Count = 0, 0.0, s(s.Count - 1).Pb)
            End Get
        End Property
        Friend ReadOnly Property TotalLength As Double
            Get
                Return GetSegs().Sum(Function(s) s.Length)
            End Get
        End Property

        Private Shared Function ParEps(segs As List(Of Seg)) As Double
            Return 0.000000001 * Math.Max(1, Math.Abs(segs(segs.Count - 1).Pb))
        End Function
        ' the piece holding the parameter and the fraction on it
        Private Function Locate(param As Double, ByRef t As Double, Optional segs As List(Of Seg) = Nothing) As Seg
            If segs Is Nothing Then segs = GetSegs()
            If segs.Count = 0 Then Throw New InvalidOperationException("eDegenerateGeometry")
            Dim eps = ParEps(segs)
            If param < segs(0).Pa - eps OrElse param > segs(segs.Count - 1).Pb + eps Then Throw New ArgumentException("eInvalidInput: parameter out of range")
            For Each s In segs
                If param <= s.Pb + eps OrElse s Is segs(segs.Count - 1) Then
                    t = If(s.Pb = s.Pa, 0.0, (param - s.Pa) / (s.Pb - s.Pa))
                    t = Math.Max(0, Math.Min(1, t))
                    Return s
                End If
            Next
            Return Nothing
        End Function
        ' closest piece, its fraction and the distance to the point
        Private Function Nearest(p As Point3d, ByRef bestT As Double, ByRef bestD As Double) As Seg
            Dim segs = GetSegs()
            If segs.Count = 0 Then Throw New InvalidOperationException("eDegenerateGeometry")
            Dim best As Seg = Nothing
            bestD = Double.MaxValue
            For Each s In segs
                Dim t = s.ClosestFrac(p)
                Dim d = s.PointAt(t).DistanceTo(p)
                If d < bestD - 0.000000000001 Then best = s : bestD = d : bestT = t
            Next
            Return best
        End Function
        Private Function OnCurveTol() As Double
            Return 0.000001 * Math.Max(1, TotalLength)
        End Function

        Public Overridable Function GetPointAtParameter(value As Double) As Point3d
            Dim t As Double
            Dim s = Locate(value, t)
            Return s.PointAt(t)
        End Function
        Public Overridable Function GetParameterAtPoint(point As Point3d) As Double
            Dim t, d As Double
            Dim s = Nearest(point, t, d)
            If d > OnCurveTol() Then Throw New ArgumentException("eInvalidInput: point is not on the curve")
            Return s.ParamAt(t)
        End Function
        Public Overridable Function GetDistanceAtParameter(value As Double) As Double
            Dim t As Double
            Dim segs = GetSegs()
            Dim s = Locate(value, t, segs)
            Dim sum = 0.0
            For Each x In segs
                If x Is s Then Exit For
                sum += x.Length
            Next
            Return sum + t * s.Length
        End Function
        Public Overridable Function GetParameterAtDistance(dist As Double) As Double
            Dim segs = GetSegs()
            If segs.Count = 0 Then Throw New InvalidOperationException("eDegenerateGeometry")
            Dim total = segs.Sum(Function(s) s.Length)
            Dim eps = 0.000000001 * Math.Max(1, total)
            If dist < -eps OrElse dist > total + eps Then Throw New ArgumentException("eInvalidInput: distance out of range")
            Dim sum = 0.0
            For Each s In segs
                If dist <= sum + s.Length OrElse s Is segs(segs.Count - 1) Then
                    Dim t = If(s.Length = 0, 0.0, (dist - sum) / s.Length)
                    Return s.ParamAt(Math.Max(0, Math.Min(1, t)))
                End If
                sum += s.Length
            Next
            Return segs(segs.Count - 1).Pb
        End Function
        Public Overridable Function GetPointAtDist(value As Double) As Point3d
            Return GetPointAtParameter(GetParameterAtDistance(value))
        End Function
        Public Overridable Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
            Dim t, d As Double
            Dim s = Nearest(givenPoint, t, d)
            Dim best = s.PointAt(t)
            If extend AndAlso Not Closed Then
                Dim segs = GetSegs()
                Dim first = segs(0).Copy(), last = segs(segs.Count - 1).Copy()
                For Each e In {first, last}
                    If e.IsArc Then
                        Dim ang = Math.Atan2(givenPoint.Y - e.C.Y, givenPoint.X - e.C.X)
                        Dim q As New Point3d(e.C.X + e.R * Math.Cos(ang), e.C.Y + e.R * Math.Sin(ang), e.C.Z)
                        If q.DistanceTo(givenPoint) < best.DistanceTo(givenPoint) Then best = q
                    Else
                        Dim tt = e.FracOf(givenPoint)
                        If (e Is first AndAlso tt < 0) OrElse (e Is last AndAlso tt > 1) Then
                            Dim q = e.PointAt(tt)
                            If q.DistanceTo(givenPoint) < best.DistanceTo(givenPoint) Then best = q
                        End If
                    End If
                Next
            End If
            Return best
        End Function
        ' first derivative with respect to the curve parameter
        Public Overridable Function GetFirstDerivative(value As Double) As Vector3d
            Dim t As Double
            Dim s = Locate(value, t)
            Dim k = If(s.Pb = s.Pa, 1.0, s.Length / (s.Pb - s.Pa))
            Return s.TangentAt(t) * k
        End Function
        Public Overridable Function GetFirstDerivative(point As Point3d) As Vector3d
            Return GetFirstDerivative(GetParameterAtPoint(point))
        End Function

        Public Overridable Function GetSplitCurves(points As Point3dCollection) As DBObjectCollection
            Dim ps As New DoubleCollection()
            For Each p In points
                ps.Add(GetParameterAtPoint(GetClosestPointTo(p, False)))
            Next
            Return GetSplitCurves(ps)
        End Function
        ' pieces between the given parameters, in curve order
        Public Overridable Function GetSplitCurves(parameters As DoubleCollection) As DBObjectCollection
            Dim sp = StartParam, ep = EndParam
            Dim eps = 0.000000001 * Math.Max(1, Math.Abs(ep))
            Dim ps = parameters.Where(Function(p) p >= sp - eps AndAlso p <= ep + eps).Select(Function(p) Math.Max(sp, Math.Min(ep, p))).OrderBy(Function(p) p).ToList()
            Dim uniq As New List(Of Double)
            For Each p In ps
                If uniq.Count = 0 OrElse p - uniq(uniq.Count - 1) > eps Then uniq.Add(p)
            Next
            Dim res As New DBObjectCollection()
            If Closed Then
                ' on a closed curve the end parameter is the same place as the start parameter
                If uniq.Count > 1 AndAlso Math.Abs(uniq(uniq.Count - 1) - ep) <= eps AndAlso Math.Abs(uniq(0) - sp) <= eps Then uniq.RemoveAt(uniq.Count - 1)
                If uniq.Count = 0 Then Return res
                If uniq.Count = 1 Then
                    res.Add(MakePiece(uniq(0), uniq(0)))
                    Return res
                End If
                For i = 0 To uniq.Count - 1
                    res.Add(MakePiece(uniq(i), uniq((i + 1) Mod uniq.Count)))
                Next
                Return res
            End If
            Dim cuts As New List(Of Double) From {sp}
            For Each p In uniq
                If p - sp > eps AndAlso ep - p > eps Then cuts.Add(p)
            Next
            cuts.Add(ep)
            For i = 0 To cuts.Count - 2
                res.Add(MakePiece(cuts(i), cuts(i + 1)))
            Next
            Return res
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim s = GetSegs()
                If s.Count = 0 Then Throw New InvalidOperationException("eInvalidExtents")
                Return ExtentsOf(s)
            End Get
        End Property

        ' vertices and bulges of the sub-range p0..p1 of a chain of pieces (used for polyline pieces)
        Friend Function SubChain(p0 As Double, p1 As Double) As List(Of Seg)
            Dim segs = GetSegs()
            Dim res As New List(Of Seg)
            Dim sp = StartParam, ep = EndParam
            Dim ranges As New List(Of Double())
            If p1 > p0 Then
                ranges.Add({p0, p1})
            Else
                ranges.Add({p0, ep}) : ranges.Add({sp, p1})
            End If
            For Each rg In ranges
                For Each s In segs
                    Dim a = Math.Max(rg(0), s.Pa), b = Math.Min(rg(1), s.Pb)
                    If b - a <= 0.000000000001 Then Continue For
                    Dim ta = (a - s.Pa) / (s.Pb - s.Pa), tb = (b - s.Pa) / (s.Pb - s.Pa)
                    If s.IsArc Then
                        res.Add(Seg.MakeArc(s.C, s.R, s.A0 + ta * s.Sw, (tb - ta) * s.Sw, a, b))
                    Else
                        res.Add(Seg.MakeLine(s.PointAt(ta), s.PointAt(tb), a, b))
                    End If
                Next
            Next
            Return res
        End Function
    End Class

    Partial Public Class Line
        Inherits Curve
        Private _start As Point3d
        Private _end As Point3d
        Private _normal As Vector3d = Vector3d.ZAxis

        Public Sub New()
        End Sub
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            _start = pointer1 : _end = pointer2
        End Sub
        Public Overrides Property StartPoint As Point3d
            Get
                Return _start
            End Get
            Set(value As Point3d)
                NoteModify() : _start = value
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return _end
            End Get
            Set(value As Point3d)
                NoteModify() : _end = value
            End Set
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return _start.DistanceTo(_end)
            End Get
        End Property
        ' direction angle in the XY plane, 0 .. 2 pi
        Public ReadOnly Property Angle As Double
            Get
                Return _start.GetVectorTo(_end).AngleOnPlane(New Plane())
            End Get
        End Property
        Friend Overrides Function GetSegs() As List(Of Seg)
            Return New List(Of Seg) From {Seg.MakeLine(_start, _end, 0, Length)}
        End Function
        Public Overrides Function GetFirstDerivative(value As Double) As Vector3d
            Return _start.GetVectorTo(_end).GetNormal()
        End Function
        Friend Overrides Function MakePiece(p0 As Double, p1 As Double) As Curve
            Dim l = CType(Clone(), Line)
            l._start = GetPointAtParameter(p0) : l._end = GetPointAtParameter(p1)
            Return l
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            NoteModify()
            _start = _start.TransformBy(transform) : _end = _end.TransformBy(transform)
            _normal = _normal.TransformBy(transform).GetNormal()
        End Sub
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("start", _start) : w.Write("end", _end)
            If _normal <> Vector3d.ZAxis Then w.Write("normal", _normal)
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _start = r.ReadPoint3d("start") : _end = r.ReadPoint3d("end")
            _normal = r.ReadVector3d("normal")
        End Sub
    End Class

    ' Circle and Arc keep their geometry in the XY plane of the world (normal +Z or -Z)
    Partial Public Class Circle
        Inherits Curve
        Private _center As Point3d
        Private _radius As Double
        Private _normal As Vector3d = Vector3d.ZAxis

        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            _center = center : _normal = normal.GetNormal() : _radius = radius
        End Sub
        Public Property Center As Point3d
            Get
                Return _center
            End Get
            Set(value As Point3d)
                NoteModify() : _center = value
            End Set
        End Property
        Public Property Radius As Double
            Get
                Return _radius
            End Get
            Set(value As Double)
                If value <= 0 Then Throw New ArgumentException("eInvalidInput")
                NoteModify() : _radius = value
            End Set
        End Property
        Friend Overrides Function IsClosedCore() As Boolean
            Return True
        End Function
        Friend Overrides Function GetSegs() As List(Of Seg)
            Dim x = New Plane(_center, _normal).GetCoordinateSystem().Xaxis
            Return New List(Of Seg) From {Seg.MakeArc(_center, _radius, Math.Atan2(x.Y, x.X), If(_normal.Z < 0, -2, 2) * Math.PI, 0, 2 * Math.PI)}
        End Function
        Friend Overrides Function MakePiece(p0 As Double, p1 As Double) As Curve
            ' the arc takes the circle's fields (entity properties, center, radius, normal) through the filer
            Dim f As New DwgFiler()
            DwgOutFields(f)
            Dim a As New Arc()
            a.DwgInFields(f)
            a.StartAngle = p0 : a.EndAngle = p1
            Return a
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            If Not transform.IsUniscaledOrtho() Then Throw New InvalidOperationException("eCannotScaleNonUniformly")
            NoteModify()
            _center = _center.TransformBy(transform)
            _radius *= transform.GetScale()
            _normal = _normal.TransformBy(transform).GetNormal()
        End Sub
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("center", _center) : w.Write("radius", _radius)
            If _normal <> Vector3d.ZAxis Then w.Write("normal", _normal)
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _center = r.ReadPoint3d("center") : _radius = r.ReadDouble("radius")
            _normal = r.ReadVector3d("normal")
        End Sub
    End Class

    Partial Public Class Arc
        Inherits Curve
        Private _center As Point3d
        Private _radius As Double
        Private _start As Double
        Private _end As Double
        Private _normal As Vector3d = Vector3d.ZAxis

        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.New(center, Vector3d.ZAxis, radius, startAngle, endAngle)
        End Sub
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            _center = center : _normal = normal.GetNormal() : _radius = radius
            _start = NormAng(startAngle) : _end = NormAng(endAngle)
        End Sub
        Private Shared Function NormAng(a As Double) As Double
            a = a Mod (2 * Math.PI)
            If a < 0 Then a += 2 * Math.PI
            Return a
        End Function
        Public Property Center As Point3d
            Get
                Return _center
            End Get
            Set(value As Point3d)
                NoteModify() : _center = value
            End Set
        End Property
        Public Property Radius As Double
            Get
                Return _radius
            End Get
            Set(value As Double)
                NoteModify() : _radius = value
            End Set
        End Property
        Public Property StartAngle As Double
            Get
                Return _start
            End Get
            Set(value As Double)
                NoteModify() : _start = NormAng(value)
            End Set
        End Property
        Public Property EndAngle As Double
            Get
                Return _end
            End Get
            Set(value As Double)
                NoteModify() : _end = NormAng(value)
            End Set
        End Property
        Public ReadOnly Property TotalAngle As Double
            Get
                Dim d = _end - _start
                If d <= 0 Then d += 2 * Math.PI
                Return d
            End Get
        End Property
        Friend Overrides Function GetSegs() As List(Of Seg)
            Dim x = New Plane(_center, _normal).GetCoordinateSystem().Xaxis
            Dim xa = Math.Atan2(x.Y, x.X)
            Dim sg = If(_normal.Z < 0, -1, 1)
            Return New List(Of Seg) From {Seg.MakeArc(_center, _radius, xa + sg * _start, sg * TotalAngle, _start, _start + TotalAngle)}
        End Function
        Friend Overrides Function MakePiece(p0 As Double, p1 As Double) As Curve
            Dim a = CType(Clone(), Arc)
            a._start = NormAng(p0) : a._end = NormAng(p1)
            Return a
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            If Not transform.IsUniscaledOrtho() Then Throw New InvalidOperationException("eCannotScaleNonUniformly")
            Dim sp = StartPoint.TransformBy(transform), ep = EndPoint.TransformBy(transform)
            NoteModify()
            _center = _center.TransformBy(transform)
            _radius *= transform.GetScale()
            _normal = _normal.TransformBy(transform).GetNormal()
            If transform.Det3() < 0 Then
                ' a mirror keeps the normal's side: the arc now runs from the old end to the old start
                _normal = _normal.Negate()
                Dim t = sp : sp = ep : ep = t
            End If
            Dim cs = New Plane(_center, _normal).GetCoordinateSystem()
            _start = NormAng(cs.Origin.GetVectorTo(sp).Convert2d(New Plane(_center, _normal)).Angle)
            _end = NormAng(cs.Origin.GetVectorTo(ep).Convert2d(New Plane(_center, _normal)).Angle)
        End Sub
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("center", _center) : w.Write("radius", _radius)
            w.Write("startAngle", _start) : w.Write("endAngle", _end)
            If _normal <> Vector3d.ZAxis Then w.Write("normal", _normal)
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _center = r.ReadPoint3d("center") : _radius = r.ReadDouble("radius")
            _start = r.ReadDouble("startAngle") : _end = r.ReadDouble("endAngle")
            _normal = r.ReadVector3d("normal")
        End Sub
    End Class

    ' Lightweight polyline: 2d vertices at an elevation, bulge and widths per vertex
    Partial Public Class Polyline
        Inherits Curve
        Private _pts As New List(Of Point2d)
        Private _bulges As New List(Of Double)
        Private _sw As New List(Of Double)
        Private _ew As New List(Of Double)
        Private _closed As Boolean
        Private _elevation As Double
        Private _normal As Vector3d = Vector3d.ZAxis

        Public Sub New()
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return _pts.Count
            End Get
        End Property
        Public Shadows Property Closed As Boolean
            Get
                Return _closed
            End Get
            Set(value As Boolean)
                NoteModify() : _closed = value
            End Set
        End Property
        Friend Overrides Function IsClosedCore() As Boolean
            Return _closed
        End Function
        Private Sub CheckIndex(index As Integer)
            If index < 0 OrElse index >= _pts.Count Then Throw New ArgumentOutOfRangeException("index", "eInvalidIndex")
        End Sub
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            If index < 0 OrElse index > _pts.Count Then Throw New ArgumentOutOfRangeException("index", "eInvalidIndex")
            NoteModify()
            _pts.Insert(index, pt) : _bulges.Insert(index, bulge) : _sw.Insert(index, startWidth) : _ew.Insert(index, endWidth)
        End Sub
        Public Function GetPoint2dAt(index As Integer) As Point2d
            CheckIndex(index)
            Return _pts(index)
        End Function
        Public Function GetBulgeAt(index As Integer) As Double
            CheckIndex(index)
            Return _bulges(index)
        End Function
        Public Sub SetBulgeAt(index As Integer, bulge As Double)
            CheckIndex(index)
            NoteModify() : _bulges(index) = bulge
        End Sub
        Friend Overrides Function GetSegs() As List(Of Seg)
            Return SegsFromVertices(_pts, _bulges, _closed, _elevation)
        End Function
        Public Overrides ReadOnly Property EndParam As Double
            Get
                If _pts.Count < 2 Then Return 0.0
                Return If(_closed, _pts.Count, _pts.Count - 1)
            End Get
        End Property
        Friend Overrides Function MakePiece(p0 As Double, p1 As Double) As Curve
            Dim pl = CType(Clone(), Polyline)
            VerticesFromSegs(SubChain(p0, p1), pl._pts, pl._bulges)
            pl._closed = False
            pl._sw = pl._pts.Select(Function(p) 0.0).ToList() : pl._ew = pl._pts.Select(Function(p) 0.0).ToList()
            Return pl
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            NoteModify()
            Dim mirror = transform.Det3() < 0
            Dim z = _elevation
            ' In this stub the normal is never changed, and each vertex keeps only the X and Y of
            ' its transformed point, with the elevation taken from the first vertex. A rotation
            ' that tilts the polyline out of the XY plane therefore flattens it onto a plane
            ' parallel to XY. The real Polyline instead turns its normal with the transform and
            ' keeps its shape.
            For i = 0 To _pts.Count - 1
                Dim p = New Point3d(_pts(i).X, _pts(i).Y, _elevation).TransformBy(transform)
                _pts(i) = New Point2d(p.X, p.Y)
                If i = 0 Then z = p.Z
                If mirror Then _bulges(i) = -_bulges(i)
            Next
            If _pts.Count = 0 Then z = New Point3d(0, 0, _elevation).TransformBy(transform).Z
            _elevation = z
            Dim s = transform.GetScale()
            For i = 0 To _sw.Count - 1
                _sw(i) *= s : _ew(i) *= s
            Next
        End Sub
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("closed", _closed)
            If _elevation <> 0 Then w.Write("elevation", _elevation)
            If _normal <> Vector3d.ZAxis Then w.Write("normal", _normal)
            w.Write("v.n", _pts.Count)
            For i = 0 To _pts.Count - 1
                w.Write("v." & i, _pts(i))
                If _bulges(i) <> 0 Then w.Write("b." & i, _bulges(i))
                If _sw(i) <> 0 Then w.Write("sw." & i, _sw(i))
                If _ew(i) <> 0 Then w.Write("ew." & i, _ew(i))
            Next
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _closed = r.ReadBool("closed")
            _elevation = r.ReadDouble("elevation")
            _normal = r.ReadVector3d("normal")
            _pts = New List(Of Point2d) : _bulges = New List(Of Double) : _sw = New List(Of Double) : _ew = New List(Of Double)
            For i = 0 To r.ReadInt("v.n") - 1
                _pts.Add(r.ReadPoint2d("v." & i))
                _bulges.Add(r.ReadDouble("b." & i)) : _sw.Add(r.ReadDouble("sw." & i)) : _ew.Add(r.ReadDouble("ew." & i))
            Next
        End Sub
    End Class

    ' Old-style 2d polyline; its vertices are kept inside the entity (positions, bulges)
    Partial Public Class Polyline2d
        Inherits Curve
        Private _pts As New List(Of Point2d)
        Private _bulges As New List(Of Double)
        Private _closed As Boolean
        Private _elevation As Double
        Private _type As Poly2dType
        Private _defStartWidth, _defEndWidth As Double
        Private _normal As Vector3d = Vector3d.ZAxis

        Public Sub New()
        End Sub
        Public Sub New(type As Poly2dType, vertices As Point3dCollection, elevation As Double, closed As Boolean,
                       startWidth As Double, endWidth As Double, bulges As DoubleCollection)
            _type = type : _elevation = elevation : _closed = closed
            _defStartWidth = startWidth : _defEndWidth = endWidth
            For i = 0 To vertices.Count - 1
                _pts.Add(New Point2d(vertices(i).X, vertices(i).Y))
                _bulges.Add(If(bulges IsNot Nothing AndAlso i < bulges.Count, bulges(i), 0.0))
            Next
        End Sub
        Friend Overrides Function IsClosedCore() As Boolean
            Return _closed
        End Function
        Friend Overrides Function GetSegs() As List(Of Seg)
            Return SegsFromVertices(_pts, _bulges, _closed, _elevation)
        End Function
        Public Overrides ReadOnly Property EndParam As Double
            Get
                If _pts.Count < 2 Then Return 0.0
                Return If(_closed, _pts.Count, _pts.Count - 1)
            End Get
        End Property
        Friend Overrides Function MakePiece(p0 As Double, p1 As Double) As Curve
            Dim pl = CType(Clone(), Polyline2d)
            VerticesFromSegs(SubChain(p0, p1), pl._pts, pl._bulges)
            pl._closed = False
            Return pl
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            NoteModify()
            Dim mirror = transform.Det3() < 0
            Dim z = New Point3d(0, 0, _elevation).TransformBy(transform).Z
            ' As in the lightweight Polyline here, the normal is left as it was and the vertices
            ' are flattened to X and Y plus a single elevation. The real Polyline2d carries its
            ' normal along with the transform, so a tilt out of the XY plane keeps its shape there
            ' but flattens it in this stub.
            For i = 0 To _pts.Count - 1
                Dim p = New Point3d(_pts(i).X, _pts(i).Y, _elevation).TransformBy(transform)
                _pts(i) = New Point2d(p.X, p.Y)
                If i = 0 Then z = p.Z
                If mirror Then _bulges(i) = -_bulges(i)
            Next
            _elevation = z
        End Sub
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("closed", _closed)
            w.Write("polyType", CInt(_type))
            If _elevation <> 0 Then w.Write("elevation", _elevation)
            If _defStartWidth <> 0 Then w.Write("startWidth", _defStartWidth)
            If _defEndWidth <> 0 Then w.Write("endWidth", _defEndWidth)
            If _normal <> Vector3d.ZAxis Then w.Write("normal", _normal)
            w.Write("v.n", _pts.Count)
            For i = 0 To _pts.Count - 1
                w.Write("v." & i, _pts(i))
                If _bulges(i) <> 0 Then w.Write("b." & i, _bulges(i))
            Next
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _closed = r.ReadBool("closed")
            _type = CType(r.ReadInt("polyType"), Poly2dType)
            _elevation = r.ReadDouble("elevation")
            _defStartWidth = r.ReadDouble("startWidth") : _defEndWidth = r.ReadDouble("endWidth")
            _normal = r.ReadVector3d("normal")
            _pts = New List(Of Point2d) : _bulges = New List(Of Double)
            For i = 0 To r.ReadInt("v.n") - 1
                _pts.Add(r.ReadPoint2d("v." & i)) : _bulges.Add(r.ReadDouble("b." & i))
            Next
        End Sub
    End Class

End Namespace
