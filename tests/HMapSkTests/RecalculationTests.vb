Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.HMapSkNET

' Recalculation on samples/Sample.dwg: straight 0..40 on the X axis, then R25 left (centre (40,25)); stations every 0.5 m
' (159 points). Rows of FzSp: 1 = tow point bar (1 m, ZUGPKT_LAENGE 1), 2 = towing vehicle LP -> AH (6.2),
' 3 = trailer eye -> axle (4.5).
Public Class RecalculationTests
    Private Const QdLayer As String = "P_SK_ST_SKFZ_B_LP$_____$Fahrzeug$HMapSK_QD"

    <Fact>
    Public Sub RecalculationPutsTheTrainOnTheStraightTrackAtEveryStation()
        HostSession.StartProject()
        Dim p = HMapSkProject.HMapSkProjectCurrentShared
        Dim ui = AppLoad.HMapSkMainUI
        Assert.Equal(3, p.FzSp.GetUpperBound(0))
        Assert.Equal(158, p.FzSp.GetUpperBound(1))
        ' Positions 0..Count-2: the scroll bar reaches Maximum - LargeChange + 1 = 157.
        Assert.Equal("157", ui.TXT_FzgPosEnd.Text)
        Assert.Equal(157, ui.HScroll_QuickDraw.Maximum - ui.HScroll_QuickDraw.LargeChange + 1)
        For i = 0 To 70
            ' LP on the track point, AH 6.2 behind it, the trailer's axle 4.5 behind that, all heading pi.
            Near(i * 0.5, 0, p.FzSp(2, i).XG, p.FzSp(2, i).YG)
            Near(i * 0.5 - 6.2, 0, p.FzSp(3, i).XG, p.FzSp(3, i).YG)
            Near(i * 0.5 - 10.7, 0, p.FzSp(3, i).XS, p.FzSp(3, i).YS)
            Assert.Equal(Math.PI, p.FzSp(3, i).Ri, 9)
            Assert.Equal(0.0, p.FzSp(3, i).Lw, 9)
        Next
    End Sub

    <Fact>
    Public Sub OnTheArcTheTowedPointRunsInsideTheTowingPath()
        HostSession.StartProject()
        Dim f = HMapSkProject.HMapSkProjectCurrentShared.FzSp
        ' Station 157 (78.5 m, 38.5 m into the arc): LP on the alignment, radius 25.
        Assert.Equal(25.0, Radius(f(2, 157).XG, f(2, 157).YG), 4)
        ' AH dragged at L = 6.2 behind a point on r = 25 stepping d = 0.5/25: steady radius
        ' -L*sin(d/2) + sqrt(L^2*sin^2(d/2) + r^2 - L^2) = 24.1571 (0.005 of the entry transient is left).
        Assert.InRange(Radius(f(2, 157).XS, f(2, 157).YS), 24.1571 - 0.01, 24.1571 + 0.01)
        ' The trailer's axle runs inside the AH's path again.
        Assert.True(Radius(f(3, 157).XS, f(3, 157).YS) < Radius(f(2, 157).XS, f(2, 157).YS) - 0.4)
    End Sub

    <Fact>
    Public Sub DrawingPastTheLastComputedStationUsesStation157()
        HostSession.StartProject()
        Dim ui = AppLoad.HMapSkMainUI
        ui.TXT_FzgPosStart.Text = "158"
        ui.TXT_FzgPosEnd.Text = "158"
        HostSession.Run("HMapSK_FzgDraw")
        ' Station 157 on the arc: angle 38.5/25 = 1.54 -> (40 + 25 sin 1.54, 25 - 25 cos 1.54), not (0,0).
        Dim zug = Blocks("P_SK_ST_SKFZ_B_LP$_____$Fahrzeug").Single(Function(b) b.Name = "SK_FZG_ZUG" AndAlso b.Handle <> "64")
        Near(64.988146, 24.230214, zug.X, zug.Y)
    End Sub

    <Fact>
    Public Sub QuickDrawScrollMovesThePreviewAndItsSwitchesRedraw()
        HostSession.StartProject()
        Dim ui = AppLoad.HMapSkMainUI
        Try
            Scroll(80)
            Dim qd = Blocks(QdLayer)
            ' Station 80 = (40,0), end of the straight: LP there, the trailer's eye at the AH 6.2 behind.
            Dim zug = qd.Single(Function(b) b.Name = "SK_FZG_ZUG")
            Near(40, 0, zug.X, zug.Y)
            Assert.Equal(Math.PI, zug.Rot, 6)
            Dim anh = qd.Single(Function(b) b.Name = "SK_FZG_ANH")
            Near(33.8, 0, anh.X, anh.Y)
            Assert.Equal(4, qd.Where(Function(b) b.Name = "SK_FZ_RAD").Count())
            Assert.Equal("80", ui.TXT_FzgPosStart.Text)
            ' 40 m (80): steering angle -0.01 rad (the chord 80->81 turns by d/2) = -0.57 deg; 40 m at 10 km/h = 14.4 s.
            Dim readout = ui.UC_HMapSKLenkWinkelSteuerung.TXT_LenkWinkel.Text
            Assert.StartsWith("40.00m (80): -0.57°/", readout)
            Assert.EndsWith("(14.4s)", readout)

            Check(ui.CHK_ShowAngleOnWheels, True)
            Assert.True(HostSession.Settings.HMapSK_FzgDrawAngleAsText, "HMapSK_FzgDrawAngleAsText")
            Dim wheels = Blocks(QdLayer).Where(Function(b) b.Name = "SK_FZ_RAD").ToList()
            Dim labels = Texts(QdLayer)
            Assert.Equal(4, labels.Count)
            Assert.All(labels, Sub(t) Assert.Contains(wheels, Function(w) Math.Abs(w.X - t.X) < 0.000001 AndAlso Math.Abs(w.Y - t.Y) < 0.000001))

            Const SightLayer As String = "P_SK_ST_SFRS_L_LP$_____$FzgSichtFeldlinienErgebnis"
            Check(ui.CHK_QuckDrawSichtfeldlinien, True)
            Assert.True(HostSession.Settings.HMapSK_SichtFeldDrawOnline, "HMapSK_SichtFeldDrawOnline")
            Assert.NotEmpty(Ents(SightLayer))
            Check(ui.CHK_QuckDrawSichtfeldlinien, False)
            Assert.Empty(Ents(SightLayer))
            Check(ui.CHK_QuckDrawSichtfeldschraffur, True)
            Assert.True(HostSession.Settings.HMapSK_SichtFeldDrawOnline_Hatch, "HMapSK_SichtFeldDrawOnline_Hatch")
            Check(ui.CHK_AnfahrtSichtDraw, True)
            Assert.True(HostSession.Settings.HMapSK_SichtAnfahrtDrawOnline, "HMapSK_SichtAnfahrtDrawOnline")
            Check(ui.CHK_FzgDraw_QuickDraw_HoldCenter, True)
            Assert.True(HostSession.Settings.HMapSK_QuickDrawAutoPAN, "HMapSK_QuickDrawAutoPAN")
            ' Still one preview, at station 80.
            Near(40, 0, Blocks(QdLayer).Single(Function(b) b.Name = "SK_FZG_ZUG").X, 0)
        Finally
            ' The palette is shared by all tests: switches and scroll position back to their start.
            Check(ui.CHK_ShowAngleOnWheels, False)
            Check(ui.CHK_QuckDrawSichtfeldlinien, False)
            Check(ui.CHK_QuckDrawSichtfeldschraffur, False)
            Check(ui.CHK_AnfahrtSichtDraw, False)
            Check(ui.CHK_FzgDraw_QuickDraw_HoldCenter, False)
            Scroll(0)
        End Try
    End Sub

    <Fact>
    Public Sub CheckingABodyPointStoresItAndDrawsItsSweptPath()
        HostSession.StartProject()
        Dim node = AppLoad.HMapSkMainUI.TREE_FzgStruktur.Nodes(0).Nodes(0)
        Assert.Equal("VL", node.Text)
        node.Checked = True
        Assert.Equal(";2,2;", ProjAttr("FZG_SKNAMES"))
        Dim curve = DirectCast(Ents("P_SK_ST_SA___P_LP$_____$Schleppkurve$HMapSK_QD").Single(), Polyline2d)
        ' Stations 1..Count-4 = 155 vertices. Station 1: LP (0.5,0) heading pi; VL (-1.2,-1.25) in the block -> (1.7,1.25).
        Assert.Equal(154.0, curve.EndParam)
        Near(1.7, 1.25, curve.StartPoint.X, curve.StartPoint.Y)
    End Sub

    ' --- helpers ---
    Private Shared Sub Near(x As Double, y As Double, ax As Double, ay As Double)
        Assert.Equal(x, ax, 4)
        Assert.Equal(y, ay, 4)
    End Sub

    ' The user's click on a switch (its Click toggles it and raises CheckedChanged and CheckStateChanged).
    Private Shared Sub Check(chk As CheckBox, value As Boolean)
        If chk.Checked = value Then Return
        HostSession.Click(chk)
    End Sub

    Private Shared Function Radius(x As Double, y As Double) As Double
        Return Math.Sqrt((x - 40) ^ 2 + (y - 25) ^ 2)
    End Function

    Private Shared Sub Scroll(pos As Integer)
        Dim sb = AppLoad.HMapSkMainUI.HScroll_QuickDraw
        sb.Value = pos
        GetType(ScrollBar).GetMethod("OnScroll", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
            Invoke(sb, {New ScrollEventArgs(ScrollEventType.ThumbPosition, pos)})
    End Sub

    Private Shared Function Ents(layer As String) As List(Of Entity)
        Dim db = AppLoad.AppInitialize.DocumentActive.Database
        Using tr = db.TransactionManager.StartTransaction()
            Dim ms = DirectCast(tr.GetObject(db.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord)
            Return ms.Cast(Of ObjectId).Select(Function(id) DirectCast(tr.GetObject(id, OpenMode.ForRead), Entity)).
                Where(Function(e) e.Layer = layer).ToList()
        End Using
    End Function

    Private Shared Function Blocks(layer As String) As List(Of (Name As String, Handle As String, X As Double, Y As Double, Rot As Double))
        Return Ents(layer).OfType(Of BlockReference).Select(Function(b) (b.Name, b.Handle.ToString(), b.Position.X, b.Position.Y, b.Rotation)).ToList()
    End Function

    Private Shared Function Texts(layer As String) As List(Of (X As Double, Y As Double))
        Return Ents(layer).OfType(Of DBText).Select(Function(t) (t.Position.X, t.Position.Y)).ToList()
    End Function

    Private Shared Function ProjAttr(tag As String) As String
        Dim db = AppLoad.AppInitialize.DocumentActive.Database
        Using tr = db.TransactionManager.StartTransaction()
            Dim br = DirectCast(tr.GetObject(HMapSkProject.HMapSkProjectCurrentShared.pProjectInfoBlRefID, OpenMode.ForRead), BlockReference)
            For Each id As ObjectId In br.AttributeCollection
                Dim a = DirectCast(tr.GetObject(id, OpenMode.ForRead), AttributeReference)
                If a.Tag = tag Then Return a.TextString
            Next
        End Using
        Return Nothing
    End Function
End Class
