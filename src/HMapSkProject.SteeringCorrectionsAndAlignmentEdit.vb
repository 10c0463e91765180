Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOTools

Imports TORTERIO.HMapSkNET.HMapSkTools.AlignmentTools

Partial Public Class HMapSkProject

#Region "Member-Variablen und Funktionen"

    '++++++++++++++Spur++++++++++++++++++++++++++++++


#Region "Xdata-RegApp"
    Private Const XDicKey As String = "HMapSK_LWxInfo"

    Friend Function saveLWxInfo() As Boolean
        'saves sPur-StützLWinfo in current Alignment - Object
        'LWxInfoMeter() Array available and to be processed into an xRecord - Entity -Array

        Dim bSaved As Boolean = True
        Dim ACDoc As Document = AppLoad.AppInitialize.DocumentActive
        ' True when a lock is already held. Only a lock taken here is released in Finally.
        Dim startedWithoutLock As Boolean = AppLoad.AppInitialize.DocumentLockIsActive
        Dim TrAct As Transaction = Nothing

        Try
            If Not startedWithoutLock Then
                AppLoad.AppInitialize.DocumentLock()
            End If
            TrAct = ACDoc.TransactionManager.StartTransaction
            ' The target is the current alignment of the shared project, not necessarily this
            ' instance's.
            Dim ent As Entity = CType(TrAct.GetObject(HMapSkProjectCurrentShared.Alignment_getCurrent.ObjID, OpenMode.ForWrite), Entity)
            ' The transaction is committed even when the inner save returns False. Only an
            ' exception skips the commit.
            bSaved = saveLWxInfo(TrAct, ent)
            TrAct.Commit()
        Catch ex As Exception
            Debug.Print("ERR saveLPxInfo")
            bSaved = False
        Finally
            If TrAct IsNot Nothing Then TrAct.Dispose() : TrAct = Nothing
            If Not startedWithoutLock Then AppLoad.AppInitialize.DocumentUnLock()
        End Try

        Return bSaved
    End Function

    Private Function saveLWxInfo(ByVal TrAct As Transaction, ByVal Ent As Entity) As Boolean
        'generalized save-LWxInfo - function with any transaction, any entity (should be alignment as AutoCAD only can support 128 byte for xData)

        Dim bSaved As Boolean = False
        Try
            If Not Ent.ExtensionDictionary.IsValid Then
                Ent.CreateExtensionDictionary()
            End If
            Dim xDictId As ObjectId = Ent.ExtensionDictionary 'current Curve-element
            Dim xDict As DBDictionary = TrAct.GetObject(xDictId, OpenMode.ForWrite)
            Dim xRecord As Xrecord

            If Not xDict.Contains(XDicKey) Then 'xRecord for current dict. not created
                xRecord = New Xrecord
            Else 'xRecord for current dict. already created
                xRecord = TrAct.GetObject(xDict.GetAt(XDicKey), OpenMode.ForWrite)
            End If

            'prepare resBuffer LWxInfo() 
            Dim resBuffer As New ResultBuffer
            ' Record layout is one triple per entry: code 90 for LWID, then code 40 for Dist and
            ' code 40 for LW. readLWxInfo walks the data in steps of 3, so the two must keep the
            ' same order.
            If (LWxInfoMeter IsNot Nothing AndAlso LWxInfoMeter.GetUpperBound(0) >= 0) Then
                For Each LWxInfo As LWxInfo In LWxInfoMeter
                    resBuffer.Add(New TypedValue(90, LWxInfo.LWID))
                    resBuffer.Add(New TypedValue(40, LWxInfo.Dist))
                    resBuffer.Add(New TypedValue(40, LWxInfo.LW))
                Next
            Else
                ' An empty or Nothing array is stored as a single code-90 value of -1. readLWxInfo
                ' skips any record with fewer than two values, so this marker loads as no entries.
                resBuffer.Add(New TypedValue(90, -1)) 'no Info for Feature of LWx
            End If
            xRecord.Data = resBuffer

            If xRecord.IsNewObject Then
                ' SetAt must come before AddNewlyCreatedDBObject so that the new Xrecord is owned
                ' by the extension dictionary when the transaction takes it.
                xDict.SetAt(XDicKey, xRecord)
            End If
            If xRecord.IsNewObject Then
                TrAct.AddNewlyCreatedDBObject(xRecord, True)
            End If
            xRecord = Nothing

            bSaved = True
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving LWx-Info", "TORTERIO.HMapSkNET.HMapSKSpur.saveLWxInfo", ex)
        End Try

        Return bSaved

    End Function

    Private Function readLWxInfo(ByRef TrAct As Transaction, ByRef Ent As Entity) As Boolean
        'generalized read-LWxInfo function with any transaction, any entity (should be alignment as AutoCAD only can support 128 byte for xData)
        Dim bLoaded As Boolean = True
        Try
            If Ent.ExtensionDictionary.IsValid Then
                Dim xDictId As ObjectId = Ent.ExtensionDictionary 'selected alignment
                Dim xDict As DBDictionary = TrAct.GetObject(xDictId, OpenMode.ForRead)
                If xDict.Contains(XDicKey) Then 'xRecord for current dict. created
                    Dim xRecord As Xrecord = TrAct.GetObject(xDict.GetAt(XDicKey), OpenMode.ForRead)

                    'translate typed Values of the xRecord into LWxInfo entries
                    Dim aValueFoundTVA() As TypedValue = xRecord.Data.AsArray()
                    If aValueFoundTVA IsNot Nothing AndAlso aValueFoundTVA.GetUpperBound(0) >= 1 Then
                        Dim IntermeditateID As Integer = -1
                        For iZ As Integer = 0 To aValueFoundTVA.GetUpperBound(0) Step 3

                            Dim LWxChang As New LWxInfo(CInt(aValueFoundTVA(iZ).Value), CDbl(aValueFoundTVA(iZ + 1).Value), CDbl(aValueFoundTVA(iZ + 2).Value))

                            'this code is to buffer all Info into class LWxInfoMeter
                            ReDim Preserve LWxInfoMeter(LWxInfoMeter.GetUpperBound(0) + 1)
                            LWxInfoMeter(LWxInfoMeter.GetUpperBound(0)) = LWxChang

                        Next


                    End If
                End If

            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error reading LWx-Info", "TORTERIO.HMapSkNET.HMapSKSpur.readLWxInfo", ex)
        End Try

        ' The result is True on every path. A failed read is only reported through MessageAdd.
        Return bLoaded

    End Function

    'it is transfer Info from existing Entity to a new (modified Entity)
    Private Function transferLWxInfo(ByRef TrAct As Transaction, ByRef SourceEnt As Entity, ByRef DestEnt As Entity) As Boolean
        'generalized transfer LWxInfo from sourcEnt(ity) to destEnt(ity)
        Dim bDone As Boolean = False
        Try
            If (SourceEnt IsNot Nothing) AndAlso (DestEnt IsNot Nothing) Then
                Dim TgtEnt As Entity = DestEnt
                If Not TgtEnt.IsWriteEnabled Then
                    TgtEnt = TrAct.GetObject(DestEnt.ObjectId, OpenMode.ForWrite)
                End If
                ' LWxInfoMeter is cleared, the source record is read into it, and then the whole
                ' array is written to the target.
                ReDim LWxInfoMeter(-1)
                If readLWxInfo(TrAct, SourceEnt) Then
                    bDone = saveLWxInfo(TrAct, TgtEnt)
                End If
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error transfering LWx-Info", "TORTERIO.HMapSkNET.HMapSKSpur.transferLWxInfo", ex)
        End Try

        Return bDone

    End Function

