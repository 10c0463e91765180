Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.HMapSkNET

' Sight field (HMapSK_SichtfeldDraw, HMapSK_SichtfeldErase) and start-up sight on the sample
' drawing. The QuickDraw towing vehicle SK_FZG_ZUG stands at station pos * 0.5 on the straight, rotation pi, so a block
' point (x,y) lies at (pos*0.5 - x, -y); its day sight lines start at block (-0.5,-0.6). Boundary 63: (20,6)-(42,6)-(50,14).
Public Class SightFieldTests
    Private Const ErgLayer As String = "P_SK_ST_SFRS_L_LP$_____$FzgSichtFeldlinienErgebnis"

    ''' Drags the QuickDraw scroll bar to pos (through pos+1, so the handler acts even when pos was the last position).
    ''' The palette is shared by all tests: each test drags it back to 0 at its end.
    Private Shared Sub ScrollTo(pos As Integer)
        Dim sb = AppLoad.HMapSkMainUI.HScroll_QuickDraw
        Dim onScroll = GetType(ScrollBar).GetMethod("OnScroll", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        For Each p In {pos + 1, pos}
            sb.Value = p
            onScroll.Invoke(sb, {New ScrollEventArgs(ScrollEventType.ThumbPosition, p)})
        Next
    End Sub

    ''' The model-space entities on the layer, read back from the drawing file the host saves.
    Private Shared Function Saved(doc As Document, layer As String) As List(Of Entity)
        Dim path = AcadHost.Save(doc, IO.Path.Combine(IO.Path.GetTempPath(), "HMapSkTests_" & Guid.NewGuid().ToString("N") & ".dwg"))
        Return SavedFile(path, layer)
    End Function

    Private Shared Function SavedFile(path As String, layer As String) As List(Of Entity)
        Dim db As New Database(False, True)
        db.ReadDwgFile(path, IO.FileShare.Read, True, "")
        Using tr = db.TransactionManager.StartTransaction()
            Dim bt = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim ms = DirectCast(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
            Return ms.Cast(Of ObjectId).Select(Function(id) DirectCast(tr.GetObject(id, OpenMode.ForRead), Entity)).Where(Function(e) e.Layer = layer).ToList()
        End Using
    End Function

    Private Shared Function R(p As Point3d) As String
        Return Math.Round(p.X, 4).ToString(Globalization.CultureInfo.InvariantCulture) & "," & Math.Round(p.Y, 4).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' At position 30 the vehicle stands at (15,0); the sight lines start at (15.5,0.6). The line towards (43,10)
    ''' meets y=6 at x = 15.5 + 27.5*5.4/9.4 = 31.2979, the one towards (37,20) at 15.5 + 21.5*5.4/19.4 = 21.4845;
    ''' the lines towards (45,0.6) and (43,-8) do not reach the boundary and stay whole.
    <Fact>
    Public Sub SichtfeldDrawCutsTheSightLinesAtTheBoundary()
        Dim doc = HostSession.StartProject()
        Try
            ScrollTo(30)
            HostSession.Run("HMapSK_SichtfeldDraw")
            Dim lines = Saved(doc, ErgLayer).Cast(Of Line)().ToList()
            Assert.All(lines, Sub(l) Assert.Equal("15.5,0.6", R(l.StartPoint)))
            Assert.Equal({"21.4845,6", "31.2979,6", "43,-8", "45,0.6"}, lines.Select(Function(l) R(l.EndPoint)).OrderBy(Function(x) x).ToArray())
        Finally
            ScrollTo(0)
        End Try
    End Sub

    ''' From the palette: the buttons draw the four sight lines, then erase them; the boundary stays.
    <Fact>
    Public Sub SichtfeldEraseEmptiesTheResultLayer()
        Dim doc = HostSession.StartProject()
        Try
            ScrollTo(30)
            HostSession.Click(AppLoad.HMapSkMainUI.CMD_FzgSichtfeldDraw)
            Assert.Equal(4, Saved(doc, ErgLayer).Count)
            HostSession.Click(AppLoad.HMapSkMainUI.CMD_FzgSichtfeldErase)
            Assert.Empty(Saved(doc, ErgLayer))
            Assert.Single(Saved(doc, "P_SK_AL_SKFZ_L___$_____$FzgSichtFeldlinienGrenze"))
        Finally
            ScrollTo(0)
        End Try
    End Sub

    ''' Start-up sight: front entry "50km/h (85m)", rear typed over with 0: only the front circle, radius 85, around the front of
    ''' the body (block x -1.2) at position 40: (20 + 1.2, 0).
    <Fact>
    Public Sub AnfahrtSichtCircleFollowsTheChosenEntry()
        Dim doc = HostSession.StartProject()
        Dim ui = AppLoad.HMapSkMainUI
        Try
            ui.COMB_AnfahrtSichtVorne.SelectedIndex = 1
            ui.COMB_AnfahrtSichtHinten.Text = "0"
            ui.CHK_AnfahrtSichtDraw.Checked = True
            ScrollTo(40)
            Dim c = Assert.IsType(Of Circle)(Assert.Single(Saved(doc, "P_SK_AL_SKFZ_L___$_____$FzgSichtAnfahrt")))
            Assert.Equal("50km/h (85m)", ui.COMB_AnfahrtSichtVorne.Text)
            Assert.Equal(85.0, c.Radius, 9)
            Assert.Equal("21.2,0", R(c.Center))
        Finally
            ui.CHK_AnfahrtSichtDraw.Checked = False
            ui.COMB_AnfahrtSichtVorne.SelectedIndex = 0
            ui.COMB_AnfahrtSichtHinten.SelectedIndex = 0
            ScrollTo(0)
        End Try
    End Sub

    ''' Sight field with no project loaded (own host process: in this one a project of an earlier test stays shared).
    <Fact>
    Public Sub SichtfeldDrawWithoutProjectIsRefused()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Dim dwg = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".dwg")
        IO.File.Copy(IO.Path.Combine(HostSession.RepoRoot, "samples", "Sample.dwg"), dwg)
        Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(bin, "AcadHost.exe") & """ """ & IO.Path.Combine(bin, "TORTERIOHMapSkNET.dll") & """ """ &
                                        dwg & """ -o """ & dwg & ".out""") With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .UseShellExecute = False, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p = Process.Start(psi)
            p.StandardInput.WriteLine("HMapSK_SichtfeldDraw")
            p.StandardInput.Close()
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Contains("Keine HMapSK Projektinformation zugänglich, Funktion abgebrochen.", output.Substring(output.IndexOf("Command: HMapSK_SichtfeldDraw")))
        End Using
        Assert.Empty(SavedFile(dwg & ".out", ErgLayer))
    End Sub
End Class
