''' <summary>
''' Lets a user assign keys for left, right, forward and back drive directions for one axis index,
''' and turns key presses into a combined direction value. myinit loads each text box from its own
''' settings string, where entries for different axes are separated by "|||", and TXT_KeyUp writes
''' edits back into the same slot through replaceSettingString. The red back colour of a text box is
''' the only pressed-state record: myKeyDown sets it, myKeyUp clears it, and getDriveDir reads it
''' back into a DriveDir. Most numeric properties pass straight through to UC_HMapSKLWStrg.
''' </summary>
Public Class UC_HMapSKLWStrg2
    ''' <summary>
    ''' The back colours also act as the pressed flags, so these two values must differ or
    ''' getDriveDir would report every direction as pressed.
    ''' </summary>
    Private pTxtBackColor_Default As Color = Color.White
    Private pTxtBackColor_KeyPressed As Color = Color.Red
    ''' <summary>
    ''' The slot index into the "|||"-separated key settings, set by myinit; it stays 0 until then.
    ''' </summary>
    Private pAchsID As Integer = 0


    ''' <summary>
    ''' Call this before handling keys: it reads this axis's slot from each setting and resets every
    ''' colour so that no direction counts as pressed.
    ''' </summary>
    Public Sub myinit(AchsID As Integer)
        pAchsID = AchsID
        TXT_KeyLeft.Text = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(My.Settings.HMapSK_DriveKeyLeft, AchsID, "|||")
        TXT_KeyRight.Text = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(My.Settings.HMapSK_DriveKeyRight, AchsID, "|||")
        TXT_KeyForward.Text = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(My.Settings.HMapSK_DriveKeyForward, AchsID, "|||")
        TXT_KeyBack.Text = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(My.Settings.HMapSK_DriveKeyBack, AchsID, "|||")
        TXT_KeyLeft.BackColor = pTxtBackColor_Default
        TXT_KeyRight.BackColor = pTxtBackColor_Default
        TXT_KeyForward.BackColor = pTxtBackColor_Default
        TXT_KeyBack.BackColor = pTxtBackColor_Default
    End Sub

    ''' <summary>
    ''' This property and the ones down to SpeedMS forward to UC_HMapSKLWStrg with no checks or
    ''' conversion.
    ''' </summary>
    Public Property LW() As Double
        Get
            Return UC_HMapSKLWStrg.LW
        End Get
        Set(ByVal value As Double)
            UC_HMapSKLWStrg.LW = value
        End Set
    End Property

    Public Property LWDegree() As Double
        Get
            Return UC_HMapSKLWStrg.LWDegree
        End Get
        Set(ByVal value As Double)
            UC_HMapSKLWStrg.LWDegree = value
        End Set
    End Property

    Public Property LWMax() As Double
        Get
            Return UC_HMapSKLWStrg.LWMax
        End Get
        Set(ByVal value As Double)
            UC_HMapSKLWStrg.LWMax = value
        End Set
    End Property

    Public Property LWMaxDegree() As Double
        Get
            Return UC_HMapSKLWStrg.LWMaxDegree
        End Get
        Set(ByVal value As Double)
            UC_HMapSKLWStrg.LWMaxDegree = value
        End Set
    End Property

    Public Property LWGroupMax() As Double
        Get
            Return UC_HMapSKLWStrg.LwGroupMax
        End Get
        Set(ByVal value As Double)
            UC_HMapSKLWStrg.LwGroupMax = value
        End Set
    End Property

    Public Property AchsNummer() As Integer
        Get
            Return UC_HMapSKLWStrg.AchsNummer
        End Get
        Set(ByVal value As Integer)
            UC_HMapSKLWStrg.AchsNummer = value
        End Set
    End Property

    Public Property LWInputEnable() As Boolean
        Get
            Return UC_HMapSKLWStrg.LWInputEnable
        End Get
        Set(ByVal value As Boolean)
            UC_HMapSKLWStrg.LWInputEnable = value
        End Set
    End Property

    Public Property SpurPos() As Double
        Get
            Return UC_HMapSKLWStrg.SpurPos
        End Get
        Set(ByVal value As Double)
            UC_HMapSKLWStrg.SpurPos = value
        End Set
    End Property


    Public Property SpurSegDist() As Double
        Get
            Return UC_HMapSKLWStrg.SpurSegDist
        End Get
        Set(ByVal value As Double)
            UC_HMapSKLWStrg.SpurSegDist = value
        End Set
    End Property

    Public Property SpeedMS() As Double
        Get
            Return UC_HMapSKLWStrg.SpeedMS
        End Get
        Set(ByVal value As Double)
            UC_HMapSKLWStrg.SpeedMS = value
        End Set
    End Property

    ''' <summary>
    ''' TXT_KeyLeft's Enabled state stands for all four boxes. The setter only writes when the value
    ''' differs from the left box, so the boxes are assumed to stay in step.
    ''' </summary>
    Public Property KeyDefineOn() As Boolean
        Get
            Return TXT_KeyLeft.Enabled
        End Get
        Set(ByVal value As Boolean)
            If value <> TXT_KeyLeft.Enabled Then
                TXT_KeyLeft.Enabled = value
                TXT_KeyRight.Enabled = value
                TXT_KeyForward.Enabled = value
                TXT_KeyBack.Enabled = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Returns a bit sum that matches DriveToInt: 1 left, 2 right, 16 forward, 32 back. Example:
    ''' key "a", left box "AQ", forward box "AW" gives "A", which is found in both boxes, so RV = 1
    ''' + 16 = 17 and both boxes turn red. The result is 0 for Nothing, for an empty key, or while
    ''' the boxes are editable.
    ''' </summary>
    Public Function myKeyDown(Key As String) As Integer
        Dim RV As Integer = 0
        If Not Key Is Nothing AndAlso Key.Length > 0 AndAlso Not KeyDefineOn Then
            ' TXT_KeyUp stores the box text in upper case, so upper-casing the key makes letter
            ' matching ignore case. A box may hold several characters, and any one of them
            ' triggers that direction.
            Dim tstr As String = Key.ToUpper()
            If TXT_KeyLeft.Text.IndexOf(tstr) >= 0 Then
                RV += 1
                TXT_KeyLeft.BackColor = pTxtBackColor_KeyPressed
            End If

            If TXT_KeyRight.Text.IndexOf(tstr) >= 0 Then
                RV += 2
                TXT_KeyRight.BackColor = pTxtBackColor_KeyPressed
            End If
            If TXT_KeyForward.Text.IndexOf(tstr) >= 0 Then
                RV += 16
                TXT_KeyForward.BackColor = pTxtBackColor_KeyPressed
            End If
            If TXT_KeyBack.Text.IndexOf(tstr) >= 0 Then
                RV += 32
                TXT_KeyBack.BackColor = pTxtBackColor_KeyPressed
            End If

        End If
        Return RV
    End Function


    ''' <summary>
    ''' Clears every direction whichever key was released, so releasing one key also drops any other
    ''' directions still held.
    ''' </summary>
    Public Sub myKeyUp()
        TXT_KeyLeft.BackColor = pTxtBackColor_Default
        TXT_KeyRight.BackColor = pTxtBackColor_Default
        TXT_KeyForward.BackColor = pTxtBackColor_Default
        TXT_KeyBack.BackColor = pTxtBackColor_Default
    End Sub


    ''' <summary>
    ''' The result reflects the last myKeyDown until myKeyUp or myinit resets the colours.
    ''' </summary>
    Public Function getDriveDir() As DriveDir
        Return New DriveDir(TXT_KeyLeft.BackColor = pTxtBackColor_KeyPressed,
                            TXT_KeyRight.BackColor = pTxtBackColor_KeyPressed,
                            TXT_KeyForward.BackColor = pTxtBackColor_KeyPressed,
                            TXT_KeyBack.BackColor = pTxtBackColor_KeyPressed, pAchsID, Me)
    End Function

    Private Sub TXT_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles TXT_KeyBack.KeyDown, TXT_KeyLeft.KeyDown, TXT_KeyRight.KeyDown, TXT_KeyForward.KeyDown
        ' For letter and digit keys the key code equals the upper-case character code, for example
        ' Keys.A = 65 = "A". Suppressing a key already in the box keeps each character from
        ' appearing twice.
        Dim tstr As String = Chr(e.KeyValue)
        If CType(sender, TextBox).Text.IndexOf(tstr.ToUpper) >= 0 Then
            e.SuppressKeyPress = True
        End If
    End Sub


    ''' <summary>
    ''' Runs on every key release in a box, including keys that changed nothing, and saves the
    ''' upper-cased text into this axis's slot of the matching setting.
    ''' </summary>
    Private Sub TXT_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles TXT_KeyBack.KeyUp, TXT_KeyLeft.KeyUp, TXT_KeyRight.KeyUp, TXT_KeyForward.KeyUp
        Dim t As TextBox = CType(sender, TextBox)
        t.Text = t.Text.ToUpper()
        Select Case CType(sender, Control).Name
            Case TXT_KeyLeft.Name
                My.Settings.HMapSK_DriveKeyLeft = replaceSettingString(My.Settings.HMapSK_DriveKeyLeft, TXT_KeyLeft.Text, pAchsID)
            Case TXT_KeyRight.Name
                My.Settings.HMapSK_DriveKeyRight = replaceSettingString(My.Settings.HMapSK_DriveKeyRight, TXT_KeyRight.Text, pAchsID)
            Case TXT_KeyForward.Name
                My.Settings.HMapSK_DriveKeyForward = replaceSettingString(My.Settings.HMapSK_DriveKeyForward, TXT_KeyForward.Text, pAchsID)
            Case TXT_KeyBack.Name
                My.Settings.HMapSK_DriveKeyBack = replaceSettingString(My.Settings.HMapSK_DriveKeyBack, TXT_KeyBack.Text, pAchsID)
        End Select

    End Sub

    ''' <summary>
    ''' Replaces one slot and keeps the others. Example: "W|||S" with AchsID 3 and Str "X" splits to
    ''' two items, which is too short, so the array grows to four. The new slots join as empty
    ''' strings, giving "W|||S||||||X".
    ''' </summary>
    Private Function replaceSettingString(SettingString As String, Str As String, AchsID As Integer) As String
        Dim tstr() As String = Split(SettingString, "|||")
        If tstr.GetUpperBound(0) < AchsID Then
            ReDim Preserve tstr(AchsID)
        End If
        tstr(AchsID) = Str
        Return Join(tstr, "|||")
    End Function


    ''' <summary>
    ''' A snapshot of the pressed directions for one axis, together with the control it came from.
    ''' </summary>
    Public Class DriveDir
        Private pAchsID As Integer = 0

        Public Sub New(DriveLeft As Boolean, DriveRight As Boolean, DriveForward As Boolean, DriveBack As Boolean, AchsID As Integer, ThisUC As UC_HMapSKLWStrg2)
            ' Each flag is a separate bit and is added at most once, so the sum equals a bitwise
            ' Or; for example left and forward give 17. pDrive starts at NoDrive because its field
            ' initializer runs before this body.
            pDrive = CType(IIf(DriveLeft, pDrive + DriveToInt.DriveLeft, pDrive + DriveToInt.NoDrive), DriveToInt)
            pDrive = CType(IIf(DriveRight, pDrive + DriveToInt.DriveRight, pDrive + DriveToInt.NoDrive), DriveToInt)
            pDrive = CType(IIf(DriveForward, pDrive + DriveToInt.DriveForward, pDrive + DriveToInt.NoDrive), DriveToInt)
            pDrive = CType(IIf(DriveBack, pDrive + DriveToInt.DriveBack, pDrive + DriveToInt.NoDrive), DriveToInt)
            pAchsID = AchsID
            pUCControl = ThisUC
        End Sub
        Enum DriveToInt
            NoDrive = 0
            DriveLeft = 1
            DriveRight = 2
            DriveForward = 16
            DriveBack = 32
        End Enum
        Private pDrive As DriveToInt = DriveToInt.NoDrive
        ''' <summary>
        ''' The setter lets a caller replace the combined directions after construction.
        ''' </summary>
        Property Value() As DriveToInt
            Get
                Return pDrive
            End Get
            Set(ByVal value As DriveToInt)
                pDrive = value
            End Set
        End Property


        ReadOnly Property AchsID As Integer
            Get
                Return pAchsID
            End Get
        End Property

        Private pUCControl As UC_HMapSKLWStrg2
        ReadOnly Property UCControl As UC_HMapSKLWStrg2
            Get
                Return pUCControl
            End Get
        End Property
    End Class
End Class
