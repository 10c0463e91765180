Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.HMapSkNET

' Test drive on the sample project (alignment (0,0)->(40,0), then R25 left to (65,25); stations every 0.5 m).
' The test drive is opened from the palette (a modal dialog); the test drives it from a timer inside its message loop.
Public Class TestDriveTests

    ''' Clicks CMD_TestDrive, and while the dialog is shown runs the action on it, then closes it with OK.
    Private Shared Sub WithTestDrive(action As Action(Of F_DrivePerKey))
        Dim err As Exception = Nothing, seen As Boolean = False
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim f = System.Windows.Forms.Application.OpenForms.OfType(Of F_DrivePerKey)().FirstOrDefault()
                               If f Is Nothing OrElse Not f.Visible Then Return
                               t.Stop() : seen = True
                               Try
                                   action(f)
                               Catch ex As Exception
                                   err = ex
                               End Try
                               f.DialogResult = DialogResult.OK
                           End Sub
        t.Start()
        HostSession.Click(AppLoad.HMapSkMainUI.CMD_TestDrive)
        t.Dispose()
        Assert.True(seen, "test drive dialog not shown")
        If err IsNot Nothing Then Throw New Exception("in the dialog", err)
    End Sub

    ''' Presses and releases a key on the dialog (its KeyPreview handlers).
    Private Shared Sub Press(f As F_DrivePerKey, key As Keys)
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        GetType(Control).GetMethod("OnKeyDown", flags).Invoke(f, {New KeyEventArgs(key)})
        GetType(Control).GetMethod("OnKeyUp", flags).Invoke(f, {New KeyEventArgs(key)})
    End Sub

    ''' Keys of the axles 1|||2|||3: Q = left + forward on axle 1, E = left on axle 2, X on none.
    Private Shared Sub SetKeys()
        HostSession.Settings.HMapSK_DriveKeyLeft = "Q|||E|||"
        HostSession.Settings.HMapSK_DriveKeyRight = "R|||T|||"
        HostSession.Settings.HMapSK_DriveKeyForward = "Q|||W|||"
        HostSession.Settings.HMapSK_DriveKeyBack = "S|||S|||"
    End Sub

    ''' Puts the QuickDraw at a station as the scroll bar does.
    Private Shared Sub ScrollTo(pos As Integer)
        Dim ui = AppLoad.HMapSkMainUI
        For Each v In {pos + 1, pos} ' the palette skips a position it already shows
            ui.HScroll_QuickDraw.Value = v
            ui.HScroll_QuickDraw_Scroll(ui.HScroll_QuickDraw, New ScrollEventArgs(ScrollEventType.ThumbPosition, v))
        Next
    End Sub

    ''' The current alignment: handle and vertices "x,y,bulge" rounded to 4 decimals.
    Private Shared Function Alignment(doc As Document) As String()
        Dim id = HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent.ObjID
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim pl = CType(tr.GetObject(id, OpenMode.ForRead), Polyline)
            Dim res As New List(Of String) From {pl.Handle.ToString()}
            For i = 0 To pl.NumberOfVertices - 1
                Dim p = pl.GetPoint2dAt(i)
                res.Add(String.Join(",", {p.X, p.Y, pl.GetBulgeAt(i)}.Select(Function(v) (Math.Round(v, 4) + 0).ToString(Globalization.CultureInfo.InvariantCulture))))
            Next
            Return res.ToArray()
        End Using
    End Function

    ''' Position of the QuickDraw's towing vehicle.
    Private Shared Function QuickDrawTowingVehicle(doc As Document) As Autodesk.AutoCAD.Geometry.Point3d
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim ms = CType(tr.GetObject(CType(tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
            Return ms.Cast(Of ObjectId)().Select(Function(id) TryCast(tr.GetObject(id, OpenMode.ForRead), BlockReference)).
                Single(Function(b) b IsNot Nothing AndAlso b.Layer.EndsWith("$HMapSK_QD") AndAlso b.Name = "SK_FZG_ZUG").Position
        End Using
    End Function

    ''' The values of the alignment's HMapSK_LWxInfo xrecord, or Nothing.
    Private Shared Function LWxInfo(doc As Document) As String
        Dim id = HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent.ObjID
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim ent = CType(tr.GetObject(id, OpenMode.ForRead), Entity)
            If Not ent.ExtensionDictionary.IsValid Then Return Nothing
            Dim d = CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
            If Not d.Contains("HMapSK_LWxInfo") Then Return Nothing
            Dim x = CType(tr.GetObject(d.GetAt("HMapSK_LWxInfo"), OpenMode.ForRead), Xrecord)
            Return String.Join(";", x.Data.AsArray().Select(Function(v) Convert.ToString(v.Value, Globalization.CultureInfo.InvariantCulture)))
        End Using
    End Function

    ''' Alignment 62 of the sample carrying one steering correction from an earlier session: trailer row 3, from 5 m, 0.1 rad.
    Private Shared Function StartProjectWithCorrection() As Document
        Dim doc = HostSession.Start("samples/Sample.dwg")
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim ent = CType(tr.GetObject(doc.Database.GetObjectId(False, New Handle(&H62), 0), OpenMode.ForWrite), Entity)
            ent.CreateExtensionDictionary()
            Dim d = CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
            Dim x As New Xrecord With {.Data = New ResultBuffer(New TypedValue(90, 3), New TypedValue(40, 5.0), New TypedValue(40, 0.1))}
            d.SetAt("HMapSK_LWxInfo", x)
            tr.AddNewlyCreatedDBObject(x, True)
            tr.Commit()
        End Using
        HostSession.Run("HMapSKLoad")
        HostSession.Run("HMapSK_ProjInfoBlockInsert", "-20,20")
        HostSession.Run("HMapSK_ProjInfoSetAchseVerweis", "62")
        HostSession.Run("HMapSK_ProjInfoSetFzgVerweis", "64")
        Return doc
    End Function

    <Fact>
    Public Sub LeftForwardKeyBendsTheAlignmentAtTheQuickDrawAndDrivesOn()
        Dim doc = HostSession.StartProject()
        SetKeys()
        ScrollTo(20)
        Try
            Assert.Equal({"62", "0,0,0", "40,0,0.4142", "65,25,0"}, Alignment(doc))
            WithTestDrive(Sub(f) Press(f, Keys.Q))
            ' Split at station 20 = 10 m, the rest turned 5 deg left about (10,0): (40,0) -> (10 + 30 cos 5, 30 sin 5),
            ' (65,25) -> (10 + 55 cos 5 - 25 sin 5, 55 sin 5 + 25 cos 5); the arc keeps its bulge tan(90/4).
            Dim a = Alignment(doc)
            Assert.Equal({"0,0,0", "10,0,0", "39.8858,2.6147,0.4142", "62.6118,29.6984,0"}, a.Skip(1))
            Assert.NotEqual("62", a(0))
            Assert.True(doc.Database.GetObjectId(False, New Handle(&H62), 0).IsErased)
            ' QuickDraw one step (ForwardSteps 1) on, and the train recalculated on the bent line: station 30 = 15 m.
            Dim ui = AppLoad.HMapSkMainUI
            Assert.Equal(21, ui.HScroll_QuickDraw.Value)
            Dim zug = QuickDrawTowingVehicle(doc)
            Assert.Equal(10 + 0.5 * Math.Cos(5 * Math.PI / 180), zug.X, 4)
            Assert.Equal(0.5 * Math.Sin(5 * Math.PI / 180), zug.Y, 4)
            Dim sp = HMapSkProject.HMapSkProjectCurrentShared.FzSp(2, 30)
            Assert.Equal(10 + 5 * Math.Cos(5 * Math.PI / 180), sp.XG, 4)
            Assert.Equal(5 * Math.Sin(5 * Math.PI / 180), sp.YG, 4)
        Finally
            ScrollTo(0) ' the palette is shared by all tests
        End Try
    End Sub

    <Fact>
    Public Sub KeyOfNoAxleChangesNothing()
        Dim doc = HostSession.StartProject()
        SetKeys()
        ScrollTo(20)
        Try
            Dim before = Alignment(doc)
            WithTestDrive(Sub(f) Press(f, Keys.X))
            Assert.Equal(before, Alignment(doc))
            Assert.Equal(20, AppLoad.HMapSkMainUI.HScroll_QuickDraw.Value)
        Finally
            ScrollTo(0)
        End Try
    End Sub

    <Fact>
    Public Sub ResetButtonsClearTheSteeringCorrections()
        Dim doc = StartProjectWithCorrection()
        ' Loaded on the recalculation: from 5 m = station 10 on.
        Assert.Equal("3;5;0.1", LWxInfo(doc))
        Assert.Equal(0.0, HMapSkProject.HMapSkProjectCurrentShared.FzSp(3, 9).LwKorr)
        Assert.Equal(0.1, HMapSkProject.HMapSkProjectCurrentShared.FzSp(3, 10).LwKorr)
        HostSession.Click(AppLoad.HMapSkMainUI.CMD_TestDriveReset)
        Assert.Equal("-1", LWxInfo(doc))
        Assert.Equal(0.0, HMapSkProject.HMapSkProjectCurrentShared.FzSp(3, 10).LwKorr)

        doc = StartProjectWithCorrection()
        Assert.Equal(0.1, HMapSkProject.HMapSkProjectCurrentShared.FzSp(3, 10).LwKorr)
        WithTestDrive(Sub(f) HostSession.Click(f.UC_HMapSKDrivePerKey.CMD_ResetLWxInfos))
        Assert.Equal("-1", LWxInfo(doc))
        Assert.Equal(0.0, HMapSkProject.HMapSkProjectCurrentShared.FzSp(3, 10).LwKorr)
    End Sub
End Class
