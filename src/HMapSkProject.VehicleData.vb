' Turns the vehicle block references of the current project into two tables, one row list of
' vehicle entries and one grid of vehicle points, and keeps per-step steering corrections in sync
' with a per-distance list stored on the alignment. getFzgInfosToArrays does the table building:
' it numbers each block through its FZGNR attribute, fills the vehicle tree in the main UI, and
' publishes the results to Fzg and FP together with the tow-point indices LpFzg and LpNr.
' getFirstPosition, getLw, getFzgLwMinMax and getFzgLzMinMax read those published tables, so they
' depend on that build having run. Steering corrections live per step in FzSp.LwKorr and as
' distance entries in LWxInfoMeter. getLWxInfoPos_ToMeter converts the steps into entries,
' setLWxInfoToArray converts them back, and readLWxInfo appends entries loaded from the
' alignment's extension dictionary.
Imports System.Math
Imports TORTERIO.HMapSkNET.TORTERIOAcTools2
Imports TORTERIOAcTools2.DB_Ent
Imports TORTERIOAcTools2.Layers
Imports TORTERIO.HMapSkNET.TORTERIOAcTools2.Blocks
Imports TORTERIOEntFilter
Imports TORTERIOAcTools2.DB_Achsen
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.HMapSkNET.HMapSkTools

Partial Public Class HMapSkProject

    ''' <summary>
    ''' Attribute tag that receives the array index assigned to each vehicle block, so the drawing
    ''' shows the same numbering as aTFzg.
    ''' </summary>
    Friend Const BlockAttName_FzgNr As String = "FZGNR"


#Region "Properties"


    ' Spurinformationen

    ' TSpFzg: Port3 von FZG24T

    ' Daten des Fahrzeuges
    ' TFzg: Port3 von FZG24T
    ' TFzgPkt: Port3 von FZG24T

    ' nur interne use:
    ' Fahrzeuge aus Zeichnung

