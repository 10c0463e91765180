Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.HMapSkNET

' Drawing commands on the sample project (StartProject: alignment (0,0)->(40,0) then R25 left, track positions every
' 0.5 m; the towing vehicle's LP runs on the alignment, the trailer's drawbar eye 6.2 m behind it, its wheels 4.5 m further).
' Results are read back from the saved drawing.
Public Class DrawingCommandTests
    Private Const FzgLayer As String = "P_SK_ST_SKFZ_B_LP$_____$Fahrzeug"
    Private Const QD As String = "$HMapSK_QD"

    Private Class Obj
        Public Cls, Handle, Owner As String
        Public F As New Dictionary(Of String, String)
        Public Function X(key As String) As Double
            Return Double.Parse(F(key).Split(","c)(0), Globalization.CultureInfo.InvariantCulture)
        End Function
        Public Function Y(key As String) As Double
            Return Double.Parse(F(key).Split(","c)(1), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' Saves the drawing and reads the file back: objects in file order with their fields (value without the type).
    Private Shared Function Saved(doc As Document) As List(Of Obj)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "HMapSkTests_saved_" & Guid.NewGuid().ToString("N") & ".dwg")
        AcadHost.Save(doc, path)
        Dim res As New List(Of Obj), cur As Obj = Nothing
        For Each l In IO.File.ReadAllLines(path)
            If l.StartsWith("OBJECT ") Then
                Dim p = l.Split(" "c)
                cur = New Obj With {.Cls = p(1), .Handle = p(2), .Owner = p(3).Substring(6)}
                res.Add(cur)
            ElseIf cur IsNot Nothing AndAlso l.Contains("=") Then
                Dim i = l.IndexOf("="c)
                cur.F(l.Substring(0, i)) = l.Substring(l.IndexOf(":"c, i) + 1)
            End If
        Next
        IO.File.Delete(path)
        Return res
    End Function

    Private Shared Function Block(objs As List(Of Obj), name As String) As Obj
        Return objs.Single(Function(o) o.Cls = "BlockTableRecord" AndAlso o.F("name") = name)
    End Function

    ''' Block references owned by the record and not from the sample (handle above 69), as "block name@x,y"
    ''' (rounded to 3 decimals), in file order.
    Private Shared Function Refs(objs As List(Of Obj), owner As Obj, Optional layer As String = Nothing) As String()
        Return objs.Where(Function(o) o.Cls = "BlockReference" AndAlso o.Owner = owner.Handle AndAlso (layer Is Nothing OrElse o.F("layer") = layer) AndAlso
                              Convert.ToInt64(o.Handle, 16) > &H69).
            Select(Function(o) objs.First(Function(b) b.Handle = o.F("block")).F("name") & "@" & R(o.X("position")) & "," & R(o.Y("position"))).ToArray()
    End Function

    Private Shared Function R(v As Double) As String
        Return (Math.Round(v, 3) + 0).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub SetRange(start As String, [end] As String, stepSize As String)
        AppLoad.HMapSkMainUI.TXT_FzgPosStart.Text = start
        AppLoad.HMapSkMainUI.TXT_FzgPosEnd.Text = [end]
        AppLoad.HMapSkMainUI.TXT_FzgPosStepSize.Text = stepSize
    End Sub

    ''' Position 10 = 5 m: towing vehicle at (5,0), trailer at 5-6.2 = -1.2, wheels at y +-1 (trailer's at -1.2-4.5 = -5.7).
    <Fact>
    Public Sub FzgDrawOnePositionIntoModelSpace()
        Dim doc = HostSession.StartProject()
        SetRange("10", "10", "1")
        HostSession.Click(AppLoad.HMapSkMainUI.CMD_FzgDrawSingle)
        Dim objs = Saved(doc)
        Assert.Equal({"SK_FZG_ZUG@5,0", "SK_FZ_RAD@5,1", "SK_FZ_RAD@5,-1", "SK_FZG_ANH@-1.2,0", "SK_FZ_RAD@-5.7,1", "SK_FZ_RAD@-5.7,-1"},
                     Refs(objs, Block(objs, "*Model_Space"), FzgLayer))
    End Sub

    ''' Positions 0, 2, 4 (0, 1, 2 m) into one composite block referenced once at the origin on the vehicle layer.
    <Fact>
    Public Sub FzgDrawSeveralPositionsIntoCompositeBlock()
        Dim doc = HostSession.StartProject()
        SetRange("0", "4", "2")
        HostSession.Run("HMapSK_FzgDraw")
        Dim objs = Saved(doc)
        Dim all = objs.Single(Function(o) o.Cls = "BlockTableRecord" AndAlso o.F("name").StartsWith("SK_FZ_FzgAll_"))
        Assert.Equal({all.F("name") & "@0,0"}, Refs(objs, Block(objs, "*Model_Space"), FzgLayer))
        Dim inBlock = Refs(objs, all)
        Assert.Equal(18, inBlock.Length)
        Assert.Equal({"SK_FZG_ZUG@0,0", "SK_FZG_ZUG@1,0", "SK_FZG_ZUG@2,0"}, inBlock.Where(Function(r) r.StartsWith("SK_FZG_ZUG")))
        Assert.Equal({"SK_FZG_ANH@-6.2,0", "SK_FZG_ANH@-5.2,0", "SK_FZG_ANH@-4.2,0"}, inBlock.Where(Function(r) r.StartsWith("SK_FZG_ANH")))
    End Sub

    ''' Positions 0, 2, 4: reduced definitions <name>_Schraffur with each block's SOLID hatch only; the composite holds them.
    <Fact>
    Public Sub FzgDrawHatchOnlyUsesHatchBlocks()
        Dim doc = HostSession.StartProject()
        SetRange("0", "4", "2")
        HostSession.Click(AppLoad.HMapSkMainUI.CMD_FzgDrawSingle_HatchOnly)
        Dim objs = Saved(doc)
        Dim zug = Block(objs, "SK_FZG_ZUG_Schraffur")
        Dim hatch = objs.Single(Function(o) o.Owner = zug.Handle)
        Assert.Equal({"Hatch", "SOLID", "-1.2,-1.25", "5.6,-1.25", "5.6,1.25", "-1.2,1.25"},
                     {hatch.Cls, hatch.F("patternName"), hatch.F("loop.0.0"), hatch.F("loop.0.1"), hatch.F("loop.0.2"), hatch.F("loop.0.3")})
        Assert.All({"SK_FZG_ANH_Schraffur", "SK_FZ_RAD_Schraffur"}, Sub(n) Assert.Equal("Hatch", objs.Single(Function(o) o.Owner = Block(objs, n).Handle).Cls))
        Dim all = objs.Single(Function(o) o.Cls = "BlockTableRecord" AndAlso o.F("name").StartsWith("SK_FZ_FzgAll_"))
        Dim inBlock = Refs(objs, all)
        Assert.Equal({"SK_FZG_ZUG_Schraffur@0,0", "SK_FZ_RAD_Schraffur@0,1", "SK_FZ_RAD_Schraffur@0,-1", "SK_FZG_ANH_Schraffur@-6.2,0"}, inBlock.Take(4))
        Assert.Equal({all.F("name") & "@0,0"}, Refs(objs, Block(objs, "*Model_Space"), FzgLayer))
    End Sub

    ''' Positions 0, 2, 4: <name>_Region definitions and one united region in model space (no reference): the
    ''' towing bodies x -5.6..1.2 and -3.6..3.2 join to -5.6..3.2, the trailers' -12.7..-7.7 and -10.7..-5.7 to
    ''' -12.7..-5.7; 0.1 apart, so two loops.
    <Fact>
    Public Sub FzgDrawRegionOnlyUnitesRegions()
        Dim doc = HostSession.StartProject()
        SetRange("0", "4", "2")
        HostSession.Run("HMapSK_FzgDrawRegionOnly")
        Dim objs = Saved(doc)
        Assert.Equal("Region", objs.Single(Function(o) o.Owner = Block(objs, "SK_FZG_ZUG_Region").Handle).Cls)
        Assert.Equal("Region", objs.Single(Function(o) o.Owner = Block(objs, "SK_FZG_ANH_Region").Handle).Cls)
        Dim ms = Block(objs, "*Model_Space")
        Assert.Empty(Refs(objs, ms, FzgLayer))
        Dim reg = objs.Single(Function(o) o.Cls = "Region" AndAlso o.Owner = ms.Handle)
        Assert.Equal("2", reg.F("loop.n"))
        Dim xs = Enumerable.Range(0, 2).Select(Function(l) Enumerable.Range(0, CInt(reg.F("loop." & l & ".n"))).Select(Function(i) reg.X("loop." & l & "." & i)).ToList()).ToList()
        Assert.Equal({"-5.6..3.2", "-12.7..-5.7"}, xs.Select(Function(l) R(l.Min()) & ".." & R(l.Max())))
    End Sub

    ''' LwMax 10 in the towing vehicle's LP marker (its BEZ attribute, handle 24: <10/30>); the steering angle at position 120 (60 m, on the arc) is
    ''' about -14.8 deg. Empty step: only the start position is checked, one circle r 0.25 at the steering corner,
    ''' the towing point ZUGPKT_LAENGE = 1 m ahead of the alignment point at 60 m (40+25 sin 0.8, 25-25 cos 0.8).
    <Fact>
    Public Sub FzgDrawLWUeberSchreitungenWithEmptyStepDrawsStartOnly()
        Dim doc = HostSession.StartProject()
        Using tr = doc.Database.TransactionManager.StartTransaction()
            CType(tr.GetObject(doc.Database.GetObjectId(False, New Handle(&H24), 0), OpenMode.ForWrite), AttributeReference).TextString = "<10/30>"
            tr.Commit()
        End Using
        HostSession.Run("HMapSK_ProjInfoSetFzgVerweis", "64")
        Assert.Equal(10.0, HMapSkProject.HMapSkProjectCurrentShared.Fzg(1).LwMax)
        SetRange("120", "157", "")
        HostSession.Click(AppLoad.HMapSkMainUI.CMD_FzgDrawSingle_LWUeberSchreitungen)
        Dim objs = Saved(doc)
        Dim layer = "P_SK_ST_SA___L_LP$_____$SchleppkurveLenkwinkelUeberschreitung"
        Dim c = objs.Single(Function(o) o.Cls = "Circle" AndAlso o.F("layer") = layer)
        Dim dx = c.X("center") - (40 + 25 * Math.Sin(0.8)), dy = c.Y("center") - (25 - 25 * Math.Cos(0.8))
        Assert.Equal(1.0, Math.Sqrt(dx * dx + dy * dy), 6)
        Assert.Equal("0.25", c.F("radius"))
        Dim blk = objs.Single(Function(o) o.Handle = c.Owner)
        Assert.Equal({blk.F("name") & "@0,0"}, Refs(objs, Block(objs, "*Model_Space"), layer))
    End Sub

    ''' The project's QuickDraw (vehicles at position 0, diagrams) is on layers with the suffix; a line on layer 0
    ''' with the QuickDraw xdata is added. All of them go; the sample's objects stay.
    <Fact>
    Public Sub QuickDrawClearErasesQuickDrawLayersAndXData()
        Dim doc = HostSession.StartProject()
        Dim line As New Line(New Autodesk.AutoCAD.Geometry.Point3d(0, 5, 0), New Autodesk.AutoCAD.Geometry.Point3d(1, 5, 0))
        Using tr = doc.Database.TransactionManager.StartTransaction()
            TORTERIOAcTools2.Blocks.getModelSpace(tr, doc.Database, OpenMode.ForWrite).AppendEntity(line)
            tr.AddNewlyCreatedDBObject(line, True)
            line.XData = New ResultBuffer(New TypedValue(1001, "ISHXHMapSK_QD2"), New TypedValue(1000, "x"))
            tr.Commit()
        End Using
        Dim before = Saved(doc)
        Assert.True(before.Where(Function(o) o.F.ContainsKey("layer") AndAlso o.F("layer").EndsWith(QD)).Count() > 40)
        Assert.Equal("ISHXHMapSK_QD2", before.Single(Function(o) o.Handle = line.Handle.ToString()).F("xdata.0"))
        HostSession.Click(AppLoad.HMapSkMainUI.CMD_FzgDraw_QuickDrawClear)
        Dim objs = Saved(doc)
        Assert.DoesNotContain(objs, Function(o) o.F.ContainsKey("layer") AndAlso o.F("layer").EndsWith(QD))
        Assert.DoesNotContain(objs, Function(o) o.F.ContainsKey("xdata.0") AndAlso o.F("xdata.0") = "ISHXHMapSK_QD2")
        Assert.All({"62", "63", "64", "67"}, Sub(h) Assert.Contains(objs, Function(o) o.Handle = h))
    End Sub

    ''' The towing vehicle's QuickDraw reference and a QuickDraw line are fixed: layer without the suffix, xdata
    ''' without the application name. The next QuickDraw (scroll to position 10 = 5 m) leaves them at position 0.
    <Fact>
    Public Sub QuickDrawFixObjectsKeepsPickedObjects()
        Dim doc = HostSession.StartProject()
        Dim before = Saved(doc)
        Dim zugDef = Block(before, "SK_FZG_ZUG").Handle
        Dim zug = before.Single(Function(o) o.Cls = "BlockReference" AndAlso o.F("block") = zugDef AndAlso o.F("layer") = FzgLayer & QD)
        Dim qdLine = before.First(Function(o) o.Cls = "Line" AndAlso o.F.ContainsKey("xdata.0") AndAlso o.F("xdata.0") = "ISHXHMapSK_QD2")
        HostSession.Run("HMapSK_QuickDrawFixObjects", zug.Handle & " " & qdLine.Handle)
        Dim ui = AppLoad.HMapSkMainUI
        ui.HScroll_QuickDraw_Scroll(ui.HScroll_QuickDraw, New ScrollEventArgs(ScrollEventType.ThumbPosition, 10))
        Dim objs = Saved(doc)
        Dim fixedZug = objs.Single(Function(o) o.Handle = zug.Handle)
        Assert.Equal({FzgLayer, "0", "0"}, {fixedZug.F("layer"), R(fixedZug.X("position")), R(fixedZug.Y("position"))})
        Dim fixedLine = objs.Single(Function(o) o.Handle = qdLine.Handle)
        Assert.Equal(FzgLayer, fixedLine.F("layer"))
        Assert.False(fixedLine.F.ContainsKey("xdata.n"))
        Assert.Contains("SK_FZG_ZUG@5,0", Refs(objs, Block(objs, "*Model_Space"), FzgLayer & QD))
    End Sub

    ''' No project: the command logs its error and the saved drawing is the same as before.
    <Fact>
    Public Sub FzgDrawWithoutProjectReportsErrorAndChangesNothing()
        Dim doc = HostSession.Start("samples/Sample.dwg")
        HostSession.Run("HMapSKLoad")
        HMapSkProject.HMapSkProjectCurrentShared = Nothing
        SetRange("0", "4", "2")
        Dim before = Saved(doc).Count
        Dim lastId = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
        HostSession.Run("HMapSK_FzgDraw")
        Dim msgs = TORTERIO.TORTERIOTools.TORTERIOMessaging.Messages.Where(Function(m) m.ID > lastId).ToList()
        Assert.Contains(msgs, Function(m) m.Text = "Fehler bei Zeichnen des Fahrzeugs" AndAlso TypeOf m.Ex Is NullReferenceException)
        Dim objs = Saved(doc)
        Assert.Equal(before, objs.Count)
        Assert.DoesNotContain(objs, Function(o) o.Cls = "BlockTableRecord" AndAlso o.F("name").StartsWith("SK_FZ_FzgAll_"))
    End Sub
End Class
