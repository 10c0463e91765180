' Stand-in for the CAD program's API (stubs/README.md): Region (from closed curves, boolean operations) and Hatch
' (loops from boundary objects, SOLID and other patterns, extents). Arcs are kept as bulges; boolean operations work on
' fine polygons (arcs approximated by 128 chords per full turn).
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Imitates the CAD program's Region and Hatch. Both turn curves into closed loops, keep them
    ''' as PolyLoops with an elevation and move them with TransformLoops. These enums hold only some
    ''' members of the real ones. The real HatchStyle also has Outer and Ignore, HatchObjectType has
    ''' GradientObject, and HatchPatternType has UserDefined and CustomDefined.
    ''' </summary>
    Public Enum BooleanOperationType
        BoolUnite = 0
        BoolIntersect = 1
        BoolSubtract = 2
    End Enum

    Public Enum HatchStyle
        Normal = 0
    End Enum

    Public Enum HatchObjectType
        HatchObject = 0
    End Enum

    Public Enum HatchPatternType
        PreDefined = 1
    End Enum

    ''' <summary>
    ''' The real HatchLoopTypes also has Default 0, Polyline 2, Derived 4, Textbox 8, NotClosed 32
    ''' and further flags; this stub has only External and Outermost.
    ''' </summary>
    <Flags>
    Public Enum HatchLoopTypes
        External = 1
        Outermost = 16
    End Enum

    Friend Module LoopTools
        ' closed loops (as chains of pieces) from curves: each closed curve alone, open curves chained end to end
        Friend Function LoopsFromCurves(curves As IEnumerable(Of Curve)) As List(Of List(Of Seg))
            Dim res As New List(Of List(Of Seg))
            Dim open As New List(Of List(Of Seg))
            For Each c In curves
                Dim s = c.GetSegs().Select(Function(x) x.Copy()).ToList()
                If s.Count = 0 Then Continue For
                If c.Closed OrElse s(0).P0.DistanceTo(s(s.Count - 1).P1) < 0.000001 Then
                    res.Add(s)
                Else
                    open.Add(s)
                End If
            Next
            While open.Count > 0
                Dim chain = open(0) : open.RemoveAt(0)
                Dim grown = True
                While grown AndAlso chain(0).P0.DistanceTo(chain(chain.Count - 1).P1) > 0.000001
                    grown = False
                    Dim tail = chain(chain.Count - 1).P1
                    For i = 0 To open.Count - 1
                        If open(i)(0).P0.DistanceTo(tail) < 0.000001 Then
                            chain.AddRange(open(i)) : open.RemoveAt(i) : grown = True : Exit For
                        ElseIf open(i)(open(i).Count - 1).P1.DistanceTo(tail) < 0.000001 Then
                            chain.AddRange(Reverse(open(i))) : open.RemoveAt(i) : grown = True : Exit For
                        End If
                    Next
                End While
                If chain(0).P0.DistanceTo(chain(chain.Count - 1).P1) <= 0.000001 Then res.Add(chain)
            End While
            Return res
        End Function
        Friend Function Reverse(segs As List(Of Seg)) As List(Of Seg)
            Dim res As New List(Of Seg)
            For i = segs.Count - 1 To 0 Step -1
                Dim s = segs(i)
                If s.IsArc Then
                    res.Add(Seg.MakeArc(s.C, s.R, s.A0 + s.Sw, -s.Sw, 0, 1))
                Else
                    res.Add(Seg.MakeLine(s.P1, s.P0, 0, 1))
                End If
            Next
            Return res
        End Function
        Friend Function ReverseLoop(l As PolyLoop) As PolyLoop
            Dim n = l.Pts.Count
            Dim r As New PolyLoop()
            For i = 0 To n - 1
                ' the piece from vertex k to k+1 runs backwards from k+1 to k
                Dim k = (n - i) Mod n
                r.Pts.Add(l.Pts(k))
                r.Bulges.Add(-l.Bulges((k - 1 + n) Mod n))
            Next
            Return r
        End Function
        Friend Function PointInPolygons(p As Point2d, polys As List(Of List(Of Point2d))) As Boolean
            Dim inside = False
            For Each poly In polys
                Dim n = poly.Count
                Dim j = n - 1
                For i = 0 To n - 1
                    Dim a = poly(i), b = poly(j)
                    If (a.Y > p.Y) <> (b.Y > p.Y) Then
                        Dim x = (b.X - a.X) * (p.Y - a.Y) / (b.Y - a.Y) + a.X
                        If p.X < x Then inside = Not inside
                    End If
                    j = i
                Next
            Next
            Return inside
        End Function
        Friend Function PolyArea(poly As List(Of Point2d)) As Double
            Dim a = 0.0
            For i = 0 To poly.Count - 1
                Dim p = poly(i), q = poly((i + 1) Mod poly.Count)
                a += p.X * q.Y - q.X * p.Y
            Next
            Return a / 2
        End Function

        Private Class Edge
            Friend A, B As Point2d
            Friend Splits As New List(Of Double)
        End Class

        ' boolean operation on two sets of oriented polygons (outer counterclockwise, holes clockwise)
        Friend Function BooleanPolygons(pa As List(Of List(Of Point2d)), pb As List(Of List(Of Point2d)), op As BooleanOperationType) As List(Of List(Of Point2d))
            If op = BooleanOperationType.BoolSubtract Then
                pb = pb.Select(Function(p) Enumerable.Reverse(p).ToList()).ToList()
            End If
            Dim ea = MakeEdges(pa), eb = MakeEdges(pb)
            ' split both edge sets at their crossings, with the same point on both sides
            For Each e In ea
                Dim minX = Math.Min(e.A.X, e.B.X), maxX = Math.Max(e.A.X, e.B.X), minY = Math.Min(e.A.Y, e.B.Y), maxY = Math.Max(e.A.Y, e.B.Y)
                For Each f In eb
                    If Math.Max(f.A.X, f.B.X) < minX - 0.000000001 OrElse Math.Min(f.A.X, f.B.X) > maxX + 0.000000001 OrElse
                       Math.Max(f.A.Y, f.B.Y) < minY - 0.000000001 OrElse Math.Min(f.A.Y, f.B.Y) > maxY + 0.000000001 Then Continue For
                    SplitPair(e, f)
                Next
            Next
            Dim kept As New List(Of Point2d())
            Dim pieceA = Pieces(ea), pieceB = Pieces(eb)
            Dim keepInside = (op <> BooleanOperationType.BoolUnite)
            For Each pc In pieceA
                Dim c = Classify(pc, pieceB, pb)
                If c = 2 Then
                    kept.Add(pc) ' shared edge in the same direction: once
                ElseIf c = 1 AndAlso keepInside AndAlso op = BooleanOperationType.BoolIntersect Then
                    kept.Add(pc)
                ElseIf c = 0 AndAlso (op = BooleanOperationType.BoolUnite OrElse op = BooleanOperationType.BoolSubtract) Then
                    kept.Add(pc)
                End If
            Next
            For Each pc In pieceB
                Dim c = Classify(pc, pieceA, pa)
                If c >= 2 Then Continue For
                If c = 0 AndAlso op = BooleanOperationType.BoolUnite Then kept.Add(pc)
                If c = 1 AndAlso op <> BooleanOperationType.BoolUnite Then kept.Add(pc)
            Next
            Return Chain(kept)
        End Function
        Private Function MakeEdges(polys As List(Of List(Of Point2d))) As List(Of Edge)
            Dim res As New List(Of Edge)
            For Each p In polys
                For i = 0 To p.Count - 1
                    Dim a = p(i), b = p((i + 1) Mod p.Count)
                    If a.DistanceTo(b) > 0.000000001 Then res.Add(New Edge With {.A = a, .B = b})
                Next
            Next
            Return res
        End Function
        Private Sub SplitPair(e As Edge, f As Edge)
            Dim r = e.A.GetVectorTo(e.B), s = f.A.GetVectorTo(f.B)
            Dim den = r.X * s.Y - r.Y * s.X
            Dim w = e.A.GetVectorTo(f.A)
            If Math.Abs(den) <= 0.000000000001 * r.Length * s.Length Then
                ' parallel: if collinear, each edge splits at the other's end points lying on it
                If Math.Abs(w.X * r.Y - w.Y * r.X) > 0.000000001 * r.Length Then Return
                For Each p In {f.A, f.B}
                    Dim t = e.A.GetVectorTo(p).DotProduct(r) / r.DotProduct(r)
                    If t > 0.000000001 AndAlso t < 1 - 0.000000001 Then e.Splits.Add(t)
                Next
                For Each p In {e.A, e.B}
                    Dim t = f.A.GetVectorTo(p).DotProduct(s) / s.DotProduct(s)
                    If t > 0.000000001 AndAlso t < 1 - 0.000000001 Then f.Splits.Add(t)
                Next
                Return
            End If
            Dim te = (w.X * s.Y - w.Y * s.X) / den
            Dim tf = (w.X * r.Y - w.Y * r.X) / den
            If te < -0.000000001 OrElse te > 1 + 0.000000001 OrElse tf < -0.000000001 OrElse tf > 1 + 0.000000001 Then Return
            If te > 0.000000001 AndAlso te < 1 - 0.000000001 Then e.Splits.Add(te)
            If tf > 0.000000001 AndAlso tf < 1 - 0.000000001 Then f.Splits.Add(tf)
        End Sub
        Private Function Pieces(edges As List(Of Edge)) As List(Of Point2d())
            Dim res As New List(Of Point2d())
            For Each e In edges
                Dim ts = e.Splits.OrderBy(Function(t) t).ToList()
                Dim prev = e.A
                For Each t In ts
                    Dim p = e.A + e.A.GetVectorTo(e.B) * t
                    If p.DistanceTo(prev) > 0.000000001 Then res.Add({prev, p}) : prev = p
                Next
                If e.B.DistanceTo(prev) > 0.000000001 Then res.Add({prev, e.B})
            Next
            Return res
        End Function
        ' 0 outside the other polygons, 1 inside, 2 on a shared edge of the same direction, 3 on one of the opposite direction
        Private Function Classify(pc As Point2d(), others As List(Of Point2d()), otherPolys As List(Of List(Of Point2d))) As Integer
            Dim m = New Point2d((pc(0).X + pc(1).X) / 2, (pc(0).Y + pc(1).Y) / 2)
            Dim d = pc(0).GetVectorTo(pc(1))
            For Each o In others
                If Math.Max(o(0).X, o(1).X) < m.X - 0.000001 OrElse Math.Min(o(0).X, o(1).X) > m.X + 0.000001 Then Continue For
                Dim od = o(0).GetVectorTo(o(1))
                Dim l2 = od.DotProduct(od)
                Dim t = o(0).GetVectorTo(m).DotProduct(od) / l2
                If t < 0 OrElse t > 1 Then Continue For
                Dim q = o(0) + od * t
                If q.DistanceTo(m) < 0.0000001 Then Return If(d.DotProduct(od) > 0, 2, 3)
            Next
            Return If(PointInPolygons(m, otherPolys), 1, 0)
        End Function
        ' joins pieces end to start into closed polygons
        Private Function Chain(pieces As List(Of Point2d())) As List(Of List(Of Point2d))
            Dim byStart As New Dictionary(Of String, List(Of Integer))
            For i = 0 To pieces.Count - 1
                Dim k = Key(pieces(i)(0))
                If Not byStart.ContainsKey(k) Then byStart(k) = New List(Of Integer)
                byStart(k).Add(i)
            Next
            Dim used(pieces.Count - 1) As Boolean
            Dim res As New List(Of List(Of Point2d))
            For i = 0 To pieces.Count - 1
                If used(i) Then Continue For
                Dim poly As New List(Of Point2d)
                Dim cur = i
                Dim start = pieces(i)(0)
                Do
                    used(cur) = True
                    poly.Add(pieces(cur)(0))
                    Dim tail = pieces(cur)(1)
                    If tail.DistanceTo(start) < 0.0000001 Then Exit Do
                    Dim nxt = -1
                    Dim lst As List(Of Integer) = Nothing
                    If byStart.TryGetValue(Key(tail), lst) Then
                        For Each j In lst
                            If Not used(j) Then nxt = j : Exit For
                        Next
                    End If
                    If nxt < 0 Then
                        Dim best = 0.0000001
                        For j = 0 To pieces.Count - 1
                            If Not used(j) AndAlso pieces(j)(0).DistanceTo(tail) < best Then best = pieces(j)(0).DistanceTo(tail) : nxt = j
                        Next
                    End If
                    If nxt < 0 Then poly = Nothing : Exit Do
                    cur = nxt
                Loop
                If poly IsNot Nothing AndAlso poly.Count >= 3 AndAlso Math.Abs(PolyArea(poly)) > 0.000000000001 Then res.Add(poly)
            Next
            Return res
        End Function
        Private Function Key(p As Point2d) As String
            Return Math.Round(p.X, 6).ToString("R") & ";" & Math.Round(p.Y, 6).ToString("R")
        End Function
        ' transforms the loops in place; returns their new elevation
        Friend Function TransformLoops(loops As List(Of PolyLoop), transform As Matrix3d, elevation As Double) As Double
            Dim z = New Point3d(0, 0, elevation).TransformBy(transform).Z
            For Each l In loops
                If l.Pts.Count > 0 Then z = New Point3d(l.Pts(0).X, l.Pts(0).Y, elevation).TransformBy(transform).Z
                l.Transform(transform, elevation)
            Next
            Return z
        End Function
    End Module

    Partial Public Class Region
        Inherits Entity
        Private _loops As New List(Of PolyLoop)
        Private _elevation As Double
        Private _normal As Vector3d = Vector3d.ZAxis

        Public Sub New()
        End Sub

        ' one region per closed loop found among the curves (closed curves, or open curves meeting end to end)
        Public Shared Function CreateFromCurves(curveSegments As DBObjectCollection) As DBObjectCollection
            Dim curves As New List(Of Curve)
            For Each o As DBObject In curveSegments
                Dim c = TryCast(o, Curve)
                If c Is Nothing Then Throw New ArgumentException("eNotAnEntity: only curves can bound a region")
                curves.Add(c)
            Next
            Dim res As New DBObjectCollection()
            For Each lp In LoopsFromCurves(curves)
                Dim pl = PolyLoop.FromSegs(lp)
                If pl.Pts.Count < 2 AndAlso Not lp.Any(Function(s) s.IsArc) Then Continue For
                If pl.Pts.Count = 1 Then pl = PolyLoop.FullCircle(lp(0))
                If SignedArea(pl.Segs(0)) < 0 Then pl = ReverseLoop(pl)
                Dim r As New Region()
                r._loops.Add(pl)
                r._elevation = lp(0).P0.Z
                res.Add(r)
            Next
            Return res
        End Function

        Public ReadOnly Property IsNull As Boolean
            Get
                Return _loops.Count = 0
            End Get
        End Property

        ' unites (intersects, subtracts) the other region into this one; the other region is left empty
        Public Sub BooleanOperation(operation As BooleanOperationType, otherRegion As Region)
            If otherRegion Is Nothing Then Throw New ArgumentNullException("otherRegion")
            NoteModify()
            Dim pa = _loops.Select(Function(l) Flatten(l.Segs(_elevation))).ToList()
            Dim pb = otherRegion._loops.Select(Function(l) Flatten(l.Segs(otherRegion._elevation))).ToList()
            Dim res = BooleanPolygons(pa, pb, operation)
            _loops = res.Select(Function(p) PolyLoop.FromPolygon(p)).ToList()
            otherRegion.NoteModify()
            otherRegion._loops = New List(Of PolyLoop)
        End Sub

        Friend Overrides Function GeomSegs() As List(Of Seg)
            Return _loops.SelectMany(Function(l) l.Segs(_elevation)).ToList()
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            NoteModify()
            ' _normal is left unchanged here, while the real Region's normal follows the
            ' transform.
            _elevation = TransformLoops(_loops, transform, _elevation)
            If transform.Det3() < 0 Then _loops = _loops.Select(Function(l) ReverseLoop(l)).ToList()
        End Sub

        ' the boundary as lines and arcs
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            Dim f As New DwgFiler()
            MyBase.DwgOutFields(f)
            For Each s In GeomSegs()
                Dim e As Entity
                If s.IsArc Then
                    e = New Arc(s.C, s.R, If(s.Sw > 0, s.A0, s.A0 + s.Sw), If(s.Sw > 0, s.A0 + s.Sw, s.A0))
                Else
                    e = New Line(s.P0, s.P1)
                End If
                e.DwgInFields(f)
                If s.IsArc Then
                    CType(e, Arc).Center = s.C : CType(e, Arc).Radius = s.R
                    CType(e, Arc).StartAngle = If(s.Sw > 0, s.A0, s.A0 + s.Sw) : CType(e, Arc).EndAngle = If(s.Sw > 0, s.A0 + s.Sw, s.A0)
                Else
                    CType(e, Line).StartPoint = s.P0 : CType(e, Line).EndPoint = s.P1
                End If
                entitySet.Add(e)
            Next
        End Sub

        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            If _elevation <> 0 Then w.Write("elevation", _elevation)
            If _normal <> Vector3d.ZAxis Then w.Write("normal", _normal)
            WriteLoops(w, "loop", _loops)
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _elevation = r.ReadDouble("elevation")
            _normal = r.ReadVector3d("normal")
            _loops = ReadLoops(r, "loop")
        End Sub
    End Class

    Partial Public Class Hatch
        Inherits Entity
        Private _loops As New List(Of PolyLoop)
        Private _loopTypes As New List(Of Integer)
        Private _patternType As HatchPatternType = HatchPatternType.PreDefined
        Private _patternName As String = ""
        Private _patternScale As Double = 1.0
        Private _patternAngle As Double
        Private _patternSpace As Double = 1.0
        Private _style As HatchStyle = HatchStyle.Normal
        Private _objType As HatchObjectType = HatchObjectType.HatchObject
        Private _associative As Boolean
        Private _elevation As Double
        Private _normal As Vector3d = Vector3d.ZAxis
        Private _evaluated As Boolean

        Public Sub New()
        End Sub

        Public Property HatchStyle As HatchStyle
            Get
                Return _style
            End Get
            Set(value As HatchStyle)
                NoteModify() : _style = value
            End Set
        End Property
        Public Property HatchObjectType As HatchObjectType
            Get
                Return _objType
            End Get
            Set(value As HatchObjectType)
                NoteModify() : _objType = value
            End Set
        End Property
        ''' <summary>
        ''' Here the flag is only stored and written out. A real associative hatch is tied to its
        ''' boundary objects and follows their edits, but this stub never links them.
        ''' </summary>
        Public Property Associative As Boolean
            Get
                Return _associative
            End Get
            Set(value As Boolean)
                NoteModify() : _associative = value
            End Set
        End Property

        Public Sub SetHatchPattern(patType As HatchPatternType, patName As String)
            If String.IsNullOrEmpty(patName) Then Throw New ArgumentException("eInvalidInput: pattern name")
            NoteModify()
            _patternType = patType : _patternName = patName.ToUpperInvariant()
        End Sub

        ' loops from boundary objects: each closed curve is a loop, open curves are joined end to end
        Public Sub AppendLoop(loopType As HatchLoopTypes, dbObjIds As ObjectIdCollection)
            Dim curves As New List(Of Curve)
            For Each id As ObjectId In dbObjIds
                Dim c = TryCast(id.Obj, Curve)
                If c Is Nothing OrElse c.IsErased Then Throw New ArgumentException("eInvalidInput: hatch boundary must be a curve")
                curves.Add(c)
            Next
            Dim loops = LoopsFromCurves(curves)
            If loops.Count = 0 Then Throw New ArgumentException("eInvalidInput: hatch boundary is not closed")
            NoteModify()
            For Each lp In loops
                Dim pl = PolyLoop.FromSegs(lp)
                If pl.Pts.Count = 1 Then pl = PolyLoop.FullCircle(lp(0))
                If _loops.Count = 0 Then _elevation = lp(0).P0.Z
                _loops.Add(pl) : _loopTypes.Add(CInt(loopType))
            Next
            _evaluated = False
        End Sub
        ' computes the fill; needs a pattern and at least one loop
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
            If _loops.Count = 0 Then Throw New InvalidOperationException("eInvalidInput: hatch has no loops")
            If String.IsNullOrEmpty(_patternName) Then Throw New InvalidOperationException("eInvalidInput: hatch has no pattern")
            _evaluated = True
        End Sub

        Friend Overrides Function GeomSegs() As List(Of Seg)
            Return _loops.SelectMany(Function(l) l.Segs(_elevation)).ToList()
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            NoteModify()
            ' _normal is left unchanged here, unlike the real Hatch, whose normal follows the
            ' transform.
            _elevation = TransformLoops(_loops, transform, _elevation)
            _patternScale *= transform.GetScale()
            Dim x = transform.ApplyVector(Vector3d.XAxis)
            _patternAngle += Math.Atan2(x.Y, x.X)
        End Sub

        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("patternType", CInt(_patternType)) : w.Write("patternName", _patternName)
            w.Write("patternScale", _patternScale)
            If _patternAngle <> 0 Then w.Write("patternAngle", _patternAngle)
            If _patternSpace <> 1 Then w.Write("patternSpace", _patternSpace)
            w.Write("style", CInt(_style)) : w.Write("objectType", CInt(_objType))
            w.Write("associative", _associative)
            If _elevation <> 0 Then w.Write("elevation", _elevation)
            If _normal <> Vector3d.ZAxis Then w.Write("normal", _normal)
            WriteLoops(w, "loop", _loops)
            For i = 0 To _loopTypes.Count - 1
                w.Write("loopType." & i, _loopTypes(i))
            Next
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _patternType = CType(If(r.Has("patternType"), r.ReadInt("patternType"), 1), HatchPatternType)
            _patternName = r.ReadString("patternName")
            _patternScale = If(r.Has("patternScale"), r.ReadDouble("patternScale"), 1.0)
            _patternAngle = r.ReadDouble("patternAngle")
            _patternSpace = If(r.Has("patternSpace"), r.ReadDouble("patternSpace"), 1.0)
            _style = CType(r.ReadInt("style"), HatchStyle)
            _objType = CType(r.ReadInt("objectType"), HatchObjectType)
            _associative = r.ReadBool("associative")
            _elevation = r.ReadDouble("elevation")
            _normal = r.ReadVector3d("normal")
            _loops = ReadLoops(r, "loop")
            _loopTypes = New List(Of Integer)
            For i = 0 To _loops.Count - 1
                _loopTypes.Add(If(r.Has("loopType." & i), r.ReadInt("loopType." & i), CInt(HatchLoopTypes.External)))
            Next
            _evaluated = _loops.Count > 0
        End Sub
    End Class

End Namespace
