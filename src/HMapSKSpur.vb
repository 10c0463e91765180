' Keeps two shared, class-wide arrays for the current AutoCAD drawing: Spur, the plan points of a
' curve sampled at the project's segment distance, and LWxInfoMeter, a list of (ID, distance,
' value) change points that compresses the LwKorr values of the HMapSKFzg.FzSp grid.
' getLWxInfoPos_ToMeter encodes the grid into the list and setLWxInfoToArray expands the list back
' into the grid. readLWxInfo and saveLWxInfo move the list between memory and an Xrecord in the
' extension dictionary of the entity named by HMapSKProject.ProjPolyCOMHandle. setNewPosLW and
' resetLWx change the grid, then re-encode and save it, and transferLWxInfo copies the stored list
' from one entity to another. Because every LWx method works on the one shared list, a call
' overwrites what the previous call left there.
Imports TORTERIO.TORTERIOTools
Imports System.Windows.Forms
Imports HMapSkNET

Public Class HMapSKSpur

    Private Const AchsIDFirst = 0
    ''' <summary>
    ''' Key of the Xrecord, inside the entity's extension dictionary, that holds the flattened
    ''' LWxInfo triplets.
    ''' </summary>
    Private Const XDicKey As String = "HMapSK_LWxInfo"

    ''' <summary>
    ''' One sampled curve point in plan; the Z value of the source point is dropped.
    ''' </summary>
    Public Structure TSpPkt
        Dim X As Double
        Dim Y As Double
    End Structure

    ''' <summary>
    ''' One change point: from distance Dist (meters along the axis) on, row LWID of FzSp carries
    ''' the LwKorr value LW until the next entry with the same ID.
    ''' </summary>
    Public Class LWxInfo
        Public LWID As Integer
        Public Dist As Double
        Public LW As Double
        Public Sub New(ByVal ID As Integer, ByVal Dist As Double, ByVal LW As Double)
            LWID = ID
            Me.Dist = Dist
            Me.LW = LW
        End Sub

    End Class

    ''' <summary>
    ''' Filled by getSpurDetails and emptied at the start of each of its calls, so it holds points
    ''' only after a successful read.
    ''' </summary>
    Public Shared Spur() As TSpPkt = {}
    ''' <summary>
    ''' Working list shared by every LWx method; callers clear it before filling it, and the
    ''' two-argument readLWxInfo appends to whatever it already holds.
    ''' </summary>
    Public Shared LWxInfoMeter() As LWxInfo = {}
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Both methods clear only Spur; LWxInfoMeter keeps its content.
    ''' </summary>
    Public Shared Sub myInitialize()
        Spur = {}
    End Sub

    Public Shared Sub myFinalize()
        Spur = {}
    End Sub


    ''' <summary>
    ''' Read Spur Line with Coordinates into Array
    ''' </summary>
    ''' <param name="SpurHandle"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getSpurDetails(ByVal SpurHandle As String) As Boolean
        getSpurDetails = False
        ' Spur is emptied before any check, so a blank handle or a failed lookup never leaves the
        ' points of an earlier curve behind.
        ReDim Spur(-1)

        Dim DWGdoc As Autodesk.AutoCAD.ApplicationServices.Document, Lock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        If Not SpurHandle Is Nothing Then
            If SpurHandle.Trim.Length > 0 Then
                DWGdoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current()
                TrAct = Nothing
                Try
                    ' When a transaction is already active, the top one is borrowed and no lock is
                    ' taken, so Lock being set also marks that this method owns the transaction.
                    If DWGdoc.Database.TransactionManager.NumberOfActiveTransactions = 0 Then
                        Lock = DWGdoc.LockDocument()
                        TrAct = AppGlobal.TransAction_Create(DWGdoc.Database)
                    Else
                        TrAct = DWGdoc.TransactionManager.TopTransaction
                    End If
                    Dim ObjectID As Autodesk.AutoCAD.DatabaseServices.ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(DWGdoc.Database, SpurHandle.Trim)
                    If ObjectID.IsValid AndAlso Not ObjectID.IsErased Then
                        Dim SpurPoints As Autodesk.AutoCAD.Geometry.Point3dCollection
                        ' The curve is sampled at AchseSegDist, and only X and Y of each returned
                        ' point are kept.
                        SpurPoints = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.CurveToPoints(TrAct, ObjectID, HMapSKProject.SharedInstance.AchseSegDist, False, True)
                        If Not SpurPoints Is Nothing Then
                            ReDim Spur(SpurPoints.Count - 1)
                            Dim i As Integer = -1
                            For Each SpurPoint In SpurPoints
                                Dim SpurPoint3d As Autodesk.AutoCAD.Geometry.Point3d = CType(SpurPoint, Autodesk.AutoCAD.Geometry.Point3d)
                                i += 1
                                Spur(i).X = SpurPoint3d.X
                                Spur(i).Y = SpurPoint3d.Y

                            Next
                            ' i is the last index written, so True needs at least two points; a
                            ' single point leaves a one-element Spur but returns False.
                            If i > 0 Then
                                getSpurDetails = True
                            End If
                        Else
                            getSpurDetails = False
                        End If
                    Else
                        getSpurDetails = False
                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Spurlinienanalyse", "TORTERIO.HMapSkNET.HMapSKSpur.getSpurDetails", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    getSpurDetails = False
                Finally
                    ' Only a transaction this method created is closed here; a borrowed top
                    ' transaction is left to its owner.
                    If Not Lock Is Nothing Then
                        AppGlobal.TransAction_Close(TrAct, False)
                    End If
                    If Not Lock Is Nothing Then
                        Lock.Dispose()
                        Lock = Nothing
                    End If
                End Try
            Else
                ' Blank or whitespace-only handle: Spur is cleared and the result stays False.
                myFinalize()
            End If
        Else
            myFinalize()
        End If

    End Function

    ''' <summary>
    ''' Clearing the list makes setLWxInfoToArray take its zero branch, setting every LwKorr from
    ''' index 1 on to 0. saveLWxInfo then stores the empty state on the project entity as the single
    ''' -1 marker.
    ''' </summary>
    Public Shared Function resetLWx() As Boolean
        resetLWx = True
        Try
            ReDim LWxInfoMeter(-1)
            If setLWxInfoToArray(HMapSKFzg.FzSp, False) Then
                resetLWx = saveLWxInfo()
            End If
        Catch ex As Exception
            Diagnostics.Debug.Print("Err resetLWx")
            resetLWx = False
        End Try
    End Function

    ''' <summary>
    ''' Row AchsID + 1 is used because AchsID counts from 0 while grid rows start at 1. For example,
    ''' Pos = 3 with a column upper bound of 5 adds DeltaLW to columns 4 and 5 only, shifting all
    ''' later positions by the same amount.
    ''' </summary>
    Public Shared Function setNewPosLW(ByVal AchsID As Integer, ByVal Pos As Integer, ByVal DeltaLW As Double, ByVal SaveToEnt As Boolean) As Boolean
        'Set a specific Lw for a position and all position behind the position
        setNewPosLW = True
        Try
            ' An uninitialised or empty grid returns True without changing anything.
            If Not HMapSKFzg.FzSp Is Nothing AndAlso Not HMapSKFzg.FzSp.GetUpperBound(0) < 0 Then
                Dim newLwChanged As Boolean = False

                Dim lwOld As Double = 0.0
                ' If Pos is at or past the last column, the loop does not run, newLwChanged stays
                ' False, and nothing is saved.
                For i = Pos + 1 To HMapSKFzg.FzSp.GetUpperBound(1)
                    HMapSKFzg.FzSp(AchsID + 1, i).LwKorr += DeltaLW
                    newLwChanged = True
                Next

                If SaveToEnt Then
                    If newLwChanged Then
                        ' The whole grid is re-encoded rather than patched. The encoder only fills
                        ' the list when LPCount > 1, so with fewer rows an empty list is saved as
                        ' the -1 marker.
                        If getLWxInfoPos_ToMeter(HMapSKFzg.FzSp) Then
                            setNewPosLW = saveLWxInfo()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            setNewPosLW = False
        End Try
    End Function

    ''' <summary>
    ''' Setting LWx info from the meter list to Array FzSp
    ''' </summary>
    Public Shared Function setLWxInfoToArray(ByRef FzSp(,) As HMapSKFzg.TSpFzg, ByVal readInfoFromAchsEnt As Boolean) As Boolean
        ' Result stays True unless an exception is caught; the grid is changed in place through
        ' the ByRef parameter.
        setLWxInfoToArray = True
        Try
            If readInfoFromAchsEnt Then
                ' With readInfoFromAchsEnt the list is first replaced by what is stored on the
                ' project entity; otherwise the current in-memory list is expanded.
                readLWxInfo()
            End If

            ' An empty list is not an error: the Else branch zeroes every LwKorr from index 1 on.
            If Not LWxInfoMeter Is Nothing AndAlso Not LWxInfoMeter.GetUpperBound(0) < 0 Then
                For Pos = 1 To FzSp.GetUpperBound(1)
                    'End Position in Meter
                    Dim PosMtr As Double = Pos * HMapSKProject.SharedInstance.AchseSegDist
                    ' Example with AchseSegDist 10 and entries (1, 20, 0.5), (1, 40, 1.0): Pos 1
                    ' (10 m) gives 0, Pos 3 (30 m) gives 0.5, and Pos 4 (40 m) gives 1.0 for row
                    ' 1.
                    For i = 1 To FzSp.GetUpperBound(0)
                        Dim LW As Double = 0.0
                        Dim LwDist As Double = 0.0
                        For Each LWxInfoItem In LWxInfoMeter
                            If LWxInfoItem.LWID = i Then
                                ' Entries beyond the grid's total length (last column times
                                ' AchseSegDist) are ignored.
                                If LWxInfoItem.Dist <= FzSp.GetUpperBound(1) * HMapSKProject.SharedInstance.AchseSegDist Then
                                    ' The last matching entry in list order wins; lists built by
                                    ' getLWxInfoPos_ToMeter hold each ID's entries in ascending
                                    ' Dist, so that is the latest change at or before PosMtr.
                                    If LWxInfoItem.Dist <= PosMtr Then
                                        LwDist = LWxInfoItem.Dist
                                        LW = LWxInfoItem.LW
                                    End If
                                End If
                            End If
                        Next
                        ' Index 0 of both dimensions is never written by this method.
                        FzSp(i, Pos).LwKorr = LW
                    Next
                Next
            Else
                For Pos = 1 To FzSp.GetUpperBound(1)
                    For i = 1 To FzSp.GetUpperBound(0)
                        FzSp(i, Pos).LwKorr = 0.0
                    Next
                Next
            End If
        Catch ex As Exception
            Diagnostics.Debug.Print("Err getLWxInfoMeter_ToPositions")

            setLWxInfoToArray = False
        End Try
    End Function

    ''' <summary>
    ''' Inverse of setLWxInfoToArray: each row is run-length encoded into entries placed at the
    ''' meter position where its LwKorr value changes.
    ''' </summary>
    Public Shared Function getLWxInfoPos_ToMeter(ByRef FzSp(,) As HMapSKFzg.TSpFzg) As Boolean
        'Collect all position Changes in meter-list
        getLWxInfoPos_ToMeter = True
        Try
            ReDim LWxInfoMeter(-1)
            ' With LPCount of 1 or less the list is left empty, which saving turns into the -1
            ' marker.
            If HMapSKFzg.LPCount > 1 Then
                For LPw = 1 To FzSp.GetUpperBound(0)
                    Dim LwOld As Double = 0.0
                    For Pos = 1 To FzSp.GetUpperBound(1)
                        ' The walk starts from 0, so leading zeros produce no entry, and values
                        ' are compared exactly. With AchseSegDist 10 and row 2 holding 0, 0, 0.5,
                        ' 0.5, 0 at Pos 1 to 5, the entries are (2, 30, 0.5) and (2, 50, 0).
                        If Not FzSp(LPw, Pos).LwKorr = LwOld Then
                            LwOld = FzSp(LPw, Pos).LwKorr
                            Dim myLWxInfoMeter As New LWxInfo(LPw, HMapSKProject.SharedInstance.AchseSegDist * Pos, LwOld)
                            ReDim Preserve LWxInfoMeter(LWxInfoMeter.GetUpperBound(0) + 1)
                            LWxInfoMeter(LWxInfoMeter.GetUpperBound(0)) = myLWxInfoMeter
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            Diagnostics.Debug.Print("Err getLWxInfoPos_ToMeter")
            getLWxInfoPos_ToMeter = False
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored list from the project entity into LWxInfoMeter; with LPCount of 1 or less
    ''' it only clears the list.
    ''' </summary>
    Private Shared Function readLWxInfo() As Boolean
        readLWxInfo = True
        Dim dwgdoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim Lock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim Ent As Autodesk.AutoCAD.DatabaseServices.Entity

        ReDim LWxInfoMeter(-1)
        If HMapSKFzg.LPCount > 1 Then
            ' DeactivateUpdate is held True while the drawing is read and is reset after the Try
            ' block, including when an exception was caught.
            HMapSKProject.DeactivateUpdate = True
            Try
                dwgdoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current()
                'Get the current document and database
                If dwgdoc.TransactionManager.NumberOfActiveTransactions() = 0 Then
                    Lock = dwgdoc.LockDocument()
                End If

                ' Unlike getSpurDetails, a new transaction is always created; the document is
                ' locked only when no other transaction is active.
                TrAct = AppGlobal.TransAction_Create(dwgdoc.Database)

                Ent = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TrAct, dwgdoc.Database, HMapSKProject.ProjPolyCOMHandle, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)
                readLWxInfo = readLWxInfo(TrAct, Ent)
                AppGlobal.TransAction_Close(TrAct, True)
            Catch ex As Exception
                Diagnostics.Debug.Print("ERR readLPxInfo")
                readLWxInfo = False
            Finally
                AppGlobal.TransAction_Close(TrAct, False)
                If Not Lock Is Nothing Then
                    Lock.Dispose()
                    Lock = Nothing
                End If
            End Try
            HMapSKProject.DeactivateUpdate = False
        End If
    End Function
    ''' <summary>
    ''' Appends the entity's stored triplets to LWxInfoMeter without clearing it first; callers
    ''' clear the list beforehand.
    ''' </summary>
    Private Shared Function readLWxInfo(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity) As Boolean
        readLWxInfo = True
        Try
            If Ent.ExtensionDictionary.IsValid Then
                Dim EntXDictID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Ent.ExtensionDictionary
                Dim EntsDic As Autodesk.AutoCAD.DatabaseServices.DBDictionary = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, EntXDictID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.DBDictionary)

                'Nach Dictionary Verzeichnis filtern sofern angegeben
                If EntsDic.Contains(XDicKey) Then
                    Dim xRecord As Autodesk.AutoCAD.DatabaseServices.Xrecord = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, EntsDic.GetAt(XDicKey), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Xrecord)

                    Dim DicEntryXe() As Autodesk.AutoCAD.DatabaseServices.TypedValue = xRecord.Data.AsArray
                    If Not DicEntryXe Is Nothing Then
                        ' A single stored value, such as the -1 marker written for an empty list,
                        ' fails this check, so nothing is added.
                        If Not DicEntryXe.GetUpperBound(0) < 1 Then
                            Dim FoundAchsNr As Integer = -1
                            ' Values are read in groups of ID, distance and LW. If the count is
                            ' not a multiple of 3, indexing fails, the Catch reports it, and the
                            ' triplets already added stay in the list.
                            For AchItem = 0 To DicEntryXe.GetUpperBound(0) Step 3
                                Dim myLWxInfoMeter As New LWxInfo(CInt(DicEntryXe(AchItem).Value), CDbl(DicEntryXe(AchItem + 1).Value), CDbl(DicEntryXe(AchItem + 2).Value))
                                ReDim Preserve LWxInfoMeter(LWxInfoMeter.GetUpperBound(0) + 1)
                                LWxInfoMeter(LWxInfoMeter.GetUpperBound(0)) = myLWxInfoMeter
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error reading LWx-Info", "TORTERIO.HMapSkNET.HMapSKSpur.readLWxInfo", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
        End Try

    End Function


    ''' <summary>
    ''' Unlike the read wrapper, it writes regardless of LPCount, opening the project entity for
    ''' write so that its extension dictionary can be created or changed.
    ''' </summary>
    Public Shared Function saveLWxInfo() As Boolean
        saveLWxInfo = True

        HMapSKProject.DeactivateUpdate = True

        Dim dwgdoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim Lock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim Ent As Autodesk.AutoCAD.DatabaseServices.Entity
        Try
            dwgdoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current()
            'Get the current document and database
            If dwgdoc.TransactionManager.NumberOfActiveTransactions() = 0 Then
                Lock = dwgdoc.LockDocument()
            End If

            TrAct = AppGlobal.TransAction_Create(dwgdoc.Database)
            Ent = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TrAct, dwgdoc.Database, HMapSKProject.ProjPolyCOMHandle, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Entity)
            saveLWxInfo = saveLWxInfo(TrAct, Ent)
            AppGlobal.TransAction_Close(TrAct, True)
        Catch ex As Exception
            Diagnostics.Debug.Print("ERR saveLPxInfo")
            saveLWxInfo = False
        Finally
            AppGlobal.TransAction_Close(TrAct, False)
            If Not Lock Is Nothing Then
                Lock.Dispose()
                Lock = Nothing
            End If
        End Try

        HMapSKProject.DeactivateUpdate = False
    End Function
    ''' <summary>
    ''' Replaces the whole Xrecord content with the current LWxInfoMeter; returns True only when all
    ''' steps complete.
    ''' </summary>
    Public Shared Function saveLWxInfo(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity) As Boolean
        saveLWxInfo = False
        Try
            ' Creating the extension dictionary needs Ent to be open for write.
            If Not Ent.ExtensionDictionary.IsValid Then
                Ent.CreateExtensionDictionary()
            End If
            Dim EntXDictID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Ent.ExtensionDictionary
            Dim EntsDic As Autodesk.AutoCAD.DatabaseServices.DBDictionary = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, EntXDictID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.DBDictionary)

            Dim xRW As Autodesk.AutoCAD.DatabaseServices.Xrecord
            If Not EntsDic.Contains(XDicKey) Then
                xRW = New Autodesk.AutoCAD.DatabaseServices.Xrecord
            Else
                xRW = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, EntsDic.GetAt(XDicKey), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Xrecord)
            End If

            Dim rbuf As New Autodesk.AutoCAD.DatabaseServices.ResultBuffer

            If Not LWxInfoMeter Is Nothing AndAlso Not LWxInfoMeter.GetUpperBound(0) < 0 Then
                For i = 0 To LWxInfoMeter.GetUpperBound(0)
                    Dim LWxInfoItem As LWxInfo = LWxInfoMeter(i)
                    rbuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(Autodesk.AutoCAD.DatabaseServices.DxfCode.Int32, LWxInfoItem.LWID))
                    rbuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(Autodesk.AutoCAD.DatabaseServices.DxfCode.Real, LWxInfoItem.Dist))
                    rbuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(Autodesk.AutoCAD.DatabaseServices.DxfCode.Real, LWxInfoItem.LW))
                Next
            Else
                ' An empty list is stored as a single Int32 -1, which the reader's length check
                ' skips, so it reads back as empty.
                rbuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(Autodesk.AutoCAD.DatabaseServices.DxfCode.Int32, -1))
            End If

            xRW.Data = rbuf

            ' A new Xrecord must be added to the dictionary and registered with the transaction;
            ' an existing one opened from the dictionary is already owned there.
            If xRW.IsNewObject Then EntsDic.SetAt(XDicKey, xRW)
            If xRW.IsNewObject Then TrAct.AddNewlyCreatedDBObject(xRW, True)
            xRW = Nothing
            saveLWxInfo = True
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving LWx-Info", "TORTERIO.HMapSkNET.HMapSKSpur.saveLWxInfo", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Transfer LWxInfo from one Entity to Another
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="SourceEnt"></param>
    ''' <param name="DestEnt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function transferLWxInfo(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef SourceEnt As Autodesk.AutoCAD.DatabaseServices.Entity, ByRef DestEnt As Autodesk.AutoCAD.DatabaseServices.Entity) As Boolean
        ' Leaves LWxInfoMeter holding the source entity's triplets afterwards; the destination is
        ' reopened for write through its ObjectId when it was opened read-only.
        transferLWxInfo = False
        Try
            If Not SourceEnt Is Nothing AndAlso Not DestEnt Is Nothing Then
                Dim ModEnt As Autodesk.AutoCAD.DatabaseServices.Entity = DestEnt
                If Not ModEnt.IsWriteEnabled Then
                    ModEnt = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, DestEnt.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Entity)
                End If
                ' LWxInfoMeter is cleared, filled with the source triplets, and the whole list is
                ' then written to the destination.
                ReDim LWxInfoMeter(-1)
                If readLWxInfo(TrAct, SourceEnt) Then
                    transferLWxInfo = saveLWxInfo(TrAct, ModEnt)
                End If
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error transfering LWx-Info", "TORTERIO.HMapSkNET.HMapSKSpur.transferLWxInfo", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
        End Try

    End Function

End Class
