' Stand-in for the CAD program's API (stubs/README.md): Autodesk.AutoCAD.Geometry (points, vectors, matrices, planes, collections, extents, tolerance).
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    Partial Public Structure Tolerance
        Private _eqVector As Double
        Private _eqPoint As Double
        ''' <summary>
        ''' In this stub a zero given for either tolerance reads back as the global default (1e-12
        ''' for vectors, 1e-10 for points), so an exact comparison can't be asked for; AutoCAD keeps
        ''' the value given.
        ''' </summary>
        Public Sub New(equalVector As Double, equalPoint As Double)
            _eqVector = equalVector : _eqPoint = equalPoint
        End Sub
        Public ReadOnly Property EqualVector As Double
            Get
                Return If(_eqVector = 0, 0.000000000001, _eqVector)
            End Get
        End Property
        Public ReadOnly Property EqualPoint As Double
            Get
                Return If(_eqPoint = 0, 0.0000000001, _eqPoint)
            End Get
        End Property
        Public Shared ReadOnly Property [Global] As Tolerance
            Get
                Return New Tolerance(0.000000000001, 0.0000000001)
            End Get
        End Property
    End Structure

    Friend Module GeFmt
        Friend Function Num(d As Double) As String
            Return d.ToString("R", CultureInfo.InvariantCulture)
        End Function
    End Module

    Partial Public Structure Point2d
        Private _x, _y As Double
        Public Sub New(x As Double, y As Double)
            _x = x : _y = y
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public Shared ReadOnly Property Origin As Point2d
            Get
                Return New Point2d(0, 0)
            End Get
        End Property
        Public Function DistanceTo(p As Point2d) As Double
            Return Math.Sqrt((p._x - _x) ^ 2 + (p._y - _y) ^ 2)
        End Function
        Public Function GetVectorTo(p As Point2d) As Vector2d
            Return New Vector2d(p._x - _x, p._y - _y)
        End Function
        Public Function Add(v As Vector2d) As Point2d
            Return New Point2d(_x + v.X, _y + v.Y)
        End Function
        Public Shared Operator +(p As Point2d, v As Vector2d) As Point2d
            Return p.Add(v)
        End Operator
        Public Shared Operator -(p As Point2d, v As Vector2d) As Point2d
            Return New Point2d(p._x - v.X, p._y - v.Y)
        End Operator
        Public Shared Operator -(a As Point2d, b As Point2d) As Vector2d
            Return b.GetVectorTo(a)
        End Operator
        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            Return a.DistanceTo(b) <= Tolerance.Global.EqualPoint
        End Operator
        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is Point2d AndAlso CType(o, Point2d)._x = _x AndAlso CType(o, Point2d)._y = _y
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 1)
        End Function
        Public Overrides Function ToString() As String
            Return "(" & Num(_x) & "," & Num(_y) & ")"
        End Function
    End Structure

    Partial Public Structure Vector2d
        Private _x, _y As Double
        Public Sub New(x As Double, y As Double)
            _x = x : _y = y
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_x * _x + _y * _y)
            End Get
        End Property
        ' angle from the X axis, 0 .. 2 pi
        Public ReadOnly Property Angle As Double
            Get
                Dim a = Math.Atan2(_y, _x)
                Return If(a < 0, a + 2 * Math.PI, a)
            End Get
        End Property
        Public Function GetNormal() As Vector2d
            Dim l = Length
            Return If(l = 0, Me, New Vector2d(_x / l, _y / l))
        End Function
        Public Function DotProduct(v As Vector2d) As Double
            Return _x * v._x + _y * v._y
        End Function
        Public Shared Operator *(a As Vector2d, d As Double) As Vector2d
            Return New Vector2d(a._x * d, a._y * d)
        End Operator
        Public Overrides Function ToString() As String
            Return "(" & Num(_x) & "," & Num(_y) & ")"
        End Function
    End Structure

    Partial Public Structure Point3d
        Private _x, _y, _z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub
        Public Sub New(xyz As Double())
            _x = xyz(0) : _y = xyz(1)
            If xyz.Length > 2 Then _z = xyz(2)
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property
        Public Function DistanceTo(p As Point3d) As Double
            Return Math.Sqrt((p._x - _x) ^ 2 + (p._y - _y) ^ 2 + (p._z - _z) ^ 2)
        End Function
        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p._x - _x, p._y - _y, p._z - _z)
        End Function
        Public Function Add(v As Vector3d) As Point3d
            Return New Point3d(_x + v.X, _y + v.Y, _z + v.Z)
        End Function
        Public Function GetAsVector() As Vector3d
            Return New Vector3d(_x, _y, _z)
        End Function
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(Me)
        End Function
        ' the point's coordinates in the plane's own 2d system (projected onto the plane)
        Public Function Convert2d(plane As Plane) As Point2d
            Dim cs = plane.GetCoordinateSystem()
            Dim v = cs.Origin.GetVectorTo(Me)
            Return New Point2d(v.DotProduct(cs.Xaxis), v.DotProduct(cs.Yaxis))
        End Function
        Public Function ToArray() As Double()
            Return New Double() {_x, _y, _z}
        End Function
        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return p.Add(v)
        End Operator
        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p._x - v.X, p._y - v.Y, p._z - v.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return b.GetVectorTo(a)
        End Operator
        Public Shared Operator /(p As Point3d, d As Double) As Point3d
            Return New Point3d(p._x / d, p._y / d, p._z / d)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.DistanceTo(b) <= Tolerance.Global.EqualPoint
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            If Not TypeOf o Is Point3d Then Return False
            Dim p = CType(o, Point3d)
            Return p._x = _x AndAlso p._y = _y AndAlso p._z = _z
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 1) Xor (_z.GetHashCode() << 2)
        End Function
        Public Overrides Function ToString() As String
            Return "(" & Num(_x) & "," & Num(_y) & "," & Num(_z) & ")"
        End Function
    End Structure

    Partial Public Structure Vector3d
        Private _x, _y, _z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property
        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_x * _x + _y * _y + _z * _z)
            End Get
        End Property
        Public Function IsZeroLength() As Boolean
            Return Length <= Tolerance.Global.EqualVector
        End Function
        Public Function GetNormal() As Vector3d
            Dim l = Length
            If l = 0 Then Return Me
            Return New Vector3d(_x / l, _y / l, _z / l)
        End Function
        Public Function DotProduct(v As Vector3d) As Double
            Return _x * v._x + _y * v._y + _z * v._z
        End Function
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(_y * v._z - _z * v._y, _z * v._x - _x * v._z, _x * v._y - _y * v._x)
        End Function
        Public Function Negate() As Vector3d
            Return New Vector3d(-_x, -_y, -_z)
        End Function
        ' angle 0 .. pi between the vectors
        Public Function GetAngleTo(v As Vector3d) As Double
            Return Math.Atan2(CrossProduct(v).Length, DotProduct(v))
        End Function
        ' angle of the vector projected onto the plane, from the plane's X axis, 0 .. 2 pi
        Public Function AngleOnPlane(plane As Plane) As Double
            Dim cs = plane.GetCoordinateSystem()
            Dim a = Math.Atan2(DotProduct(cs.Yaxis), DotProduct(cs.Xaxis))
            If a < 0 Then a += 2 * Math.PI
            Return a
        End Function
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return m.ApplyVector(Me)
        End Function
        Public Function Convert2d(plane As Plane) As Vector2d
            Dim cs = plane.GetCoordinateSystem()
            Return New Vector2d(DotProduct(cs.Xaxis), DotProduct(cs.Yaxis))
        End Function
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a._x + b._x, a._y + b._y, a._z + b._z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a._x - b._x, a._y - b._y, a._z - b._z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return a.Negate()
        End Operator
        Public Shared Operator *(a As Vector3d, d As Double) As Vector3d
            Return New Vector3d(a._x * d, a._y * d, a._z * d)
        End Operator
        Public Shared Operator /(a As Vector3d, d As Double) As Vector3d
            Return New Vector3d(a._x / d, a._y / d, a._z / d)
        End Operator
        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return (a - b).Length <= Tolerance.Global.EqualVector
        End Operator
        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            If Not TypeOf o Is Vector3d Then Return False
            Dim v = CType(o, Vector3d)
            Return v._x = _x AndAlso v._y = _y AndAlso v._z = _z
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 1) Xor (_z.GetHashCode() << 2)
        End Function
        Public Overrides Function ToString() As String
            Return "(" & Num(_x) & "," & Num(_y) & "," & Num(_z) & ")"
        End Function
    End Structure

    Partial Public Structure CoordinateSystem3d
        Private _o As Point3d
        Private _x, _y As Vector3d
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            _o = origin : _x = xAxis : _y = yAxis
        End Sub
        Public ReadOnly Property Origin As Point3d
            Get
                Return _o
            End Get
        End Property
        Public ReadOnly Property Xaxis As Vector3d
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Yaxis As Vector3d
            Get
                Return _y
            End Get
        End Property
    End Structure

    ' A 4x4 affine matrix, row-major; a point is a column vector (p' = M * p)
    Partial Public Structure Matrix3d
        Private _m As Double()

        Public Sub New(data As Double())
            _m = CType(data.Clone(), Double())
        End Sub
        Private ReadOnly Property M As Double()
            Get
                If _m Is Nothing Then _m = IdentityArray()
                Return _m
            End Get
        End Property
        Private Shared Function IdentityArray() As Double()
            Return New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1}
        End Function

        Friend Function Apply(p As Point3d) As Point3d
            Dim a = M
            Return New Point3d(a(0) * p.X + a(1) * p.Y + a(2) * p.Z + a(3),
                               a(4) * p.X + a(5) * p.Y + a(6) * p.Z + a(7),
                               a(8) * p.X + a(9) * p.Y + a(10) * p.Z + a(11))
        End Function
        Friend Function ApplyVector(v As Vector3d) As Vector3d
            Dim a = M
            Return New Vector3d(a(0) * v.X + a(1) * v.Y + a(2) * v.Z,
                                a(4) * v.X + a(5) * v.Y + a(6) * v.Z,
                                a(8) * v.X + a(9) * v.Y + a(10) * v.Z)
        End Function
        ' determinant of the 3x3 part (negative for a mirroring matrix)
        Friend Function Det3() As Double
            Dim a = M
            Return a(0) * (a(5) * a(10) - a(6) * a(9)) - a(1) * (a(4) * a(10) - a(6) * a(8)) + a(2) * (a(4) * a(9) - a(5) * a(8))
        End Function

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Dim a = IdentityArray()
            a(3) = v.X : a(7) = v.Y : a(11) = v.Z
            Return New Matrix3d(a)
        End Function
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim n = axis.GetNormal()
            Dim c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c
            Dim x = n.X, y = n.Y, z = n.Z
            Dim r As Double() = {t * x * x + c, t * x * y - s * z, t * x * z + s * y, 0,
                                 t * x * y + s * z, t * y * y + c, t * y * z - s * x, 0,
                                 t * x * z - s * y, t * y * z + s * x, t * z * z + c, 0,
                                 0, 0, 0, 1}
            Return Displacement(center.GetAsVector()) * New Matrix3d(r) * Displacement(center.GetAsVector().Negate())
        End Function

        ' the largest scaling along the three axes
        Public Function GetScale() As Double
            Return Math.Max(ApplyVector(Vector3d.XAxis).Length, Math.Max(ApplyVector(Vector3d.YAxis).Length, ApplyVector(Vector3d.ZAxis).Length))
        End Function
        Public Function IsUniscaledOrtho() As Boolean
            Dim x = ApplyVector(Vector3d.XAxis), y = ApplyVector(Vector3d.YAxis), z = ApplyVector(Vector3d.ZAxis)
            Dim s = x.Length
            Return Math.Abs(y.Length - s) < 0.000000001 * Math.Max(1, s) AndAlso Math.Abs(z.Length - s) < 0.000000001 * Math.Max(1, s) _
                AndAlso Math.Abs(x.DotProduct(y)) < 0.000000001 * Math.Max(1, s * s) AndAlso Math.Abs(y.DotProduct(z)) < 0.000000001 * Math.Max(1, s * s) _
                AndAlso Math.Abs(x.DotProduct(z)) < 0.000000001 * Math.Max(1, s * s)
        End Function
        Public Function Inverse() As Matrix3d
            Dim a(3, 7) As Double
            For i = 0 To 3
                For j = 0 To 3
                    a(i, j) = M(i * 4 + j)
                Next
                a(i, i + 4) = 1
            Next
            For c = 0 To 3
                Dim piv = c
                For r = c + 1 To 3
                    If Math.Abs(a(r, c)) > Math.Abs(a(piv, c)) Then piv = r
                Next
                If Math.Abs(a(piv, c)) < 1.0E-300 Then Throw New InvalidOperationException("matrix is singular")
                If piv <> c Then
                    For k = 0 To 7
                        Dim t = a(c, k) : a(c, k) = a(piv, k) : a(piv, k) = t
                    Next
                End If
                Dim d = a(c, c)
                For k = 0 To 7
                    a(c, k) /= d
                Next
                For r = 0 To 3
                    If r <> c AndAlso a(r, c) <> 0 Then
                        Dim f = a(r, c)
                        For k = 0 To 7
                            a(r, k) -= f * a(c, k)
                        Next
                    End If
                Next
            Next
            Dim res(15) As Double
            For i = 0 To 3
                For j = 0 To 3
                    res(i * 4 + j) = a(i, j + 4)
                Next
            Next
            Return New Matrix3d(res)
        End Function
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim x = a.M, y = b.M, r(15) As Double
            For i = 0 To 3
                For j = 0 To 3
                    Dim s = 0.0
                    For k = 0 To 3
                        s += x(i * 4 + k) * y(k * 4 + j)
                    Next
                    r(i * 4 + j) = s
                Next
            Next
            Return New Matrix3d(r)
        End Operator
        Public Shared Operator =(a As Matrix3d, b As Matrix3d) As Boolean
            For i = 0 To 15
                If Math.Abs(a.M(i) - b.M(i)) > 0.0000000001 Then Return False
            Next
            Return True
        End Operator
        Public Shared Operator <>(a As Matrix3d, b As Matrix3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is Matrix3d AndAlso Me = CType(o, Matrix3d)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return M(3).GetHashCode() Xor M(7).GetHashCode()
        End Function
        Public Overrides Function ToString() As String
            Return "(" & String.Join(",", M.Select(Function(d) Num(d))) & ")"
        End Function
    End Structure

    Partial Public Class Plane
        Private _origin As Point3d
        Private _normal As Vector3d
        Public Sub New()
            _origin = Point3d.Origin : _normal = Vector3d.ZAxis
        End Sub
        Public Sub New(origin As Point3d, normal As Vector3d)
            _origin = origin : _normal = normal.GetNormal()
        End Sub
        ' origin and axes; the X axis follows the arbitrary axis rule for the normal
        Public Function GetCoordinateSystem() As CoordinateSystem3d
            Dim n = _normal
            Dim x As Vector3d
            If Math.Abs(n.X) < 1.0 / 64 AndAlso Math.Abs(n.Y) < 1.0 / 64 Then
                x = Vector3d.YAxis.CrossProduct(n).GetNormal()
            Else
                x = Vector3d.ZAxis.CrossProduct(n).GetNormal()
            End If
            Return New CoordinateSystem3d(_origin, x, n.CrossProduct(x).GetNormal())
        End Function
    End Class

    Partial Public Structure Scale3d
        Private _x, _y, _z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property
        Public Function GetMatrix() As Matrix3d
            Return New Matrix3d(New Double() {_x, 0, 0, 0, 0, _y, 0, 0, 0, 0, _z, 0, 0, 0, 0, 1})
        End Function
        Public Overrides Function ToString() As String
            Return "(" & Num(_x) & "," & Num(_y) & "," & Num(_z) & ")"
        End Function
    End Structure

    Partial Public Structure Extents3d
        Private _min, _max As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            _min = min : _max = max
        End Sub
        Public ReadOnly Property MinPoint As Point3d
            Get
                Return _min
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return _max
            End Get
        End Property
        Public Sub AddPoint(p As Point3d)
            _min = New Point3d(Math.Min(_min.X, p.X), Math.Min(_min.Y, p.Y), Math.Min(_min.Z, p.Z))
            _max = New Point3d(Math.Max(_max.X, p.X), Math.Max(_max.Y, p.Y), Math.Max(_max.Z, p.Z))
        End Sub
        Public Sub TransformBy(m As Matrix3d)
            Dim a = _min, b = _max
            Dim first = True
            For Each x In {a.X, b.X}
                For Each y In {a.Y, b.Y}
                    For Each z In {a.Z, b.Z}
                        Dim p = New Point3d(x, y, z).TransformBy(m)
                        If first Then _min = p : _max = p : first = False Else AddPoint(p)
                    Next
                Next
            Next
        End Sub
        Friend Shared Function FromPoints(pts As IEnumerable(Of Point3d)) As Extents3d
            Dim first = True, e As New Extents3d()
            For Each p In pts
                If first Then e = New Extents3d(p, p) : first = False Else e.AddPoint(p)
            Next
            If first Then Throw New InvalidOperationException("eInvalidExtents")
            Return e
        End Function
        Public Overrides Function ToString() As String
            Return "(" & _min.ToString() & "," & _max.ToString() & ")"
        End Function
    End Structure

    Partial Public Class Point3dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point3d)
        Public Sub New()
        End Sub
    End Class


    Partial Public Class DoubleCollection
        Inherits System.Collections.ObjectModel.Collection(Of Double)
        Public Sub New()
        End Sub
        Public Sub New(values As Double())
            For Each d In values
                Add(d)
            Next
        End Sub
    End Class

    ' An unbounded 2d line through two points
    Partial Public Class Line2d
        Private _p As Point2d
        Private _d As Vector2d
        Public Sub New(p1 As Point2d, p2 As Point2d)
            _p = p1 : _d = p1.GetVectorTo(p2)
        End Sub
        Public Sub New(point As Point2d, direction As Vector2d)
            _p = point : _d = direction
        End Sub
        Public Function GetLine() As Line2d
            Return New Line2d(_p, _d)
        End Function
        ' the crossing point, or Nothing for parallel (also coincident) lines
        Public Function IntersectWith(other As Line2d) As Point2d()
            Return IntersectWith(other, Tolerance.Global)
        End Function
        Public Function IntersectWith(other As Line2d, tol As Tolerance) As Point2d()
            Dim d1 = _d.GetNormal(), d2 = other._d.GetNormal()
            Dim den = d1.X * d2.Y - d1.Y * d2.X
            If Math.Abs(den) <= tol.EqualVector Then Return Nothing
            Dim w = _p.GetVectorTo(other._p)
            Dim t = (w.X * d2.Y - w.Y * d2.X) / den
            Return New Point2d() {_p + d1 * t}
        End Function
    End Class

End Namespace
