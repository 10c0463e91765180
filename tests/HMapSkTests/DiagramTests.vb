Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.HMapSkNET

' Steering-angle (LW) and steering-time (LZ) diagrams, drawn by the recalculation and read back
' from the saved drawing. Sample project: info block at (-20,20), so the anchors DIAGLW_VERWEIS (10.5,-5) and
' DIAGLZ_VERWEIS (10.5,-6) of the block lie at (-9.5,15) and (-9.5,14); alignment 79.27 long, 159 stations at
' 0.5; LW grid 10/10, LZ grid 10/5, text size 1, smoothing 2 m; vehicle LP "<45/30>".
Public Class DiagramTests
    Private Const LwApp As String = "ISHXHMapSK_LWDiag"
    Private Const LzApp As String = "ISHXHMapSK_LZDiag"
    Private Const Tol As Double = 0.000001

    ''' One diagram entity read back from the saved drawing with the project handle of its xdata.
    Private Class Part
        Public Handle As String, Project As String, Ent As Entity
    End Class

    ''' Saves the drawing as the host does and reads it back; returns the parts tagged with the application.
    Private Shared Function SavedDiagram(doc As Document, app As String) As List(Of Part)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "HMapSkDiag_" & Guid.NewGuid().ToString("N") & ".dwg")
        AcadHost.Save(doc, path)
        Dim db As New Database(False, True)
        db.ReadDwgFile(path, IO.FileShare.Read, True, "")
        Dim res As New List(Of Part)
        Using tr = db.TransactionManager.StartTransaction()
            For Each id As ObjectId In TORTERIOAcTools2.Blocks.getModelSpace(tr, db, OpenMode.ForRead)
                Dim e As Entity = tr.GetObject(id, OpenMode.ForRead)
                Dim xd = e.GetXDataForApplication(app)
                If xd IsNot Nothing Then res.Add(New Part With {.Handle = id.Handle.ToString(), .Project = xd.AsArray()(1).Value.ToString(), .Ent = e})
            Next
        End Using
        Return res
    End Function

    Private Shared Function OnLayer(parts As IEnumerable(Of Part), layerEnd As String) As List(Of Entity)
        Return parts.Where(Function(p) p.Ent.Layer.EndsWith(layerEnd)).Select(Function(p) p.Ent).ToList()
    End Function

    Private Shared Function Vertices(pl As Polyline2d) As Point3d()
        Return Enumerable.Range(0, CInt(pl.EndParam) + 1).Select(Function(i) pl.GetPointAtParameter(i)).ToArray()
    End Function

    Private Shared Sub AssertLine(ln As Line, x1 As Double, y1 As Double, x2 As Double, y2 As Double, Optional tolerance As Double = Tol)
        Assert.InRange(ln.StartPoint.X, x1 - tolerance, x1 + tolerance)
        Assert.InRange(ln.StartPoint.Y, y1 - tolerance, y1 + tolerance)
        Assert.InRange(ln.EndPoint.X, x2 - tolerance, x2 + tolerance)
        Assert.InRange(ln.EndPoint.Y, y2 - tolerance, y2 + tolerance)
    End Sub

    <Fact>
    Public Sub SteeringAngleAxisFollowsTheLargestComputedAngle()
        ' The towing vehicle's LP marker (attribute 24 in block SK_FZG_ZUG) set to "<10/30>": max steering
        ' angle 10 degrees, below the articulation angle the R25 arc gives, so the axis must follow the angle.
        Dim doc = HostSession.Start("samples/Sample.dwg")
        Using tr = doc.Database.TransactionManager.StartTransaction()
            CType(tr.GetObject(doc.Database.GetObjectId(False, New Handle(&H24), 0), OpenMode.ForWrite), AttributeReference).TextString = "<10/30>"
            tr.Commit()
        End Using
        HostSession.Run("HMapSKLoad")
        HostSession.Run("HMapSK_ProjInfoBlockInsert", "-20,20")
        HostSession.Run("HMapSK_ProjInfoSetAchseVerweis", "62")
        HostSession.Run("HMapSK_ProjInfoSetFzgVerweis", "64")

        Dim lw = SavedDiagram(doc, LwApp)
        Dim profile = Vertices(Assert.Single(OnLayer(lw, "$DiagrammLenkwinkel$HMapSK_QD").Cast(Of Polyline2d)))
        Assert.Equal(158, profile.Length)                         ' one vertex per station but the last
        Dim lowest = profile.Min(Function(p) p.Y)
        ' Left turn: trailer heading minus tractor heading is negative. Steady state on R25 (LP on the arc,
        ' rear axle 4.2 and hitch 6.2 behind it, trailer axle 4.5 behind the eye): atan(2/24.64) + atan(4.5/24.31)
        ' = 4.6 + 10.5 = 15.1 degrees; the track leaves the arc before it settles, so 15 to 16.5 below the anchor.
        Assert.InRange(15 - lowest, 15.0, 16.5)
        Assert.True(profile.Max(Function(p) p.Y) <= 15 + Tol)    ' never turns right
        ' Axis: horizontal over the track length at the anchor, vertical from the lowest angle up to +10.
        Dim axes = OnLayer(lw, "$DiagrammAchse$HMapSK_QD").Cast(Of Line).ToList()
        Assert.Equal(2, axes.Count)
        AssertLine(axes(0), -9.5, 15, -9.5 + 79.2699, 15, 0.001)
        AssertLine(axes(1), -9.5, lowest, -9.5, 25)
        ' Max lines at +-10; the only horizontal grid line inside [lowest, +10] is -10 (y 5), the vertical grid
        ' lines at 10 ... 70 m (x 0.5 ... 60.5) span the same range as the axis.
        Dim maxLines = OnLayer(lw, "$DiagrammLenkwinkelMax$HMapSK_QD").Cast(Of Line).Select(Function(l) l.StartPoint.Y).OrderBy(Function(y) y)
        Assert.Equal({5.0, 25.0}, maxLines)
        Dim grid = OnLayer(lw, "$DiagrammRaster$HMapSK_QD").Cast(Of Line).ToList()
        Dim horizontal = grid.Where(Function(l) Math.Abs(l.StartPoint.Y - l.EndPoint.Y) < Tol).ToList()
        AssertLine(Assert.Single(horizontal), -9.5, 5, -9.5 + 79.2699, 5, 0.001)
        Assert.Equal(7 + 1, grid.Count)
        For Each v In grid.Except(horizontal)
            Assert.InRange(v.StartPoint.Y, lowest - Tol, lowest + Tol)
            Assert.InRange(v.EndPoint.Y, 25 - Tol, 25 + Tol)
        Next
        Dim labels = OnLayer(lw, "$DiagrammBeschriftung$HMapSK_QD").Cast(Of DBText).Select(Function(t) t.TextString).ToList()
        Assert.Contains("-10.00", labels)
        Assert.DoesNotContain("-20.00", labels)
        Assert.Contains("Diagramm Lenkwinkel", labels)
    End Sub

    ''' Diagrams aligned to a UCS turned 30 degrees clockwise: the axis along the track runs at -30 degrees.
    <Fact>
    Public Sub DiagramTurnsWithAClockwiseUcs()
        Dim doc = HostSession.Start("samples/Sample.dwg")
        doc.Database.Ucsxdir = New Vector3d(Math.Cos(-Math.PI / 6), Math.Sin(-Math.PI / 6), 0)
        HostSession.Settings.HMapSK_CoordinateSystemUse = 1
        Try
            HostSession.Run("HMapSKLoad")
            HostSession.Run("HMapSK_ProjInfoBlockInsert", "-20,20")
            HostSession.Run("HMapSK_ProjInfoSetAchseVerweis", "62")
            HostSession.Run("HMapSK_ProjInfoSetFzgVerweis", "64")
            Dim axis = OnLayer(SavedDiagram(doc, LwApp), "$DiagrammAchse$HMapSK_QD").Cast(Of Line).First()
            Assert.Equal(-30.0, Math.Atan2(axis.EndPoint.Y - axis.StartPoint.Y, axis.EndPoint.X - axis.StartPoint.X) * 180 / Math.PI, 6)
        Finally
            HostSession.Settings.HMapSK_CoordinateSystemUse = 0
        End Try
    End Sub

    <Fact>
    Public Sub SteeringTimeProfileIsSmoothedOverGlaettDist()
        ' DIAGLZ_GLAETTDIST 2 m at ACHSE_SEGDIST 0.5: each vertex is the mean over 4 stations either side.
        Dim doc = HostSession.StartProject()
        Dim smoothed = Vertices(Assert.Single(OnLayer(SavedDiagram(doc, LzApp), "$DiagrammLenkzeit$HMapSK_QD").Cast(Of Polyline2d)))
        ' Smoothing switched off as the palette's property grid does it; the attribute change recalculates.
        HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLZ_GlaettDist = 0
        AcadHost.FireIdle()
        Dim raw = Vertices(Assert.Single(OnLayer(SavedDiagram(doc, LzApp), "$DiagrammLenkzeit$HMapSK_QD").Cast(Of Polyline2d)))

        Assert.Equal(157, raw.Length)                             ' stations but the last two
        Assert.Equal(157, smoothed.Length)
        For i = 0 To 156
            Assert.InRange(raw(i).X, -9.5 + 0.5 * i - Tol, -9.5 + 0.5 * i + Tol)
            Dim lo = Math.Max(0, i - 4), hi = Math.Min(156, i + 4)
            Dim mean = Enumerable.Range(lo, hi - lo + 1).Average(Function(j) raw(j).Y - 14)
            Assert.InRange(smoothed(i).Y - 14, mean - Tol, mean + Tol)
        Next
        ' On the straight (0 to 40 m) the angle does not change, so the raw steering time is 0 there; the
        ' smoothed profile starts rising 4 stations (2 m) before the raw one.
        Dim firstRaw = Array.FindIndex(raw, Function(p) p.Y - 14 > Tol)
        Dim firstSmoothed = Array.FindIndex(smoothed, Function(p) p.Y - 14 > Tol)
        Assert.InRange(firstRaw * 0.5, 39.0, 41.0)
        Assert.Equal(firstRaw - 4, firstSmoothed)
    End Sub

    <Fact>
    Public Sub RecalculationReplacesOnlyTheCurrentProjectsDiagrams()
        Dim doc = HostSession.StartProject()
        Dim p1 = HMapSkProject.HMapSkProjectCurrentShared.pProjectInfoBlRefID.Handle.ToString()
        ' A second project on the same alignment and vehicle, block at (-20,60): anchors (-9.5,55) / (-9.5,54).
        HostSession.Run("HMapSK_ProjInfoBlockInsert", "-20,60")
        HostSession.Run("HMapSK_ProjInfoSetAchseVerweis", "62")
        HostSession.Run("HMapSK_ProjInfoSetFzgVerweis", "64")
        Dim p2 = HMapSkProject.HMapSkProjectCurrentShared.pProjectInfoBlRefID.Handle.ToString()
        Assert.NotEqual(p1, p2)
        Dim before = SavedDiagram(doc, LwApp).Concat(SavedDiagram(doc, LzApp)).ToList()

        ' Selecting the first project again recalculates it.
        HostSession.Run("HMapSK_ProjInfoBlockSelect", p1)
        Dim lwAfter = SavedDiagram(doc, LwApp), lzAfter = SavedDiagram(doc, LzApp)
        Dim after = lwAfter.Concat(lzAfter).ToList()

        ' The other project's diagrams are the same objects as before.
        Dim other = Function(parts As IEnumerable(Of Part)) parts.Where(Function(p) p.Project = p2).Select(Function(p) p.Handle).OrderBy(Function(h) h).ToList()
        Assert.Equal(36 + 29, other(before).Count)
        Assert.Equal(other(before), other(after))
        ' This project's old diagrams are gone, a new full set stands in their place: LW 2 axes, 15 grid lines
        ' (7 vertical, 4 above and 4 below), 16 texts (7 + 8 + title), 2 max lines, the profile; LZ 2 axes,
        ' 12 grid lines (7 + 5), 13 texts, 1 max line, the profile.
        Dim oldOwn = before.Where(Function(p) p.Project = p1).Select(Function(p) p.Handle).ToList()
        Dim newOwn = after.Where(Function(p) p.Project = p1).Select(Function(p) p.Handle).ToList()
        Assert.Equal(36 + 29, oldOwn.Count)
        Assert.Equal(36, lwAfter.Where(Function(p) p.Project = p1).Count())
        Assert.Equal(29, lzAfter.Where(Function(p) p.Project = p1).Count())
        Assert.Empty(oldOwn.Intersect(newOwn))
        ' Each set sits at its own anchors: LW axis -45 ... +45 degrees, LZ axis 0 ... 30.
        Dim axis = Function(parts As List(Of Part), proj As String) OnLayer(parts.Where(Function(p) p.Project = proj), "$DiagrammAchse$HMapSK_QD").Cast(Of Line).ToList()
        AssertLine(axis(lwAfter, p1)(1), -9.5, -30, -9.5, 60)
        AssertLine(axis(lwAfter, p2)(1), -9.5, 10, -9.5, 100)
        AssertLine(axis(lzAfter, p1)(1), -9.5, 14, -9.5, 44)
        AssertLine(axis(lzAfter, p2)(1), -9.5, 54, -9.5, 84)
    End Sub
End Class
