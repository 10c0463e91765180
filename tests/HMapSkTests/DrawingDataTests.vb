Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.HMapSkNET

' Geometry and drawing data through the plug-in's own routines; every expected value
' is worked out by hand in the comment beside it.
Public Class DrawingDataTests
    ''' <summary>
    ''' Absolute tolerance for coordinate, length and angle checks, in drawing units or radians.
    ''' </summary>
    Private Const Tol As Double = 0.000001

    ''' <summary>
    ''' Checks X and Y separately, each within ±tolerance, so the accepted area is a square rather
    ''' than a circle; Z is ignored, which lets callers wrap 2D alignment points in a Point3d with z
    ''' 0.
    ''' </summary>
    Private Shared Sub AssertPoint(x As Double, y As Double, p As Point3d, Optional tolerance As Double = Tol)
        Assert.InRange(p.X, x - tolerance, x + tolerance)
        Assert.InRange(p.Y, y - tolerance, y + tolerance)
    End Sub

    ''' <summary>
    ''' Orders intersection results by X, then by Y, so the assertions do not depend on the order
    ''' getIntersectPoints returns them in. For example, (4,3) and (-4,3) come back as (-4,3) first.
    ''' </summary>
    Private Shared Function Sorted(pts As Point3dCollection) As Point3d()
        Return pts.Cast(Of Point3d).OrderBy(Function(p) p.X).ThenBy(Function(p) p.Y).ToArray()
    End Function

    ''' (0,0) -> (10,0) with bulge 1, then a straight part up to (10,10). Bulge 1 is a half circle turning
    ''' counter-clockwise: centre (5,0), radius 5, through (5,-5).
    Private Shared Function BulgePolyline() As Polyline
        ' Each call builds a new polyline that is never added to a database; it is used only as a
        ' geometry operand. The bulge on vertex 0 shapes the segment to vertex 1, and the zero
        ' bulge on vertex 1 keeps the last segment straight.
        Dim pl As New Polyline()
        pl.AddVertexAt(0, New Point2d(0, 0), 1.0, 0, 0)
        pl.AddVertexAt(1, New Point2d(10, 0), 0, 0, 0)
        pl.AddVertexAt(2, New Point2d(10, 10), 0, 0, 0)
        Return pl
    End Function

    ''' <summary>
    ''' Appends the entity in its own transaction and commits it, so the entity is in the drawing
    ''' when the function returns. AddNewlyCreatedDBObject hands the new object to the transaction.
    ''' The Using block still disposes the transaction after the Return.
    ''' </summary>
    Private Shared Function AddToModelSpace(doc As Document, ent As Entity) As ObjectId
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim ms = TORTERIOAcTools2.Blocks.getModelSpace(tr, doc.Database, OpenMode.ForWrite)
            Dim id = ms.AppendEntity(ent)
            tr.AddNewlyCreatedDBObject(ent, True)
            tr.Commit()
            Return id
        End Using
    End Function

    ''' <summary>
    ''' The relative path is joined to AppsPath by plain concatenation, so AppsPath has to end with
    ''' a path separator.
    ''' </summary>
    Private Shared ReadOnly Property ProjectBlockFile As String
        Get
            Return HostSession.AppsPath & "Symbols\HMapSK\HMapSK_Project.dwg"
        End Get
    End Property

    ''' The project-info block inserted by the plug-in in its own transaction at (100,50), scale 1.
    Private Shared Function InsertProjectBlock(doc As Document) As ObjectId
        ' Passing Nothing as the transaction makes the plug-in open and commit its own.
        ' Assert.True(id.IsValid) stops the test right away if the block file could not be
        ' inserted.
        Dim id = TORTERIOAcTools2.Blocks.BlockRefInsert(Nothing, doc, Nothing, ProjectBlockFile, New Point3d(100, 50, 0), ObjectId.Null, 1.0, 0.0)
        Assert.True(id.IsValid)
        Return id
    End Function

    ''' <summary>
    ''' Takes alternating tag and value strings (tag, value, tag, value…); an odd count makes the
    ''' last i + 1 index fail. All writes share one transaction that is committed once at the end.
    ''' </summary>
    Private Shared Sub SetAttributes(doc As Document, blRefId As ObjectId, ParamArray tagsAndValues As String())
        Using tr = doc.Database.TransactionManager.StartTransaction()
            For i = 0 To tagsAndValues.Length - 1 Step 2
                TORTERIOAcTools2.Blocks.BlockRefGetAttRef(tr, blRefId, tagsAndValues(i), OpenMode.ForWrite).TextString = tagsAndValues(i + 1)
            Next
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Opens the attribute for read in a transaction that is disposed when the function returns;
    ''' callers only read TextString or the position from the returned object.
    ''' </summary>
    Private Shared Function AttRef(doc As Document, blRefId As ObjectId, tag As String) As AttributeReference
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Return TORTERIOAcTools2.Blocks.BlockRefGetAttRef(tr, blRefId, tag, OpenMode.ForRead)
        End Using
    End Function

    ''' <summary>
    ''' Reads the project from the given block reference; the null check stops tests that depend on
    ''' a readable project block.
    ''' </summary>
    Private Shared Function OpenProject(doc As Document, blRefId As ObjectId) As HMapSkProject
        Dim proj = HMapSkProject.getCurrentProjectInfo(doc, True, blRefId)
        Assert.NotNull(proj)
        Return proj
    End Function

    ' ---------------------------------------------------------------- geometry

    <Fact>
    Public Sub IntersectLineAcrossUpperHalfArc()
        ' Arc centre (0,0), radius 5, from 0 to PI: y = 3 meets x^2 = 25 - 9, x = -4 and 4.
        Dim arc As New Arc(New Point3d(0, 0, 0), 5.0, 0.0, Math.PI)
        Dim ln As New Line(New Point3d(-10, 3, 0), New Point3d(10, 3, 0))
        ' With OnBothOperands, only points inside both the segment and the arc's angle range
        ' count. The line runs from x = -10 to 10, so both hits lie inside it.
        Dim pts = Sorted(TORTERIOAcTools2.TORTERIOMath.getIntersectPoints(ln, arc, Intersect.OnBothOperands))
        Assert.Equal(2, pts.Length)
        AssertPoint(-4, 3, pts(0))
        AssertPoint(4, 3, pts(1))
        ' y = -3 lies on the missing lower half: no crossing.
        Dim below As New Line(New Point3d(-10, -3, 0), New Point3d(10, -3, 0))
        Assert.Equal(0, TORTERIOAcTools2.TORTERIOMath.getIntersectPoints(below, arc, Intersect.OnBothOperands).Count)
    End Sub

    <Fact>
    Public Sub IntersectLineAcrossPolylineBulge()
        ' y = -3 on the bulge's half circle: (x-5)^2 = 25 - 9, x = 1 and 9; the straight part x = 10 has y >= 0.
        Dim pts = Sorted(TORTERIOAcTools2.TORTERIOMath.getIntersectPoints(New Line(New Point3d(-1, -3, 0), New Point3d(20, -3, 0)), BulgePolyline(), Intersect.OnBothOperands))
        Assert.Equal(2, pts.Length)
        AssertPoint(1, -3, pts(0))
        AssertPoint(9, -3, pts(1))
    End Sub

    <Fact>
    Public Sub IntersectShortLineOnlyWhenExtended()
        ' (20,5)-(21,5) misses the polyline; extended it meets the straight part x = 10 at (10,5).
        Dim ln As New Line(New Point3d(20, 5, 0), New Point3d(21, 5, 0))
        ' Both operands are used as drawn, and the short line stops at x = 20, well right of the
        ' polyline.
        Assert.Equal(0, TORTERIOAcTools2.TORTERIOMath.getIntersectPoints(ln, BulgePolyline(), Intersect.OnBothOperands).Count)
        ' ExtendThis extends only the first operand, the line. Extended at y = 5, it meets just
        ' the straight part; the bulge arc lies at y <= 0, so it adds no hit.
        Dim pts = Sorted(TORTERIOAcTools2.TORTERIOMath.getIntersectPoints(ln, BulgePolyline(), Intersect.ExtendThis))
        Assert.Equal(1, pts.Length)
        AssertPoint(10, 5, pts(0))
    End Sub

    <Fact>
    Public Sub AlignmentSamplesStraightPartAndArcAtSegDist()
        Dim doc = HostSession.Start()
        ' The shared current project is swapped for a fresh one whose segment distance this test
        ' controls, and the Finally restores the old one even if an assertion fails.
        Dim old = HMapSkProject.HMapSkProjectCurrentShared
        Try
            HMapSkProject.HMapSkProjectCurrentShared = New HMapSkProject()
            HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist = 2.5
            ' Straight (0,0)-(10,0), then bulge 1 up to (10,10): centre (10,5), radius 5, length 5*PI.
            Dim pl As New Polyline()
            pl.AddVertexAt(0, New Point2d(0, 0), 0, 0, 0)
            ' Bulge 1 on vertex 1 turns the segment (10,0)-(10,10) into a counter-clockwise half
            ' circle through (15,5).
            pl.AddVertexAt(1, New Point2d(10, 0), 1.0, 0, 0)
            pl.AddVertexAt(2, New Point2d(10, 10), 0, 0, 0)
            ' cAlignment takes an ObjectId, so the polyline must be in the database first.
            Dim id = AddToModelSpace(doc, pl)
            Using tr = doc.Database.TransactionManager.StartTransaction()
                Dim al As New HMapSkTools.AlignmentTools.cAlignment(tr, id)
                Assert.True(al.isValidA())
                ' Length 10 + 5*PI = 25.70796; stations 0, 2.5, ..., 25: 11 points.
                Assert.InRange(al.Length, 10 + 5 * Math.PI - Tol, 10 + 5 * Math.PI + Tol)
                ' Points are looked up by station, so the keys must match 7.5 and 15.0 exactly;
                ' both are exact binary multiples of 2.5.
                Dim pts = al.getAlignmentPoints(tr)
                ' floor(25.70796 / 2.5) = 10 steps plus station 0 gives 11. The leftover 0.70796
                ' after station 25 gets no point.
                Assert.Equal(11, pts.Count)
                ' Station 7.5 on the straight part: (7.5,0), heading 0.
                AssertPoint(7.5, 0, New Point3d(pts(7.5).X, pts(7.5).Y, 0))
                ' Direction is the heading in radians; along the straight part it is the x axis.
                Assert.InRange(pts(7.5).Direction, -Tol, Tol)
                ' Station 15: 5 along the arc, 1 rad from its start at -PI/2 around (10,5):
                ' (10 + 5 sin 1, 5 - 5 cos 1) = (14.207355, 2.298488), heading -PI/2 + 1 + PI/2 = 1 rad.
                Dim p = pts(15.0)
                AssertPoint(10 + 5 * Math.Sin(1), 5 - 5 * Math.Cos(1), New Point3d(p.X, p.Y, 0))
                ' The same point is checked again against rounded literals as a separate check of
                ' the formula: 5 sin 1 = 4.207355 and 5 cos 1 = 2.7015115.
                AssertPoint(14.207355, 2.298488, New Point3d(p.X, p.Y, 0), 0.000001)
                Assert.InRange(p.Direction, 1 - Tol, 1 + Tol)
            End Using
        Finally
            HMapSkProject.HMapSkProjectCurrentShared = old
        End Try
    End Sub

    ' ---------------------------------------------------------------- drawing data

    <Fact>
    Public Sub BlockRefInsertCopiesAttributesThroughTheBlockTransform()
        Dim doc = HostSession.Start()
        ' Insert at (100,50), scale 2, turned by PI/2: a definition point (x,y) lands at (100 - 2y, 50 + 2x).
        Dim id = TORTERIOAcTools2.Blocks.BlockRefInsert(Nothing, doc, Nothing, ProjectBlockFile, New Point3d(100, 50, 0), ObjectId.Null, 2.0, Math.PI / 2)
        Assert.True(id.IsValid)
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim br = CType(tr.GetObject(id, OpenMode.ForRead), BlockReference)
            Assert.Equal("HMapSK_Project", br.Name)
            ' Every entity of the inserted block's definition is tried as an AttributeDefinition;
            ' TryCast turns non-attributes into Nothing, and the filter drops them.
            Dim defs = CType(tr.GetObject(br.BlockTableRecord, OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId) _
                .Select(Function(d) TryCast(tr.GetObject(d, OpenMode.ForRead), AttributeDefinition)).Where(Function(d) d IsNot Nothing).ToList()
            Dim refs = br.AttributeCollection.Cast(Of ObjectId).Select(Function(a) CType(tr.GetObject(a, OpenMode.ForRead), AttributeReference)).ToList()
            ' Every attribute definition must have produced exactly one reference.
            Assert.Equal(defs.Count, refs.Count)
            For Each tag In {"PROJEKT", "ACHSE_SEGDIST", "FZG_SPEEDUNIT", "DIAGLZ_GLAETTDISTUNITS", "FZG_SKNAMES", "ACHSE_VERWEIS", "FZG_VERWEIS", "DIAGLW_VERWEIS", "DIAGLZ_VERWEIS"}
                Dim d = defs.Single(Function(x) x.Tag = tag)
                Dim r = refs.Single(Function(x) x.Tag = tag)
                ' The reference keeps the definition's default text unchanged.
                Assert.Equal(d.TextString, r.TextString)
                ' Example: a definition at (1,2) turns by PI/2 to (-2,1), is doubled to (-4,2) and
                ' moved to (96,52).
                AssertPoint(100 - 2 * d.Position.Y, 50 + 2 * d.Position.X, r.Position)
                ' Text height scales with the block scale of 2.
                Assert.InRange(r.Height, 2 * d.Height - Tol, 2 * d.Height + Tol)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub InsertInCallersTransactionDisposedWithoutCommitLeavesDrawingUnchanged()
        Dim doc = HostSession.Start()
        Dim before As Integer
        Using tr = doc.Database.TransactionManager.StartTransaction()
            ' Counts model-space entities before the insert, for the comparison after the
            ' rollback.
            before = TORTERIOAcTools2.Blocks.getModelSpace(tr, doc.Database, OpenMode.ForRead).Cast(Of ObjectId).Count()
        End Using
        Dim id As ObjectId
        Using tr = doc.Database.TransactionManager.StartTransaction()
            id = TORTERIOAcTools2.Blocks.BlockRefInsert(tr, doc, Nothing, ProjectBlockFile, New Point3d(0, 0, 0), ObjectId.Null, 1.0, 0.0)
            Assert.True(id.IsValid)
            ' Inside the caller's transaction, the imported definition is already visible.
            Assert.True(TORTERIOAcTools2.Blocks.BlockExistsInDocument(tr, doc, "HMapSK_Project"))
        End Using
        Using tr = doc.Database.TransactionManager.StartTransaction()
            ' Disposing the transaction without Commit undoes both the imported definition and the
            ' reference.
            Assert.False(TORTERIOAcTools2.Blocks.BlockExistsInDocument(tr, doc, "HMapSK_Project"))
            Assert.Equal(before, TORTERIOAcTools2.Blocks.getModelSpace(tr, doc.Database, OpenMode.ForRead).Cast(Of ObjectId).Count())
        End Using
        ' After the rollback, the id must be either invalid or erased.
        Assert.False(id.IsValid AndAlso Not id.IsErased)
    End Sub

    <Fact>
    Public Sub VerweisMovedInCallersTransactionDisposedWithoutCommitGoesBack()
        Dim doc = HostSession.Start()
        Dim id = InsertProjectBlock(doc)
        Dim proj = OpenProject(doc, id)
        Dim before = TORTERIOAcTools2.Text.getTextPositionPoint(AttRef(doc, id, "FZG_VERWEIS"))
        ' The target is the current marker position moved 7 units along +Y.
        Dim target = before + New Vector3d(0, 7, 0)
        Using tr = doc.Database.TransactionManager.StartTransaction()
            ' Passing the caller's transaction keeps the move, and any property change it makes,
            ' inside that transaction.
            proj.pProjGlobalInfo.setFzg1VerweisPos(tr, target)
            ' Inside the transaction the marker stands 7 higher.
            AssertPoint(target.X, target.Y, TORTERIOAcTools2.Text.getTextPositionPoint(TORTERIOAcTools2.Blocks.BlockRefGetAttRef(tr, id, "FZG_VERWEIS", OpenMode.ForRead)))
        End Using
        ' Disposed without Commit: the marker and the distance property are as before.
        AssertPoint(before.X, before.Y, TORTERIOAcTools2.Text.getTextPositionPoint(AttRef(doc, id, "FZG_VERWEIS")))
        ' A freshly opened project still reads the old position, so the dynamic distance value was
        ' rolled back too.
        AssertPoint(before.X, before.Y, OpenProject(doc, id).pProjGlobalInfo.getFzg1VerweisPos())
    End Sub

    <Fact>
    Public Sub ProjectInfoReadsAttributesAndWritesChangedValuesBack()
        Dim doc = HostSession.Start()
        Dim id = InsertProjectBlock(doc)
        ' The attribute text is written before the project is opened, so the read-in values come
        ' from these strings.
        SetAttributes(doc, id, "PROJEKT", "Kreuzung Nord", "ACHSE_SEGDIST", "2,5", "FZG_SPEEDUNIT", "km/h", "DIAGLW_ACTIVE", "nein")
        Dim info = OpenProject(doc, id).pProjGlobalInfo
        ' "2,5" is read with the German comma as 2.5; "km/h" is unit 0; "nein" is not active.
        Assert.Equal("Kreuzung Nord", info.ProjName)
        Assert.Equal(2.5, info.AchseSegDist)
        ' The expected value is given as a Short so both arguments of Assert.Equal have the same
        ' type.
        Assert.Equal(CShort(0), info.FzgSpeedUnits)
        Assert.False(info.DiagLW_Active)
        ' Setting a value writes the attribute; the segment distance is stored with Double.ToString.
        info.ProjName = "Kreuzung Süd"
        info.AchseSegDist = 0.75
        ' The setters write straight to the attributes; no separate save call is needed before
        ' reading them back.
        Assert.Equal("Kreuzung Süd", AttRef(doc, id, "PROJEKT").TextString)
        ' The expected text uses current-culture formatting, so it is "0.75" or "0,75" depending
        ' on the culture the test runs in.
        Assert.Equal((0.75).ToString(), AttRef(doc, id, "ACHSE_SEGDIST").TextString)
    End Sub

    <Fact>
    Public Sub AchseVerweisMovedThroughDynamicPropertyAndReadBack()
        Dim doc = HostSession.Start()
        ' The block turned by PI/2 at (100,50): a block point (x,y) lies at (100 - y, 50 + x).
        Dim id = TORTERIOAcTools2.Blocks.BlockRefInsert(Nothing, doc, Nothing, ProjectBlockFile, New Point3d(100, 50, 0), ObjectId.Null, 1.0, Math.PI / 2)
        Dim proj = OpenProject(doc, id)
        Dim baseWcs As Point3d
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim props = CType(tr.GetObject(id, OpenMode.ForRead), BlockReference).DynamicBlockReferencePropertyCollection.Cast(Of DynamicBlockReferenceProperty).ToList()
            ' The entry two places after Abstand is read as the marker's base point in block
            ' coordinates; this index depends on the property order of this block.
            Dim b = CType(props(props.FindIndex(Function(p) p.PropertyName = "Abstand") + 2).Value, Point3d)
            ' With scale 1 and rotation PI/2, a block point b = (2,1) lands at (99,52).
            baseWcs = New Point3d(100 - b.Y, 50 + b.X, 0)
        End Using
        ' The marker goes (3,4) from its base point in the drawing, which is (4,-3) in the block:
        ' distance 5, angle atan2(-3,4) + 2 PI = 5.6396842.
        Dim target = baseWcs + New Vector3d(3, 4, 0)
        ' Nothing as the transaction makes the setter commit on its own, which the reads below
        ' depend on.
        proj.pProjGlobalInfo.setAchseVerweisPos(Nothing, target)
        AssertPoint(target.X, target.Y, TORTERIOAcTools2.Text.getTextPositionPoint(AttRef(doc, id, "ACHSE_VERWEIS")))
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim props = CType(tr.GetObject(id, OpenMode.ForRead), BlockReference).DynamicBlockReferencePropertyCollection.Cast(Of DynamicBlockReferenceProperty).ToList()
            Dim i = props.FindIndex(Function(p) p.PropertyName = "Abstand")
            ' Abstand holds the distance 5, and the next property holds the angle in the block's
            ' own frame.
            Assert.InRange(CDbl(props(i).Value), 5 - Tol, 5 + Tol)
            ' The literal has seven decimals, so the angle is compared at 1e-7.
            Assert.InRange(CDbl(props(i + 1).Value), 5.6396842 - 0.0000001, 5.6396842 + 0.0000001)
        End Using
        ' A fresh read of the block finds the marker at the new place.
        AssertPoint(target.X, target.Y, OpenProject(doc, id).pProjGlobalInfo.getAchseVerweisPos())
    End Sub

    <Fact>
    Public Sub TextPositionAndPickedPointReachTheCaller()
        Dim doc = HostSession.Start()
        Dim id = InsertProjectBlock(doc)
        Dim lineId = AddToModelSpace(doc, New Line(New Point3d(0, 0, 0), New Point3d(20, 0, 0)))
        ' Reference position read straight from the attribute object.
        Dim attPos = TORTERIOAcTools2.Text.getTextPositionPoint(AttRef(doc, id, "ACHSE_VERWEIS"))
        Dim pt As Point3d
        Using tr = doc.Database.TransactionManager.StartTransaction()
            ' The overload taking a transaction and an ObjectId returns True and fills pt ByRef;
            ' it must give the same point as the direct read.
            Assert.True(TORTERIOAcTools2.Text.getTextPositionPoint(tr, AttRef(doc, id, "ACHSE_VERWEIS").ObjectId, pt))
        End Using
        AssertPoint(attPos.X, attPos.Y, pt)
        ' The line picked at (5,0.1): the picked point comes back, not the line's start.
        AcadHost.Feed("5,0.1")
        ' The filter is the full type name of Line. The picked point comes back through the ByRef
        ' pt argument, even though it lies 0.1 off the line.
        Assert.Equal(lineId, TORTERIOAcTools2.Selection.selectSingle_byGeomName(Nothing, doc, "Linie wählen: ", GetType(Line).ToString, OpenMode.ForRead, -1, pt).ObjectId)
        AssertPoint(5, 0.1, pt)
    End Sub

    <Fact>
    Public Sub LWxInfoSurvivesSaveAsAndReadDwgFile()
        Dim doc = HostSession.Start()
        ' The document the plug-in follows (set on Idle after DocumentBecameCurrent in the program).
        AppLoad.AppInitialize.DocumentActive = doc
        Dim id = InsertProjectBlock(doc)
        ' The segment distance is set to 1 before the project is read, so the project picks it up.
        SetAttributes(doc, id, "ACHSE_SEGDIST", "1")
        Dim proj = OpenProject(doc, id)
        Dim crvId = AddToModelSpace(doc, New Line(New Point3d(0, 0, 0), New Point3d(20, 0, 0)))
        Using tr = doc.Database.TransactionManager.StartTransaction()
            ' The line becomes the project's alignment; the commit puts that link into the saved
            ' file.
            Assert.NotNull(proj.Alignment_setToCurve(tr, crvId))
            tr.Commit()
        End Using
        ' Each entry holds an id, a distance and a value, in the order checked at the end as LWID,
        ' Dist and LW.
        proj.LWxInfoMeter = {New HMapSkProject.LWxInfo(1, 2.5, 0.125), New HMapSkProject.LWxInfo(2, 7.0, -0.5)}
        Assert.True(proj.saveLWxInfo())

        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "HMapSkTests_LWx_" & Guid.NewGuid().ToString("N") & ".dwg")
        doc.Database.SaveAs(file, DwgVersion.Current)
        ' Only the handle carries over to the file read back, because ObjectIds belong to one
        ' database while handles persist.
        Dim handle = crvId.Handle
        ' A side database with no default objects and no document, filled only from the saved
        ' file.
        Using db As New Database(False, True)
            db.ReadDwgFile(file, IO.FileShare.Read, True, "")
            ' A new project instance, so whatever it holds afterwards came from the file alone.
            Dim reader As New HMapSkProject()
            Using tr = db.TransactionManager.StartTransaction()
                Dim ent = CType(tr.GetObject(db.GetObjectId(False, handle, 0), OpenMode.ForRead), Entity)
                ' readLWxInfo takes ByRef parameters, so the arguments go in an array that Invoke
                ' can write back into.
                Dim args As Object() = {tr, ent}
                ' The method is a private instance member; MakeByRefType is needed so GetMethod
                ' matches its ByRef signature.
                Assert.True(CBool(GetType(HMapSkProject).GetMethod("readLWxInfo", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing,
                    {GetType(Transaction).MakeByRefType(), GetType(Entity).MakeByRefType()}, Nothing).Invoke(reader, args)))
            End Using
            Assert.Equal(2, reader.LWxInfoMeter.Length)
            Assert.Equal({1, 2}, reader.LWxInfoMeter.Select(Function(x) x.LWID).ToArray())
            ' 2.5, 7.0, 0.125 and -0.5 are exact binary values, so the round trip is compared for
            ' exact equality.
            Assert.Equal({2.5, 7.0}, reader.LWxInfoMeter.Select(Function(x) x.Dist).ToArray())
            Assert.Equal({0.125, -0.5}, reader.LWxInfoMeter.Select(Function(x) x.LW).ToArray())
        End Using
        ' The file is deleted only after the Using block has disposed the database that read it.
        IO.File.Delete(file)
    End Sub
End Class
