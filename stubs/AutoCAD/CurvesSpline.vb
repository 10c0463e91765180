' Stand-in for the CAD program's API (stubs/README.md): Spline (NURBS or fit points) and NurbsData.
' Evaluation is exact (de Boor); lengths, distances and intersections use a fine sampling of the curve.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class NurbsData
        Private ReadOnly _knots As Double()
        Private ReadOnly _cpTol, _knotTol As Double
        Friend Sub New(knots As Double(), cpTol As Double, knotTol As Double)
            _knots = knots : _cpTol = cpTol : _knotTol = knotTol
        End Sub
        Public ReadOnly Property ControlPointTolerance As Double
            Get
                Return _cpTol
            End Get
        End Property
        Public ReadOnly Property KnotTolerance As Double
            Get
                Return _knotTol
            End Get
        End Property
        Public Function GetKnots() As DoubleCollection
            Return New DoubleCollection(_knots)
        End Function
    End Class

    Partial Public Class Spline
        Inherits Curve
        Private _degree As Integer = 3
        Private _rational, _closed, _periodic As Boolean
        Private _ctrl As New List(Of Point3d)
        Private _knots As New List(Of Double)
        Private _weights As New List(Of Double)
        Private _fit As New List(Of Point3d)
        Private _cpTol As Double = 0.0000000001
        Private _knotTol As Double = 0.0000000001
        Private _segCache As List(Of Seg)

        Public Sub New()
        End Sub
        Public Sub New(degree As Integer, rational As Boolean, closed As Boolean, periodic As Boolean,
                       controlPoints As Point3dCollection, knots As DoubleCollection, weights As DoubleCollection,
                       controlPointTolerance As Double, knotTolerance As Double)
            If controlPoints.Count < degree + 1 OrElse knots.Count <> controlPoints.Count + degree + 1 Then Throw New ArgumentException("eInvalidInput: control points and knots do not match the degree")
            _degree = degree : _rational = rational : _closed = closed : _periodic = periodic
            _ctrl.AddRange(controlPoints) : _knots.AddRange(knots)
            For i = 0 To controlPoints.Count - 1
                _weights.Add(If(rational AndAlso weights IsNot Nothing AndAlso i < weights.Count, weights(i), 1.0))
            Next
            _cpTol = controlPointTolerance : _knotTol = knotTolerance
        End Sub

        Public ReadOnly Property Degree As Integer
            Get
                Return _degree
            End Get
        End Property
        Public ReadOnly Property IsRational As Boolean
            Get
                Return _rational
            End Get
        End Property
        Public Overrides ReadOnly Property IsPeriodic As Boolean
            Get
                Return _periodic
            End Get
        End Property
        Friend Overrides Function IsClosedCore() As Boolean
            Return _closed OrElse (_ctrl.Count > 1 AndAlso _ctrl(0).DistanceTo(_ctrl(_ctrl.Count - 1)) < 0.0000000001)
        End Function
        Public ReadOnly Property HasFitData As Boolean
            Get
                Return _fit.Count > 0
            End Get
        End Property
        Public ReadOnly Property NumFitPoints As Integer
            Get
                Return _fit.Count
            End Get
        End Property
        Public Function GetFitPointAt(index As Integer) As Point3d
            Return _fit(index)
        End Function
        Public Sub InsertFitPointAt(index As Integer, point As Point3d)
            If index < 0 OrElse index > _fit.Count Then Throw New ArgumentOutOfRangeException("index", "eInvalidIndex")
            NoteModify()
            _fit.Insert(index, point)
            ' Rebuild fits the control points by plain interpolation through the fit points. It
            ' uses no fit tolerance and no end tangents, so the control points and knots need not
            ' match the ones AutoCAD computes for the same fit points.
            Rebuild()
        End Sub
        Public ReadOnly Property NumControlPoints As Integer
            Get
                Return _ctrl.Count
            End Get
        End Property
        Public Function GetControlPointAt(index As Integer) As Point3d
            Return _ctrl(index)
        End Function
        Public Function WeightAt(index As Integer) As Double
            Return If(_rational, _weights(index), 1.0)
        End Function
        Public ReadOnly Property NurbsData As NurbsData
            Get
                Return New NurbsData(_knots.ToArray(), _cpTol, _knotTol)
            End Get
        End Property

        ' NURBS through the fit points: global interpolation with chord-length parameters and averaged knots
        Private Sub Rebuild()
            _segCache = Nothing
            _ctrl.Clear() : _knots.Clear() : _weights.Clear() : _rational = False
            Dim q As New List(Of Point3d)
            For Each fp In _fit
                If q.Count = 0 OrElse q(q.Count - 1).DistanceTo(fp) > 0.000000000001 Then q.Add(fp)
            Next
            If q.Count = 0 Then Return
            If q.Count = 1 Then q.Add(q(0))
            Dim n = q.Count - 1
            Dim p = Math.Min(If(_degree < 1, 3, _degree), n)
            Dim u(n) As Double
            For k = 1 To n
                u(k) = u(k - 1) + q(k - 1).DistanceTo(q(k))
            Next
            Dim kn As New List(Of Double)
            For j = 0 To p
                kn.Add(u(0))
            Next
            For j = 1 To n - p
                Dim s = 0.0
                For i = j To j + p - 1
                    s += u(i)
                Next
                kn.Add(s / p)
            Next
            For j = 0 To p
                kn.Add(u(n))
            Next
            ' solve N * P = Q
            Dim a(n, n) As Double, bx(n), by(n), bz(n) As Double
            For k = 0 To n
                Dim nb = BasisAll(kn, p, n + 1, u(k))
                For i = 0 To n
                    a(k, i) = nb(i)
                Next
                bx(k) = q(k).X : by(k) = q(k).Y : bz(k) = q(k).Z
            Next
            Solve(a, bx, by, bz, n + 1)
            _degree = p
            For i = 0 To n
                _ctrl.Add(New Point3d(bx(i), by(i), bz(i))) : _weights.Add(1.0)
            Next
            _knots.AddRange(kn)
        End Sub
        Private Shared Sub Solve(a(,) As Double, bx() As Double, by() As Double, bz() As Double, n As Integer)
            For c = 0 To n - 1
                Dim piv = c
                For r = c + 1 To n - 1
                    If Math.Abs(a(r, c)) > Math.Abs(a(piv, c)) Then piv = r
                Next
                If piv <> c Then
                    For k = 0 To n - 1
                        Dim t = a(c, k) : a(c, k) = a(piv, k) : a(piv, k) = t
                    Next
                    Dim tt = bx(c) : bx(c) = bx(piv) : bx(piv) = tt
                    tt = by(c) : by(c) = by(piv) : by(piv) = tt
                    tt = bz(c) : bz(c) = bz(piv) : bz(piv) = tt
                End If
                Dim d = a(c, c)
                If Math.Abs(d) < 1.0E-300 Then Throw New InvalidOperationException("eDegenerateGeometry")
                For r = 0 To n - 1
                    If r <> c AndAlso a(r, c) <> 0 Then
                        Dim f = a(r, c) / d
                        For k = c To n - 1
                            a(r, k) -= f * a(c, k)
                        Next
                        bx(r) -= f * bx(c) : by(r) -= f * by(c) : bz(r) -= f * bz(c)
                    End If
                Next
            Next
            For c = 0 To n - 1
                bx(c) /= a(c, c) : by(c) /= a(c, c) : bz(c) /= a(c, c)
            Next
        End Sub
        ' all basis function values of degree p at u (Cox - de Boor)
        Private Shared Function BasisAll(kn As IList(Of Double), p As Integer, nCtrl As Integer, u As Double) As Double()
            Dim m = kn.Count - 1
            Dim nb(m - 1) As Double
            Dim last = kn(nCtrl)
            For i = 0 To m - 1
                If (u >= kn(i) AndAlso u < kn(i + 1)) Then nb(i) = 1
            Next
            If u >= last Then
                For i = m - 1 To 0 Step -1
                    If kn(i) < kn(i + 1) AndAlso kn(i + 1) <= last + 0.0000000000001 Then nb(i) = 1 : Exit For
                Next
            End If
            For d = 1 To p
                For i = 0 To m - 1 - d
                    Dim a = 0.0, b = 0.0
                    If kn(i + d) <> kn(i) Then a = (u - kn(i)) / (kn(i + d) - kn(i)) * nb(i)
                    If kn(i + d + 1) <> kn(i + 1) Then b = (kn(i + d + 1) - u) / (kn(i + d + 1) - kn(i + 1)) * nb(i + 1)
                    nb(i) = a + b
                Next
            Next
            Dim res(nCtrl - 1) As Double
            Array.Copy(nb, res, nCtrl)
            Return res
        End Function

        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return If(_knots.Count = 0, 0.0, _knots(_degree))
            End Get
        End Property
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return If(_knots.Count = 0, 0.0, _knots(_ctrl.Count))
            End Get
        End Property
        Friend Function Eval(u As Double) As Point3d
            Dim nb = BasisAll(_knots, _degree, _ctrl.Count, u)
            Dim x = 0.0, y = 0.0, z = 0.0, w = 0.0
            For i = 0 To _ctrl.Count - 1
                If nb(i) = 0 Then Continue For
                Dim wi = nb(i) * If(_rational, _weights(i), 1.0)
                x += wi * _ctrl(i).X : y += wi * _ctrl(i).Y : z += wi * _ctrl(i).Z : w += wi
            Next
            If w = 0 Then Return _ctrl(0)
            Return New Point3d(x / w, y / w, z / w)
        End Function
        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            Dim eps = 0.000000001 * Math.Max(1, Math.Abs(EndParam))
            If _ctrl.Count = 0 OrElse value < StartParam - eps OrElse value > EndParam + eps Then Throw New ArgumentException("eInvalidInput: parameter out of range")
            Return Eval(Math.Max(StartParam, Math.Min(EndParam, value)))
        End Function
        ''' <summary>
        ''' The derivative here is a difference quotient over a millionth of the parameter range,
        ''' and it is one-sided at the ends. So it only approximates the exact first derivative that
        ''' AutoCAD returns.
        ''' </summary>
        Public Overrides Function GetFirstDerivative(value As Double) As Vector3d
            Dim sp = StartParam, ep = EndParam
            Dim h = (ep - sp) * 0.000001
            Dim a = Math.Max(sp, value - h), b = Math.Min(ep, value + h)
            If b <= a Then Return Vector3d.XAxis
            Return Eval(a).GetVectorTo(Eval(b)) / (b - a)
        End Function
        ' closest point: the nearest sample piece, then a golden-section search on the exact curve around it
        Private Function ClosestParam(p As Point3d) As Double
            Dim segs = GetSegs()
            If segs.Count = 0 Then Throw New InvalidOperationException("eDegenerateGeometry")
            Dim bi = 0, bd = Double.MaxValue
            For i = 0 To segs.Count - 1
                Dim d = segs(i).PointAt(segs(i).ClosestFrac(p)).DistanceTo(p)
                If d < bd Then bd = d : bi = i
            Next
            Dim lo = segs(Math.Max(0, bi - 1)).Pa, hi = segs(Math.Min(segs.Count - 1, bi + 1)).Pb
            Dim g = (Math.Sqrt(5) - 1) / 2
            Dim x1 = hi - g * (hi - lo), x2 = lo + g * (hi - lo)
            Dim f1 = Eval(x1).DistanceTo(p), f2 = Eval(x2).DistanceTo(p)
            For k = 0 To 80
                If f1 < f2 Then
                    hi = x2 : x2 = x1 : f2 = f1 : x1 = hi - g * (hi - lo) : f1 = Eval(x1).DistanceTo(p)
                Else
                    lo = x1 : x1 = x2 : f1 = f2 : x2 = lo + g * (hi - lo) : f2 = Eval(x2).DistanceTo(p)
                End If
            Next
            Return (lo + hi) / 2
        End Function
        Public Overrides Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
            ' The extend flag is ignored, so the result always lies on the curve between its end
            ' parameters. In AutoCAD, a true flag lets the closest point lie on the curve's
            ' extension.
            Return Eval(ClosestParam(givenPoint))
        End Function
        Public Overrides Function GetParameterAtPoint(point As Point3d) As Double
            Dim u = ClosestParam(point)
            If Eval(u).DistanceTo(point) > 0.000001 * Math.Max(1, TotalLength) Then Throw New ArgumentException("eInvalidInput: point is not on the curve")
            Return u
        End Function

        ' fine polyline through the curve: 64 pieces per knot span, parameters at the samples
        Friend Overrides Function GetSegs() As List(Of Seg)
            If _segCache IsNot Nothing Then Return _segCache
            Dim res As New List(Of Seg)
            If _ctrl.Count >= 2 Then
                Dim sp = StartParam, ep = EndParam
                Dim us As New List(Of Double)
                Dim spans = 0
                For i = _degree To _ctrl.Count - 1
                    If _knots(i + 1) > _knots(i) Then spans += 1
                Next
                Dim per = Math.Max(64, CInt(Math.Ceiling(1024.0 / Math.Max(1, spans))))
                For i = _degree To _ctrl.Count - 1
                    Dim a = _knots(i), b = _knots(i + 1)
                    If b <= a Then Continue For
                    For k = 0 To per - 1
                        us.Add(a + (b - a) * k / per)
                    Next
                Next
                us.Add(ep)
                Dim prev = Eval(us(0))
                For k = 1 To us.Count - 1
                    Dim cur = Eval(us(k))
                    res.Add(Seg.MakeLine(prev, cur, us(k - 1), us(k)))
                    prev = cur
                Next
            End If
            _segCache = res
            Return res
        End Function
        Public Overrides Property StartPoint As Point3d
            Get
                Return If(_ctrl.Count = 0, Point3d.Origin, Eval(StartParam))
            End Get
            Set(value As Point3d)
                Throw New InvalidOperationException("eNotApplicable")
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return If(_ctrl.Count = 0, Point3d.Origin, Eval(EndParam))
            End Get
            Set(value As Point3d)
                Throw New InvalidOperationException("eNotApplicable")
            End Set
        End Property

        ' the part between two parameters by knot insertion; the piece keeps the original parameters
        Friend Overrides Function MakePiece(p0 As Double, p1 As Double) As Curve
            If p1 <= p0 Then p1 = EndParam
            Dim p = _degree
            ' homogeneous control points
            Dim cw As New List(Of Double())
            For i = 0 To _ctrl.Count - 1
                Dim w = If(_rational, _weights(i), 1.0)
                cw.Add(New Double() {_ctrl(i).X * w, _ctrl(i).Y * w, _ctrl(i).Z * w, w})
            Next
            Dim kn As New List(Of Double)(_knots)
            For Each u In {p0, p1}
                Dim mult = kn.Where(Function(k) Math.Abs(k - u) < 0.000000000001).Count()
                For r = mult To p
                    InsertKnot(kn, cw, p, u)
                Next
            Next
            ' control points whose support lies in [p0, p1]
            Dim first = kn.FindIndex(Function(k) Math.Abs(k - p0) < 0.000000000001)
            Dim lastK = kn.FindLastIndex(Function(k) Math.Abs(k - p1) < 0.000000000001)
            Dim sK = kn.GetRange(first, lastK - first + 1)
            ' clamp: start with p+1 copies of p0 and end with p+1 copies of p1
            Dim startCtrl = first
            Dim nCtrl = sK.Count - p - 1
            Dim pc As New Point3dCollection(), wc As New DoubleCollection(), kc As New DoubleCollection()
            For i = 0 To nCtrl - 1
                Dim h = cw(startCtrl + i)
                pc.Add(New Point3d(h(0) / h(3), h(1) / h(3), h(2) / h(3))) : wc.Add(h(3))
            Next
            For Each k In sK
                kc.Add(k)
            Next
            Dim s As New Spline(p, _rational, False, False, pc, kc, wc, _cpTol, _knotTol)
            Dim f As New DwgFiler()
            Entity_DwgOut(f)
            s.Entity_DwgIn(f)
            Return s
        End Function
        Private Shared Sub InsertKnot(kn As List(Of Double), cw As List(Of Double()), p As Integer, u As Double)
            Dim k = kn.FindLastIndex(Function(x) x <= u)
            If k >= kn.Count - 1 Then k = kn.Count - 2
            While k > 0 AndAlso kn(k) = kn(k + 1)
                k -= 1
            End While
            Dim newPts As New List(Of Double())
            For i = 0 To cw.Count
                If i <= k - p Then
                    newPts.Add(cw(i))
                ElseIf i > k Then
                    newPts.Add(cw(i - 1))
                Else
                    Dim a = (u - kn(i)) / (kn(i + p) - kn(i))
                    Dim q(3) As Double
                    For c = 0 To 3
                        q(c) = a * cw(i)(c) + (1 - a) * cw(i - 1)(c)
                    Next
                    newPts.Add(q)
                End If
            Next
            cw.Clear() : cw.AddRange(newPts)
            kn.Insert(k + 1, u)
        End Sub
        ' entity-level fields only (layer, color ...), to give pieces the properties of the whole
        Friend Sub Entity_DwgOut(f As DwgFiler)
            MyBase.DwgOutFields(f)
        End Sub
        Friend Sub Entity_DwgIn(f As DwgFiler)
            MyBase.DwgInFields(f)
        End Sub

        Public Overrides Sub TransformBy(transform As Matrix3d)
            NoteModify()
            For i = 0 To _ctrl.Count - 1
                _ctrl(i) = _ctrl(i).TransformBy(transform)
            Next
            For i = 0 To _fit.Count - 1
                _fit(i) = _fit(i).TransformBy(transform)
            Next
            _segCache = Nothing
        End Sub
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("degree", _degree) : w.Write("rational", _rational)
            w.Write("closed", _closed) : w.Write("periodic", _periodic)
            w.Write("cpTol", _cpTol) : w.Write("knotTol", _knotTol)
            w.Write("ctrl.n", _ctrl.Count)
            For i = 0 To _ctrl.Count - 1
                w.Write("ctrl." & i, _ctrl(i))
                If _rational Then w.Write("weight." & i, _weights(i))
            Next
            w.Write("knot.n", _knots.Count)
            For i = 0 To _knots.Count - 1
                w.Write("knot." & i, _knots(i))
            Next
            w.Write("fit.n", _fit.Count)
            For i = 0 To _fit.Count - 1
                w.Write("fit." & i, _fit(i))
            Next
        End Sub
        ' a file may give only fit points (with degree); the control points are then computed
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _degree = If(r.Has("degree"), r.ReadInt("degree"), 3)
            _rational = r.ReadBool("rational") : _closed = r.ReadBool("closed") : _periodic = r.ReadBool("periodic")
            _cpTol = r.ReadDouble("cpTol") : _knotTol = r.ReadDouble("knotTol")
            _ctrl = New List(Of Point3d) : _weights = New List(Of Double) : _knots = New List(Of Double) : _fit = New List(Of Point3d)
            _segCache = Nothing
            For i = 0 To r.ReadInt("ctrl.n") - 1
                _ctrl.Add(r.ReadPoint3d("ctrl." & i))
                _weights.Add(If(r.Has("weight." & i), r.ReadDouble("weight." & i), 1.0))
            Next
            For i = 0 To r.ReadInt("knot.n") - 1
                _knots.Add(r.ReadDouble("knot." & i))
            Next
            For i = 0 To r.ReadInt("fit.n") - 1
                _fit.Add(r.ReadPoint3d("fit." & i))
            Next
            If _fit.Count > 0 AndAlso (_ctrl.Count = 0 OrElse _knots.Count <> _ctrl.Count + _degree + 1) Then Rebuild()
        End Sub
    End Class

End Namespace
