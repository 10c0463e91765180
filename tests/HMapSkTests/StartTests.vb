Imports TORTERIO.HMapSkNET

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Fact>
    Public Sub StartBehindLicenceBuildsPaletteWithTwoTabs()
        ' After HostSession.Start the main palette control must sit on a TabPage whose TabControl
        ' shows exactly HMapSKMain, then Einstellungen.
        HostSession.Start()
        Dim page = TryCast(AppLoad.HMapSkMainUI.Parent, TabPage)
        Assert.NotNull(page)
        Dim tabs = DirectCast(page.Parent, TabControl)
        Assert.Equal({"HMapSKMain", "Einstellungen"}, tabs.TabPages.Cast(Of TabPage).Select(Function(p) p.Text).ToArray())
        Assert.False(HostSession.Settings.UCMainFirstStart)
    End Sub

    ''' The licence stand-in refuses: the host example's load fails with the plug-in's own message and
    ''' HMapSKLoad answers with the licence message (own process, as the refusal holds for the session).
    <Fact>
    Public Sub LicenceRefusedFailsTheLoadAndHMapSKLoad()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        ' The host runs in its own process under mono, with the plug-in and a new temporary
        ' drawing path; redirected input and output let the test type the command and read the
        ' console text.
        Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(bin, "AcadHost.exe") & """ """ & IO.Path.Combine(bin, "TORTERIOHMapSkNET.dll") & """ """ &
                                        IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".dwg") & """ --no-save") With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .UseShellExecute = False}
        Using p = Process.Start(psi)
            p.StandardInput.WriteLine("HMapSKLoad")
            ' Closing input after the one command means the host gets nothing more; ReadToEnd then
            ' reads until the process closes its output.
            p.StandardInput.Close()
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Contains("Error activating the license for HMapSK-Schleppkurven.", output)
            Assert.Contains("Error during activation of module HMapSK-Schleppkurven.", output)
            Assert.DoesNotContain("HMapSK-Schleppkurven loaded", output)
            ' Searching only after the echoed command ties this message to HMapSKLoad, not to the
            ' load errors printed before it.
            Assert.Contains("Error registering/activating HMapSK-License", output.Substring(output.IndexOf("Command: HMapSKLoad")))
        End Using
    End Sub
End Class
