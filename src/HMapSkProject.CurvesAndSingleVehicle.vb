' Draws one polyline per configured vehicle point and places the vehicle blocks for a single track
' position in the drawing's model space. updateCurves first calls delCurves, which erases curves
' tagged with extended data that carries this project's info-block handle. It then builds fresh
' polylines and passes them to setCurveEEDs, which tags them in the same way so the next update
' can find and erase them. drawFzgSingle is separate from that path: it clamps the track position
' and publishes it to AppLoad. It then walks each Fzg element paired with its predecessor,
' inserting new blocks or moving quick-draw blocks, and records the largest addon rotation per
' element.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD

Partial Public Class HMapSkProject
#Region "Member-Variables"
    ''' <summary>
    ''' Registered application name used both to write the curve extended data and to select curves
    ''' for deletion, so both sides must use this same value.
    ''' </summary>
    Friend Const EEDAppName_Curve As String = "ISHXHMapSK_SKCurve"

#End Region

    Private Sub updateCurves(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal ModSp As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord, ByVal isQuickDraw As Boolean)

        'Abfrage PointstoDrawCurves
        delCurves(TrAct)
        ' Existing curves are erased before any guard below, so an empty setting or missing
        ' Spur/Fzg data still clears old curves. A setting such as ";;" is treated as empty.
        Dim FzgPointsToDrawCurves = HMapSkProjectCurrentShared.pProjGlobalInfo.getFzgPointsToDrawCurves
        If FzgPointsToDrawCurves.Replace(";", "").Length = 0 Then
            Exit Sub
        End If
        If Spur Is Nothing OrElse Spur.Count = 0 Then
            Exit Sub
        End If
        If Fzg Is Nothing OrElse Fzg.GetUpperBound(0) < 0 Then
            Exit Sub
        End If


        Dim CurveObjIDs As New Autodesk.AutoCAD.DatabaseServices.DBObjectCollection
        Dim isFirstCurve As Boolean = True
        Dim CurveLayerObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
        ' Each entry is expected as "LpInt,FzgInt". For example, "3,2;5,1" gives two polylines:
        ' the first for LpInt 3 with FzgInt 2, the second for LpInt 5 with FzgInt 1.
        Dim FzgPointsToDrawCurves_Array As String() = FzgPointsToDrawCurves.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        For iInt = FzgPointsToDrawCurves_Array.GetLowerBound(0) To FzgPointsToDrawCurves_Array.GetUpperBound(0)
            Try
                ' The layer is created once per call, on the first entry. Because this sits inside
                ' the Try, a failure is reported and the loop continues. The next entry then finds
                ' an invalid layer ID and stops at the Exit For.
                If isFirstCurve Then
                    'Layer anlegen und EED setzen
                    If isQuickDraw Then
                        ' Quick-draw curves go to a layer whose name has the quick-draw suffix
                        ' appended, which keeps them apart from the normal curve layer.
                        CurveLayerObjID = TORTERIOAcTools2.General.createLayer(TrAct, ModSp.Database, My.Settings.HMapSK_SKCurveLayerName & My.Settings.HMapSK_QuickDrawLayerSuffix, My.Settings.HMapSK_SKCurveLayerColorIndex, -1, 0, , True, True)
                    Else
                        CurveLayerObjID = TORTERIOAcTools2.General.createLayer(TrAct, ModSp.Database, My.Settings.HMapSK_SKCurveLayerName, My.Settings.HMapSK_SKCurveLayerColorIndex, -1, 0, , True, True)
                    End If
                    isFirstCurve = False
                End If

                If CurveLayerObjID.IsValid AndAlso Not CurveLayerObjID.IsErased Then
                    ' The parts at index 0 and 1 of the entry, split on commas, are converted with
                    ' Val and then Int. Non-numeric text therefore yields 0 rather than an
                    ' exception.
                    Dim LpInt As Integer = Microsoft.VisualBasic.Int(Val(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(FzgPointsToDrawCurves_Array(iInt), 0, ",")))
                    Dim FzgInt As Integer = Microsoft.VisualBasic.Int(Val(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(FzgPointsToDrawCurves_Array(iInt), 1, ",")))
                    Dim Points As Autodesk.AutoCAD.Geometry.Point3dCollection = New Autodesk.AutoCAD.Geometry.Point3dCollection
                    Dim Bulges As New Autodesk.AutoCAD.Geometry.DoubleCollection
                    ' Vertices are taken only for Spur positions 1 through Count-4. For example,
                    ' with Spur.Count = 10 the polyline gets six vertices, from positions 1 to 6.
                    For SpurInt As Integer = 1 To Spur.Count - 4
                        Dim FzgPoint As Double() = getFahrzeugpunkt(LpInt, FzgInt, SpurInt)

                        Points.Add(New Point3d(FzgPoint(0), FzgPoint(1), 0))
                        ' Every bulge is zero, so each segment between consecutive vehicle points
                        ' is straight.
                        Bulges.Add(0.0)
                    Next
                    Dim SkPolyline As New Autodesk.AutoCAD.DatabaseServices.Polyline2d(Autodesk.AutoCAD.DatabaseServices.Poly2dType.SimplePoly, Points, 0, False, 0, 0, Bulges)
                    If SkPolyline IsNot Nothing Then
                        SkPolyline.LayerId = CurveLayerObjID
                        ModSp.AppendEntity(SkPolyline)
                        TrAct.AddNewlyCreatedDBObject(SkPolyline, True)
                        ' Only polylines that were actually appended are collected, so the
                        ' extended data is attached just to entities already in the transaction.
                        CurveObjIDs.Add(SkPolyline)
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Layer für Schleppkurvenlinien konnte nicht erstellt werden")
                    Exit For
                End If
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Schleppkurvenlinien konnten nicht vollständig erstellt werden", ex)
            End Try
        Next

        If CurveObjIDs.Count > 0 Then
            'EEDs anhängen
            setCurveEEDs(TrAct, CurveObjIDs)
        End If
    End Sub
    Private Sub delCurves(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction)
        Dim ProjectInfoBlRefID = HMapSkProjectCurrentShared.pProjectInfoBlRefID
        ' Without an active document there is no editor to run the extended-data selection, so
        ' nothing is erased.
        If AppLoad.AppInitialize.DocumentActive Is Nothing Then Exit Sub
        If Not ProjectInfoBlRefID.IsValid OrElse ProjectInfoBlRefID.IsErased Then Exit Sub
        ' The handle is compared as a hex string, matching what setCurveEEDs writes. For example,
        ' handle value 675 becomes "2A3".
        Dim pProjectInfoBlRefIDHex = Hex(ProjectInfoBlRefID.Handle.Value)
        ' The selection returns every entity carrying this application's extended data. The handle
        ' check below narrows it to curves of the current project, so curves from other projects
        ' remain.
        Dim ss As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcTools2.Selection.getSelectionSet_ByEEDAppName(AppLoad.AppInitialize.DocumentActive.Editor, EEDAppName_Curve, False)
        If ss Is Nothing Then Exit Sub
        If ss.GetObjectIds.Length = 0 Then Exit Sub
        For Each sobj As Autodesk.AutoCAD.EditorInput.SelectedObject In ss
            If sobj.ObjectId.IsValid Then
                If Not sobj.ObjectId.IsErased Then
                    Try
                        Dim dbObj As Autodesk.AutoCAD.DatabaseServices.DBObject = TrAct.GetObject(sobj.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                        Dim TypVal As Autodesk.AutoCAD.DatabaseServices.TypedValue()
                        TypVal = dbObj.GetXDataForApplication(EEDAppName_Curve).AsArray()
                        ' Index 0 holds the application name and index 1 holds the handle written
                        ' by setCurveEEDs. Any object whose data lacks index 1 throws, and the
                        ' error is reported per object.
                        If TypVal(1).Value.ToString = pProjectInfoBlRefIDHex Then
                            ' The object is opened for read first and upgraded only when it
                            ' matches, so non-matching objects are never opened for write.
                            dbObj.UpgradeOpen()
                            dbObj.Erase(True)
                        End If
                    Catch ex As Exception
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Abfrage von Schleppkurven-Elementen (XD)", ex)
                    End Try
                End If
            End If
        Next
    End Sub
    Private Function setCurveEEDs(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal DbObjs As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection) As Boolean
        Dim pSuccess As Boolean = False
        Try
            Dim pProjectInfoBlRefIDHex = Hex(HMapSkProjectCurrentShared.pProjectInfoBlRefID.Handle.Value)
            ' The buffer holds two values: the registered application name, then the project info
            ' block handle as hex. delCurves relies on this order.
            Using Rescards As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = New Autodesk.AutoCAD.DatabaseServices.ResultBuffer(New Autodesk.AutoCAD.DatabaseServices.TypedValue(Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName, EEDAppName_Curve), New Autodesk.AutoCAD.DatabaseServices.TypedValue(Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataHandle, pProjectInfoBlRefIDHex))
                For Each dbObj As Autodesk.AutoCAD.DatabaseServices.DBObject In DbObjs
                    ' The same buffer is assigned to each collected polyline, so all curves of one
                    ' update share identical tagging.
                    dbObj.XData = Rescards
                Next
            End Using
            pSuccess = True
        Catch ex As Exception
            ' Any failure, such as the application name not being registered, makes the function
            ' return False instead of throwing.
            pSuccess = False
        End Try
        Return pSuccess
    End Function

    Public Function drawFzgSingle(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal ModSp As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord, ByVal FzgLayObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId, ByVal Alignment As HMapSkTools.AlignmentTools.cAlignment, ByVal SpNr As Integer, ByVal SpurSegDist As Double, ByVal reduceToHuellkurve As Boolean, ByVal ReduceType As Type, ByVal isQuickDraw As Boolean) As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
        Dim ReturnObjectIDs As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection

        Dim cancelLoop As Boolean = False
        Dim FzgPoint As Double()
        Dim winkel As Double

        Dim BlName As String = ""
        ' Missing inputs return an empty collection after a message, so callers always receive a
        ' non-null result.
        If TrAct Is Nothing OrElse AcadDoc Is Nothing OrElse Alignment Is Nothing OrElse Alignment.getAlignmentPoints(TrAct) Is Nothing Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Fahrzeugblock setzen (Transaction not initialized)")
            Return ReturnObjectIDs
        End If

        Dim SpurPoints As Global.System.Collections.Generic.SortedList(Of Double, HMapSkTools.AlignmentTools.cAlignment.AlignmentPnt) = Alignment.getAlignmentPoints(TrAct)

        ' SpNr is clamped to 0..Count-2, the positions calcFzgOnTrack fills (the last track point
        ' has no segment after it). For example, with 50 track points an SpNr of 60 becomes 48.
        If SpNr < 0 Then SpNr = 0
        If SpNr > SpurPoints.Count - 2 Then SpNr = SpurPoints.Count - 2
        ' The AppLoad values are set before the block loop, so code that runs during insertion
        ' sees this position. For example, SpNr 12 with SpurSegDist 0.5 gives SpurPos 6.
        AppLoad.LW = getLw(SpNr)
        AppLoad.SpurPos = SpNr * SpurSegDist
        AppLoad.SpurSegDist = SpurSegDist
        AppLoad.SpeedMS = HMapSkProjectCurrentShared.pProjGlobalInfo.getSpeedMS

        ' FzgInt starts at 1 because each element is paired with its predecessor FzgInt-1. Any
        ' index-0 entry is never drawn here, only used as a predecessor.
        For FzgInt As Integer = 1 To Fzg.GetUpperBound(0)

            ' winkel starts from the predecessor's Ri. Addon points can overwrite it, and the
            ' value carries over to later points of the same element.
            winkel = FzSp(FzgInt - 1, SpNr).Ri
            Dim LpGrLwKorr As Double = 0
            ' The correction applies only from the third element on and only while LPCount covers
            ' the predecessor. It reads LwKorr at the next position, SpNr+1.
            If FzgInt > 2 AndAlso LPCount >= FzgInt - 1 Then
                LpGrLwKorr = -FzSp(FzgInt, SpNr + 1).LwKorr
            End If
            Dim FzgLip As Point3d
            FzgLip = New Point3d(FzSp(FzgInt, SpNr).XG, FzSp(FzgInt, SpNr).YG, 0)
            Dim FzgLip_ZKF As Point3d = New Point3d(FzSp(FzgInt, SpNr).XS, FzSp(FzgInt, SpNr).YS, 0)

            Dim FzgLip_Dl = Fzg(FzgInt).Dl
            ' When Dl is effectively zero (below 1e-6), the distance between the (XG, YG) and (XS,
            ' YS) points is used as the length instead.
            If Math.Abs(FzgLip_Dl) < 0.000001 Then
                FzgLip_Dl = FzgLip.GetVectorTo(FzgLip_ZKF).Length
            End If

            Dim FzgLip_Pnt_Tan As Point3d = TORTERIOAcTools2.TORTERIOMath.getPolarPoint(FzgLip, FzgLip_Dl, FzSp(FzgInt, SpNr).Ri)

            Dim FzgR1ip As Point3d
            FzgR1ip = New Point3d(FzSp(FzgInt - 1, SpNr).XG, FzSp(FzgInt - 1, SpNr).YG, 0)
            Dim FzgR1ip_ZKF As New Point3d(FzSp(FzgInt - 1, SpNr).XS, FzSp(FzgInt - 1, SpNr).YS, 0)
            Dim FzgR1ip_dl = Fzg(FzgInt - 1).Dl
            If Math.Abs(FzgR1ip_dl) < 0.000001 Then
                FzgR1ip_dl = FzgR1ip.GetVectorTo(FzgR1ip_ZKF).Length
            End If
            Dim FzgR1ip_Pnt_Tan As Point3d = TORTERIOAcTools2.TORTERIOMath.getPolarPoint(FzgR1ip, FzgR1ip_dl, FzSp(FzgInt - 1, SpNr).Ri)

            Dim FzgR1ipPnt7 As Point3d = FzgLip_Pnt_Tan
            ' Each element gets a 20-unit line running perpendicular (Ri minus π/2) from its
            ' tangent point. The current element's line also includes LpGrLwKorr. These two lines
            ' are intersected next.
            Dim FzgR1ipPnt8 As Point3d = TORTERIOAcTools2.TORTERIOMath.getPolarPoint(FzgLip_Pnt_Tan, 20, FzSp(FzgInt, SpNr).Ri + LpGrLwKorr - Math.PI * 0.5)

            Dim FzgR1ipPnt11 As Point3d = FzgR1ip_Pnt_Tan
            Dim FzgR1ipPnt12 As Point3d = TORTERIOAcTools2.TORTERIOMath.getPolarPoint(FzgR1ip_Pnt_Tan, 20, FzSp(FzgInt - 1, SpNr).Ri - Math.PI * 0.5)

            Dim IsctPoint As Double() = Nothing
            Try
                ' If the intersection call throws, for example for parallel lines, IsctPoint stays
                ' Nothing and AW addons fall back to a zero rotation.
                IsctPoint = TORTERIOAcTools2.TORTERIOMath.getIntersectionPoint2D(FzgR1ipPnt7.ToArray, FzgR1ipPnt8.ToArray, FzgR1ipPnt11.ToArray, FzgR1ipPnt12.ToArray)
            Catch ex As Exception
                Debug.Print("Div/0")
            End Try

            'GroupMax erst später zurückschreiben
            Dim GroupMax As Double = 0
            ' Only entries from index 100 up to FpMax are considered, and of these only those
            ' whose Typ starts with "BP" produce blocks.
            For BpInt As Integer = 100 To FpMax
                Dim blNewGroupMax As Boolean = False
                If Left(FP(FzgInt, BpInt).Typ, 2) = "BP" Then
                    FzgPoint = getFahrzeugpunkt(FzgInt, BpInt, SpNr)
                    If Mid(FP(FzgInt, BpInt).Typ, 3, 1) = "-" Then
                        'This is an Addon: Leading Wheel Angle, Following Wheel Angle, Secondary Wheels:
                        blNewGroupMax = True

                        ' Bez is expected to have the form "<one char><block
                        ' name>/<type>[/<factor>]". For example, "xWheel/FW/1,5" gives block name
                        ' "Wheel", type "FW" and factor 1.5. Bez must contain "/".
                        BlName = FP(FzgInt, BpInt).Bez
                        BlName = Mid(BlName, 2)
                        BlName = Left(BlName, InStr(1, BlName, "/") - 1)

                        Dim AddonType As String = ""
                        AddonType = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(FP(FzgInt, BpInt).Bez, 1, "/").Trim.ToUpper
                        ' The default rotation is relative to this element's Ri. It starts from
                        ' winkel, which is either the predecessor's Ri or the angle left by an
                        ' earlier addon of this element.
                        Dim RotAngle As Double = winkel - FzSp(FzgInt, SpNr).Ri
                        Dim AngleHubFactor As Double = 1.0
                        Select Case AddonType
                            Case "AW"
                                If IsctPoint IsNot Nothing Then
                                    RotAngle = TORTERIOAcTools2.TORTERIOMath.getAngle(FzgPoint, IsctPoint) - FzSp(FzgInt, SpNr).Ri + Math.PI * 0.5 'aus aW im Prg. ltz. -neu Form.palpnt.cls
                                Else
                                    RotAngle = 0 'Return back to Ri
                                End If

                                ' The loops bring the angle into 0..2π, and the two subtractions
                                ' then fold it into (-π/2, π/2]. For example, -π/4 becomes 7π/4,
                                ' then 3π/4, then -π/4.
                                Do While RotAngle < 0
                                    RotAngle = RotAngle + 2 * Math.PI
                                Loop
                                Do While (RotAngle > 2 * Math.PI)
                                    RotAngle = RotAngle - (2 * Math.PI)
                                Loop
                                If RotAngle > Math.PI Then
                                    RotAngle -= Math.PI
                                End If
                                If RotAngle > Math.PI / 2 Then
                                    RotAngle = RotAngle - Math.PI
                                End If

                                winkel = RotAngle + FzSp(FzgInt, SpNr).Ri
                            Case "LW"
                                'winkel kann bleiben - Block wird nur mittels insertBlock verschoben
                            Case "FW"
                                ' Commas are replaced by dots because Val only reads a period as
                                ' the decimal separator, so "1,5" yields 1.5.
                                AngleHubFactor = Val(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(FP(FzgInt, BpInt).Bez, 2, "/").Trim.Replace(",", "."))
                            Case "SW"
                                'Nachfolgende Raeder sind Gleis-Radien
                            Case "XW"
                                ' XW uses LwKorr from the next position unless SpNr is already the
                                ' last index of FzSp's second dimension.
                                RotAngle = -FzSp(FzgInt, IIf(SpNr < FzSp.GetUpperBound(1), SpNr + 1, SpNr)).LwKorr
                                winkel = RotAngle + FzSp(FzgInt, SpNr).Ri
                                AngleHubFactor = Val(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(FP(FzgInt, BpInt).Bez, 2, "/").Trim.Replace(",", "."))
                        End Select
                        ' The factor scales the relative rotation, and winkel is rebuilt from it.
                        ' For example, a RotAngle of 0.2 with factor 1.5 gives 0.3, so winkel
                        ' becomes Ri + 0.3.
                        If AngleHubFactor <> 1 Then
                            RotAngle = RotAngle * AngleHubFactor
                            winkel = RotAngle + FzSp(FzgInt, SpNr).Ri
                        End If

                        ' The magnitude is reduced into 0..π. For example, 4 rad becomes 2π-4,
                        ' about 2.28. GroupMax keeps the largest magnitude with the sign of
                        ' -RotAngle, so a RotAngle of 0.3 stores -0.3.
                        Dim RotAngle_Abs As Double = Math.Abs(RotAngle)
                        If RotAngle_Abs > Math.PI * 2 Then RotAngle_Abs -= Math.PI * 2
                        If RotAngle_Abs > Math.PI Then RotAngle_Abs = Math.PI * 2 - RotAngle_Abs
                        If RotAngle_Abs > Math.Abs(GroupMax) Then
                            GroupMax = RotAngle_Abs * Math.Sign(-RotAngle)
                        End If
                    Else
                        ' Non-addon points use the element's own Ri and its own block name,
                        ' ignoring any addon angle set earlier.
                        winkel = FzSp(FzgInt, SpNr).Ri
                        BlName = Fzg(FzgInt).BlName
                    End If

                    Dim NewObjID_temp As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
                    Try
                        'erst prüfen, ob info.pltPkt(Spur) BlockID schon existiert und unverändert ist- dann nicht neu einfügen sondern nur verschieben
                        If isQuickDraw AndAlso FP(FzgInt, BpInt).QuickDrawObjID.IsValid AndAlso Not FP(FzgInt, BpInt).QuickDrawObjID.IsErased Then
                            NewObjID_temp = FP(FzgInt, BpInt).QuickDrawObjID

                            Dim bRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = TrAct.GetObject(NewObjID_temp, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                            TORTERIOAcTools2.Blocks.BlockRefMove(TrAct, bRef, New Point3d(FzgPoint))
                            TORTERIOAcTools2.Blocks.BlockRefRotation(TrAct, bRef, winkel)
                            bRef.Draw()
                        Else
                            Dim NewBlockName_temp As String = ""

                            If reduceToHuellkurve Then
                                'create block reduced - MUST have correctly set lw; swa; fwa --> compare to getFzgPointsOnTrack()
                                NewBlockName_temp = HMapSkTools.FzgOnTrack.createReducedBlockDef(TrAct, AcadDoc, BlName, ReduceType)
                            Else
                                NewBlockName_temp = TORTERIOAcTools2.Blocks.BlockNameToFullName(TrAct, AcadDoc, BlName, AppLoad.getConfigBlockPaths(), False)
                            End If
                            ' An empty resolved name inserts nothing. NewObjID_temp then stays
                            ' Null, and the point adds nothing to the result.
                            If NewBlockName_temp.Trim.Length > 0 Then
                                NewObjID_temp = TORTERIOAcTools2.Blocks.BlockRefInsert(TrAct, AcadDoc, ModSp, NewBlockName_temp, New Point3d(FzgPoint), FzgLayObjID, New Scale3d(1, 1, 1), winkel, False)
                                If NewObjID_temp.IsValid AndAlso isQuickDraw Then
                                    ' The ID is remembered only in quick-draw mode, so the next
                                    ' quick-draw call takes the move path above.
                                    FP(FzgInt, BpInt).QuickDrawObjID = NewObjID_temp
                                End If
                            End If
                        End If

                        If NewObjID_temp.IsValid Then
                            ReturnObjectIDs.Add(NewObjID_temp)

                            'Addon - Winkel Text für vorderste und hinterste Lenkrolle
                            If blNewGroupMax AndAlso
                                AppLoad.HMapSkMainUI.CHK_ShowAngleOnWheels.Checked Then
                                Dim WinkelTextID As Autodesk.AutoCAD.DatabaseServices.ObjectId
                                ' The previous text ID from QuickDrawObjID2 is passed in, and the
                                ' returned ID replaces it for the next call.
                                WinkelTextID = HMapSkTools.FzgOnTrack.drawFzg_RadWinkelText(TrAct, ModSp, FzgLayObjID, FzSp(FzgInt, SpNr).Ri, NewObjID_temp, FP(FzgInt, BpInt).QuickDrawObjID2, isQuickDraw)
                                If WinkelTextID.IsValid Then
                                    FP(FzgInt, BpInt).QuickDrawObjID2 = WinkelTextID
                                    ReturnObjectIDs.Add(WinkelTextID)
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Fahrzeugblock setzen", ex)
                        ' Any failure clears the returned IDs and stops both the point loop and
                        ' the element loop.
                        cancelLoop = True
                        ReturnObjectIDs.Clear()
                    End Try
                End If
                If cancelLoop Then Exit For
            Next 'BpInt

            'LW Gruppenmax ausgeben
            If Math.Abs(GroupMax) > 0.00001 Then
                ' GroupMax is written after all points of the element are processed. Magnitudes
                ' below 1e-5 are stored as exactly 0 in both AppLoad (at index FzgInt-1) and FzSp.
                AppLoad.setLwGroupMax(FzgInt - 1, GroupMax)
                FzSp(FzgInt, SpNr).LwGroupMax = GroupMax
            Else
                AppLoad.setLwGroupMax(FzgInt - 1, 0)
                FzSp(FzgInt, SpNr).LwGroupMax = 0
            End If
            If cancelLoop Then Exit For
        Next

        Return ReturnObjectIDs
    End Function

End Class
