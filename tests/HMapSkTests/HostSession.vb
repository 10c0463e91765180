Imports Autodesk.AutoCAD.ApplicationServices
Imports TORTERIO.HMapSkNET

' Starts the plug-in on the host example behind the licence check, as AppInitialize.Initialize does after
' "If isRegistered Then": the apps folder into the settings, then InitializeValues_UserInterface.
Friend Module HostSession
    Public ReadOnly RepoRoot As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
    Public ReadOnly AppsPath As String = IO.Path.Combine(RepoRoot, "build", "apps") & IO.Path.DirectorySeparatorChar
    Private pRegistered As Boolean = False

    Public ReadOnly Property Settings As TORTERIO.HMapSkNET.My.MySettings
        Get
            Return TORTERIO.HMapSkNET.My.MySettings.Default
        End Get
    End Property

    ''' Opens a copy of the drawing (a new one when Nothing) and starts the plug-in's user interface on it.
    Public Function Start(Optional drawing As String = Nothing) As Document
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "HMapSkTests_" & Guid.NewGuid().ToString("N") & ".dwg")
        If drawing IsNot Nothing Then IO.File.Copy(IO.Path.Combine(RepoRoot, drawing), path)
        Dim doc = AcadHost.OpenDrawing(path)
        If Not pRegistered Then
            ResetSettings()
            AcadHost.RegisterCommands(GetType(AppLoad).Assembly)
            pRegistered = True
        End If
        Settings.TORTERIOAcadAppsPath = AppsPath
        AppLoad.AppInitialize.InitializeValues_UserInterface()
        Return doc
    End Function

    ''' Runs a command from the host's command line with the answers to its prompts.
    Public Sub Run(command As String, ParamArray answers As String())
        AcadHost.Feed(answers)
        AcadHost.RunCommand(command)
    End Sub

    ''' Clicks a palette button or switch as the user does (its Click event runs the plug-in's handler).
    Public Sub Click(control As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(control, {EventArgs.Empty})
    End Sub

    ''' What the action prints to the host's command line.
    Public Function Capture(action As Action) As String
        Dim old = Console.Out
        Dim sw As New IO.StringWriter
        Console.SetOut(sw)
        Try
            action()
        Finally
            Console.SetOut(old)
        End Try
        Return sw.ToString()
    End Function

    ''' The sample drawing with a project set up as a user does it: palette loaded, project-info block inserted
    ''' at (-20,20), its alignment reference set to the alignment (handle 62) and its vehicle reference to the
    ''' towing vehicle (handle 64); the project is then recalculated.
    Public Function StartProject() As Document
        Dim doc = Start("samples/Sample.dwg")
        Run("HMapSKLoad")
        Run("HMapSK_ProjInfoBlockInsert", "-20,20")
        Run("HMapSK_ProjInfoSetAchseVerweis", "62")
        Run("HMapSK_ProjInfoSetFzgVerweis", "64")
        Return doc
    End Function

    ' Every setting back to its default value, whatever an earlier run saved on this machine (assigning them
    ' also lets Mono's Save write them, as AcadHost.PrepareSettings does for the host).
    Private Sub ResetSettings()
        For Each p As System.Configuration.SettingsProperty In Settings.Properties
            Settings(p.Name) = New System.Configuration.SettingsPropertyValue(p) With {.SerializedValue = p.DefaultValue}.PropertyValue
        Next
    End Sub
End Module