#End Region ' "Properties"


    ''' <summary>
    ''' get all information for projected vehicles
    ''' </summary>
    ''' <returns></returns>
    Public Function getFzgInfosToArrays(TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction) As Boolean
        ' Result becomes True only once at least one vehicle has been converted, or when the
        ' cached list still matches and nothing is rebuilt.
        Dim Result As Boolean = False
        Dim fillTree As Boolean = False

        Dim errOccured As Boolean = False

        ' The rebuild is skipped when the cached list and the current list have the same count and
        ' every entry reports isEqual. Entries are looked up by the keys 1 to Count of the
        ' SortedList, not by position.
        Dim FzgList_equal As Boolean = False
        If Not pFzgListCached Is Nothing Then
            If Not HMapSkProjectCurrentShared Is Nothing Then
                If HMapSkProjectCurrentShared.FzgList_isValid Then
                    Dim NewFzgList As SortedList(Of Integer, HMapSkTools.FzgTools.cFZG) = HMapSkProjectCurrentShared.FzgList_getCurrent

                    If pFzgListCached.Count = NewFzgList.Count Then
                        FzgList_equal = True
                        For i = 1 To pFzgListCached.Count
                            Dim FC1 As HMapSkTools.FzgTools.cFZG = pFzgListCached.Item(i)
                            Dim FC2 As HMapSkTools.FzgTools.cFZG = NewFzgList.Item(i)
                            If Not FC1.isEqual(FC2) Then
                                FzgList_equal = False
                                Exit For
                            End If
                        Next
                    End If

                End If
            End If
        End If
        ' On any difference the cache is dropped and the tree is cleared, so both tables and the
        ' tree are rebuilt from scratch.
        If FzgList_equal = False Then
            Dim TREE_FzgStruktur As System.Windows.Forms.TreeView = AppLoad.HMapSkMainUI.TREE_FzgStruktur
            pFzgListCached = Nothing
            TREE_FzgStruktur.Nodes.Clear()


            ' The tree has just been cleared, so it is refilled here, and the UI flag stays set
            ' until the build finishes further down.
            fillTree = (TREE_FzgStruktur.Nodes.Count = 0)
            If fillTree Then
                AppLoad.HMapSkMainUI.pRecalcNodesFromFzgActive = True
            End If


            ' Both tables start empty. aTFzg_c is the last used index minus one, so the first
            ' vehicle lands in slot 1 and slot 0 is never filled.
            ReDim aTFzg(-1)
            ReDim aTFzgPkt(-1, -1)
            aTFzg_c = -1
            LPCount = 0

            If Not HMapSkProjectCurrentShared Is Nothing Then
                If HMapSkProjectCurrentShared.FzgList_isValid Then
                    Dim lFzgInfos As IList(Of FzgTools.cFZG) = HMapSkProjectCurrentShared.FzgList_getCurrent.Values

                    Dim vi As Integer = 0

                    For Each FzgInfo As FzgTools.cFZG In lFzgInfos
                        ' Every vehicle definition is tied to a block reference in the drawing.
                        ' Its attributes and handle supply the identifying data for the row.
                        Dim br As BlockReference = TrAct.GetObject(FzgInfo.ObjID, OpenMode.ForRead)
                        aTFzg_c += 1
                        ReDim Preserve aTFzg(aTFzg_c + 1)
                        aTFzg(aTFzg_c + 1).Nr = aTFzg_c + 1

                        ' Writes the new row number into the block so the drawing matches the
                        ' array. It is overwritten below if extra rows are added for the same
                        ' block.
                        BlockRefSetAttValue(TrAct, br.AttributeCollection, BlockAttName_FzgNr, aTFzg(aTFzg_c + 1).Nr.ToString)

                        aTFzg(aTFzg_c + 1).Bez = BlockRefGetAttValue(TrAct, br.AttributeCollection, "FZGBEZ")
                        aTFzg(aTFzg_c + 1).BlName = getBlockName(TrAct, br, False)
                        aTFzg(aTFzg_c + 1).DrawOrder = aTFzg_c
                        ' The hex handle links the row back to its block. Rows that share a handle
                        ' belong to the same physical block, which the swap test below relies on.
                        aTFzg(aTFzg_c + 1).AcadHandle = Hex(br.Handle.Value)

                        aTFzg(aTFzg_c + 1).FzgDef = FzgInfo
                        Dim FzgHasWx As Boolean = False

                        Dim PM As FzgTools.cPM

                        ' A tow-point definition turns the current row into a steered part. Its
                        ' label carries the steering limit and a second limit separated by "/".
                        ' For example, "<30/45>" gives LwMax 30 and LzMax 45, and commas are
                        ' accepted as decimal separators.
                        PM = FzgInfo.PMBlDefLP
                        If Not PM Is Nothing Then
                            aTFzg(aTFzg_c + 1).Dl = PM.X
                            aTFzg(aTFzg_c + 1).Lw = "RE"
                            aTFzg(aTFzg_c + 1).LwMax = Val(TORTERIOString.TORTERIO_StringPart(PM.Bez.Replace("<", ""), 0, "/").Replace(",", "."))
                            aTFzg(aTFzg_c + 1).LzMax = Val(TORTERIOString.TORTERIO_StringPart(PM.Bez.Replace(">", ""), 1, "/").Replace(",", "."))

                            ' DRi names the next row, for example "FZ3" when the current row is 2.
                            aTFzg(aTFzg_c + 1).DRi = "FZ" & (aTFzg_c + 1 + 1).ToString
                            ' The limit is stored in degrees in the row, but AppLoad receives it
                            ' in radians under a running index vi. For example, 30 becomes about
                            ' 0.5236.
                            AppLoad.setLwMax(vi, aTFzg(aTFzg_c + 1).LwMax / 180 * PI)
                            vi += 1
                            FzgHasWx = True
                            '19.01.08 extra Position für Zugpunkte
                            aTFzg_c += 1
                            ReDim Preserve aTFzg(aTFzg_c + 1)
                            aTFzg(aTFzg_c + 1).Nr = aTFzg_c + 1

                            BlockRefSetAttValue(TrAct, br.AttributeCollection, BlockAttName_FzgNr, aTFzg(aTFzg_c + 1).Nr.ToString)

                            aTFzg(aTFzg_c + 1).Bez = aTFzg(aTFzg_c).Bez
                            aTFzg(aTFzg_c + 1).BlName = aTFzg(aTFzg_c).BlName
                            aTFzg(aTFzg_c + 1).DrawOrder = aTFzg_c
                            aTFzg(aTFzg_c + 1).AcadHandle = Hex(br.Handle.Value)

                            aTFzg(aTFzg_c + 1).FzgDef = FzgInfo
                            ' LPCount counts every steering point found across all vehicles.
                            ' getLWxInfoPos_ToMeter only writes entries when it exceeds 1.
                            LPCount += 1
                        End If

                        ' Points LP1 to LP9 do not add rows. Each one found overwrites the
                        ' steering data of the current last row, so the highest numbered LP
                        ' present wins, but each still advances vi and LPCount.
                        For i = 1 To 9
                            PM = FzgInfo.getPMBlDef_byID("LP" & i.ToString)
                            If Not PM Is Nothing Then
                                aTFzg(aTFzg_c + 1).Dl = PM.X
                                aTFzg(aTFzg_c + 1).Lw = "RE"
                                aTFzg(aTFzg_c + 1).LwMax = Val(TORTERIOString.TORTERIO_StringPart(PM.Bez.Replace("<", ""), 0, "/").Replace(",", "."))
                                aTFzg(aTFzg_c + 1).LzMax = Val(TORTERIOString.TORTERIO_StringPart(PM.Bez.Replace(">", ""), 1, "/").Replace(",", "."))

                                aTFzg(aTFzg_c + 1).DRi = "FZ" & (aTFzg_c + 1 + 1).ToString
                                aTFzg(aTFzg_c + 1).FzgDef = FzgInfo

                                AppLoad.setLwMax(vi, aTFzg(aTFzg_c + 1).LwMax / 180 * PI)
                                vi += 1
                                FzgHasWx = True
                                LPCount += 1
                            End If
                        Next


                        ' An AP point gives the row its Dl and a Lw label taken from the point
                        ' label with the angle brackets removed. It also zeroes both limits and
                        ' points DRi back to "RE".
                        PM = FzgInfo.PMBlDefAP
                        If Not PM Is Nothing Then
                            aTFzg(aTFzg_c + 1).Dl = PM.X
                            aTFzg(aTFzg_c + 1).Lw = PM.Bez.Replace("<", "").Replace(">", "").Trim
                            aTFzg(aTFzg_c + 1).LwMax = 0.0
                            aTFzg(aTFzg_c + 1).LzMax = 0.0
                            aTFzg(aTFzg_c + 1).DRi = "RE"
                        End If

                        If FzgHasWx Then
                            ' If the last two rows come from the same block and the AP row lies
                            ' before the LP row (smaller Dl), the two rows are swapped. Their Nr
                            ' and DrawOrder are then renumbered to match their new slots.
                            If FzgInfo.PMBlDefAP IsNot Nothing AndAlso aTFzg(aTFzg_c + 1).AcadHandle = aTFzg(1 + aTFzg_c - 1).AcadHandle AndAlso aTFzg(aTFzg_c + 1).Dl < aTFzg(1 + aTFzg_c - 1).Dl Then
                                'Position ändern
                                Dim swapFzg As TFzg
                                swapFzg = aTFzg(aTFzg_c)
                                aTFzg(aTFzg_c + 1 - 1) = aTFzg(aTFzg_c + 1)
                                aTFzg(aTFzg_c + 1) = swapFzg

                                aTFzg(aTFzg_c + 1 - 1).Nr = aTFzg_c
                                aTFzg(aTFzg_c + 1).Nr = aTFzg_c + 1

                                aTFzg(aTFzg_c + 1 - 1).DrawOrder = aTFzg_c
                                aTFzg(aTFzg_c + 1).DrawOrder = aTFzg_c + 1

                                ' After the swap the last row gets Dl 1.0 and refers to the row
                                ' before it in DRi.
                                aTFzg(aTFzg_c + 1).Dl = 1.0
                                aTFzg(aTFzg_c + 1).DRi = "FZ" & (aTFzg_c).ToString
                            Else
                                ' Without a swap, a zero Dl on the previous row is replaced by
                                ' 1.0.
                                If aTFzg(aTFzg_c + 1 - 1).Dl = 0.0 Then aTFzg(aTFzg_c + 1 - 1).Dl = 1.0
                            End If
                            ' The block ends up labelled with the index of its last row, not its
                            ' first.
                            BlockRefSetAttValue(TrAct, br.AttributeCollection, BlockAttName_FzgNr, (aTFzg_c + 1).ToString)
                        End If

                        Result = True
                    Next

                End If
            End If

            aTFzgPkt_max = 0
            ' Point grid layout per row: slot 0 holds the tow point, slot 1 the AH point, slots 2
            ' to 99 the numbered body points (ID n goes to slot n+1), slot 100 a fixed BP origin,
            ' and slots 101 up to 150 the remaining BP points in definition order.
            ReDim aTFzgPkt(aTFzg_c + 1, 150)
            For FzgNr = 1 To aTFzg.GetUpperBound(0)
                Dim FzgInfo As FzgTools.cFZG = aTFzg(FzgNr).FzgDef

                Dim PM As FzgTools.cPM

                PM = FzgInfo.PMBlDefAH
                If Not PM Is Nothing Then

                    ' The first row always gets an AH offset of 1 instead of the point's X value.
                    If FzgNr = 1 Then
                        aTFzgPkt(FzgNr, 1).Lvv = 1
                    Else
                        aTFzgPkt(FzgNr, 1).Lvv = PM.X
                    End If
                    aTFzgPkt(FzgNr, 1).Br = PM.Y


                    aTFzgPkt(FzgNr, 1).Bez = PM.Bez
                    aTFzgPkt(FzgNr, 1).Typ = PM.ID

                End If

                ' Row 1 is skipped for BP points, body points and tree nodes. Only rows from 2 on
                ' get slot 100 and its followers. aTFzgPkt_max records the highest BP slot used.
                If FzgNr > 1 Then
                    aTFzgPkt_c = 100
                    aTFzgPkt(FzgNr, aTFzgPkt_c).Typ = "BP"
                    aTFzgPkt(FzgNr, aTFzgPkt_c).Bez = "BPK"
                    aTFzgPkt(FzgNr, aTFzgPkt_c).Br = 0.0
                    aTFzgPkt(FzgNr, aTFzgPkt_c).Lvv = 0.0

                    For Each mPM As FzgTools.cPM In FzgInfo.PMsDef
                        If mPM.ID.StartsWith("BP") Then
                            aTFzgPkt_c += 1
                            If aTFzgPkt_max < aTFzgPkt_c Then aTFzgPkt_max = aTFzgPkt_c
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Typ = UCase(Trim(mPM.ID))
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Bez = UCase(Trim(mPM.Bez))
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Br = mPM.Y
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Lvv = mPM.X
                        End If
                    Next
                End If
                Dim t_Node As System.Windows.Forms.TreeNode = Nothing
                ' Each row from 2 on gets a tree node tagged with its row number. Its body points
                ' become child nodes tagged "row,slot", for example "2,5".
                If FzgNr > 1 Then
                    aTFzgPkt_c = 1
                    If fillTree Then
                        If FzgNr > 1 Then
                            t_Node = TREE_FzgStruktur.Nodes.Add(aTFzg(FzgNr).Bez)
                            t_Node.Tag = FzgNr.ToString
                        Else
                            t_Node = Nothing
                        End If
                    End If
                    For Each mPM As FzgTools.cPM In FzgInfo.PMsDef
                        If isNumericAN01(mPM.ID) Then

                            ' A numeric ID selects the slot directly. For example, ID "4" goes to
                            ' slot 5. A slot above 99 would reach the BP range, so the build is
                            ' aborted with a message and the error flag is set.
                            aTFzgPkt_c = 1 + CInt(Trim(mPM.ID))
                            If aTFzgPkt_c > 99 Then
                                TORTERIOMessaging.MessageAdd2("Zu hohe Karosseriepunktnummer (>89)", Nothing, TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                                errOccured = True
                                Exit For
                            End If
                            ' Typ is the layer-name part after the last underscore, in upper case.
                            ' For example, layer "FZG_RAD" gives "RAD".
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Typ = UCase(Trim(Mid(mPM.Layer, InStrRev(mPM.Layer, "_") + 1)))
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Bez = UCase(Trim(mPM.Bez))
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Br = mPM.Y
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Lvv = mPM.X

                            ' The ID is cleared on the shared point definition itself, so a later
                            ' pass over the same object no longer finds it numeric.
                            mPM.ID = ""
                            If fillTree Then
                                Dim TestSubNode As System.Windows.Forms.TreeNode
                                TestSubNode = t_Node.Nodes.Add(aTFzgPkt(FzgNr, aTFzgPkt_c).Bez)
                                TestSubNode.Tag = FzgNr.ToString & "," & aTFzgPkt_c.ToString
                                ' A child is pre-checked when the project's saved list contains
                                ' its tag wrapped in semicolons, for example ";2,5;".
                                If HMapSkProjectCurrentShared.pProjGlobalInfo.getFzgPointsToDrawCurves.IndexOf(";" & TestSubNode.Tag.ToString & ";") >= 0 Then
                                    TestSubNode.Checked = True
                                    TestSubNode.EnsureVisible()
                                End If
                                ' The vehicle node is checked as soon as every child added so far
                                ' is checked, so it ends checked only if the last child leaves all
                                ' of them checked.
                                Dim allFzgPointsChecked As Boolean = True
                                For Each TestFzgPntNode As System.Windows.Forms.TreeNode In t_Node.Nodes
                                    If Not TestFzgPntNode.Checked Then
                                        allFzgPointsChecked = False
                                        Exit For
                                    End If
                                Next
                                If allFzgPointsChecked Then
                                    t_Node.Checked = True
                                End If

                            End If

                        End If
                    Next
                End If

                If errOccured Then
                    Exit For
                End If
            Next

            If fillTree Then
                ' The point selection read back from the refreshed tree is stored in the project
                ' info.
                HMapSkProjectCurrentShared.pProjGlobalInfo.setFzgPointsToDrawCurves(AppLoad.HMapSkMainUI.recalcFzgPktList)
            End If

            Dim tFzgNr As Integer = HMapSkProjectCurrentShared.pProjGlobalInfo.ZugPktFzgNr
            ' A tow-point row set in the project is used only if it names an existing row (1 to
            ' upper bound). Otherwise the tow point falls back to slot 0 of row 1 at offset 1 and
            ' width 0.
            If tFzgNr >= aTFzg.GetLowerBound(0) + 1 AndAlso tFzgNr <= aTFzg.GetUpperBound(0) Then

                aTFzgPkt(tFzgNr, 0).Lvv = HMapSkProjectCurrentShared.pProjGlobalInfo.ZugPktLaenge
                aTFzgPkt(tFzgNr, 0).Br = HMapSkProjectCurrentShared.pProjGlobalInfo.ZugPktBreite
                aTFzgPkt(tFzgNr, 0).Typ = "LP"
                LpFzg = tFzgNr
                LpNr = 0

            Else
                'Zugpunkt auf anfangspunkt 1. fahrzeug setzen
                If aTFzgPkt.GetUpperBound(0) >= 1 Then
                    aTFzgPkt(1, 0).Lvv = 1
                    aTFzgPkt(1, 0).Br = 0.0
                    aTFzgPkt(1, 0).Typ = "LP"
                End If

                LpFzg = 1
                LpNr = 0
            End If

            ' Only an error-free build is cached and published to Fzg and FP. After an error both
            ' are emptied, so later readers see no vehicles.
            If errOccured = False Then
                pFzgListCached = HMapSkProjectCurrentShared.FzgList_getCurrent
                Fzg = aTFzg
                FP = aTFzgPkt
            Else
                aTFzg_c = -1
                ReDim Fzg(-1)
                ReDim FP(-1, -1)
            End If

            If fillTree Then
                AppLoad.HMapSkMainUI.pRecalcNodesFromFzgActive = False
            End If

        Else
            ' Unchanged vehicle list: the published tables from the previous build remain in use.
            Result = True
        End If
        Return Result
    End Function

    ''' <summary>
    ''' checks if given string can be parsed as number.
    ''' acceptted Charachters: "1234567890,." and leading/tailing Whitespace
    ''' </summary>
    ''' <param name="Str"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function isNumericAN01(ByVal Str As String) As Boolean
        ' The check is character-based only. It accepts signs, digits, commas and dots in any
        ' order after trimming, so "12" passes and "LP1" fails. Nothing or whitespace returns
        ' False.
        Dim Result As Boolean = False
        Dim Charstring = "-1234567890,."
        If Not String.IsNullOrEmpty(Str) AndAlso Str.Trim.Length > 0 Then
            Dim tStr = Str.Trim
            Result = True
            For i = 1 To tStr.Length
                If Not Charstring.Contains(Mid(tStr, i, 1)) Then
                    Result = False
                    Exit For
                End If
            Next

        End If
        Return Result
    End Function


    ''' <summary>
    ''' Fills LwKorr for every vehicle and step from the per-distance list, optionally reloading it
    ''' from the alignment first. When the list is empty, all corrections are set to 0.0. Returns
    ''' False only when an exception is caught.
    ''' </summary>
    Private Function setLWxInfoToArray(ByVal FzSp(,) As HMapSkProject.TSpFzg, readInfoFromAchsEnt As Boolean) As Boolean
        Dim Result As Boolean = True

        Try
            If readInfoFromAchsEnt Then
                readLWxInfo()
            End If
            If Not LWxInfoMeter Is Nothing AndAlso Not LWxInfoMeter.GetUpperBound(0) < 0 Then
                For i = 1 To FzSp.GetUpperBound(1)
                    ' Step i covers the track up to i times the segment distance. Each vehicle
                    ' takes the value of the last matching entry, in list order, whose distance is
                    ' not beyond that limit or beyond the track end. For example, with a segment
                    ' distance of 0.5 and entries at 1.0 (0.1) and 2.5 (0.2), step 3 gets 0.1 and
                    ' step 5 gets 0.2.
                    Dim nextUpperBroundPos As Double = i * HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist

                    For Fzgnr = 1 To FzSp.GetUpperBound(0)
                        Dim LastPos As Double = 0.0
                        Dim CurLw As Double = 0.0

                        For Each lwx As LWxInfo In LWxInfoMeter
                            If lwx.LWID = Fzgnr Then
                                If lwx.Dist <= FzSp.GetUpperBound(1) * HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist AndAlso lwx.Dist <= nextUpperBroundPos Then
                                    LastPos = lwx.Dist
                                    CurLw = lwx.LW
                                End If
                            End If
                        Next

                        FzSp(Fzgnr, i).LwKorr = CurLw
                    Next
                Next
            Else
                'Kein Lw-Wechesel abgefragt, LwKorr auf 0.0 setzen:
                For i = 1 To FzSp.GetUpperBound(1)
                    For Fzgnr = 1 To FzSp.GetUpperBound(0)
                        FzSp(Fzgnr, i).LwKorr = 0.0
                    Next
                Next
            End If
        Catch ex As Exception
            Debug.Print("Err getLWxInfoMeter_ToPositions")
            Result = False
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Appends the stored entries to LWxInfoMeter without clearing it first. The data is read as
    ''' triples of vehicle ID, distance and angle from the Xrecord under XDicKey in the current
    ''' alignment curve's extension dictionary.
    ''' </summary>
    Private Function readLWxInfo() As Boolean
        Dim Result As Boolean = True
        Dim TrAct As Transaction = Nothing
        Try
            Dim id As ObjectId = HMapSkProjectCurrentShared.Alignment_getCurrent.ObjID
            ' A private transaction is started and disposed in Finally without a commit, since
            ' nothing is written.
            TrAct = id.Database.TransactionManager.StartTransaction()
            Dim actEnt As Curve = TrAct.GetObject(id, OpenMode.ForRead)
            If actEnt.ExtensionDictionary.IsValid Then
                Dim edID As ObjectId = actEnt.ExtensionDictionary

                Dim edDic As DBDictionary = TrAct.GetObject(edID, OpenMode.ForRead)

                If edDic.Contains(XDicKey) Then
                    Dim prevXRec As Xrecord = TrAct.GetObject(edDic.GetAt(XDicKey), OpenMode.ForRead)
                    Dim pData As TypedValue() = prevXRec.Data.AsArray


                    ' At least two values must be present before triples are read.
                    If Not pData Is Nothing AndAlso Not pData.GetUpperBound(0) < 1 Then
                        Dim c As Integer = -1
                        For i = 0 To pData.GetUpperBound(0) Step 3
                            Dim actLw As New HMapSkProject.LWxInfo(CInt(pData(i).Value), CDbl(pData(i + 1).Value), CDbl(pData(i + 2).Value))

                            ReDim Preserve LWxInfoMeter(LWxInfoMeter.GetUpperBound(0) + 1)
                            LWxInfoMeter(LWxInfoMeter.GetUpperBound(0)) = actLw
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            ' Failures are only reported through messaging. Result stays True.
            TORTERIOMessaging.MessageAdd2("Error reading LWx-Info", ex, TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Places every vehicle at step 0 of the track. The direction from the first to the second
    ''' alignment point is taken, and the tow point is offset along it by Lvv and sideways by Br.
    ''' This requires at least two alignment points and the published FP table.
    ''' </summary>
    Private Sub getFirstPosition(ByVal Alignment As AlignmentTools.cAlignment)

        Dim points As IList(Of AlignmentTools.cAlignment.AlignmentPnt) = Alignment.getAlignmentPoints(Nothing).Values

        Dim StartPnt(2) As Double
        Dim P2(2) As Double

        StartPnt(0) = points.Item(0).X
        StartPnt(1) = points.Item(0).Y
        StartPnt(2) = 0


        P2(0) = points.Item(1).X
        P2(1) = points.Item(1).Y
        P2(2) = 0

        Dim LangAng As Double = TORTERIOMath.getAngle(StartPnt, P2)
        Dim StartNeu() As Double = TORTERIOMath.getPolarPoint(StartPnt, FP(LpFzg, LpNr).Lvv, LangAng)
        StartPnt(0) = StartNeu(0)
        StartPnt(1) = StartNeu(1)
        StartPnt(2) = StartNeu(2)
        ' The width offset is applied a quarter turn counter-clockwise from the travel direction.
        StartNeu = TORTERIOMath.getPolarPoint(StartPnt, FP(LpFzg, LpNr).Br, LangAng + PI / 2)

        FzSp(LpFzg, 0).XG = StartNeu(0)
        FzSp(LpFzg, 0).YG = StartNeu(1)
        ' The heading stored for the tow vehicle is the reverse of the alignment direction.
        FzSp(LpFzg, 0).Ri = TORTERIOMath.AngKorr(LangAng + PI)
        FzSp(LpFzg, 0).Lw = 0

        StartNeu = getFahrzeugpunkt(LpFzg, 1, 0)
        FzSp(LpFzg, 0).XS = StartNeu(0)
        FzSp(LpFzg, 0).YS = StartNeu(1)


        Dim j As Integer
        ' Rows behind the tow vehicle are chained forward: each row starts at the XS point of the
        ' row before it and keeps its heading.
        For j = (LpFzg + 1) To Fzg.GetUpperBound(0)
            FzSp(j, 0).XG = FzSp(j - 1, 0).XS
            FzSp(j, 0).YG = FzSp(j - 1, 0).YS
            FzSp(j, 0).Ri = TORTERIOMath.AngKorr(FzSp(j - 1, 0).Ri)
            FzSp(j, 0).Lw = 0.0
            FzSp(j, 0).Weg = 0.0
            StartNeu = getFahrzeugpunkt(j, 1, 0)
            FzSp(j, 0).XS = StartNeu(0)
            FzSp(j, 0).YS = StartNeu(1)
        Next

        ' Rows ahead of the tow vehicle are chained backwards: each row's XS is the next row's XG,
        ' and its XG is derived from that XS.
        For j = (LpFzg - 1) To 1 Step -1
            FzSp(j, 0).XS = FzSp(j + 1, 0).XG
            FzSp(j, 0).YS = FzSp(j + 1, 0).YG
            FzSp(j, 0).Ri = TORTERIOMath.AngKorr(FzSp(j + 1, 0).Ri)
            FzSp(j, 0).Lw = 0.0
            StartNeu = getFahrzeugpunktVonXS(j, 1, 0)
            FzSp(j, 0).XG = StartNeu(0)
            FzSp(j, 0).YG = StartNeu(1)
        Next

    End Sub

    ''' <summary>
    ''' Scans steps 0 to Count-2 of the given track and keeps the smallest and largest angle from
    ''' getLw. The track only sets the number of steps, since the angles come from FzSp. Both bounds
    ''' start at 0, so the minimum is never above 0 and the maximum never below 0.
    ''' </summary>
    Friend Function getLwMinMaxUsed(Spur As SortedList(Of Double, HMapSkTools.AlignmentTools.cAlignment.AlignmentPnt), ByRef LwMinUsed As Double, ByRef LwMaxUsed As Double) As Boolean
        Dim Result As Boolean = False
        LwMinUsed = 0.0
        LwMaxUsed = 0.0
        Try
            If Not Spur Is Nothing AndAlso Spur.Count > 0 Then
                Dim points As IList(Of AlignmentTools.cAlignment.AlignmentPnt) = Spur.Values
                For i = 0 To points.Count - 2
                    Dim tLw As Double = getLw(i)
                    If tLw < LwMinUsed Then
                        LwMinUsed = tLw
                    End If
                    If tLw > LwMaxUsed Then
                        LwMaxUsed = tLw
                    End If

                Next

                Result = True
            End If
        Catch ex As Exception
            Result = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Steering angle at a step: row 2's heading minus row 1's, folded into -PI/2 to PI/2 so that
    ''' opposite headings count as parallel. For example, 3.3 minus 0.1 gives 3.2, which becomes
    ''' -3.083 and then +0.058. Returns 0.0 with a message if the rows or the step do not exist.
    ''' </summary>
    Function getLw(ByVal SpNr As Integer) As Double
        Dim Result As Double = 0.0

        Try
            Dim w As Double = FzSp(2, SpNr).Ri - FzSp(1, SpNr).Ri
            If w > PI Then w = w - 2 * PI
            If w < -PI Then w = w + 2 * PI
            If w > PI Then w = w - PI
            If w < -PI Then w = w + PI
            If w > PI / 2 Then w = w - PI
            If w < -PI / 2 Then w = w + PI

            Result = w
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Lenkwinkelermittlung", ex, TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Limit of row 1 in degrees as parsed from its label. Returns 0.0 when the table is empty.
    ''' </summary>
    Function getFzgLwMinMax() As Double
        Dim Result As Double = 0.0
        Try
            Result = Fzg(1).LwMax
        Catch ex As Exception

        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Second limit of row 1 as parsed from its label. Returns 0.0 when the table is empty.
    ''' </summary>
    Function getFzgLzMinMax() As Double
        Dim Result As Double = 0.0
        Try
            Result = Fzg(1).LzMax
        Catch ex As Exception

        End Try
        Return Result
    End Function


    ''' <summary>
    ''' AchsID is zero-based: the change is applied to row AchsID+1. DeltaLW is added to the
    ''' correction of every step after Pos. For example, AchsID 0 and Pos 10 change row 1 from step
    ''' 11 to the end.
    ''' </summary>
    Function setNewPosLW(ByVal AchsID As Integer, ByVal Pos As Integer, ByVal DeltaLW As Double, ByVal SaveToEnt As Boolean) As Boolean
        Dim Result As Boolean = True


        Try
            If Not FzSp Is Nothing AndAlso Not (FzSp.GetUpperBound(0) < 0) Then
                Dim FoundLW As Boolean = False
                Dim tLw As Double = 0.0
                For i = (Pos + 1) To FzSp.GetUpperBound(1)
                    FzSp(AchsID + 1, i).LwKorr = FzSp(AchsID + 1, i).LwKorr + DeltaLW
                    FoundLW = True
                Next
                ' Saving rebuilds the whole per-distance list from FzSp before writing it, so the
                ' saved state matches every current step.
                If SaveToEnt AndAlso FoundLW Then
                    If getLWxInfoPos_ToMeter(FzSp) Then
                        Result = saveLWxInfo()
                    End If
                End If
            End If


        Catch ex As Exception
            Result = False
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Inverse of setLWxInfoToArray: one entry is written per change of LwKorr along each row, at
    ''' the distance of the step where it changes. For example, with a segment distance of 0.5 and
    ''' steps 1 to 4 at 0, 0, 0.1, 0.1, a single entry at 1.5 with 0.1 results.
    ''' </summary>
    Function getLWxInfoPos_ToMeter(ByRef FzSp(,) As HMapSkProject.TSpFzg) As Boolean
        Dim Result As Boolean = True

        Try
            ReDim LWxInfoMeter(-1)
            ' With one steering point or none, the list is left empty.
            If LPCount > 1 Then
                For AchsID = 1 To FzSp.GetUpperBound(0)
                    Dim lastLw As Double = 0.0
                    For i = 1 To FzSp.GetUpperBound(1)
                        If FzSp(AchsID, i).LwKorr <> lastLw Then
                            lastLw = FzSp(AchsID, i).LwKorr
                            Dim actLW As New LWxInfo(AchsID,
                                                     pProjGlobalInfo.AchseSegDist * i,
                                                     lastLw)
                            ReDim Preserve LWxInfoMeter(LWxInfoMeter.GetUpperBound(0) + 1)
                            LWxInfoMeter(LWxInfoMeter.GetUpperBound(0)) = actLW
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            Debug.Print("Err getLWxInfoPos_ToMeter")
            Result = False
        End Try
        Return Result
    End Function

End Class
