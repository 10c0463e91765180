Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.HMapSkNET
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

' Project set-up from the host behind the licence check: palette, project-info block, references, grids.
Public Class ProjectSetupTests
    Private Const Hidden = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance

    Private Shared ReadOnly Property Project As HMapSkProject
        Get
            Return HMapSkProject.HMapSkProjectCurrentShared
        End Get
    End Property

    Private Shared ReadOnly Property UI As UC_HMapSKMainUI
        Get
            Return AppLoad.HMapSkMainUI
        End Get
    End Property

    Private Shared Function ActiveBlock() As String
        Return Hx(Project.pProjectInfoBlRefID)
    End Function

    Private Shared Function Hx(id As ObjectId) As String
        Return id.Handle.Value.ToString("X")
    End Function

    Private Shared Function TempDwg() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "HMapSkTests_" & Guid.NewGuid().ToString("N") & ".dwg")
    End Function

    ''' The drawing as the host saves it, read back: per project-info block (by handle) its SICHTBARKEIT
    ''' ("@VIS"), its position ("@POS") and its attributes by tag.
    Private Shared Function SavedProjectBlocks(doc As Document) As Dictionary(Of String, Dictionary(Of String, Object))
        Dim db As New Database(False, True)
        db.ReadDwgFile(AcadHost.Save(doc, TempDwg()), IO.FileShare.Read, True, "")
        Dim res As New Dictionary(Of String, Dictionary(Of String, Object))
        Using tr = db.TransactionManager.StartTransaction()
            For Each id As ObjectId In TORTERIOAcTools2.Selection.getBlockRefsByName(tr, db, "HMapSK_Project")
                Dim br = DirectCast(tr.GetObject(id, OpenMode.ForRead), BlockReference)
                Dim d As New Dictionary(Of String, Object) From {
                    {"@VIS", TORTERIOAcTools2.Blocks.BlockRefGetDynamicPropValue(br, "SICHTBARKEIT")}, {"@POS", br.Position}}
                For Each aid As ObjectId In br.AttributeCollection
                    Dim a = DirectCast(tr.GetObject(aid, OpenMode.ForRead), AttributeReference)
                    d(a.Tag) = a
                Next
                res(Hx(id)) = d
            Next
        End Using
        Return res
    End Function

    Private Shared Function SavedAttribute(doc As Document, tag As String) As AttributeReference
        Return DirectCast(SavedProjectBlocks(doc).Single().Value(tag), AttributeReference)
    End Function

    Private Shared Sub AssertPoint(x As Double, y As Double, p As Point3d)
        Assert.Equal({x, y}, {Math.Round(p.X, 6) + 0, Math.Round(p.Y, 6) + 0})
    End Sub

    Private Shared Function TreeTexts() As String()
        Return UI.TREE_FzgStruktur.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray()
    End Function

    ''' The grid's row with this label, as the user finds it in the property grid.
    Friend Shared Function GridRow(grid As PropertyGrid, label As String) As GridItem
        Dim g = grid.SelectedGridItem
        While g.Parent IsNot Nothing : g = g.Parent : End While
        Return Rows(g).First(Function(r) r.Label = label)
    End Function

    Private Shared Function Rows(g As GridItem) As IEnumerable(Of GridItem)
        Return {g}.Concat(g.GridItems.Cast(Of GridItem).SelectMany(AddressOf Rows))
    End Function

    ''' The methods hooked to an event of the stand-in.
    Friend Shared Function Handlers(target As Object, type As Type, field As String) As String()
        Dim d = CType(type.GetField(field, Hidden).GetValue(target), [Delegate])
        Return If(d Is Nothing, {}, d.GetInvocationList().Select(Function(h) h.Method.Name).ToArray())
    End Function

    ''' Every open drawing goes quiescent: an update the plug-in scheduled in a drawing that another test left
    ''' before that runs now (until then the plug-in ignores further edits).
    Private Shared Sub AllDrawingsQuiescent()
        For Each d As Document In AcApp.DocumentManager
            d.Editor.RaiseEnteringQuiescentState()
        Next
    End Sub

    ''' The sample drawing, the palette loaded and a project-info block inserted at (-20,20).
    Private Shared Function StartWithProjectBlock() As Document
        Dim doc = Start("samples/Sample.dwg")
        Run("HMapSKLoad")
        Run("HMapSK_ProjInfoBlockInsert", "-20,20")
        Return doc
    End Function

    ' A drawing saved with a project (block 8B, alignment 62, vehicles 64+67), loaded on the Idle after HMapSKLoad.
    <Fact>
    Public Sub HMapSKLoadShowsThePaletteAndLoadsTheProjectOnIdle()
        Dim doc = Start(AcadHost.Save(StartProject(), TempDwg()))
        AcadHost.Commands("HMapSKLoad").Method.Invoke(Nothing, Nothing)
        Assert.NotSame(doc, AppLoad.AppInitialize.DocumentActive)
        AcadHost.FireIdle()
        Run("HMapSKLoad")
        Assert.True(UI.FindForm().Visible)
        Assert.Single(Handlers(Nothing, GetType(AcApp), "BeginQuitEvent"), "BeginQuit")
        Assert.Single(Handlers(AcApp.DocumentManager, GetType(DocumentCollection), "DocumentBecameCurrentEvent"), "DocumentBecameCurrent")
        Assert.Same(doc, AppLoad.AppInitialize.DocumentActive)
        Assert.Same(doc.Database, Project.pProjectInfoBlRefID.Database)
        Assert.Equal("8B", ActiveBlock())
        Assert.Same(Project.pProjGlobalInfo, UI.PG_HMapSKMain.SelectedObject)
        Assert.Equal({"Zugfahrzeug", "Anhaenger"}, TreeTexts())
    End Sub

    ' From the Einstellungen tab, docked: afterwards floating at the main window with the HMapSKMain tab.
    <Fact>
    Public Sub HMapSKUnDockFloatsThePaletteWithTheMainTab()
        Start("samples/Sample.dwg")
        Run("HMapSKLoad")
        Dim tabs = DirectCast(UI.Parent.Parent, TabControl)
        tabs.SelectedIndex = 1
        Run("HMapSKUnDock")
        Dim pal = DirectCast(GetType(AppLoad).GetProperty("pAppPaletteSet", Hidden).GetValue(Nothing), Autodesk.AutoCAD.Windows.PaletteSet)
        Assert.Equal(Autodesk.AutoCAD.Windows.DockSides.None, pal.Dock)
        Assert.Equal(AcApp.MainWindow.HostForm.Location, pal.HostForm.Location)
        Assert.Equal(0, tabs.SelectedIndex)
        Assert.True(pal.Visible AndAlso UI.Visible)
    End Sub

    ' A has the project; its copy B is opened (OPEN), then A is made current again (SWITCHDOC).
    <Fact>
    Public Sub SwitchingTheDrawingLoadsItsProject()
        Dim a = StartProject()
        Run("OPEN", AcadHost.Save(a, TempDwg()))
        Dim b = AcadHost.Document
        Assert.NotSame(a, b)
        Assert.Same(b, AppLoad.AppInitialize.DocumentActive)
        Assert.Same(b.Database, Project.pProjectInfoBlRefID.Database)
        Run("SWITCHDOC", IO.Path.GetFileName(a.Name))
        Assert.Same(a, AppLoad.AppInitialize.DocumentActive)
        Assert.Same(a.Database, Project.pProjectInfoBlRefID.Database)
    End Sub

    ' The alignment gets a straight end (65,25)->(65,35): 79.27 + 10 = 89.27 m, / 0.5 -> stations 0..178, last
    ' position 177 (was 157), after EnteringQuiescentState. Erasing the trailer 67 leaves the towing vehicle alone.
    <Fact>
    Public Sub EditingTheAlignmentOrErasingAVehicleRecalculatesWhenQuiescent()
        AllDrawingsQuiescent()
        Dim doc = StartProject()
        Using lk = doc.LockDocument(), tr = doc.Database.TransactionManager.StartTransaction()
            DirectCast(tr.GetObject(Project.Alignment_getCurrent.ObjID, OpenMode.ForWrite), Polyline).AddVertexAt(3, New Point2d(65, 35), 0, 0, 0)
            tr.Commit()
        End Using
        Assert.Equal("157", UI.TXT_FzgPosEnd.Text)
        AcadHost.FireIdle()
        Assert.Equal("177", UI.TXT_FzgPosEnd.Text)
        Using lk = doc.LockDocument(), tr = doc.Database.TransactionManager.StartTransaction()
            tr.GetObject(doc.Database.GetObjectId(False, New Handle(&H67), 0), OpenMode.ForWrite).Erase()
            tr.Commit()
        End Using
        AcadHost.FireIdle()
        Assert.Equal({"Zugfahrzeug"}, TreeTexts())
    End Sub

    ' By the palette button: <apps>/Symbols/HMapSK/HMapSK_Project.dwg inserted by the host's -INSERT becomes the
    ' active project; ATTDIA/ATTREQ/INSUNITS/FILEDIA are back at 0/1/6/1.
    <Fact>
    Public Sub InsertButtonInsertsTheProjectBlockAsActiveProject()
        Dim doc = Start("samples/Sample.dwg")
        Run("HMapSKLoad")
        AcadHost.Feed("-20,20")
        Dim out = Capture(Sub() Click(UI.CMD_HMapSK_ProjBlockCreate))
        out &= Capture(AddressOf AcadHost.FireIdle)
        AcadHost.FireIdle()
        Assert.Contains("Command: _-INSERT", out)
        Assert.Contains("build/apps/Symbols/HMapSK/HMapSK_Project.dwg", out.Replace("\", "/"))
        Dim blk = SavedProjectBlocks(doc).Single()
        Assert.Equal("Activated", blk.Value("@VIS"))
        AssertPoint(-20, 20, CType(blk.Value("@POS"), Point3d))
        Assert.Equal(blk.Key, ActiveBlock())
        Assert.Equal({0, 1, 6, 1}, {"ATTDIA", "ATTREQ", "INSUNITS", "FILEDIA"}.Select(Function(v) CInt(AcApp.GetSystemVariable(v))).ToArray())
    End Sub

    ' A second block inserted at (80,20) is active; the answer (a handle, or Enter) picks the project.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ProjInfoBlockSelectActivatesThePickedBlockAndEnterKeepsTheProject(pickFirst As Boolean)
        Dim doc = StartWithProjectBlock()
        Dim first = ActiveBlock()
        Run("HMapSK_ProjInfoBlockInsert", "80,20")
        Dim second = ActiveBlock()
        Run("HMapSK_ProjInfoBlockSelect", If(pickFirst, first, ""))
        Dim active = If(pickFirst, first, second)
        Assert.Equal(active, ActiveBlock())
        For Each kv In SavedProjectBlocks(doc)
            Assert.Equal(If(kv.Key = active, "Activated", "Default"), kv.Value("@VIS"))
        Next
    End Sub

    ' The polyline 62 starts at (0,0); the alignment is then found there, also with the block at scale 2.
    <Fact>
    Public Sub SetAchseVerweisMovesTheReferenceOntoTheCurveStart()
        Try
            For Each sc In {1.0, 2.0}
                HostSession.Settings.HMapSK_ProjInfoBlockScale = sc
                Dim doc = StartWithProjectBlock()
                Run("HMapSK_ProjInfoSetAchseVerweis", "62")
                AssertPoint(0, 0, SavedAttribute(doc, "ACHSE_VERWEIS").Position)
                Assert.Equal("62", Hx(Project.Alignment_getCurrent.ObjID))
            Next
        Finally
            HostSession.Settings.HMapSK_ProjInfoBlockScale = 1
        End Try
    End Sub

    ' Error path: a session with no project yet, a drawing without project block; Enter at the block prompt.
    <Fact>
    Public Sub SetAchseVerweisWithoutProjectBlockReportsAndChangesNothing()
        Dim doc = Start("samples/Sample.dwg")
        Run("HMapSKLoad")
        HMapSkProject.HMapSkProjectCurrentShared = Nothing
        Run("HMapSK_ProjInfoSetAchseVerweis", "", "62")
        Assert.StartsWith("Kein Projektinfoblock aktiviert", TORTERIO.TORTERIOTools.TORTERIOMessaging.Messages.Last().Text)
        Assert.Empty(SavedProjectBlocks(doc))
        Assert.Null(Project)
    End Sub

    ' FZG_VERWEIS onto the towing vehicle's insertion point (10,-15); the trailer 67 hangs at its AH.
    <Fact>
    Public Sub SetFzgVerweisTakesTheVehicleAndItsTrailer()
        Dim doc = StartWithProjectBlock()
        Run("HMapSK_ProjInfoSetAchseVerweis", "62")
        Run("HMapSK_ProjInfoSetFzgVerweis", "64")
        AssertPoint(10, -15, SavedAttribute(doc, "FZG_VERWEIS").Position)
        Assert.Equal({"64", "67"}, Project.FzgList_getCurrent.Values.Select(Function(f) Hx(f.ObjID)).ToArray())
        Assert.Equal({"Zugfahrzeug", "Anhaenger"}, TreeTexts())
    End Sub

    ' Segmentierung 0.5 -> 1 in the grid: 79.27 / 1 -> stations 0..79, last position 78.
    <Fact>
    Public Sub PropertyGridEditWritesTheAttributeAndRecalculates()
        Dim doc = StartProject()
        GridRow(UI.PG_HMapSKMain, "Segmentierung").PropertyDescriptor.SetValue(UI.PG_HMapSKMain.SelectedObject, 1.0)
        AcadHost.FireIdle()
        Assert.Equal("1", SavedAttribute(doc, "ACHSE_SEGDIST").TextString)
        Assert.Equal("78", UI.TXT_FzgPosEnd.Text)
    End Sub

    ' Reset in the grids on the rows of type Short (speed and smoothing unit, coordinate system): back to 0, shown
    ' as the default.
    <Fact>
    Public Sub GridResetPutsShortRowsBackToTheirDefault()
        StartProject()
        Dim cfg = DirectCast(DirectCast(UI.Parent.Parent, TabControl).TabPages(1).Controls(0), UC_HMapSKConfig)
        cfg.COMB_HMapSKProperties.SelectedIndex = 0
        For Each row In {GridRow(UI.PG_HMapSKMain, "Geschwindigkeit-Einheit"), GridRow(UI.PG_HMapSKMain, "Glättung-Einheit"), GridRow(cfg.PG_HMapSKProperties, "Koordinatensystem-Ausrichtung")}
            Dim owner = If(row.Label = "Koordinatensystem-Ausrichtung", cfg.PG_HMapSKProperties.SelectedObject, UI.PG_HMapSKMain.SelectedObject)
            row.PropertyDescriptor.SetValue(owner, 1S)
            row.PropertyDescriptor.ResetValue(owner)
            Assert.Equal(0S, row.PropertyDescriptor.GetValue(owner))
            Assert.False(row.PropertyDescriptor.ShouldSerializeValue(owner))
        Next
    End Sub

    ' The group "Layer" in the combo box, then "Fahrzeug Layer" in the grid.
    <Fact>
    Public Sub SettingsPageEditsMySettings()
        Start()
        Dim cfg = DirectCast(DirectCast(UI.Parent.Parent, TabControl).TabPages(1).Controls(0), UC_HMapSKConfig)
        Dim old = HostSession.Settings.HMapSK_FzgLayerName
        Try
            cfg.COMB_HMapSKProperties.SelectedIndex = 1
            Assert.IsType(Of UC_HMapSKConfig.HMapSKSettings_Layer)(cfg.PG_HMapSKProperties.SelectedObject)
            GridRow(cfg.PG_HMapSKProperties, "Fahrzeug Layer").PropertyDescriptor.SetValue(cfg.PG_HMapSKProperties.SelectedObject, "FZG_NEU")
            Assert.Equal("FZG_NEU", HostSession.Settings.HMapSK_FzgLayerName)
        Finally
            HostSession.Settings.HMapSK_FzgLayerName = old
        End Try
    End Sub

    ' Unload, quit or terminate in a host session of its own (an application domain): the plug-in's event handlers are
    ' unhooked; after HMapSKUnLoad a second HMapSKLoad hooks them again and brings the palette back with the drawing's
    ' project, also with online sight lines and start-up sight switched on and a trailing ";" in the front start-up
    ' sight entries.
    <Theory>
    <InlineData("HMapSKUnLoad")>
    <InlineData("BeginQuit")>
    <InlineData("Terminate")>
    Public Sub UnLoadQuitOrTerminateSavesSettingsAndDisposesThePalette(how As String)
        Dim dom = AppDomain.CreateDomain("QuitSession", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim s = DirectCast(dom.CreateInstanceAndUnwrap(GetType(QuitSession).Assembly.FullName, GetType(QuitSession).FullName), QuitSession)
            Assert.Equal("saved=True closed=True disposed=True ui disposed=True handlers=0" &
                         If(how = "HMapSKUnLoad", " reloaded HMapSKMain,Einstellungen 0.5 handlers=2 50km/h (47m)/30km/h (60m) True", ""), s.Run(how))
        Finally
            AppDomain.Unload(dom)
        End Try
    End Sub
End Class

''' In its own application domain: palette loaded, a setting changed, the job run; the setting is put back.
Public Class QuitSession
    Inherits MarshalByRefObject
    Public Function Run(how As String) As String
        HostSession.StartProject()
        Dim ui = AppLoad.HMapSkMainUI, form = ui.FindForm()
        Dim value = Not HostSession.Settings.HMapSK_QuickDrawAutoPAN
        HostSession.Settings.HMapSK_QuickDrawAutoPAN = value
        Select Case how
            Case "HMapSKUnLoad" : HostSession.Run("HMapSKUnLoad")
            Case "BeginQuit" : AcadHost.Quit()
            Case "Terminate" : Call New AppLoad.AppInitialize().Terminate()
        End Select
        Dim res = "closed=" & (Not form.Visible) & " disposed=" & form.IsDisposed & " ui disposed=" & ui.IsDisposed & HandlerCount()
        HostSession.Settings.Reload()
        res = "saved=" & (HostSession.Settings.HMapSK_QuickDrawAutoPAN = value) & " " & res
        HostSession.Settings.HMapSK_QuickDrawAutoPAN = Not value
        HostSession.Settings.Save()
        If how <> "HMapSKUnLoad" Then Return res
        HostSession.Settings.HMapSK_SichtFeldDrawOnline = True
        HostSession.Settings.HMapSK_SichtAnfahrtDrawOnline = True
        HostSession.Settings.HMapSK_SichtAnfahrtVORNE = "50;47;70;85;"
        HostSession.Run("HMapSKLoad")
        ui = AppLoad.HMapSkMainUI
        Dim tabs = DirectCast(ui.Parent.Parent, TabControl)
        Return res & If(ui.FindForm().Visible, " reloaded ", " hidden ") & String.Join(",", tabs.TabPages.Cast(Of TabPage).Select(Function(p) p.Text)) &
            " " & ProjectSetupTests.GridRow(ui.PG_HMapSKMain, "Segmentierung").Value.ToString() & HandlerCount() & " " & ui.COMB_AnfahrtSichtVorne.Text & "/" & ui.COMB_AnfahrtSichtHinten.Text & " " & ui.CHK_AnfahrtSichtDraw.Checked
    End Function

    Private Shared Function HandlerCount() As String
        Return " handlers=" & (ProjectSetupTests.Handlers(Nothing, GetType(AcApp), "BeginQuitEvent").Length + ProjectSetupTests.Handlers(AcApp.DocumentManager, GetType(DocumentCollection), "DocumentBecameCurrentEvent").Length)
    End Function
End Class
