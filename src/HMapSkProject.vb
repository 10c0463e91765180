' Finds the one project-info block reference per AutoCAD document and keeps a shared project
' object for it. From that block it rebuilds the alignment, the Fzg data and positions on the
' track, and the drawings that depend on them. getCurrentProjectInfo reuses the cached shared
' instance or builds a new one under a document lock and transaction, marks the project-block
' stage as needing an update, and then runs updateProjectMain. The update-needed flags cascade:
' the project-block stage marks alignment and Fzg, and those in turn mark curves, diagrams,
' Sichtfelder, SichtAnfahrt and quick draw. updateProjectMain runs these stages in a fixed order
' in one transaction, clearing flags as stages finish and skipping every later stage once one
' fails.
Imports System
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.HMapSkNET.HMapSkTools
Imports TORTERIO_RegUpdate
Imports HMapSkNET_UC

Partial Public Class HMapSkProject
    Friend Const VerweisPosTolerance = 0.0001
    Friend Const BlockParameterName_Sichtbarkeit = "SICHTBARKEIT"
    Friend Const BlockAttName_DiagLwVerweis = "DIAGLW_VERWEIS"
    Friend Const BlockAttName_DiagLzVerweis = "DIAGLZ_VERWEIS"
    Private pAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
    Friend pProjectInfoBlRefID As ObjectId = ObjectId.Null        'Objekt-ID von ProjektInfo-Block
    ''' <summary>
    ''' Built with Me, so each project owns its own global-info object; getValuesFromProjInfoBlock
    ''' fills it from the block whose ID is held in pProjectInfoBlRefID, so that ID must be set
    ''' first.
    ''' </summary>
    Public pProjGlobalInfo As New ProjectGlobalInfo(Me)
    ''' <summary>
    ''' All stage flags start True, so the first updateProjectMain call on a new instance tries
    ''' every stage.
    ''' </summary>
    Private pUpdateNeeded_PROJBLOCK As Boolean = True
    Private pUpdateNeeded_FZG As Boolean = True
    Private pUpdateNeeded_ALIGNMENT As Boolean = True
    Private pUpdateNeeded_CURVES As Boolean = True
    Private pUpdateNeeded_DIAGRAMS As Boolean = True
    Private pUpdateNeeded_SICHTFELDER As Boolean = True
    Private pUpdateNeeded_SICHTANFAHRT As Boolean = True
    Private pUpdateNeeded_QDFZG As Boolean = True
    ''' <summary>
    ''' A negative value means no station has been drawn yet; updateProjectMain only saves and
    ''' restores view coordinates once this holds a distance of zero or more.
    ''' </summary>
    Private pLastDistOnCurve As Double = -1
    ''' <summary>
    ''' Filled by getSpurDetails with the current alignment's points, keyed and sorted by a Double;
    ''' it is Nothing when no valid alignment exists.
    ''' </summary>
    Public Spur As SortedList(Of Double, AlignmentTools.cAlignment.AlignmentPnt) = Nothing
    ''' <summary>
    ''' Redimensioned in calcFzgOnTrack to the upper bound of Fzg by the alignment point count minus
    ''' one, so Fzg must be filled before that call.
    ''' </summary>
    Public FzSp(,) As HMapSkProject.TSpFzg = {}
    Public LWxInfoMeter() As HMapSkProject.LWxInfo = {}
    Public Fzg() As HMapSkProject.TFzg = {}
    Public FP(,) As HMapSkProject.TFzgPkt = {}
    Public aTFzg_c As Integer = 0
    Public aTFzgPkt_c As Integer = 0
    Public aTFzgPkt_max As Integer = 0
    Public aTFzg() As HMapSkProject.TFzg
    Public aTFzgPkt(,) As HMapSkProject.TFzgPkt
    Public Const aTFzg_sc As Integer = 1
    Public Const aTFzgPkt_sc As Integer = 1

    Public Const FpMax As Integer = 150

    Public LpFzg As Integer = 1
    Public LpNr As Integer = 0
    Public LPCount As Integer = 0
    Private pFzgListCached As SortedList(Of Integer, FzgTools.cFZG) = Nothing
    Private pCurrentAlignmentA As AlignmentTools.cAlignment = Nothing
    Private pCurrentFzgList As SortedList(Of Integer, FzgTools.cFZG) = Nothing
    ''' <summary>
    ''' ReadOnly, so it is never replaced, only cleared; getCurrentProjectInfo treats an empty
    ''' collection as a sign that the project block must be read again.
    ''' </summary>
    Public ReadOnly AllObjIDs As New ObjectIdCollection()
    'Vorhandenes Projekt finden (statt neueinlesen und neu anlegen)
    'wird derzeit nur für Formularstart verwendet
    Friend Shared HMapSkProjectCurrentShared As HMapSkProject = Nothing
    'Eine HMapSK-Instanz FÜR ein Projekt einlesen
    Public Shared Function getCurrentProjectInfo(ByVal AcadDoc As Document,
                                                  ByVal reEvaluateProjectInfoBlock As Boolean,
                                                  NewProjBlockObjID As ObjectId) _
                                           As HMapSkProject
        ' Set by every branch that marks the project-block stage; only then is updateProjectMain
        ' run at the end, so a plain reuse of the cached instance triggers no update.
        Dim projectChanged As Boolean = False
        Dim retProject As HMapSkProject = Nothing
        ' Reuse needs all of these: a cached instance, no forced re-read, no newly chosen block,
        ' the same document, and a block reference that is still valid and not erased.
        If HMapSkProjectCurrentShared IsNot Nothing AndAlso
           Not reEvaluateProjectInfoBlock AndAlso
           Not NewProjBlockObjID.IsValid Then
            If AcadDoc.Equals(HMapSkProjectCurrentShared.pAcadDoc) Then
                If HMapSkProjectCurrentShared.pProjectInfoBlRefID.IsValid AndAlso
                   Not HMapSkProjectCurrentShared.pProjectInfoBlRefID.IsErased Then
                    retProject = HMapSkProjectCurrentShared
                    ' A cached instance with no object IDs is reused but marked for a full re-read
                    ' of its project block, which through the flag cascade also marks every later
                    ' stage.
                    If HMapSkProjectCurrentShared.AllObjIDs Is Nothing OrElse
                       HMapSkProjectCurrentShared.AllObjIDs.Count = 0 Then
                        retProject.setUpdateNeeded_PROJBLOCK()
                        projectChanged = True
                    End If
                End If
            End If
        End If
        ' Reached when reuse failed; the new instance is built from the drawing and becomes the
        ' shared one only if an active project block is found.
        If retProject Is Nothing Then
            retProject = New HMapSkProject
            retProject.pAcadDoc = AcadDoc
            Dim docLock As DocumentLock = Nothing
            Dim TrAct As Transaction = Nothing
            Try
                ' The lock is needed because the transaction may write the dynamic block property
                ' below, not only read.
                docLock = AcadDoc.LockDocument
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction
                retProject.registerEEDAppNames(TrAct)
                If TORTERIOAcTools2.Blocks.BlockExistsInDocument(TrAct, AcadDoc, My.Settings.HMapSK_ProjInfoBlockName) Then
                    Dim ProjBlockObjID As ObjectId = ObjectId.Null
                    Dim ObjIdsAll As ObjectIdCollection =
                        TORTERIOAcTools2.Selection.getBlockRefsByName(TrAct, AcadDoc.Database, My.Settings.HMapSK_ProjInfoBlockName)
                    If ObjIdsAll IsNot Nothing AndAlso ObjIdsAll.Count > 0 Then
                        ' With a chosen block given, this loop leaves at most that one block
                        ' "Activated". Example: refs A (active), B and C, with C given: A is set
                        ' to "Default", B is left as is, and C is set to "Activated" and marks the
                        ' project-block stage. References are matched by handle value.
                        If NewProjBlockObjID.IsValid AndAlso Not NewProjBlockObjID.IsErased Then
                            For Each ObjID As ObjectId In ObjIdsAll
                                If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                                    Dim CurrentBlockRef As BlockReference = DirectCast(TrAct.GetObject(ObjID, OpenMode.ForRead), BlockReference)
                                    If Not ObjID.Handle.Value = NewProjBlockObjID.Handle.Value Then
                                        If TORTERIOAcTools2.Blocks.BlockRefGetDynamicPropValue(CurrentBlockRef, HMapSkProject.BlockParameterName_Sichtbarkeit).ToString = "Activated" Then
                                            TORTERIOAcTools2.Blocks.BlockRefSetDynamicPropValue(CurrentBlockRef, HMapSkProject.BlockParameterName_Sichtbarkeit, "Default", False)
                                            retProject.pAcadDoc.TransactionManager.FlushGraphics()
                                        End If
                                    Else
                                        If Not TORTERIOAcTools2.Blocks.BlockRefGetDynamicPropValue(CurrentBlockRef, HMapSkProject.BlockParameterName_Sichtbarkeit).ToString = "Activated" Then
                                            TORTERIOAcTools2.Blocks.BlockRefSetDynamicPropValue(CurrentBlockRef, HMapSkProject.BlockParameterName_Sichtbarkeit, "Activated", False)
                                            retProject.pAcadDoc.TransactionManager.FlushGraphics()
                                            retProject.setUpdateNeeded_PROJBLOCK()
                                            projectChanged = True
                                        End If
                                    End If
                                End If
                            Next
                            ' The given ID is used as the project block after the loop, whether or
                            ' not it was switched during the loop.
                            ProjBlockObjID = NewProjBlockObjID
                        Else
                            ' Without a chosen block, the first reference whose property reads
                            ' "Activated" wins; if none does, ProjBlockObjID stays Null, and the
                            ' new instance gets no block and does not become the shared one.
                            For Each ObjID As ObjectId In ObjIdsAll
                                If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                                    Dim CurrentBlockRef As BlockReference = DirectCast(TrAct.GetObject(ObjID, OpenMode.ForRead), BlockReference)
                                    If TORTERIOAcTools2.Blocks.BlockRefGetDynamicPropValue(CurrentBlockRef, HMapSkProject.BlockParameterName_Sichtbarkeit).ToString = "Activated" Then
                                        ProjBlockObjID = CurrentBlockRef.ObjectId
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' Only here does the shared instance change, and only after the block values
                    ' are loaded into the new instance's global info.
                    If ProjBlockObjID.IsValid AndAlso Not ProjBlockObjID.IsErased Then
                        Dim ProjBlockRef As BlockReference = DirectCast(TrAct.GetObject(ProjBlockObjID, OpenMode.ForRead), BlockReference)
                        retProject.pProjectInfoBlRefID = ProjBlockRef.ObjectId
                        retProject.pProjGlobalInfo.getValuesFromProjInfoBlock(TrAct)
                        HMapSkProjectCurrentShared = retProject
                        retProject.setUpdateNeeded_PROJBLOCK()
                        projectChanged = True
                    End If
                Else
                    'kein Projekt-Block vorhanden => Info löschen
                    If HMapSkProjectCurrentShared IsNot Nothing AndAlso
                       HMapSkProjectCurrentShared.AllObjIDs IsNot Nothing AndAlso
                       HMapSkProjectCurrentShared.AllObjIDs.Count > 0 Then
                        ' This empties the previous shared instance, which stays in place, so the
                        ' next reuse check will mark its project block for a re-read.
                        HMapSkProjectCurrentShared.AllObjIDs.Clear()
                    End If
                    retProject.setUpdateNeeded_PROJBLOCK()
                    projectChanged = True
                End If
                ' Committing keeps any visibility changes made to the block references above.
                TrAct.Commit()
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Error getting ProjectInfo", ex, TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                ' On any failure the caller gets Nothing, and the update at the end is skipped.
                retProject = Nothing
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If docLock IsNot Nothing Then
                    docLock.Dispose()
                    docLock = Nothing
                End If
            End Try
        End If
        ' The update runs after the lock and transaction here are released; updateProjectMain
        ' takes its own lock if none is active.
        If projectChanged AndAlso retProject IsNot Nothing Then
            retProject.updateProjectMain()
        End If
        Return retProject
    End Function
    ''' <summary>
    ''' Marking the project block also marks alignment and Fzg, and through them every drawing
    ''' stage, so one call here makes updateProjectMain redo everything.
    ''' </summary>
    Public Sub setUpdateNeeded_PROJBLOCK()
        Me.pUpdateNeeded_PROJBLOCK = True
        Me.setUpdateNeeded_ALIGNMENT()
        Me.setUpdateNeeded_FZG()
    End Sub
    Public Sub setUpdateDone_PROJBLOCK()
        Me.pUpdateNeeded_PROJBLOCK = False
    End Sub
    ''' <summary>
    ''' The Fzg and alignment stages mark the same five dependent stages, so a change to either one
    ''' redraws curves, diagrams, Sichtfelder, SichtAnfahrt and quick draw.
    ''' </summary>
    Public Sub setUpdateNeeded_FZG()
        Me.pUpdateNeeded_FZG = True
        Me.setUpdateNeeded_CURVES()
        Me.setUpdateNeeded_DIAGRAMS()
        Me.setUpdateNeeded_SICHTFELDER()
        Me.setUpdateNeeded_SICHTANFAHRT()
        Me.setUpdateNeeded_QDFZG()
    End Sub
    Public Sub setUpdateDone_FZG()
        Me.pUpdateNeeded_FZG = False
    End Sub
    Public Sub setUpdateNeeded_ALIGNMENT()
        Me.pUpdateNeeded_ALIGNMENT = True
        Me.setUpdateNeeded_CURVES()
        Me.setUpdateNeeded_DIAGRAMS()
        Me.setUpdateNeeded_SICHTFELDER()
        Me.setUpdateNeeded_SICHTANFAHRT()
        Me.setUpdateNeeded_QDFZG()
    End Sub
    Public Sub setUpdateDone_ALIGNMENT()
        Me.pUpdateNeeded_ALIGNMENT = False
    End Sub
    Public Sub setUpdateNeeded_CURVES()
        Me.pUpdateNeeded_CURVES = True
    End Sub
    Public Sub setUpdateDone_CURVES()
        Me.pUpdateNeeded_CURVES = False
    End Sub
    Public Sub setUpdateNeeded_DIAGRAMS()
        Me.pUpdateNeeded_DIAGRAMS = True
    End Sub
    Public Sub setUpdateDone_DIAGRAMS()
        Me.pUpdateNeeded_DIAGRAMS = False
    End Sub
    Public Sub setUpdateNeeded_SICHTFELDER()
        Me.pUpdateNeeded_SICHTFELDER = True
    End Sub
    Public Sub setUpdateDone_SICHTFELDER()
        Me.pUpdateNeeded_SICHTFELDER = False
    End Sub
    Public Sub setUpdateNeeded_SICHTANFAHRT()
        Me.pUpdateNeeded_SICHTANFAHRT = True
    End Sub
    Public Sub setUpdateDone_SICHTANFAHRT()
        Me.pUpdateNeeded_SICHTANFAHRT = False
    End Sub
    Public Sub setUpdateNeeded_QDFZG()
        Me.pUpdateNeeded_QDFZG = True
    End Sub
    Public Sub setUpdateDone_QDFZG()
        Me.pUpdateNeeded_QDFZG = False
    End Sub
    ''' <summary>
    ''' Clears every flag without running any stage, so the next updateProjectMain does only what is
    ''' marked again after this call.
    ''' </summary>
    Public Sub setUpdateDone_ALL()
        Me.pUpdateNeeded_PROJBLOCK = False
        Me.pUpdateNeeded_FZG = False
        Me.pUpdateNeeded_ALIGNMENT = False
        Me.pUpdateNeeded_CURVES = False
        Me.pUpdateNeeded_DIAGRAMS = False
        Me.pUpdateNeeded_SICHTFELDER = False
        Me.pUpdateNeeded_SICHTANFAHRT = False
        Me.pUpdateNeeded_QDFZG = False
    End Sub

    ''' <summary>
    ''' Works on the application's active document, not on pAcadDoc. Each stage runs only while b is
    ''' still True, so the first failed step skips every later stage, and the flags of those later
    ''' stages stay set for the next call.
    ''' </summary>
    Public Sub updateProjectMain()
        Dim b As Boolean = True
        If AppLoad.AppInitialize.DocumentActive IsNot Nothing Then
            Dim doc As Document = AppLoad.AppInitialize.DocumentActive
            ' Records whether a lock already existed, so that the Finally block releases only a
            ' lock taken here.
            Dim lock0 As Boolean = AppLoad.AppInitialize.DocumentLockIsActive
            Dim TrAct As Transaction = Nothing
            Dim QDFzgAnzahl As Integer = -1
            Try
                If b Then
                    If Not lock0 Then
                        AppLoad.AppInitialize.DocumentLock()
                    End If
                    b = AppLoad.AppInitialize.DocumentLockIsActive
                End If
                If b Then
                    'Transaktion neu beginnen
                    TrAct = doc.Database.TransactionManager.StartTransaction
                    b = TrAct IsNot Nothing
                End If
                '  Von HMapSkProject_PROJBLOCK:
                If b AndAlso pUpdateNeeded_PROJBLOCK Then
                    ' The project-block stage needs a global-info object, a valid block ID and a
                    ' positive AchseSegDist; otherwise the UI panels are cleared and b stays
                    ' False, which skips every later stage.
                    b = pProjGlobalInfo IsNot Nothing AndAlso
                        pProjectInfoBlRefID.IsValid AndAlso
                        pProjGlobalInfo.AchseSegDist > 0
                    If b Then
                        ' ========== auslesen ==================
                        pProjGlobalInfo.getValuesFromProjInfoBlock(TrAct)
                        '-Steuerelemente für Sektionen füllen
                        AppLoad.HMapSkMainUI.updateFromHMapSkProj_PropertyGrid(Me)
                        ' Reading the block again can change the alignment or Fzg data, so both
                        ' are marked again even if they were already marked.
                        setUpdateNeeded_ALIGNMENT()
                        setUpdateNeeded_FZG()
                    Else
                        AppLoad.HMapSkMainUI.clearFzgTree()
                        AppLoad.HMapSkMainUI.updateFromHMapSkProj_Alignment(Nothing)
                        AppLoad.HMapSkMainUI.updateFromHMapSkProj_PropertyGrid(Nothing)
                    End If
                End If
                If b Then
                    ' A marked alignment is always dropped and fetched again by position; an
                    ' unmarked one is fetched again only when it is no longer valid.
                    If pUpdateNeeded_ALIGNMENT Then
                        Alignment_clear()
                        b = False
                    Else
                        b = Alignment_isValid()
                    End If
                    If Not b Then
                        Alignment_getByPos(TrAct)
                        b = Alignment_isValid()
                    End If
                End If
                '-Neue Trasse holen (nur wenn Änderung)
                If b AndAlso pUpdateNeeded_ALIGNMENT Then
                    ' getSpurDetails succeeds only when the alignment yields at least two points.
                    b = getSpurDetails(TrAct)
                    AppLoad.HMapSkMainUI.updateFromHMapSkProj_Alignment(Me)
                End If
                ' ======================================================================
                If b Then
                    ' Same pattern as the alignment: a marked Fzg list is rebuilt, an unmarked one
                    ' only when it is invalid.
                    If pUpdateNeeded_FZG Then
                        FzgList_clear()
                        b = False
                    Else
                        b = FzgList_isValid()
                    End If
                    If Not b Then
                        FzgList_getByPos(TrAct)
                        b = FzgList_isValid()
                    End If
                End If
                '-Fzg-Array neu aufbauen, wenn nicht mehr aktuell
                If b AndAlso Me.pUpdateNeeded_FZG Then
                    '-Fzg-Array für Projekt erzeugen
                    b = getFzgInfosToArrays(TrAct)
                End If
                ' Track positions depend on both Fzg and alignment data, so they are recomputed
                ' when either one changed. The done flags are cleared even when the result is not
                ' positive, so a failed calculation is not repeated until something marks a stage
                ' again.
                If b AndAlso (pUpdateNeeded_FZG OrElse pUpdateNeeded_ALIGNMENT) Then
                    'Fahrzeuge auf Trasse umsetzen
                    QDFzgAnzahl = calcFzgOnTrack(TrAct)
                    b = QDFzgAnzahl > 0
                    Me.setUpdateDone_ALIGNMENT()
                    Me.setUpdateDone_FZG()
                    If Me.pUpdateNeeded_PROJBLOCK Then
                        Me.setUpdateDone_PROJBLOCK()
                    End If
                End If
                ' Reached when there is no alignment, no Fzg, or a read error; the alignment list
                ' and panels in the UI are cleared so they no longer show stale project data.
                If Not b Then
                    'entweder kein Gleis, keine Fzge oder Fehler beim Einlesen
                    'in allen diesen Fällen soll die SPurliste für Diagramme "freigegeben" werden
                    AppLoad.HMapSkMainUI.updateFromHMapSkProj_Alignment(Nothing)
                    AppLoad.HMapSkMainUI.updateFromHMapSkProj_PropertyGrid(Nothing)
                    AppLoad.HMapSkMainUI.clearFzgTree()
                End If
                ' =============== zeichnen ====================
                Dim CurrentSpc As BlockTableRecord = Nothing
                ' Model space is opened for write because every drawing stage below adds or erases
                ' entities in it.
                If b Then
                    'Modelspace
                    CurrentSpc = TORTERIOAcTools2.Blocks.getModelSpace(TrAct, doc.Database, OpenMode.ForWrite)
                    b = (CurrentSpc IsNot Nothing)
                End If
                ' Curves are drawn only after a successful track calculation, because b is False
                ' otherwise.
                If b AndAlso pUpdateNeeded_CURVES Then
                    '-Kurven löschen und ggf. neu zeichnen
                    updateCurves(TrAct, CurrentSpc, True)
                    setUpdateDone_CURVES()
                End If
                'Schnellansicht der Fahrzeuge
                'löschen und neu zeichnen
                If b AndAlso Me.pUpdateNeeded_QDFZG Then
                    '-Layer für QuickDraw
                    Dim LayerID_QD As ObjectId =
                         TORTERIOAcTools2.General.createLayer(TrAct,
                                                         doc.Database,
                                                         My.Settings.HMapSK_FzgLayerName & My.Settings.HMapSK_QuickDrawLayerSuffix,
                                                         My.Settings.HMapSK_FzgLayerColorIndex,
                                                         -1, 0, "", True, True, 0)
                    '-alte QD-Obj löschen
                    HMapSkTools.FzgOnTrack.eraseQDObjects(TrAct,
                                                        True)
                    '-Daten aus View ermitteln
                    If Me.pLastDistOnCurve >= 0 Then
                        ' The current view is saved relative to the last drawn station only after
                        ' a station exists from an earlier quick draw.
                        HMapSkTools.FzgOnTrack.saveViewCoordsBeforeDraw(doc,
                                                                      TrAct,
                                                                      Me.pLastDistOnCurve)
                    End If
                    '----------------------------
                    Dim QDFzgCurrentEntry As Integer = AppLoad.HMapSkMainUI.pScrollPrevPosition
                    ' Draws the Fzg entry at the UI scroll position, using the shared instance's
                    ' alignment and AchseSegDist, on the quick-draw layer created above.
                    Dim CollectionOfCurveKeys As ObjectIdCollection =
                        HMapSkProjectCurrentShared.drawFzgSingle(TrAct,
                                                                 doc,
                                                                 CurrentSpc,
                                                                 LayerID_QD,
                                                                 HMapSkProjectCurrentShared.Alignment_getCurrent(),
                                                                 QDFzgCurrentEntry,
                                                                 HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist,
                                                                 False,
                                                                 Nothing,
                                                                 True)
                    ' The SichtAnfahrt and Sichtfeld drawings are always erased once drawFzgSingle
                    ' returned keys; the UI checkboxes decide only whether they are drawn again.
                    If CollectionOfCurveKeys IsNot Nothing AndAlso CollectionOfCurveKeys.Count > 0 Then
                        HMapSkTools.FzgOnTrack.HMapSK_SichtAnfahrtErase(doc,
                                                          TrAct)
                        If AppLoad.HMapSkMainUI.CHK_AnfahrtSichtDraw.Checked Then
                            HMapSkTools.FzgOnTrack.HMapSK_SichtAnfahrtDraw(doc,
                                                         TrAct,
                                                         CurrentSpc,
                                                         CollectionOfCurveKeys)
                        End If
                        HMapSkTools.FzgOnTrack.HMapSK_SichtfeldErase(doc,
                                                       TrAct)
                        If AppLoad.HMapSkMainUI.CHK_QuckDrawSichtfeldlinien.Checked Then
                            HMapSkTools.FzgOnTrack.HMapSK_SichtfeldDraw(doc,
                                                      TrAct,
                                                      CurrentSpc,
                                                      CollectionOfCurveKeys)
                        End If
                        'Koordinaten
                        Dim i As Integer = QDFzgCurrentEntry
                        If Me.pLastDistOnCurve >= 0 Then
                            ' The station distance is the entry index times AchseSegDist; for
                            ' example, entry 40 with AchseSegDist 0.5 gives 20.0. The view is
                            ' restored only when a distance was stored before, so the first quick
                            ' draw just stores it.
                            Me.pLastDistOnCurve = i * Me.pProjGlobalInfo.AchseSegDist
                            HMapSkTools.FzgOnTrack.setViewCoordsAfterDraw(doc,
                                                                          TrAct,
                                                                          Me.pLastDistOnCurve)
                        Else
                            Me.pLastDistOnCurve = i * Me.pProjGlobalInfo.AchseSegDist
                        End If
                        'Stationszeiger kopieren (wegen FZG-QD als globale Funktion)
                        If HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLW_Active Then
                            ' The station pointers are drawn at the same distance on the
                            ' quick-draw layer, so the erase at the start of the next quick draw
                            ' removes them together with the Fzg.
                            HMapSKDiag.LWDiag.drawStationPointer(TrAct,
                                                                 doc,
                                                                 CurrentSpc,
                                                                 Me.pLastDistOnCurve,
                                                                 LayerID_QD)
                        End If
                        If HMapSkProjectCurrentShared.pProjGlobalInfo.DiagLZ_Active Then
                            HMapSKDiag.LZDiag.drawStationPointer(TrAct,
                                                                 doc,
                                                                 CurrentSpc,
                                                                 Me.pLastDistOnCurve,
                                                                 LayerID_QD)
                        End If
                        doc.Editor.UpdateScreen()   '(zur Sicherheit)
                    Else
                        ' The error is reported, but the quick-draw flag below is still cleared,
                        ' so this drawing is not retried until the stage is marked again.
                        TORTERIOAcTools2.CommandLine.AcSendMessage("Fehler bei Fzg-Schnellansicht", True, False, True)
                    End If
                    setUpdateDone_QDFZG()
                End If
                ' Both diagrams are redrawn together whenever the diagram stage is marked, after
                ' the alignment and Fzg stages have succeeded.
                If b AndAlso pUpdateNeeded_DIAGRAMS Then
                    'LW-Diagramm
                    HMapSKDiag.LWDiag.updateDiag(TrAct, doc, CurrentSpc)
                    'LZ-Diagramm
                    HMapSKDiag.LZDiag.updateDiag(TrAct, doc, CurrentSpc)
                    setUpdateDone_DIAGRAMS()
                End If
                '=================================================================================================
                'Transaktion beenden
                If TrAct IsNot Nothing Then
                    ' Reached only when no exception occurred; without a commit, disposing the
                    ' transaction in Finally discards the drawing and data changes of this pass.
                    TrAct.Commit()
                    TrAct.Dispose()
                End If
            Catch ex As Exception
                ' Flags already cleared earlier in this pass stay cleared even though the
                ' transaction is not committed.
                TORTERIOMessaging.MessageAdd2("Fehler bei Main-Update HMapSK", ex, TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                ' Only a lock taken by this method is released, so a caller's lock stays in place.
                If Not lock0 Then
                    AppLoad.AppInitialize.DocumentUnLock()
                End If
                ' A screen refresh failure is ignored so that it cannot hide the outcome of the
                ' update.
                Try
                    doc.Editor.UpdateScreen()
                Catch ex As Exception
                End Try
            End Try
        Else
            'nichts offen, nichts vorhanden, nichts zu tun
        End If
    End Sub
    ''' <summary>
    ''' Returns the alignment point count minus one, or -1 when there is no active document, no
    ''' shared project, insufficient data, or an error; updateProjectMain treats only a positive
    ''' result as success.
    ''' </summary>
    Public Function calcFzgOnTrack(ByVal TrAct As Transaction) As Integer
        Dim RetVal As Integer = -1
        If AppLoad.AppInitialize.DocumentActive IsNot Nothing AndAlso
           HMapSkProjectCurrentShared IsNot Nothing Then
            ' Missing alignment or Fzg data is fetched by position first, so this method can also
            ' run outside the stage chain.
            If Not HMapSkProjectCurrentShared.Alignment_isValid() Then
                HMapSkProjectCurrentShared.Alignment_getByPos(TrAct)
            End If
            If Not HMapSkProjectCurrentShared.FzgList_isValid() Then
                HMapSkProjectCurrentShared.FzgList_getByPos(TrAct)
            End If
            If HMapSkProjectCurrentShared.Alignment_isValid() AndAlso
               HMapSkProjectCurrentShared.FzgList_isValid() Then
                Dim tmpTrAct As Transaction = Nothing
                Try
                    Dim db As Database = AppLoad.AppInitialize.DocumentActive.Database
                    tmpTrAct = TrAct
                    Dim Alignment As HMapSkTools.AlignmentTools.cAlignment = HMapSkProjectCurrentShared.Alignment_getCurrent()
                    Dim Spur As IList(Of AlignmentTools.cAlignment.AlignmentPnt) =
                        Alignment.getAlignmentPoints(tmpTrAct).Values
                    Dim FZL As SortedList(Of Integer, HMapSkTools.FzgTools.cFZG) = HMapSkProjectCurrentShared.FzgList_getCurrent()
                    ' Needs Fzg already filled by getFzgInfosToArrays; with 501 points and an Fzg
                    ' upper bound of 3, FzSp becomes 4 by 501 elements.
                    ReDim Me.FzSp(Me.Fzg.GetUpperBound(0), Alignment.getAlignmentPoints(TrAct).Count - 1)
                    ' The info setup and the first position must both come before the loop,
                    ' because each step of the loop builds on them.
                    Me.setLWxInfoToArray(Me.FzSp, True)
                    getFirstPosition(Alignment)
                    Dim SpNr As Integer = 0
                    ' Skips the first point (0) and the last point (Count-1); with 501 points the
                    ' loop covers 1 to 499.
                    For SpNr = 1 To Alignment.getAlignmentPoints(TrAct).Count - 2
                        Dim FzgNr As Integer
                        For FzgNr = 1 To Me.Fzg.GetUpperBound(0)
                            getAllPktForSpNr(Spur, SpNr)
                        Next FzgNr
                        ' Progress is written every 100 track points and overwrites the same
                        ' command-line text.
                        If SpNr Mod 100 = 0 Then
                            TORTERIOAcTools2.CommandLine.AcSendMessage(vbCr & Space(79) & vbCr & "Berechne SpurPkt: " & SpNr.ToString, False, False, True)
                        End If
                    Next SpNr
                    ' After the loop, SpNr is one past its upper bound, so with 501 points this
                    ' reports 500.
                    TORTERIOAcTools2.CommandLine.AcSendMessage(vbCr & Space(79) & vbCr & "Berechne SpurPkt: " & SpNr.ToString, False, False, True)
                    ' With 501 points this returns 500, which is positive, so updateProjectMain
                    ' counts it as success.
                    RetVal = Alignment.getAlignmentPoints(tmpTrAct).Count - 1
                    TORTERIOAcTools2.CommandLine.AcSendMessage(" ........ abgeschlossen", True, False, True)
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Fehler bei FzgSpur-Berechnung", ex, TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                Finally
                    ' The command prompt is restored whether the calculation succeeded or failed.
                    TORTERIOAcTools2.CommandLine.AcSendCommandPrompt()
                End Try
            Else
                TORTERIOMessaging.MessageAdd2("Unzureichende Daten für FzgSpur-Berechnung", Nothing, TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            End If
        End If
        'Aufruf in: updateProjectMain
        Return RetVal
    End Function
    ''' <summary>
    ''' Copies the shared instance's alignment points into Me.Spur; it returns True only when there
    ''' are at least two points, and sets Spur to Nothing when no valid alignment exists.
    ''' </summary>
    Public Function getSpurDetails(ByVal TrAct As Transaction) As Boolean
        Dim RetVal As Boolean = False
        If HMapSkProjectCurrentShared IsNot Nothing AndAlso
           HMapSkProjectCurrentShared.Alignment_isValid() Then
            Me.Spur = HMapSkProjectCurrentShared.Alignment_getCurrent().getAlignmentPoints(TrAct)
            RetVal = (Me.Spur IsNot Nothing AndAlso Me.Spur.Count > 1)
        Else
            Me.Spur = Nothing
        End If
        Return RetVal
    End Function
    'Aufruf in: updateProjectMain

End Class