#End Region

    Public Function resetLWx() As Boolean
        Dim bReset As Boolean = True
        Try
            ' ReDim to -1 leaves an empty array with upper bound -1, so the save writes the -1
            ' marker.
            ReDim LWxInfoMeter(-1)
            If setLWxInfoToArray(FzSp, False) Then 'update of FzSp including flagging of resetted LWx
                bReset = saveLWxInfo()
            End If
        Catch ex As Exception
            Debug.Print("Err resetLWx")
            bReset = False
        End Try
        Return bReset
    End Function


#End Region 'Member-Variables and functions
#Region "AfterLoop-Handling and calc..."

#Region "GLobalEdit - PolyLine (move Base eg. to Edit FzZg-path)"
    Public Function PLineDriveEdit(ByVal Drive As UC_HMapSKLWStrg2.DriveDir, ByVal AngleDegreePerStep As Double, ByVal ForwardSizeSteps As Integer) As Boolean
        Dim bFIn As Boolean = False

        Dim ACDoc As Document = AppLoad.AppInitialize.DocumentActive
        Dim startedWithoutLock As Boolean = AppLoad.AppInitialize.DocumentLockIsActive ' invert: do calculation prior to lock(started whithout lock)
        Dim TrAct As Transaction = Nothing
        Dim btr As BlockTableRecord = Nothing

        Try
            If Not startedWithoutLock Then
                AppLoad.AppInitialize.DocumentLock()
            End If
            TrAct = ACDoc.Database.TransactionManager.StartTransaction

            'direction Left/right/forward/Back

            Dim DeltaAng As Double = 0.0

            ' Left is tested first, so when both flags are set, Left wins.
            If (Drive.Value And UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveLeft) = UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveLeft Then
                ' Degrees to radians, e.g. 5 degrees gives 5 / 180 * pi = 0.0873.
                DeltaAng = Math.Abs(AngleDegreePerStep) / 180 * Math.PI 'convert to bogenMAß (if positive direction)
            ElseIf (Drive.Value And UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveRight) = UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveRight Then
                DeltaAng = -1 * Math.Abs(AngleDegreePerStep) / 180 * Math.PI 'convert to bogenMAß (if positive direction)

            End If

            ' Any nonzero angle converts to True. With a zero angle the transaction is disposed
            ' without a commit, so the curve is untouched.
            If DeltaAng Then 'case change of distAngle

                btr = TORTERIOAcTools2.Blocks.getModelSpace(TrAct, ACDoc.Database, OpenMode.ForWrite)

                Dim LastDistOnPoly As Double = UC_HMapSKMainUI.LastDistOnPoly
                Dim splitBasePoly As Autodesk.AutoCAD.DatabaseServices.Curve = CType(TrAct.GetObject(Alignment_getCurrent.ObjID, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Curve)
                Dim Curves() As Autodesk.AutoCAD.DatabaseServices.Curve = splitCurvesAtDist(splitBasePoly, LastDistOnPoly)

                'rotate of the following part depending on angle and the start point of that part
                If Curves(1) IsNot Nothing Then
                    ' The rotation is about +Z through the start of the second part, so the joint
                    ' stays fixed and the two parts still meet for the join. A positive angle
                    ' turns counterclockwise.
                    Dim TransRot As Matrix3d = Matrix3d.Rotation(DeltaAng, New Vector3d(0, 0, 1), Curves(1).StartPoint)
                    Curves(1).TransformBy(TransRot)
                ElseIf Curves(0) IsNot Nothing Then
                    'nothing needed
                End If

                Dim newBasePoly As Autodesk.AutoCAD.DatabaseServices.Curve = Nothing
                If Curves(0) IsNot Nothing AndAlso Curves(1) IsNot Nothing Then
                    newBasePoly = joinCurves(Curves(0), Curves(1))
                    If newBasePoly IsNot Nothing Then
                        newBasePoly.SetPropertiesFrom(splitBasePoly)
                    Else
                        TORTERIOMessaging.MessageAdd2("Fehler bei Join der neuen Zugachse, Basiselement (möglicherweise keine Polylinie/Spline)")
                    End If
                ElseIf Curves(0) IsNot Nothing Then
                    'should be no-case
                    newBasePoly = Curves(0)
                ElseIf Curves(1) IsNot Nothing Then
                    'should be the all-case 
                    newBasePoly = Curves(1)
                Else
                    'case not applyable - system error
                    MsgBox("keine Curve")
                End If

                ' When the split point lies at the start or end of the curve, the result is the
                ' original database curve, which already has a valid ObjectId. In that case it is
                ' rotated in place, and it is neither appended nor erased.
                If newBasePoly IsNot Nothing AndAlso Not newBasePoly.ObjectId.IsValid Then
                    btr.AppendEntity(newBasePoly)

                    TrAct.AddNewlyCreatedDBObject(newBasePoly, True)

                    ' The data must be transferred before the source curve is erased, because it
                    ' is read from that curve's extension dictionary.
                    transferLWxInfo(TrAct, splitBasePoly, newBasePoly)

                    splitBasePoly.Erase()
                End If
                setUpdateNeeded_ALIGNMENT()
                TrAct.Commit()
                bFIn = True 'move + angle

            End If


            'Moving

            Dim backHSCroll As Integer = AppLoad.HMapSkMainUI.HScroll_QuickDraw.Value  'current position of horizontal ScrollBar (drawing), moved incrementally

            If (Drive.Value And UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveForward) = UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveForward Then
                Dim Step1 As Integer = ForwardSizeSteps
                ' A WinForms scrollbar can only reach Maximum - LargeChange + 1 by value. For
                ' example, Maximum 1000 and LargeChange 10 give 991, so the forward step is
                ' clamped there.
                If backHSCroll + Step1 < AppLoad.HMapSkMainUI.HScroll_QuickDraw.Maximum - AppLoad.HMapSkMainUI.HScroll_QuickDraw.LargeChange + 1 Then
                    backHSCroll = backHSCroll + Step1
                Else
                    backHSCroll = AppLoad.HMapSkMainUI.HScroll_QuickDraw.Maximum - AppLoad.HMapSkMainUI.HScroll_QuickDraw.LargeChange + 1
                End If
                bFIn = True
            ElseIf (Drive.Value And UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveBack) = UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveBack Then
                If backHSCroll - ForwardSizeSteps >= 0 Then
                    backHSCroll = backHSCroll - ForwardSizeSteps
                Else
                    backHSCroll = 0
                End If
                bFIn = True
            End If

            If bFIn Then
                'processed in parent included SliderControl
                AppLoad.HMapSkMainUI.HScroll_QuickDraw.Value = backHSCroll
                ' Setting Value does not raise the Scroll event, so the handler is called directly
                ' to redraw at the new position.
                AppLoad.HMapSkMainUI.HScroll_QuickDraw_Scroll(Nothing, New Windows.Forms.ScrollEventArgs(Windows.Forms.ScrollEventType.SmallIncrement, backHSCroll))
            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Lenk-/Fahrtrichtungsbestimmung", ex)
        Finally
            If TrAct IsNot Nothing Then TrAct.Dispose() : TrAct = Nothing
            If Not startedWithoutLock Then AppLoad.AppInitialize.DocumentUnLock() 'unlock only if it is locked before
            ACDoc.Editor.UpdateScreen()
        End Try

        If bFIn Then
            ' These updates run after the transaction and lock are released.
            HMapSkProjectCurrentShared.setUpdateNeeded_ALIGNMENT() 'updated in updating of PipeLength (after LD on FzgPath - should be reset)
            HMapSkProjectCurrentShared.setUpdateNeeded_QDFZG()
            HMapSkProjectCurrentShared.updateProjectMain()
        End If

        Return bFIn

    End Function

    Public Function PLineDriveEdit2(ByVal DeltaAng As Double) As Boolean
        Dim bFIn As Boolean = False

        Dim ACDoc As Document = AppLoad.AppInitialize.DocumentActive
        Dim startedWithoutLock As Boolean = AppLoad.AppInitialize.DocumentLockIsActive ' invert: do calculation prior to lock(started whithout lock)
        Dim TrAct As Transaction = Nothing
        Dim btr As BlockTableRecord = Nothing

        Try
            If Not startedWithoutLock Then
                AppLoad.AppInitialize.DocumentLock()
            End If
            TrAct = ACDoc.Database.TransactionManager.StartTransaction


            ' DeltaAng is in radians here, with no degree conversion or direction flags, and the
            ' scrollbar is not moved.
            If DeltaAng Then 'case if change has a angle-difference (if not the required change is done already)

                btr = TORTERIOAcTools2.Blocks.getModelSpace(TrAct, ACDoc.Database, OpenMode.ForWrite)

                Dim LastDistOnPoly As Double = UC_HMapSKMainUI.LastDistOnPoly
                Dim splitBasePoly As Autodesk.AutoCAD.DatabaseServices.Curve = CType(TrAct.GetObject(Alignment_getCurrent.ObjID, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Curve)
                Dim Curves() As Autodesk.AutoCAD.DatabaseServices.Curve = splitCurvesAtDist(splitBasePoly, LastDistOnPoly)

                'rotate of the following part depending on angle and the start point of that part
                If Curves(1) IsNot Nothing Then
                    Dim TransRot As Matrix3d = Matrix3d.Rotation(DeltaAng, New Vector3d(0, 0, 1), Curves(1).StartPoint)
                    Curves(1).TransformBy(TransRot)
                ElseIf Curves(0) IsNot Nothing Then
                    'nothing needed
                End If

                Dim newBasePoly As Autodesk.AutoCAD.DatabaseServices.Curve = Nothing
                If Curves(0) IsNot Nothing AndAlso Curves(1) IsNot Nothing Then
                    newBasePoly = joinCurves(Curves(0), Curves(1))
                    If newBasePoly IsNot Nothing Then
                        newBasePoly.SetPropertiesFrom(splitBasePoly)
                    Else
                        TORTERIOMessaging.MessageAdd2("Fehler bei Join der neuen Zugachse, Basiselement (möglicherweise keine Polylinie/Spline)")
                    End If
                ElseIf Curves(0) IsNot Nothing Then
                    'should be no-case
                    newBasePoly = Curves(0)
                ElseIf Curves(1) IsNot Nothing Then
                    'should be the all-case
                    newBasePoly = Curves(1)
                Else
                    'case not applyable - system error
                    MsgBox("keine Curve")
                End If

                If newBasePoly IsNot Nothing AndAlso Not newBasePoly.ObjectId.IsValid Then
                    btr.AppendEntity(newBasePoly)

                    TrAct.AddNewlyCreatedDBObject(newBasePoly, True)

                    transferLWxInfo(TrAct, splitBasePoly, newBasePoly)

                    splitBasePoly.Erase()
                End If
                setUpdateNeeded_ALIGNMENT()
                TrAct.Commit()
                bFIn = True 'move + angle

            End If


        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Lenk-/Fahrtrichtungsbestimmung", ex)
        Finally
            If TrAct IsNot Nothing Then TrAct.Dispose() : TrAct = Nothing
            If Not startedWithoutLock Then AppLoad.AppInitialize.DocumentUnLock() 'unlock only if it is locked before
            ACDoc.Editor.UpdateScreen()
        End Try

        If bFIn Then
            HMapSkProjectCurrentShared.setUpdateNeeded_ALIGNMENT() 'updated in updating of PipeLength (after LD on FzgPath - should be reset)
            HMapSkProjectCurrentShared.setUpdateNeeded_QDFZG()
            HMapSkProjectCurrentShared.updateProjectMain()

        End If

        Return bFIn

    End Function

    Private Function splitCurvesAtDist(ByRef Achse As Curve, ByVal Dist As Double) As Curve()
        Dim SplitCurve() As Curve = New Curve(1) {} 'result initialization as Array 0 to 1
        Try

            ' GetPointAtDist throws for a distance beyond the curve. The Catch then returns both
            ' entries as Nothing.
            Dim MeasurePoint As Point3d = Achse.GetPointAtDist(Dist)
            ' The curve is split only at a strictly interior point. The result always has two
            ' slots: [0] before the point and [1] after it.
            If 0 < MeasurePoint.DistanceTo(Achse.StartPoint) AndAlso 0 < MeasurePoint.DistanceTo(Achse.EndPoint) Then
                'case of splitting the polyline into two curves [0],[1] depending on the measurePOint

                Dim BAchsCol As New Point3dCollection() 'point collection including division point
                BAchsCol.Add(MeasurePoint) 'add division point to the point list

                Dim SplitedALign As DBObjectCollection = Achse.GetSplitCurves(BAchsCol) ' get all splited curves
                If SplitedALign IsNot Nothing AndAlso SplitedALign.Count > 0 Then

                    If SplitedALign.Item(0) IsNot Nothing Then
                        SplitCurve(0) = SplitedALign.Item(0)
                    End If
                    If SplitedALign.Item(1) IsNot Nothing Then
                        SplitCurve(1) = SplitedALign.Item(1)
                    End If

                Else
                    TORTERIOMessaging.MessageAdd2("Aufteilen der Zugachse fehlerhaft (1)")
                End If
            Else
                ' At the start, the whole curve goes to [1] so that all of it is rotated. At the
                ' end, it goes to [0] and nothing is rotated.
                If 0 = MeasurePoint.DistanceTo(Achse.StartPoint) Then
                    SplitCurve(1) = Achse
                Else 'it is the last point of BaseCurve
                    SplitCurve(0) = Achse
                End If
            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Aufteilen der Zugachse fehlerhaft (2)", ex)
        End Try

        Return SplitCurve

    End Function

    Private Function joinCurves(ByRef Curve1 As Curve, ByRef Curve2 As Curve) As Curve
        'if Curves are the same and appropriate for join (include only 2 Polyline functions
        Dim JoinedCurve As Curve = Nothing
        ' The match is on the exact type name, so subclasses of Spline or Polyline fall through to
        ' the unsupported branch.
        Dim typeStr As String = Curve1.GetType.ToString
        Dim bIfClause As Boolean = typeStr = GetType(Autodesk.AutoCAD.DatabaseServices.Spline).ToString
        If bIfClause Then

            Dim spl1 As Spline = CType(Curve1, Spline)
            Dim spl2 As Spline = CType(Curve2, Spline)

            Dim spl As Spline = spl1
            ' With fit data, the fit points of the second spline are appended to the first spline,
            ' and that same object is returned. Fit point 0 of the second spline is skipped because
            ' it is the split point, which the first spline already ends with.
            If spl2.HasFitData Then
                'copy fitData of curve 2 to the end of spline 1
                For i As Integer = 1 To spl2.NumFitPoints - 1
                    spl.InsertFitPointAt(spl1.NumFitPoints, spl2.GetFitPointAt(i))
                Next i

                JoinedCurve = spl1

                spl2.Dispose()

            Else

                Dim CPntCol As New Point3dCollection 'Controlpoints collection for all controlPoints
                Dim KnotCol As New DoubleCollection 'knots of curve

                Dim CPntWghtCol As New DoubleCollection 'weigthfactor for each point

                Dim Knots As DoubleCollection 'knots

                Dim TmpLoopEndVal1 As Integer = spl1.NumControlPoints - 1
                For i As Integer = 0 To TmpLoopEndVal1
                    CPntCol.Add(spl1.GetControlPointAt(i))
                    CPntWghtCol.Add(spl1.WeightAt(i))
                Next

                Dim TmpLoopEndVal2 As Integer = spl2.NumControlPoints - 1
                For i As Integer = 0 To TmpLoopEndVal2
                    CPntCol.Add(spl2.GetControlPointAt(i))
                    CPntWghtCol.Add(spl2.WeightAt(i))
                Next

                Knots = spl1.NurbsData.GetKnots
                ' Drop the last Degree+1 knots of the first spline and append all knots of the
                ' second. For example, degree 3 with 6 and 5 control points gives 10 and 9 knots.
                ' Keeping 6 + 9 = 15 knots matches 11 control points + 3 + 1.
                Dim MaxArrayIndex As Integer = Knots.Count - 1 - spl1.Degree - 1

                Dim TmpLoopEndVal4 As Integer = MaxArrayIndex
                For i As Integer = 0 To TmpLoopEndVal4
                    KnotCol.Add(Knots(i))
                Next

                For Each KnotValue As Double In spl2.NurbsData.GetKnots
                    KnotCol.Add(KnotValue)
                Next

                spl = New Spline(spl1.Degree, spl1.IsRational, False, spl1.IsPeriodic, _
                             CPntCol, KnotCol, _
                              CPntWghtCol, _
                              spl1.NurbsData.ControlPointTolerance, spl1.NurbsData.KnotTolerance)

                JoinedCurve = spl
                spl1.Dispose() : spl2.Dispose()

            End If
        Else

            Dim bIfClause2 As Boolean = typeStr = GetType(Autodesk.AutoCAD.DatabaseServices.Polyline).ToString
            If bIfClause2 Then
                Dim p1 As Polyline = CType(Curve1, Polyline)
                Dim p2 As Polyline = CType(Curve2, Polyline)

                Dim p As Polyline = p1
                ' Vertex 0 of the second polyline is skipped because it coincides with the last
                ' vertex of the first at the split point, which takes its bulge. Appended vertices
                ' keep their bulges (arcs stay arcs) and get width 0.
                p.SetBulgeAt(p1.NumberOfVertices - 1, p2.GetBulgeAt(0))
                For i2 As Integer = 1 To p2.NumberOfVertices - 1
                    p.AddVertexAt(p1.NumberOfVertices, p2.GetPoint2dAt(i2), p2.GetBulgeAt(i2), 0.0, 0.0)
                Next i2

                JoinedCurve = p
                If JoinedCurve.IsWriteEnabled Then
                Else
                    JoinedCurve.UpgradeOpen()
                End If

                p2.Dispose()

            Else
                Dim bIfClause3 As Boolean = typeStr = GetType(Autodesk.AutoCAD.DatabaseServices.Polyline2d).ToString
                ' A 2D polyline returns Nothing, which makes the caller report the join error.
                If bIfClause3 Then
                    MsgBox("2D-Polyline nicht unterstützt (bitte normale Polyline = LWPolyline verwenden)")
                Else
                    TORTERIOMessaging.MessageAdd2("Nicht unterstützer ElementTyp für 'PLineDriveEdit'")
                End If

            End If


        End If

        Return JoinedCurve


    End Function
#End Region

#Region "getBowlRoomGraph"


    Public Function getLzProfilePoints(ByVal BasePnt As Point3d, ByRef MinLZ As Double) As Point3dCollection
        'calc bowlRoom line as Point-collection
        'Pnt(0)... as starting point of collection
        'Pnt.Y ... LZ in meter (determinated by support of DistWindow and LW
        'Pnt.X .....first Pnt: Distance of first from BasePnt
        'Pnt.X [i] .. first Pnt: BasePnt + (Distance[i] between Points * i-Points since BasePnt)
        'with Points at the same distance (Piplelength in Sp) (determinated by support of DistWindow (0 as central Point of DistWinow)

        Dim BowlCol As New Point3dCollection
        Try
            Dim ProfileLenMeter As Double = pProjGlobalInfo.AchseSegDist

            Dim ProfileHalfSupportDistFzgPath As Integer = pProjGlobalInfo.getGlaettDistAsPositions

            Dim AlignmentPtsIL As IList(Of cAlignment.AlignmentPnt) = Spur.Values

            Dim RadianDegree As Double = 360 / (2 * Math.PI) 'get division factor for convert Radian in degree Degree = RadianAngl * 180 / pi

            'convert Theoretical LZ + Lz of LW in Sp as effective value for the line of Bowlroom

            Dim sngLz1 As Double = 0.0
            ' The loop stops at Count - 3, so the last two alignment points get no profile point.
            ' With fewer than three points the collection stays empty.
            For i As Integer = 0 To AlignmentPtsIL.Count - 3 Step 1 'from first to last but two - i
                Dim CurrDist As Double = i * ProfileLenMeter
                ' getLw is converted from radians to degrees, with RadianDegree = 57.2958.
                Dim CurrLw As Double = getLw(i) * RadianDegree 'calculate from current Steering Angle to next an Average needed Speed (toReach)
                Dim NextLw As Double = getLw(i + 1) * RadianDegree
                Dim CurrDistAl As Double = Math.Sqrt((AlignmentPtsIL.Item(i).X - AlignmentPtsIL(i + 1).X) * (AlignmentPtsIL.Item(i).X - AlignmentPtsIL(i + 1).X) + (AlignmentPtsIL(i).Y - AlignmentPtsIL(i + 1).Y) * (AlignmentPtsIL(i).Y - AlignmentPtsIL(i + 1).Y))  'Calculation of distance

                ' The change of angle in degrees is divided by the travel time over the segment.
                ' For example, 2 degrees over 5 m at 2.5 m/s takes 2 s and gives 1. A zero segment
                ' length yields Infinity or NaN rather than an exception.
                Dim CalculatedLZ As Double = Math.Abs((CurrLw - NextLw) / (CurrDistAl / pProjGlobalInfo.getSpeedMS))

                BowlCol.Add(New Point3d(BasePnt.X + CurrDist, BasePnt.Y + CalculatedLZ, 0))
            Next

            Dim currPosInd1 As Integer = 0
            Dim currPosInd2 As Integer = 0
            'smoothing calculation over position on curve with a sliding window mean
            'each point is assigned the mean of all points within a window symmetric about the corresponding point
            Dim RawLz As Point3d() = BowlCol.Cast(Of Point3d).ToArray()
            For i As Integer = 0 To AlignmentPtsIL.Count - 3

                ' The window is clamped at both ends, so the divisor shrinks there. With half
                ' width 2, i = 0 averages indices 0 to 2 and divides by 3.
                currPosInd1 = i - ProfileHalfSupportDistFzgPath
                If currPosInd1 < 0 Then currPosInd1 = 0

                currPosInd2 = i + ProfileHalfSupportDistFzgPath
                If currPosInd2 > AlignmentPtsIL.Count - 3 Then currPosInd2 = AlignmentPtsIL.Count - 3

                For j As Integer = currPosInd1 To currPosInd2
                    If j <> i Then
                        'only the middle element has the full weight for moving average
                        BowlCol(i) = New Point3d(BowlCol(i).X, BowlCol(i).Y + RawLz(j).Y, 0)
                    End If
                Next

                BowlCol(i) = New Point3d(BowlCol(i).X, BowlCol(i).Y / (currPosInd2 - currPosInd1 + 1), 0) 'average of Lz from position and positions[-/+SupportDistFzgPath]

                ' The maximum is measured relative to BasePnt.Y.
                If sngLz1 < BowlCol(i).Y - BasePnt.Y Then
                    sngLz1 = BowlCol(i).Y - BasePnt.Y
                End If

            Next
            MinLZ = sngLz1

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Lenkzeitdiagramm-Punktermittlung", ex)
            MinLZ = 0
            ' On any error the collection is emptied, so callers get no partial profile.
            BowlCol.Clear()
        End Try


        Return BowlCol

    End Function

#End Region 'bowl line for lz calc



#End Region 'AfterLoop-Handling and calc..
End Class 'HMapSkProject
