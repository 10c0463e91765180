' Stand-in for the CAD program's API (stubs/README.md): the geometric members of Entity (TransformBy,
' GeometricExtents, Bounds, IntersectWith, Explode) and of BlockReference (BlockTransform, Explode) and DBText/attributes.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
    End Enum

    Partial Public MustInherit Class Entity

        ' the entity's outline as straight and circular pieces (Nothing when it has none)
        Friend Overridable Function GeomSegs() As List(Of Seg)
            Return Nothing
        End Function

        Public Overridable Sub TransformBy(transform As Matrix3d)
            Throw New InvalidOperationException("eNotApplicable: " & Me.GetType().Name & " cannot be transformed")
        End Sub

        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim s = GeomSegs()
                If s Is Nothing OrElse s.Count = 0 Then Throw New InvalidOperationException("eInvalidExtents")
                Return ExtentsOf(s)
            End Get
        End Property
        Public ReadOnly Property Bounds As Extents3d?
            Get
                Try
                    Return GeometricExtents
                Catch ex As InvalidOperationException
                    Return Nothing
                End Try
            End Get
        End Property

        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            Throw New InvalidOperationException("eNotApplicable: " & Me.GetType().Name & " cannot be exploded")
        End Sub

        ''' <summary>
        ''' Both graphic system markers are ignored, so the whole of each entity is always
        ''' intersected. In AutoCAD, non-zero markers restrict the test to those subentities.
        ''' </summary>
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            For Each p In IntersectPoints(entityPointer, intersectType)
                points.Add(p)
            Next
        End Sub

        Friend Function IntersectPoints(other As Entity, intersectType As Intersect) As List(Of Point3d)
            If other Is Nothing Then Throw New ArgumentNullException("entityPointer")
            Dim a = ExtendableSegs(Me, intersectType = Intersect.ExtendThis OrElse intersectType = Intersect.ExtendBoth)
            Dim b = ExtendableSegs(other, intersectType = Intersect.ExtendArgument OrElse intersectType = Intersect.ExtendBoth)
            If a Is Nothing OrElse b Is Nothing Then Return New List(Of Point3d)
            Return AllIntersections(a, b)
        End Function
        ' copies of the pieces; an open curve that is extended gets unbounded end pieces (arcs become full circles)
        Private Shared Function ExtendableSegs(e As Entity, extend As Boolean) As List(Of Seg)
            Dim s = e.GeomSegs()
            If s Is Nothing Then Return Nothing
            Dim res = s.Select(Function(x) x.Copy()).ToList()
            Dim c = TryCast(e, Curve)
            If extend AndAlso c IsNot Nothing AndAlso Not c.Closed AndAlso res.Count > 0 Then
                res(0).ExtStart = True
                res(res.Count - 1).ExtEnd = True
            End If
            Return res
        End Function
    End Class

    Partial Public Class BlockReference

        ' block coordinates to world: move the block's base point to the origin, scale, rotate about Z, move to Position
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim basePnt = Point3d.Origin
                Dim btr = TryCast(BlockTableRecord.Obj, BlockTableRecord)
                If btr IsNot Nothing Then basePnt = btr.Origin
                Dim sf = ScaleFactors
                Return Matrix3d.Displacement(Position.GetAsVector()) *
                       Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin) *
                       sf.GetMatrix() *
                       Matrix3d.Displacement(basePnt.GetAsVector().Negate())
            End Get
        End Property

        ' copies of the block definition's entities (not its attribute references) placed in world coordinates
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            Dim btr = TryCast(BlockTableRecord.Obj, BlockTableRecord)
            If btr Is Nothing Then Throw New InvalidOperationException("eInvalidBlockReference")
            Dim m = BlockTransform
            For Each id As ObjectId In btr
                Dim ent = TryCast(id.Obj, Entity)
                If ent Is Nothing OrElse ent.IsErased Then Continue For
                Dim c = CType(ent.Clone(), Entity)
                c.TransformBy(m)
                entitySet.Add(c)
            Next
        End Sub

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim m = transform
            Dim x = m.ApplyVector(Vector3d.XAxis), y = m.ApplyVector(Vector3d.YAxis), z = m.ApplyVector(Vector3d.ZAxis)
            Dim sf = ScaleFactors
            Dim mirror = m.Det3() < 0
            Dim newPos = Position.TransformBy(m)
            Dim newRot = Math.Atan2(x.Y, x.X)
            If mirror Then newRot += Math.PI
            Dim k = x.Length
            Position = newPos
            Rotation = If(newRot < 0, newRot + 2 * Math.PI, newRot)
            ScaleFactors = New Scale3d(If(mirror, -1, 1) * sf.X * k, sf.Y * y.Length, sf.Z * z.Length)
            For Each id As ObjectId In AttributeCollection
                Dim att = TryCast(id.Obj, Entity)
                If att IsNot Nothing AndAlso Not att.IsErased Then att.TransformBy(transform)
            Next
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pts As New List(Of Point3d)
                Dim parts As New DBObjectCollection()
                Explode(parts)
                For Each o As DBObject In parts
                    Dim e = TryCast(o, Entity)
                    If e Is Nothing Then Continue For
                    If TypeOf e Is AttributeDefinition Then Continue For
                    Dim b = e.Bounds
                    If b.HasValue Then pts.Add(b.Value.MinPoint) : pts.Add(b.Value.MaxPoint)
                Next
                For Each id As ObjectId In AttributeCollection
                    Dim att = TryCast(id.Obj, Entity)
                    If att Is Nothing OrElse att.IsErased Then Continue For
                    Dim b = att.Bounds
                    If b.HasValue Then pts.Add(b.Value.MinPoint) : pts.Add(b.Value.MaxPoint)
                Next
                Return Extents3d.FromPoints(pts)
            End Get
        End Property
    End Class

    Partial Public Class DBText

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim x = transform.ApplyVector(New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0))
            Dim k = transform.ApplyVector(Vector3d.YAxis).Length
            Dim ap = AlignmentPoint.TransformBy(transform)
            Position = Position.TransformBy(transform)
            AlignmentPoint = ap
            Dim r = Math.Atan2(x.Y, x.X)
            Rotation = If(r < 0, r + 2 * Math.PI, r)
            Height = Height * k
        End Sub

        ' an estimate: the glyph box of the string (0.8 x height per character) from Position along Rotation
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim w = Height * 0.8 * Math.Max(1, If(TextString, "").Length)
                Dim d As New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0)
                Dim u As New Vector3d(-Math.Sin(Rotation), Math.Cos(Rotation), 0)
                Dim p = Position
                Return Extents3d.FromPoints({p, p + d * w, p + u * Height, p + d * w + u * Height})
            End Get
        End Property
    End Class

End Namespace
