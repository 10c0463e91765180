''' <summary>
''' A user control that holds up to three per-axle steering sub-controls in a panel and passes
''' keyboard input to them. Only the digit keys 1–3 set the axle-count text box, which feeds
''' AchsenToShow. That property shows the first N sub-controls, resizes the panel and raises
''' myHeightChanged so the host can rearrange its layout. Key presses reach visible sub-controls
''' only while key-definition mode is off. getDriveDir collects their results into an array indexed
''' by axle number minus one.
''' </summary>
Public Class UC_HMapSKDrivePerKey

    Private pAchsenToShow As Integer = 1
    Public Event myHeightChanged(ByVal PrevHeight As Integer, ByVal NewHeight As Integer)
    Public Property AchsenToShow() As Integer
        Get
            Return pAchsenToShow
        End Get
        Set(ByVal NewNum As Integer)
            ' A value outside 1–3 only shows a message, leaving visibility, height and the stored
            ' count unchanged, and raises no event.
            If NewNum <= 0 Then
                MsgBox("Es muß zumindest 1 Achse sichtbar sein")
            ElseIf NewNum > 3 Then
                MsgBox("Maximalanzahl anzuzeigender Achsen beträgt 3")
            Else
                ' Setting the current value again does nothing, so no height event is raised.
                If NewNum <> pAchsenToShow Then
                    ' The height is read before resizing so the event can report both the old and
                    ' the new panel height.
                    Dim PrevHeight As Integer = PAN_LWStrg.Height
                    UC_HMapSKLWStrg_02.Visible = False
                    UC_HMapSKLWStrg_03.Visible = False

                    ' Sub-control 01 stays visible in every case because at least one axle is
                    ' always shown.
                    UC_HMapSKLWStrg_03.Visible = NewNum >= 3
                    UC_HMapSKLWStrg_02.Visible = NewNum >= 2
                    UC_HMapSKLWStrg_01.Visible = True

                    ' The panel height assumes all sub-controls are as tall as sub-control 01,
                    ' e.g. 3 axles of 40 px give 120 px.
                    PAN_LWStrg.Height = NewNum * UC_HMapSKLWStrg_01.Height
                    pAchsenToShow = NewNum
                    RaiseEvent myHeightChanged(PrevHeight, PAN_LWStrg.Height)
                End If
            End If
        End Set

    End Property

    Public ReadOnly Property LenkWinkelAenderung() As Double
        Get
            Return SCR_LenkWinkel.Value
        End Get
    End Property

    Public ReadOnly Property ForwardSteps() As Integer
        Get
            Return SCR_ForwardSteps.Value
        End Get
    End Property


    ''' <summary>
    ''' Lädt die Tasten jeder Achse aus den Einstellungen (Achse 1 = Teil 0 der "|||"-Liste) und
    ''' stellt den Tastendefinitionsmodus wie CHK_KeysDefineEnable ein (Designer: KeyDefineOn = True).
    ''' </summary>
    Public Sub myInit()
        For Each LWStrgUC As UC_HMapSKLWStrg2 In PAN_LWStrg.Controls
            LWStrgUC.KeyDefineOn = CHK_KeysDefineEnable.Checked
            ' The axle number is converted to a zero-based index for loading the settings.
            LWStrgUC.myinit(LWStrgUC.AchsNummer - 1)
        Next
    End Sub

    Public Function myKeyDown(ByVal Key As String) As Boolean
        Dim RetVal As Boolean = False
        'Wenn KeyDefine AN ist, hier übergehen, da alle Tasten gelten.
        If CHK_KeysDefineEnable.Checked = False Then
            ' The loop does not stop at the first match, so every visible sub-control sees the
            ' key, and the result is True if any of them handled it.
            For Each LWStrgUC As UC_HMapSKLWStrg2 In PAN_LWStrg.Controls
                If LWStrgUC.Visible Then
                    If LWStrgUC.myKeyDown(Key) Then
                        RetVal = True
                    End If
                End If
            Next
        End If

        Return RetVal
    End Function

    Public Sub myKeyUp()
        For Each LWStrgUC As UC_HMapSKLWStrg2 In PAN_LWStrg.Controls
            If LWStrgUC.Visible Then
                LWStrgUC.myKeyUp()
            End If
        Next
    End Sub

    Public Function getDriveDir() As UC_HMapSKLWStrg2.DriveDir()
        Dim RetVal(-1) As UC_HMapSKLWStrg2.DriveDir
        For Each LWStrgUC As UC_HMapSKLWStrg2 In PAN_LWStrg.Controls
            ' The array grows to the highest axle number among all sub-controls, visible or not.
            ' With axles 1–3 and two shown, it has length 3 and index 2 keeps its default value.
            If RetVal.GetUpperBound(0) < (LWStrgUC.AchsNummer - 1) Then
                ReDim Preserve RetVal((LWStrgUC.AchsNummer - 1))
            End If
            If LWStrgUC.Visible Then
                If RetVal.GetUpperBound(0) < (LWStrgUC.AchsNummer - 1) Then
                    ReDim Preserve RetVal((LWStrgUC.AchsNummer - 1))
                End If
                RetVal((LWStrgUC.AchsNummer - 1)) = LWStrgUC.getDriveDir
            End If
        Next

        Return RetVal
    End Function

    Private Sub CHK_KeysDefineEnable_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CHK_KeysDefineEnable.CheckedChanged
        For Each LWStrgUC As UC_HMapSKLWStrg2 In PAN_LWStrg.Controls
            LWStrgUC.KeyDefineOn = CHK_KeysDefineEnable.Checked
        Next
    End Sub

    Private Sub TXT_LWStrgAnzahl_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TXT_LWStrgAnzahl.KeyDown
        Select Case e.KeyData
            Case Keys.D1, Keys.NumPad1
                TXT_LWStrgAnzahl.Text = "1"
            Case Keys.D2, Keys.NumPad2
                TXT_LWStrgAnzahl.Text = "2"
            Case Keys.D3, Keys.NumPad3
                TXT_LWStrgAnzahl.Text = "3"
        End Select
        ' Every key press is suppressed, so only 1–3 change the text and any other key does
        ' nothing.
        e.SuppressKeyPress = True
    End Sub

    Private Sub TXT_LWStrgAnzahl_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TXT_LWStrgAnzahl.TextChanged
        ' The count goes through the property setter, which validates it and resizes the panel.
        AchsenToShow = CInt(TXT_LWStrgAnzahl.Text)
    End Sub

    Private Sub SCR_ForwardSteps_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles SCR_ForwardSteps.Scroll
        TXT_ForwardBack_Value.Text = e.NewValue.ToString
    End Sub

    Private Sub SCR_LenkWinkel_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles SCR_LenkWinkel.Scroll
        TXT_LenkwinkelAenderung_Value.Text = e.NewValue.ToString
    End Sub

    Private Sub CMD_ResetLWxInfos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_ResetLWxInfos.Click
        ' The LWx data is reset and the dependent areas are flagged first, then updateProjectMain
        ' runs last so the refresh sees those flags. QDFZG is marked done rather than needed.
        HMapSkProject.HMapSkProjectCurrentShared.resetLWx()
        HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_PROJBLOCK()
        HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_ALIGNMENT()
        HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_DIAGRAMS()
        HMapSkProject.HMapSkProjectCurrentShared.setUpdateDone_QDFZG()
        HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()
    End Sub
End Class
