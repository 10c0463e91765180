' A user control that acts as the main panel for an HMapSK project. On load it fills the
' approach-sight combo boxes and restores check boxes from application settings, and it later
' mirrors the current project into a property grid, a scroll bar and a vehicle tree. Most handlers
' change a setting or a project value, mark parts of HMapSkProject.HMapSkProjectCurrentShared as
' needing update, and then call updateProjectMain. The project-block buttons show only the
' messages their command added. The scroll position becomes a distance along the alignment, stored
' in pLastQDDistOnPoly and read through the shared LastDistOnPoly.
#Region "Imports"
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

#End Region

Public Class UC_HMapSKMainUI
    Private Sub UC_HMapSKMainUI_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Requires the designer to give this box at least one item; SelectedIndex 0 on an empty
        ' list throws ArgumentOutOfRangeException.
        COMB_SichtFeldType.SelectedIndex = 0
        COMB_AnfahrtSichtHinten.Items.Clear()
        COMB_AnfahrtSichtVorne.Items.Clear()
        ' The setting holds speed;distance pairs. For "30;20;50;45" the upper bound is 3, Idx runs
        ' 0 and 2, and the box shows "30km/h (20m)" and "50km/h (45m)". With a trailing ";" as in
        ' "30;20;", the upper bound is 2 and only Idx 0 runs, so the empty last item is dropped.
        ' An odd count also drops the last unpaired value.
        Dim listVEintr() As String = My.Settings.HMapSK_SichtAnfahrtVORNE.Split(";"c)
        If listVEintr Is Nothing Then
        Else
            ' Fewer than two items cannot form a pair, so the box stays empty and SelectedIndex is
            ' left alone, because setting it on an empty list would throw.
            If listVEintr.GetUpperBound(0) < 1 Then
            Else
                For Idx = 0 To listVEintr.GetUpperBound(0) - 1 Step 2
                    COMB_AnfahrtSichtVorne.Items.Add(listVEintr(Idx) & "km/h (" & listVEintr(Idx + 1) & "m)")
                Next
                COMB_AnfahrtSichtVorne.SelectedIndex = 0
            End If
        End If

        ' Rear approach sight is filled by the same pair rules as the front one above.
        listVEintr = My.Settings.HMapSK_SichtAnfahrtHINTEN.Split(";"c)
        If listVEintr Is Nothing Then
        Else
            If listVEintr.GetUpperBound(0) < 1 Then
            Else
                For Idx = 0 To listVEintr.GetUpperBound(0) - 1 Step 2
                    COMB_AnfahrtSichtHinten.Items.Add(listVEintr(Idx) & "km/h (" & listVEintr(Idx + 1) & "m)")
                Next
                COMB_AnfahrtSichtHinten.SelectedIndex = 0
            End If
        End If

        ' Setting Checked raises the change handlers below whenever the stored value differs from
        ' the designer default. Those handlers can then call updateProjectMain during load if a
        ' project is already current.
        CHK_FzgDraw_QuickDraw_HoldCenter.Checked = My.Settings.HMapSK_QuickDrawAutoPAN
        CHK_QuckDrawSichtfeldlinien.Checked = My.Settings.HMapSK_SichtFeldDrawOnline
        CHK_QuckDrawSichtfeldschraffur.Checked = My.Settings.HMapSK_SichtFeldDrawOnline_Hatch
        CHK_AnfahrtSichtDraw.Checked = My.Settings.HMapSK_SichtAnfahrtDrawOnline
    End Sub

    Public Sub myFinalize()
        ' Detaches the grid so it no longer references the project's info object.
        PG_HMapSKMain.SelectedObject = Nothing
    End Sub

    Public Sub updateFromHMapSkProj_PropertyGrid(ByVal HMapSkProj As HMapSkProject)
        If HMapSkProj Is Nothing Then
            PG_HMapSKMain.SelectedObject = Nothing
        Else
            ' The grid edits pProjGlobalInfo directly, not the project object itself.
            PG_HMapSKMain.SelectedObject = HMapSkProj.pProjGlobalInfo
        End If
    End Sub

    Public Sub updateFromHMapSkProj_Alignment(ByVal HMapSkProj As HMapSkProject)
        ' Without a valid alignment, the position fields are blanked and the scroll bar is
        ' disabled, so no quick-draw position can be chosen.
        If HMapSkProj Is Nothing OrElse Not HMapSkProj.Alignment_isValid _
            Then
            '--- enables
            TXT_FzgPosStart.Text = ""
            TXT_FzgPosEnd.Text = ""
            L_FzgPosStart.Text = ""
            L_FzgPosEnd.Text = ""
            HScroll_QuickDraw.Enabled = False
        Else
            Dim LengthMax As Double = HMapSkProj.Alignment_getCurrent.Length
            Dim SegDist As Double = HMapSkProj.pProjGlobalInfo.AchseSegDist
            ' Positions index segments between alignment points: n points give n-1 segments,
            ' indexed 0 to n-2. For example, 11 points give PosMax 9.
            Dim PosMax As Integer = (HMapSkProj.Alignment_getCurrent.getAlignmentPoints(Nothing).Count - 2)
            TXT_FzgPosStart.Text = "0"
            TXT_FzgPosEnd.Text = PosMax.ToString
            L_FzgPosStart.Text = "0"
            L_FzgPosEnd.Text = PosMax.ToString

            '--- Scroller
            Dim myScrollBarIncrement As Integer = CInt((HScroll_QuickDraw.Maximum + 1) / 10.0)
            HScroll_QuickDraw.Minimum = 0
            ' WinForms lets the user reach only Maximum - LargeChange + 1. Adding the increment
            ' minus one makes the thumb stop exactly at PosMax: with PosMax 9 and increment 10,
            ' Maximum is 18 and the top value is 18 - 10 + 1 = 9.
            HScroll_QuickDraw.Maximum = PosMax + myScrollBarIncrement - 1
            HScroll_QuickDraw.LargeChange = myScrollBarIncrement
            HScroll_QuickDraw.Enabled = True
        End If
    End Sub

    Public Sub clearFzgTree()

        TREE_FzgStruktur.Nodes.Clear()

    End Sub

    ''' <summary>
    ''' Records the last message ID before the command runs and shows only the messages added after
    ''' it. The three buttons that follow use the same pattern.
    ''' </summary>
    Private Sub CMD_HMapSK_ProjBlockCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_HMapSK_ProjBlockCreate.Click
        Dim myMsgIDLast As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        AppLoad.AppCommands.HMapSK_ProjInfoBlockInsert()

        If myMsgIDLast < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(myMsgIDLast, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    Private Sub CMD_HMapSK_ProjBlockSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_HMapSK_ProjBlockSelect.Click
        Dim myMsgIDLast As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        AppLoad.AppCommands.HMapSK_ProjInfoBlockSelect()

        If myMsgIDLast < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(myMsgIDLast, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        End If

    End Sub

    Private Sub CMD_HMapSK_ProjBlock_SetAchseVerweis_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_HMapSK_ProjBlock_SetAchseVerweis.Click
        Dim myMsgIDLast As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        AppLoad.AppCommands.HMapSK_ProjInfoSetAchseVerweis()

        If myMsgIDLast < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(myMsgIDLast, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    Private Sub CMD_HMapSK_ProjBlock_SetFzgVerweis_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_HMapSK_ProjBlock_SetFzgVerweis.Click
        Dim myMsgIDLast As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        AppLoad.AppCommands.HMapSK_ProjInfoSetFzgVerweis()

        If myMsgIDLast < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(myMsgIDLast, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' These drawing buttons call their command directly and do not collect or show messages.
    ''' </summary>
    Private Sub CMD_FzgDrawSingle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_FzgDrawSingle.Click
        AppLoad.AppCommands.HMapSK_FzgDraw()
    End Sub

    Private Sub CMD_FzgDrawSingle_HatchOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_FzgDrawSingle_HatchOnly.Click
        AppLoad.AppCommands.HMapSK_FzgDrawHatchOnly()
    End Sub

    Private Sub CMD_FzgDrawSingle_RegionOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_FzgDrawSingle_RegionOnly.Click
        AppLoad.AppCommands.HMapSK_FzgDrawRegionOnly()
    End Sub

    Private Sub CMD_FzgDrawSingle_LWUeberSchreitungen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_FzgDrawSingle_LWUeberSchreitungen.Click
        AppLoad.AppCommands.HMapSK_FzgDrawLWUeberSchreitungen()
    End Sub

    Private Sub CMD_FzgSichtfeldDraw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_FzgSichtfeldDraw.Click
        AppLoad.AppCommands.HMapSK_SichtfeldDraw()
    End Sub

    Private Sub CMD_FzgSichtfeldErase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_FzgSichtfeldErase.Click
        AppLoad.AppCommands.HMapSK_SichtfeldErase()
    End Sub


    Private Sub CMD_FzgDraw_QuickDrawClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_FzgDraw_QuickDrawClear.Click
        AppLoad.AppCommands.HMapSK_QuickDrawClear()
    End Sub

    ''' <summary>
    ''' Only persists auto-pan. Unlike the other check boxes, it does not trigger a project update.
    ''' </summary>
    Private Sub CHK_FzgDraw_AutoPAN(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CHK_FzgDraw_QuickDraw_HoldCenter.CheckStateChanged
        My.Settings.HMapSK_QuickDrawAutoPAN = CHK_FzgDraw_QuickDraw_HoldCenter.Checked
    End Sub

    Private Sub CMD_HMapSKQD_fixQDObject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_HMapSKQD_fixQDObject.Click
        AppLoad.AppCommands.HMapSK_QuickDrawFixObjects()
    End Sub

    ''' <summary>
    ''' Reads and writes the field on the instance held in AppLoad.HMapSkMainUI, not on the caller's
    ''' instance, so that instance must exist first.
    ''' </summary>
    Public Shared Property LastDistOnPoly() As Double
        Get
            Return AppLoad.HMapSkMainUI.pLastQDDistOnPoly
        End Get
        Set(ByVal value As Double)
            AppLoad.HMapSkMainUI.pLastQDDistOnPoly = value
        End Set
    End Property
    Private pLastQDDistOnPoly As Double = 0

    ''' <summary>
    ''' Starts at -1 so that the first scroll event never matches a real position.
    ''' </summary>
    Friend pScrollPrevPosition As Integer = -1
    Friend Sub HScroll_QuickDraw_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles HScroll_QuickDraw.Scroll
        ' Scroll fires repeatedly with the same value, for example at EndScroll. Skipping repeats
        ' avoids redundant project updates.
        If pScrollPrevPosition = e.NewValue Then
            Debug.Print("")
        Else
            ' With no project, the previous position is left unchanged, so the same value is
            ' handled again once a project exists.
            If HMapSkProject.HMapSkProjectCurrentShared Is Nothing Then
                'OK
            Else
                pScrollPrevPosition = e.NewValue
                ' Converts the segment index to a distance: NewValue 7 with AchseSegDist 2.5 gives
                ' 17.5.
                pLastQDDistOnPoly = e.NewValue * HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist
                TXT_FzgPosStart.Text = e.NewValue.ToString
                TXT_FzgPosEnd.Text = e.NewValue.ToString

                '--- verschieben
                HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_QDFZG()
                HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()
            End If
        End If
    End Sub

    Private Sub TXT_FzgPosStart_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TXT_FzgPosStart.KeyPress, TXT_FzgPosEnd.KeyPress, TXT_FzgPosStepSize.KeyPress
        ' Allows only digits and backspace (ChrW(8)). Any other key is replaced by character 0 so
        ' the text box does not insert it.
        Const Zahlencode As String = "0123456789" & ChrW(8)
        If Not Zahlencode.IndexOf(e.KeyChar) < 0 Then
        Else
            e.KeyChar = ChrW(0)
        End If
    End Sub

    ''' <summary>
    ''' While true, the AfterCheck events raised by cascading a parent's state to its children skip
    ''' both the cascade and the recalculation. The point list is therefore rebuilt once, after all
    ''' children are set.
    ''' </summary>
    Private pRecursiveNodeCeckHandlingActive As Boolean = False
    ''' <summary>
    ''' Lets other code fill or check tree nodes without each change rewriting the project's point
    ''' list.
    ''' </summary>
    Friend pRecalcNodesFromFzgActive As Boolean = False
    Private Sub TREE_FzgStruktur_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TREE_FzgStruktur.AfterCheck
        If pRecalcNodesFromFzgActive Then Exit Sub
        ' Only a node with children cascades, and each child is changed only when its state
        ' differs, which avoids extra events.
        If Not pRecursiveNodeCeckHandlingActive _
            AndAlso e.Node.Nodes.Count > 0 Then
            pRecursiveNodeCeckHandlingActive = True
            For Each locNODE As TreeNode In e.Node.Nodes
                If Not locNODE.Checked = e.Node.Checked Then
                    locNODE.Checked = e.Node.Checked
                End If
            Next
            pRecursiveNodeCeckHandlingActive = False
        End If
        ' Reached once after a parent cascade, or directly when a leaf node is clicked.
        If Not pRecursiveNodeCeckHandlingActive Then
            Dim locPktStr As String = recalcFzgPktList()
            ' Comparing strings skips the flag setting and updateProjectMain when the checked set
            ' has not actually changed.
            If Not HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.getFzgPointsToDrawCurves = locPktStr Then
                HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.setFzgPointsToDrawCurves(locPktStr)
                HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_FZG()
                HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_CURVES()
                HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()
            Else
                'OK
            End If
        End If
    End Sub

    ''' <summary>
    ''' Visits exactly two levels: top-level nodes without children are ignored, and deeper levels
    ''' are never read. Checked children with Tags "3" and "7" give ";3;7;", and no checked child
    ''' gives "". A checked child must have a non-Nothing Tag, or ToString throws.
    ''' </summary>
    Friend Function recalcFzgPktList() As String
        Dim erg As String = ""
        Dim tmpStr As String = ""

        If Not (TREE_FzgStruktur.Nodes Is Nothing) AndAlso
            TREE_FzgStruktur.Nodes.Count > 0 Then

            For Each locNODE As TreeNode In TREE_FzgStruktur.Nodes
                If Not (locNODE.Nodes Is Nothing) AndAlso
                    locNODE.Nodes.Count > 0 Then

                    For Each locNODE_INNER As TreeNode In locNODE.Nodes
                        If Not locNODE_INNER.Checked Then
                            'ignore
                        Else
                            tmpStr = tmpStr & ";" & locNODE_INNER.Tag.ToString
                        End If
                    Next
                Else
                    'simpler Node
                End If
            Next
        Else
            'No Entries
        End If

        ' The closing ";" is added only when something was collected, so every ID is framed by
        ' semicolons on both sides.
        If tmpStr.Length > 0 Then
            erg = tmpStr & ";"
        End If

        Return erg
    End Function

    Private Sub CMD_ShowErrMsgs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_ShowErrMsgs.Click
        ' Starting from ID 0 shows every stored message, not only recent ones.
        TORTERIOTools.TORTERIOMessaging.MessagesShow(0L, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
    End Sub

    ''' <summary>
    ''' The form is shown for the current shared project and the result of myShow is ignored.
    ''' Finally disposes the form even when myShow throws.
    ''' </summary>
    Private Sub CMD_TestDrive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_TestDrive.Click
        Dim fld_DrivePerKey As F_DrivePerKey = Nothing
        Try
            fld_DrivePerKey = New F_DrivePerKey()
            If fld_DrivePerKey.myShow(HMapSkProject.HMapSkProjectCurrentShared) Then
            Else
            End If
        Catch ex As Exception
        Finally
            If Not fld_DrivePerKey Is Nothing Then
                If Not fld_DrivePerKey.IsDisposed Then fld_DrivePerKey.Dispose()
                fld_DrivePerKey = Nothing
            End If

        End Try
    End Sub

    Private Sub CMD_TestDriveReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_TestDriveReset.Click
        ' Any message added below, whether for a missing project or a caught exception, is
        ' detected against this ID and shown after the Try block.
        Dim myMsgIDLast As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        Try
            If HMapSkProject.HMapSkProjectCurrentShared Is Nothing Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Projekt aktiv, um Lenkungsinformationen zurückzusetzen",
                                                  Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                ' Clears the steering data and flags the project block, alignment and diagrams for
                ' update. Quick-draw is marked done rather than needed before updateProjectMain
                ' runs.
                HMapSkProject.HMapSkProjectCurrentShared.resetLWx()
                HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_PROJBLOCK()
                HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_ALIGNMENT()
                HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_DIAGRAMS()
                HMapSkProject.HMapSkProjectCurrentShared.setUpdateDone_QDFZG()
                HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zurücksetzen der Lenkungsinformationen aufgetreten",
                                              Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        If TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > myMsgIDLast Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(myMsgIDLast, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        End If

    End Sub

    Private Sub CHK_QuckDrawSichtfeldlinien_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CHK_QuckDrawSichtfeldlinien.CheckedChanged
        ' The setting is saved before the project check, so the preference persists even when no
        ' project is open.
        My.Settings.HMapSK_SichtFeldDrawOnline = CHK_QuckDrawSichtfeldlinien.Checked
        If HMapSkProject.HMapSkProjectCurrentShared Is Nothing Then Exit Sub
        HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_QDFZG()
        HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()
    End Sub

    Private Sub CHK_QuckDrawSichtfeldschraffur_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CHK_QuckDrawSichtfeldschraffur.CheckedChanged
        My.Settings.HMapSK_SichtFeldDrawOnline_Hatch = CHK_QuckDrawSichtfeldschraffur.Checked
        If HMapSkProject.HMapSkProjectCurrentShared Is Nothing Then Exit Sub
        HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_QDFZG()
        HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()
    End Sub

    Private Sub CHK_AnfahrtSichtDraw_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CHK_AnfahrtSichtDraw.CheckedChanged
        My.Settings.HMapSK_SichtAnfahrtDrawOnline = CHK_AnfahrtSichtDraw.Checked
        If HMapSkProject.HMapSkProjectCurrentShared Is Nothing Then Exit Sub
        HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_QDFZG()
        HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()
    End Sub

    Private Sub CHK_ShowAngleOnWheels_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CHK_ShowAngleOnWheels.CheckedChanged
        ' Persists the wheel-angle text option and, like the sight-field boxes, refreshes the
        ' quick-draw vehicle when a project exists.
        My.Settings.HMapSK_FzgDrawAngleAsText = CHK_ShowAngleOnWheels.Checked
        If HMapSkProject.HMapSkProjectCurrentShared Is Nothing Then Exit Sub
        HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_QDFZG()
        HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()
    End Sub

End Class
