' Loads a licensed AutoCAD extension, builds its palette window and exposes its commands, keeping
' all UI state in shared fields of HMapSKLoad. On load, HMapSKInitialize.Initialize checks the
' license, connects through TORTERIOAcConn and derives the settings path and icon location from
' the assembly path. It then runs InitializeValues_UserInterface, which creates the two user
' controls and a palette set hosting them, and calls the HMapSKLoad command, which shows the
' palette and subscribes to project events through initProjInfo. The shared properties read and
' write values on the main UI and its steering-angle control; they hold no state of their own.
' myFinalize undoes the load in reverse order and runs from Terminate, from HMapSKUnLoad and after
' any error reported during loading.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Windows

Public Class HMapSKLoad 'AutoLodFile for HMapSK
    Private Const AutoLoad As Boolean = True
    ''' <summary>
    ''' Nothing until InitializeValues_UserInterface builds it and again after myFinalize; the
    ''' HMapSKLoad command rebuilds the whole UI whenever it finds this Nothing.
    ''' </summary>
    Private Shared WithEvents pHMapSKPaletteSet As Autodesk.AutoCAD.Windows.PaletteSet = Nothing
    Private Shared pHMapSKMainUI As UC_HMapSKMainUI
    Private Shared pHMapSKConfigUI As UC_HMapSKConfig
    Private Shared pHMapSKProjActive As HMapSKProject 'Active HMapSK-Project
    ''' <summary>
    ''' Loaded in Initialize from an icon file in the folder one level above the assembly's folder.
    ''' </summary>
    Friend Shared pImgAchse As System.Drawing.Image = Nothing
    ''' <summary>
    ''' Starts True so that Initialize performs the license check; once a check fails it stays
    ''' False, and the HMapSKLoad command then only reports the license message.
    ''' </summary>
    Private Shared isRegistered As Boolean = True
    ''' <summary>
    ''' Per-index maxima, grown on demand by setLwMax; setLwMax mirrors index 0 to the steering
    ''' control through LwMaxFirst.
    ''' </summary>
    Private Shared pLWMaxAll As Double()

    ''' <summary>
    ''' Returns Nothing before the UI is built and after myFinalize.
    ''' </summary>
    Public Shared ReadOnly Property HMapSKMainUI() As UC_HMapSKMainUI
        Get
            HMapSKMainUI = pHMapSKMainUI
        End Get
    End Property

    'HMapSKProj functions
    Private Shared Sub initProjInfo()
        If Not HMapSKProject.IsInitialized Then
            Call HMapSKProject.myInitialize(True)

            AddHandler HMapSKProject.ProjBlockActivated, AddressOf HMapSK_ProjActivated
            AddHandler HMapSKProject.ProjBlockDeActivated, AddressOf HMapSK_ProjDeActivated
            AddHandler HMapSKProject.ProjBlockAttributesModified, AddressOf HMapSK_ProjBlockAttributesModified


        End If
    End Sub
    ''' <summary>
    ''' Handlers are detached before HMapSKProject.myFinalize runs. myFinalize calls this before
    ''' setting the main UI to Nothing, so no handler can fire against a cleared control.
    ''' </summary>
    Private Shared Sub exitProjInfo()
        If HMapSKProject.IsInitialized Then
            RemoveHandler HMapSKProject.ProjBlockActivated, AddressOf HMapSK_ProjActivated
            RemoveHandler HMapSKProject.ProjBlockDeActivated, AddressOf HMapSK_ProjDeActivated
            RemoveHandler HMapSKProject.ProjBlockAttributesModified, AddressOf HMapSK_ProjBlockAttributesModified

            Call HMapSKProject.myFinalize(True)
        End If
    End Sub
    ''' <summary>
    ''' Attached only by initProjInfo, which runs after the main UI exists, so pHMapSKMainUI is set
    ''' whenever this fires.
    ''' </summary>
    Private Shared Sub HMapSK_ProjActivated()

        pHMapSKMainUI.PGSelectedObject = HMapSKProject.SharedInstance

    End Sub
    ''' <summary>
    ''' Clears the property grid so it no longer shows the project that was deactivated.
    ''' </summary>
    Private Shared Sub HMapSK_ProjDeActivated()

        pHMapSKMainUI.PGSelectedObject = Nothing

    End Sub
    ''' <summary>
    ''' Refreshes the grid with the shared project instance so that changed block attributes show
    ''' up; the debug messages before and after bracket the refresh.
    ''' </summary>
    Private Shared Sub HMapSK_ProjBlockAttributesModified()
        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("DebugAN: HMapSK_ProjBlockAttributesModified (01)", True, False, True)

        pHMapSKMainUI.PGSelectedObject = HMapSKProject.SharedInstance

        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("DebugAN: HMapSK_ProjBlockAttributesModified (02)", True, False, True)
    End Sub

    'Properties
    Public Shared Property SpurStepMaxCount() As Integer
        Get
            ' Returns the upper bound of HMapSKSpur.Spur, which is the last index and not a count.
            ' The setter does not store its value; it only configures the quick-draw scrollbar.
            SpurStepMaxCount = HMapSKSpur.Spur.GetUpperBound(0)
        End Get
        Set(ByVal value As Integer)
            ' For value > 0, Maximum is set to value + LargeChange - 2. A WinForms scrollbar can
            ' reach at most Maximum - LargeChange + 1, which here is value - 1. For example, 50
            ' gives LargeChange 5 and Maximum 53, so the scrollbar reaches 0..49. Zero or a
            ' negative value disables the scrollbar instead.
            If value > 0 Then
                pHMapSKMainUI.HScroll_QuickDraw.Enabled = True
                pHMapSKMainUI.HScroll_QuickDraw.Value = 0
                pHMapSKMainUI.HScroll_QuickDraw.Minimum = 0
                ' CInt rounds half to even, so 25 / 10 = 2.5 becomes 2, and values below 5 give a
                ' LargeChange of 0.
                pHMapSKMainUI.HScroll_QuickDraw.LargeChange = CInt(value / 10)
                pHMapSKMainUI.HScroll_QuickDraw.Maximum = value + pHMapSKMainUI.HScroll_QuickDraw.LargeChange - 2
            Else
                pHMapSKMainUI.HScroll_QuickDraw.Enabled = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' LW, LwMaxFirst, SpurPos, SpurSegDist and SpeedMS are thin pass-throughs to
    ''' UC_HMapSKLenkWinkelSteuerung, so they throw if read before the UI exists.
    ''' </summary>
    Public Shared Property LW() As Double
        Get
            LW = pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.LW
        End Get
        Set(ByVal value As Double)
            pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.LW = value
        End Set
    End Property
    Public Shared Property LwMaxFirst() As Double
        Get
            LwMaxFirst = pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.LWMax
        End Get
        Set(ByVal value As Double)
            pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.LWMax = value
        End Set
    End Property
    ''' <summary>
    ''' Grows the array with ReDim Preserve, so earlier entries are kept and any gap is filled with
    ''' 0. For example, setLwMax(3, 12.5) on an empty array gives four entries: 0, 0, 0, 12.5.
    ''' </summary>
    Public Shared Sub setLwMax(ByVal Index As Integer, ByVal Value As Double)
        Dim MyIndex As Integer = Index
        If pLWMaxAll Is Nothing Then
            ' ReDim with an upper bound of MyIndex creates MyIndex + 1 elements.
            ReDim pLWMaxAll(MyIndex)
        ElseIf MyIndex > pLWMaxAll.GetUpperBound(0) Then
            ReDim Preserve pLWMaxAll(MyIndex)
        End If
        pLWMaxAll(MyIndex) = Value
        If Index = 0 Then
            LwMaxFirst = Value
        End If
    End Sub

    ''' <summary>
    ''' Indices past the upper bound return 0 instead of failing.
    ''' </summary>
    Public Shared Function getLwMax(ByVal index As Integer) As Double
        If index <= pLWMaxAll.GetUpperBound(0) Then
            getLwMax = pLWMaxAll(index)
        Else
            getLwMax = 0
        End If
    End Function
    ''' <summary>
    ''' Leaves an empty array rather than Nothing. GetUpperBound(0) is then -1, so getLwMax returns
    ''' 0 for every non-negative index, and the next setLwMax takes the ReDim Preserve branch.
    ''' </summary>
    Public Shared Sub resetLwMax()
        ReDim pLWMaxAll(-1)
    End Sub

    ''' <summary>
    ''' Same grow-on-demand scheme as pLWMaxAll, but setLwGroupMax mirrors index 1 to the control's
    ''' LwGroupMax instead of index 0.
    ''' </summary>
    Private Shared pLwGroupMax As Double()
    Public Shared Sub setLwGroupMax(ByVal Index As Integer, ByVal Value As Double)
        Dim MyIndex As Integer = Index
        If pLwGroupMax Is Nothing Then
            ReDim pLwGroupMax(MyIndex)
        ElseIf MyIndex > pLwGroupMax.GetUpperBound(0) Then
            ReDim Preserve pLwGroupMax(MyIndex)
        End If
        pLwGroupMax(MyIndex) = Value
        If Index = 1 Then
            pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.LwGroupMax = Value
        End If
    End Sub

    Public Shared Function getLwGroupMax(ByVal index As Integer) As Double
        If index <= pLwGroupMax.GetUpperBound(0) Then
            getLwGroupMax = pLwGroupMax(index)
        Else
            getLwGroupMax = 0
        End If
    End Function
    ''' <summary>
    ''' An empty array with upper bound -1, so getLwGroupMax returns 0 for every non-negative index
    ''' until new values are set.
    ''' </summary>
    Public Shared Sub resetLwGroupMax()
        ReDim pLwGroupMax(-1)
    End Sub

    Public Shared Property SpurPos() As Double
        Get
            SpurPos = pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpurPos
        End Get
        Set(ByVal value As Double)
            pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpurPos = value
        End Set
    End Property
    Public Shared Property SpurSegDist() As Double
        Get
            SpurSegDist = pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpurSegDist

        End Get
        Set(ByVal value As Double)
            pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpurSegDist = value
        End Set
    End Property

    Public Shared Property SpeedMS() As Double
        Get
            SpeedMS = pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpeedMS
        End Get
        Set(ByVal value As Double)
            pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpeedMS = value
        End Set
    End Property

    Public Shared Property SpurCountMin() As Integer
        Get
            ' Val reads the leading number of the label text, and Int truncates it. "12.7" gives
            ' 12, "12abc" gives 12, and non-numeric or empty text gives 0.
            SpurCountMin = CInt(Int(Val(pHMapSKMainUI.L_FzgPosStart.Text)))
        End Get
        Set(ByVal value As Integer)
            pHMapSKMainUI.L_FzgPosStart.Text = value.ToString
        End Set
    End Property

    Public Shared Property SpurCountMax() As Integer
        Get
            ' Parsed the same way as SpurCountMin, from the end-position label.
            SpurCountMax = CInt(Int(Val(pHMapSKMainUI.L_FzgPosEnd.Text)))
        End Get
        Set(ByVal value As Integer)
            pHMapSKMainUI.L_FzgPosEnd.Text = value.ToString
        End Set
    End Property

    Public Shared ReadOnly Property SichtFeldType() As String
        Get
            ' Returns the combo box text as displayed, with no mapping to another value.
            SichtFeldType = pHMapSKMainUI.COMB_SichtFeldType.Text
        End Get
    End Property

    ''' <summary>
    ''' AutoCAD calls Initialize when the assembly loads and Terminate when it unloads, because the
    ''' class implements IExtensionApplication.
    ''' </summary>
    Public Class HMapSKInitialize
        Implements IExtensionApplication

        Public Sub Initialize() Implements IExtensionApplication.Initialize
            ' This ID is the reference point passed to every later MessagesErrOccured and
            ' MessagesShow call in this method, so each check covers only messages added from here
            ' on.
            Dim MyMessageLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox)

            Dim myInfo As New IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
            ' The check runs only while the flag is still True and overwrites the flag with its
            ' result. It passes the assembly's major version and its last-write date formatted as
            ' yyyyMMdd.
            If HMapSKLoad.isRegistered Then HMapSKLoad.isRegistered = RegUpdate.Registration.Registration.TORTERIO_isregistered("HMapSK", "5008", My.Application.Info.Version.Major.ToString, myInfo.LastWriteTime.ToString("yyyyMMdd"), False, False, "", False)
            If HMapSKLoad.isRegistered Then
                If TORTERIOAcadConn.TORTERIOAcConn.AcConnect() Then

                    ' The path is cut back three times at its last backslash. For C:\A\B\C\x.dll
                    ' this gives C:\A\B\C, then C:\A\B, then C:\A, so the setting becomes C:\A\
                    ' and the icon is read from C:\A\B.
                    Dim myPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
                    Dim myPathHelper As String = Left(myPath, myPath.LastIndexOf("\"))
                    Dim myPathHelper1 As String = Left(myPathHelper, myPathHelper.LastIndexOf("\"))
                    Dim myPathHelper2 As String = Left(myPathHelper1, myPathHelper1.LastIndexOf("\"))
                    My.Settings.TORTERIOAcadAppsPath = myPathHelper2 & "\"

                    pImgAchse = System.Drawing.Image.FromFile(myPathHelper1 & "\HMapSkNET_Achse32x32.ico")

                    ' Each step runs only if no error has been recorded since the snapshot.
                    ' InitializeValues_UserInterface records failures instead of throwing, so a UI
                    ' failure also skips the HMapSKLoad command.
                    If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(MyMessageLastID) Then Call TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Loading HMapSK-Modules:", True, False, True)

                    If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(MyMessageLastID) Then Call InitializeValues_UserInterface()
                    ' Calls the command method directly, so a successful load also shows the
                    ' palette and attaches the project event handlers.
                    If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(MyMessageLastID) Then Call HMapSKCommands.HMapSKLoad()

                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Could not initialize HMapSK (TORTERIOAcConn)", "TORTERIO.HMapSK.HMapSKLoad.Initialize", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox, False, Nothing)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error registering/activating HMapSK-License" & vbCrLf & "Please contact Contoso Engineering (hotline@contoso.example)", "Lizenztest HMapSK", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox, False, Nothing)
                ' Keeps the flag False so that the HMapSKLoad command later reports the license
                ' message instead of building the UI.
                HMapSKLoad.isRegistered = False
            End If
            ' On any recorded error the messages are shown and everything built so far is torn
            ' down. Only a license failure also throws out of Initialize; other failures return
            ' normally after cleanup.
            If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(MyMessageLastID) Then
                Call TORTERIOTools.TORTERIOMessaging.MessagesShow(MyMessageLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox, Nothing, False, False)
                Terminate()
                If Not HMapSKLoad.isRegistered Then
                    Throw New Exception("Licensing Error")
                End If
            End If
        End Sub

        Public Sub Terminate() Implements IExtensionApplication.Terminate
            ' Shares the teardown path with the HMapSKUnLoad command and with the error handling
            ' in Initialize and HMapSKLoad.
            myFinalize()
        End Sub

        ''' <summary>
        ''' Can be called again after a successful build. The controls and palette are created only
        ''' when their fields are Nothing, while AcSetExpertMode and AppGlobal.myNew run on every
        ''' call.
        ''' </summary>
        Public Shared Sub InitializeValues_UserInterface()
            Dim MyMessageLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox)

            Try
                If TORTERIOAcadConn.TORTERIOAcConn.AcConnect() Then

                    Call TORTERIOAcadConn.TORTERIOAcConn.AcSetExpertMode(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current, 1)

                    AppGlobal.myNew()

                    ' The controls must exist before the palette is built, because setOwnCombos
                    ' and PaletteSet.Add below use them.
                    If HMapSKLoad.pHMapSKMainUI Is Nothing Then HMapSKLoad.pHMapSKMainUI = New UC_HMapSKMainUI
                    If HMapSKLoad.pHMapSKConfigUI Is Nothing Then HMapSKLoad.pHMapSKConfigUI = New UC_HMapSKConfig

                    If HMapSKLoad.pHMapSKPaletteSet Is Nothing Then


                        Try
                            ' AutoCAD uses the GUID passed to PaletteSet to store and restore the
                            ' palette's size and docking state between sessions.
                            HMapSKLoad.pHMapSKPaletteSet = New Autodesk.AutoCAD.Windows.PaletteSet("HMapSKMainUIPalSet", New System.Guid("4A2F82E2-34D8-408d-8BBC-451687483EF6"))
                            HMapSKLoad.pHMapSKPaletteSet.MinimumSize = New System.Drawing.Size(200, 400)

                            ' Docking is switched off for main versions below 18; the HMapSKLoad
                            ' command also floats the palette for those versions.
                            If TORTERIOAcadConn.TORTERIOAcConn.AcadApp_VersionMain < "18" Then HMapSKLoad.pHMapSKPaletteSet.DockEnabled = DockSides.None

                            HMapSKLoad.pHMapSKMainUI.setOwnCombos(HMapSKLoad.pHMapSKPaletteSet)
                            HMapSKLoad.pHMapSKConfigUI.setOwnCombos(HMapSKLoad.pHMapSKPaletteSet)

                            ' The order of these Add calls sets the tab indices; Activate(0)
                            ' elsewhere selects the HMapSKMain tab.
                            HMapSKLoad.pHMapSKPaletteSet.Add("HMapSKMain", HMapSKLoad.pHMapSKMainUI)
                            HMapSKLoad.pHMapSKPaletteSet.Add("Einstellungen", HMapSKLoad.pHMapSKConfigUI)
                        Catch ex As Exception
                            TORTERIOTools.TORTERIOMessaging.MessageAdd("HMapSK loading - Error", "TORTERIO.HMapSK.HMapSKLoad.InitializeValues_UserInterface", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox, False, Nothing)
                        End Try

                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("HMapSK loaded", True, False, True)

                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("HMapSK loading - Error (TORTERIOAcConn)", "TORTERIO.HMapSK.HMapSKLoad.InitializeValues_UserInterface", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox, False, Nothing)
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("HMapSK loading - Error", "TORTERIO.HMapSK.HMapSKLoad.InitializeValues_UserInterface", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox, False, Nothing)
            End Try
        End Sub

        Public Overloads Shared Sub myFinalize()
            ' With On Error Resume Next, every teardown step is attempted even if an earlier one
            ' fails.
            On Error Resume Next

            'Save Config to File:
            My.Settings.Save()

            'Finalize General Project Info:
            Call HMapSKLoad.exitProjInfo()

            Call AppGlobal.myFinalize()

            ' A palette that is already disposed keeps its reference here. The HMapSKLoad command
            ' then neither rebuilds nor shows it, and only reports that the UI is not initialized.
            If HMapSKLoad.pHMapSKPaletteSet IsNot Nothing Then
                If Not HMapSKLoad.pHMapSKPaletteSet.IsDisposed Then
                    ' The palette is closed and disposed before its hosted controls are finalized
                    ' below.
                    pHMapSKPaletteSet.Close()
                    pHMapSKPaletteSet.Dispose()
                    HMapSKLoad.pHMapSKPaletteSet = Nothing
                End If
            End If

            If HMapSKLoad.pHMapSKConfigUI IsNot Nothing Then
                Call HMapSKLoad.pHMapSKConfigUI.myFinalize()
                HMapSKLoad.pHMapSKConfigUI = Nothing
            End If

            If HMapSKLoad.pHMapSKMainUI IsNot Nothing Then
                Call HMapSKLoad.pHMapSKMainUI.myFinalize()
                HMapSKLoad.pHMapSKMainUI = Nothing
            End If

            ' Disconnects last, after all steps that may still use the connection have run.
            Call TORTERIOAcadConn.TORTERIOAcConn.AcDisConnect()

            On Error GoTo 0
        End Sub


    End Class

    ''' <summary>
    ''' Each shared method carrying CommandMethod is registered by AutoCAD as a command with the
    ''' given name and flags.
    ''' </summary>
    Public Class HMapSKCommands

        ''' <summary>
        ''' Builds the UI on demand if the palette is Nothing, for example after HMapSKUnLoad. It
        ''' then shows the first tab, points the grid at a new project and attaches project events.
        ''' </summary>
        <CommandMethod("HMapSKLoad", CommandFlags.UsePickSet + CommandFlags.Redraw)> _
        Shared Sub HMapSKLoad()
            Dim MyMessageLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox)

            If TORTERIO.HMapSkNET.HMapSKLoad.isRegistered Then
                If TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet Is Nothing Then HMapSKInitialize.InitializeValues_UserInterface()
                If TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet IsNot Nothing AndAlso Not TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.IsDisposed Then
                    Try

                        TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.Activate(0)
                        TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.Visible = True

                        If TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.Dock <> DockSides.None Then
                            ' For main versions below 18 a docked palette is forced to float at
                            ' screen position 100,100.
                            If TORTERIOAcadConn.TORTERIOAcConn.AcadApp_VersionMain < "18" Then
                                TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.Dock = DockSides.None
                                TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.Location = New System.Drawing.Point(100, 100)
                            End If

                        End If
                        ' Starts the grid with a fresh HMapSKProject. The project event handlers
                        ' later replace it with HMapSKProject.SharedInstance or clear it.
                        pHMapSKMainUI.PGSelectedObject = New HMapSKProject()
                        Call TORTERIO.HMapSkNET.HMapSKLoad.initProjInfo()

                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("UserInterface could not be activated", "TORTERIO.HMapSK.HMapSKLoad.HMapSKCommands.HMapSKLoad", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox, False, Nothing)
                    End Try

                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("UserInterface not initialzed", "TORTERIO.HMapSK.HMapSKLoad.HMapSKCommands.HMapSKLoad", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox, False, Nothing)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error registering/activating HMapSK-License" & vbCrLf & "Please contact Contoso Engineering (hotline@contoso.example)", "Lizenztest HMapSK", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox, False, Nothing)
            End If
            ' Any error recorded during this command is shown, and the whole UI is torn down so
            ' that the next HMapSKLoad starts from scratch.
            If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(MyMessageLastID) Then
                Call TORTERIOTools.TORTERIOMessaging.MessagesShow(MyMessageLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowMSgBox, Nothing, False, False)
                TORTERIO.HMapSkNET.HMapSKLoad.HMapSKInitialize.myFinalize()
            End If

        End Sub

        <CommandMethod("HMapSKUnLoad")> _
        Shared Sub HMapSKUnLoad()
            ' Because myFinalize sets the palette field to Nothing, a later HMapSKLoad command
            ' rebuilds the UI completely.
            TORTERIO.HMapSkNET.HMapSKLoad.HMapSKInitialize.myFinalize()
        End Sub

        ''' <summary>
        ''' Brings back a palette that is hard to reach. It floats the palette at the main window's
        ''' location, restores it if minimized, and enlarges it if it is narrower than half its
        ''' PaletteSize width. For example, a width of 100 with a PaletteSize width of 300 is below
        ''' 150, so the size is reset to the full PaletteSize.
        ''' </summary>
        <CommandMethod("HMapSKUnDock")> _
        Shared Sub HMapSKUnDock()

            If TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet IsNot Nothing Then
                If Not TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.IsDisposed Then
                    TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.Dock = DockSides.None
                    Dim myOrigPoint As System.Drawing.Point = TORTERIOAcadConn.AcadVersionSpecific.getAppWindowLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
                    ' DeviceIndependentLocation takes a WPF System.Windows.Point, so the drawing
                    ' point returned above is converted coordinate by coordinate.
                    TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.DeviceIndependentLocation = New System.Windows.Point(myOrigPoint.X, myOrigPoint.Y)
                    If TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.WindowState = Window.State.Minimized Then
                        TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.WindowState = Window.State.Normal
                    End If
                    If TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.Size.Width < TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.PaletteSize.Width / 2 Then
                        TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.Size = New System.Drawing.Size(CInt(TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.PaletteSize.Width), CInt(TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.PaletteSize.Height))
                    End If
                    TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKPaletteSet.Activate(0)
                    TORTERIO.HMapSkNET.HMapSKLoad.pHMapSKMainUI.Visible = True
                End If
            End If
        End Sub
#Region "HMapSK Commands"

        ''' <summary>
        ''' Session runs the command in the application context rather than a document's, and
        ''' NoBlockEditor keeps it from starting inside the block editor. All the work is delegated
        ''' to AppGlobal.
        ''' </summary>
        <CommandMethod("HMapSKCommand", CommandFlags.UsePickSet + CommandFlags.Session + CommandFlags.Interruptible + CommandFlags.NoBlockEditor)> _
        Shared Sub HMapSKCommand()
            Call AppGlobal.HMapSKCommandStartFromCommandLine()
        End Sub


#End Region


#Region "Dev: Tests - Commands"

        ''' <summary>
        ''' Moves a copy of a chosen block along a chosen curve point by point, redrawing after each
        ''' step to show how fast the display updates. It runs only if exactly one object is picked
        ''' for each prompt.
        ''' </summary>
        <CommandMethod("HMapSKSpeedTestAN01", CommandFlags.UsePickSet + CommandFlags.Redraw)> _
        Shared Sub HMapSKSpeedTestAN01()

            Dim doc As Document = Nothing
            Dim MyDocLock As DocumentLock = Nothing
            Dim myTrans As Transaction = Nothing
            ' Starts at -1 so the first point prints 0 and the catch block reports the index that
            ' was reached.
            Dim myCount As Integer = -1

            Try
                doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                Dim oSetBlocks As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(doc.Editor, "*", True, True, "Select Block to move: ")
                Dim oSetCurve As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(doc.Editor, "*", True, True, "Select Curve: ")
                If oSetBlocks IsNot Nothing AndAlso oSetBlocks.Count = 1 AndAlso oSetCurve IsNot Nothing AndAlso oSetCurve.Count = 1 Then
                    ' This first transaction only reads the block's definition ID and the curve
                    ' points. It is disposed without committing, which leaves the drawing
                    ' unchanged.
                    myTrans = doc.Database.TransactionManager.StartTransaction
                    Dim oBr As BlockReference = myTrans.GetObject(oSetBlocks.GetObjectIds(0), OpenMode.ForRead)
                    Dim oCv As Curve = myTrans.GetObject(oSetCurve.GetObjectIds(0), OpenMode.ForRead)
                    ' The block's definition ID is reused for every new reference inserted below.
                    Dim oBrID As ObjectId = oBr.BlockTableRecord
                    Dim oMSid As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(doc.Database)
                    Dim oPoints As Point3dCollection = TORTERIOAcadConn.TORTERIOAcTools.CurveToPoints(oCv, 100, True)
                    myTrans.Dispose()
                    myTrans = Nothing

                    Dim oBrNewId As ObjectId = ObjectId.Null

                    doc.TransactionManager.EnableGraphicsFlush(True)

                    myTrans = doc.TransactionManager.StartTransaction

                    For Each oP As Point3d In oPoints
                        myCount += 1
                        ' On the first pass oBrNewId is ObjectId.Null, so nothing is erased;
                        ' afterwards the previous copy is erased before the next one is placed.
                        If oBrNewId.IsValid AndAlso Not oBrNewId.IsErased Then
                            myTrans.GetObject(oBrNewId, OpenMode.ForWrite).Erase()
                        End If
                        Dim btr As BlockTableRecord = myTrans.GetObject(oMSid, OpenMode.ForWrite)
                        Dim oBrNow As New BlockReference(oP, oBrID)
                        btr.AppendEntity(oBrNow)
                        myTrans.AddNewlyCreatedDBObject(oBrNow, True)
                        oBrNow.Draw()
                        oBrNewId = oBrNow.ObjectId
                        ' Flushing graphics and updating the screen inside the loop makes each
                        ' intermediate position visible before the single commit.
                        doc.TransactionManager.FlushGraphics()
                        doc.Editor.UpdateScreen()
                        doc.Editor.WriteMessage(myCount.ToString + vbCrLf)
                    Next

                    ' One commit at the end keeps only the last inserted reference, because every
                    ' earlier copy was erased within the same transaction.
                    myTrans.Commit()
                    myTrans.Dispose()
                    myTrans = Nothing

                End If
            Catch ex As Exception
                Debug.Print("Error in Test 'HMapSKSpeedTestAN01' (" & myCount.ToString & ")." & vbCrLf & ex.Message)
            Finally
                ' If an exception interrupted the loop, disposing the uncommitted transaction
                ' discards all the inserted references.
                If myTrans IsNot Nothing Then
                    myTrans.Dispose()
                    myTrans = Nothing
                End If
                If MyDocLock IsNot Nothing Then
                    MyDocLock.Dispose()
                    MyDocLock = Nothing
                End If
            End Try
        End Sub


#End Region

    End Class

End Class
