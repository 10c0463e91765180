' Collects the entry points of an AutoCAD add-in as Shared members. Each public action locks the
' current document and opens a transaction with TransAction_Create. It then edits model-space
' entities and commits with TransAction_Close; a second abort-close in Finally does nothing once
' the commit has cleared the variable. Actions started from a form go through
' HMapSKCommandStartFromInternal, which stores a method name and sends the HMapSKCommand command.
' HMapSKCommandStartFromCommandLine runs that stored name with CallByName on the instance made by
' myNew, framed by HMapSKCommandBeforeStart and HMapSKCommandAfterEnd, which save and restore
' layer and object snap. The project block reference lives in HMapSKProject.ProjBlRefCOM; the
' create and select methods set it, and the axis and vehicle methods write its dynamic properties.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString

''' <summary>
''' Every member is Shared; the single instance held in pAppGlobal exists only so CallByName has an
''' object to call methods on.
''' </summary>
Public Class AppGlobal
    ''' <summary>
    ''' Sole instance, created by myNew and cleared by myFinalize; while it is Nothing, command
    ''' dispatch through CallByName cannot reach any method.
    ''' </summary>
    Private Shared pAppGlobal As AppGlobal

    ''' <summary>
    ''' HMapSK-AutoCAD Handler für Document-Instanz (CAD).
    ''' </summary>
    Friend Shared pAcadDocLock As DocumentLock = Nothing

    ''' <summary>
    ''' EventHandling aktiv ?
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared pEventHandling_IsActive As Boolean = False

    ''' <summary>
    ''' Cache for getConfigBlockPaths; filled on the first call and reused afterwards.
    ''' </summary>
    Private Shared pConfigBlockPaths() As String

    ''' <summary>
    ''' Active layer name and OSMODE value captured by HMapSKCommandBeforeStart and written back by
    ''' HMapSKCommandAfterEnd when they differ.
    ''' </summary>
    Private Shared pAcadSave_CurrentLayer As String = ""
    Private Shared pAcadSave_Osnap As Integer = 0

    ''' <summary>
    ''' Name of the method of this class to run on the next command-line dispatch; set by
    ''' HMapSKCommandStartFromInternal and kept until overwritten.
    ''' </summary>
    Private Shared pHMapSKLastCommand As String = ""
    ''' <summary>
    ''' Message ID recorded at command start; HMapSKCommandAfterEnd shows only messages logged after
    ''' it.
    ''' </summary>
    Private Shared pLastErrID As Int64

    ''' <summary>
    ''' Returns the search directories for configuration blocks, built once from the HMapSKSymbolDir
    ''' setting with the apps-path placeholder expanded.
    ''' </summary>
    Public Shared Function getConfigBlockPaths() As String()
        ' Pfade für Suche von Konfigurations-Blöcken
        If pConfigBlockPaths Is Nothing OrElse pConfigBlockPaths.GetUpperBound(0) < 0 Then
            ' Semicolons and commas both act as separators: "C:\A;C:\B,C:\C" gives three entries.
            ' Empty parts from doubled separators stay in the array.
            pConfigBlockPaths = My.Settings.HMapSKSymbolDir.Replace(";", ",").Split(","c)
            If Not pConfigBlockPaths Is Nothing AndAlso pConfigBlockPaths.GetUpperBound(0) >= 0 Then
                For idx As Integer = 0 To pConfigBlockPaths.GetUpperBound(0)
                    ' The placeholder is replaced anywhere in each entry and the match is
                    ' case-sensitive, unlike the case-insensitive prefix test in HMapSKDirName.
                    pConfigBlockPaths(idx) = pConfigBlockPaths(idx).Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)
                Next
            End If
        End If

        Return pConfigBlockPaths
    End Function
    ''' <summary>
    ''' Must run before any command dispatch; repeated calls keep the existing instance.
    ''' </summary>
    Public Shared Sub myNew()
        If pAppGlobal Is Nothing Then pAppGlobal = New AppGlobal()
    End Sub

    ''' <summary>
    ''' Drops the instance; a later dispatch through HMapSKCommandStartFromCommandLine then has no
    ''' object to call on and ends in its catch.
    ''' </summary>
    Public Shared Sub myFinalize()
        pAppGlobal = Nothing
    End Sub


    ''' <summary>
    ''' TransactionManager-Action des angegebenen Dokuments
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function TransAction_Create(ByRef AcadDb As Database) As Transaction
        ' Returns Nothing when the database is Nothing or StartTransaction throws; both cases
        ' record a message instead of rethrowing, so callers must cope with a Nothing transaction.
        TransAction_Create = Nothing

        If AcadDb Is Nothing = False Then
            Try
                ' Both branches start a transaction the same way; an active transaction only adds
                ' a debug note, and the new one is nested inside it, so it has to be ended before
                ' the outer one.
                If AcadDb.TransactionManager.NumberOfActiveTransactions > 0 Then
                    Debug.Print("multiple transactions (TORTERIO.HMapSkNET.AppGlobal.TransAction_Create)")
                    TransAction_Create = AcadDb.TransactionManager.StartTransaction
                Else
                    TransAction_Create = AcadDb.TransactionManager.StartTransaction
                End If
            Catch ex As Exception
                MessageAdd("Error creating TransAction", "TORTERIO.HMapSkNET.AppGlobal.TransAction_Create", ex)
            End Try
        Else
            MessageAdd("Error creating TransAction, no Database defined!", "TORTERIO.HMapSkNET.AppGlobal.TransAction_Create")
        End If
    End Function

    ''' <summary>
    ''' Commits or aborts, then disposes, and clears the caller's variable through ByRef. Returns
    ''' True when TrAct is already Nothing or the commit or abort succeeds, and False only when
    ''' Commit or Abort throws; a failing Dispose is reported but leaves True. Because the variable
    ''' is cleared, committing inside Try and calling this again with False in Finally aborts only
    ''' when the commit was never reached.
    ''' </summary>
    Friend Shared Function TransAction_Close(ByRef TrAct As Transaction, ByVal Commit As Boolean) As Boolean
        TransAction_Close = True

        If TrAct Is Nothing = False Then
            Try
                If Commit Then
                    TrAct.Commit()
                Else
                    TrAct.Abort()
                End If
            Catch ex As Exception
                TransAction_Close = False
                MessageAdd("Error closing TransAction (1)", "TORTERIO.HMapSkNET.AppGlobal.TransAction_Close", ex)
            End Try

            ' Dispose is still attempted after a failed commit or abort so the transaction object
            ' is released.
            Try
                If TrAct.IsDisposed = False Then TrAct.Dispose()
            Catch ex As Exception
                MessageAdd("Error closing TransAction (2)", "TORTERIO.HMapSkNET.AppGlobal.TransAction_Close", ex)
            End Try
            TrAct = Nothing
        End If
    End Function

    ''' <summary>
    ''' Inserts a new project information block through the command line and makes it the current
    ''' project block. The previous reference is dropped and the project reinitialized first, so a
    ''' failed insert leaves no project block set.
    ''' </summary>
    Public Shared Sub HMapSK_ProjBlockCreate()

        HMapSKProject.ProjBlRefCOM = Nothing
        HMapSKProject.myInitialize(False)


        ''' Projekt-Block anlegen
        Dim ProjBl As String = BlockNameToFullName(Nothing, AcadDocument_Current, My.Settings.HMapSK_ProjInfoBlockName, New String() {HMapSKDirName(My.Settings.HMapSKSymbolDir)}, True)
        ' A Nothing or empty name means the block could not be resolved from the symbol directory,
        ' and nothing is inserted.
        If Not ProjBl Is Nothing AndAlso ProjBl.Length > 0 Then
            Dim AcadDocCOM As Autodesk.AutoCAD.Interop.IAcadDocument = Nothing
            Dim AttDia As Integer
            Dim AttReq As Integer
            Dim InsUnits As Integer
            Dim FileDia As Integer
            Dim VarsSaved As Boolean = False

            Try
                AcadDocCOM = TORTERIOAcadConn.TORTERIOAcConn.AcadDocCOM
                ' ATTDIA, ATTREQ, INSUNITS and FILEDIA are read and zeroed before the insert. The
                ' command line then takes the answers sent below instead of opening dialogs or
                ' asking for attribute values, and the block is not rescaled by unit conversion.
                AttDia = CType(AcadDocCOM.GetVariable("ATTDIA"), Integer)
                AcadDocCOM.SetVariable("ATTDIA", 0) 'Attributbearbeitung ausschalten

                AttReq = CType(AcadDocCOM.GetVariable("ATTREQ"), Integer)
                AcadDocCOM.SetVariable("ATTREQ", 0) 'Attributbearbeitung ausschalten

                InsUnits = CType(AcadDocCOM.GetVariable("INSUNITS"), Integer)  '   Insertion-Unit
                AcadDocCOM.SetVariable("INSUNITS", 0)

                FileDia = CType(AcadDocCOM.GetVariable("FILEDIA"), Integer)
                AcadDocCOM.SetVariable("FILEDIA", 0)

                ' Set only after all four values were read and changed; the Finally restores them
                ' only in that case.
                VarsSaved = True

                ''' voll funktionaler Befehls-Aufruf ( wenn Befehl nicht aktiv )

                Dim BlCnt As Integer = AcadDocCOM.ModelSpace.Count
                ' The model space count before the insert is kept just above. The scale setting
                ' becomes text with "." as decimal sign, so 0,5 under a German culture becomes 0.5
                ' as the command line expects.
                Dim ProjBlSc As String = My.Settings.HMapSK_ProjInfoBlockScale.ToString.Replace(",", ".")
                ' Answers the -INSERT prompts in order: block name, _S with the scale, _R with
                ' rotation 0, each ending with a carriage return.
                AcadDocCOM.SendCommand("_-insert" + vbCr + ProjBl + vbCr + "_S" + vbCr + ProjBlSc + vbCr + "_R" + vbCr + CType(0, String) + vbCr)

                ' A grown model space count is taken as proof that the insert worked, and the last
                ' model space item as the new block; if the count did not grow, no project block
                ' is set.
                If AcadDocCOM.ModelSpace.Count > BlCnt Then
                    ' CType throws when the last item is not a block reference; that case lands in
                    ' the catch below.
                    Dim BlRefCOM As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = CType(AcadDocCOM.ModelSpace.Item(AcadDocCOM.ModelSpace.Count - 1), Autodesk.AutoCAD.Interop.Common.AcadBlockReference)
                    If Not BlRefCOM Is Nothing Then
                        ' Assigned before the layer move, so the project keeps this block even if
                        ' the layer step throws.
                        HMapSKProject.ProjBlRefCOM = BlRefCOM

                        ' The layer comparison ignores case; the block is moved only when it
                        ' landed on a different layer.
                        If (BlRefCOM.Layer.ToUpper <> My.Settings.HMapSK_ProjInfoBlockLayer.ToUpper) Then
                            Dim pLayerCOM As Autodesk.AutoCAD.Interop.Common.AcadLayer = Nothing
                            Try
                                ' Layers.Item throws for an unknown name, so the catch branch
                                ' creates the layer instead.
                                pLayerCOM = AcadDocCOM.Layers.Item(My.Settings.HMapSK_ProjInfoBlockLayer)
                            Catch ex As Exception
                                pLayerCOM = AcadDocCOM.Layers.Add(My.Settings.HMapSK_ProjInfoBlockLayer)
                            End Try

                            If Not pLayerCOM Is Nothing Then
                                ' Uses the name as stored on the layer, so the block gets the
                                ' layer's own spelling.
                                BlRefCOM.Layer = pLayerCOM.Name()
                            End If
                        End If
                    Else
                        MessageAdd("Fehler beim Projektblock setzen (2)", "TORTERIO.HMapSK.AppGlobal.HMapSK_ProjBlockCreate")
                    End If
                Else
                End If
            Catch ex As Exception
                MessageAdd("Fehler beim Projektblock setzen", "TORTERIO.HMapSK.AppGlobal.HMapSK_ProjBlockCreate", ex)
            Finally
                If VarsSaved Then
                    AcadDocCOM.SetVariable("ATTDIA", AttDia) 'Attributbearbeitung wieder zurücksetzen
                    AcadDocCOM.SetVariable("ATTREQ", AttReq) 'Attributbearbeitung wieder zurücksetzen

                    AcadDocCOM.SetVariable("INSUNITS", InsUnits)
                    AcadDocCOM.SetVariable("FILEDIA", FileDia)

                End If
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick an existing project block and makes it current. The project is
    ''' reinitialized and given the COM reference only after the lock is released, and only when a
    ''' block was found.
    ''' </summary>
    Public Shared Sub HMapSK_ProjBlockSelect()


        Dim pAcadDoc As Document = Nothing
        Dim pAcadDocLock As DocumentLock = Nothing
        Dim pTrAct As Transaction = Nothing

        Dim pBlRef As BlockReference = Nothing
        Dim pBlRefCOM As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = Nothing
        Try
            pAcadDoc = AcadDocument_Current
            ' Locked for the whole selection and released in Finally before the project is
            ' updated.
            pAcadDocLock = pAcadDoc.LockDocument

            pTrAct = TransAction_Create(pAcadDoc.Database)

            ' Filters the pick to blocks named HMapSKProject.HMapSkProjBlockName; an invalid or
            ' erased ObjectId leaves pBlRef Nothing.
            Dim pProjBlId As ObjectId = selectSingle_byBlockName(pTrAct, pAcadDoc, HMapSKProject.HMapSkProjBlockName, "HMapSK ProjektInformationsBlock wählen: ")

            If pProjBlId.IsValid AndAlso pProjBlId.IsErased = False Then
                pBlRef = getObjectByObjectID(pTrAct, pProjBlId)
            End If

            If Not pBlRef Is Nothing Then
                pBlRefCOM = pBlRef.AcadObject
            End If
        Catch ex As Exception
            MessageAdd("Fehler bei Selektion eines HMapSK-ProjektInfoBlock", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_ProjBlockSelect", ex)
        Finally
            ' Always aborts: nothing is changed, and the transaction only serves as a reading
            ' context.
            TransAction_Close(pTrAct, False)

            If Not pAcadDocLock Is Nothing Then
                pAcadDocLock.Dispose()
                pAcadDocLock = Nothing
            End If
        End Try

        If Not pBlRefCOM Is Nothing Then
            HMapSKProject.myInitialize(False)
            HMapSKProject.ProjBlRefCOM = pBlRefCOM
        End If
    End Sub
    ''' <summary>
    ''' Aligns the project block to a picked axis curve. It writes into the block's dynamic
    ''' properties the block-space distance and angle from its "Abstand" grip point to the curve's
    ''' start point. It uses the stored project block when there is one, otherwise asks the user to
    ''' pick it.
    ''' </summary>
    Public Shared Sub HMapSK_ProjBlockSelAchse()
        Dim pAcadDoc As Document = Nothing
        Dim pAcadDocLock As DocumentLock = Nothing
        Dim pTrAct As Transaction = Nothing

        Dim pBlRef As BlockReference = Nothing
        Dim pBlRefCOM As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = Nothing
        Try
            pAcadDoc = AcadDocument_Current
            pAcadDocLock = pAcadDoc.LockDocument

            Dim pBlRef_found As Boolean = True
            pTrAct = TransAction_Create(pAcadDoc.Database)

            ' With a stored block, the object is reopened by its handle for writing inside this
            ' transaction.
            If HMapSKProject.ProjBlRefCOM Is Nothing Then
                Dim pProjBlId As ObjectId = selectSingle_byBlockName(pTrAct, pAcadDoc, HMapSKProject.HMapSkProjBlockName, vbCrLf & "HMapSK ProjektInformationsBlock wählen: ")

                If pProjBlId.IsValid AndAlso pProjBlId.IsErased = False Then
                    pBlRef = getObjectByObjectID(pTrAct, pProjBlId)
                End If
                pBlRef_found = False
            Else
                ' ** sieht eigentlich funktional falsch aus !! **  die Referenz auf das Block-Element verfällt ... 
                pBlRef = getObjectByHandle(pTrAct, pAcadDoc.Database, HMapSKProject.ProjBlRefCOMHandle, OpenMode.ForWrite)
            End If

            If Not pBlRef Is Nothing Then
                ' Nothing picked leaves the block unchanged, and the transaction is aborted in
                ' Finally.
                Dim pAchseCrv As Curve = selectSingleCurve(pTrAct, pAcadDoc, vbCrLf & "Zugachse für ProjektInformationsBlock wählen: ")
                If pAchseCrv Is Nothing = False Then

                    Dim pAchsepStart As Point3d = pAchseCrv.StartPoint
                    Dim pDynPropColl As Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferencePropertyCollection

                    pDynPropColl = pBlRef.DynamicBlockReferencePropertyCollection
                    pDynPropColl = pBlRef.DynamicBlockReferencePropertyCollection

                    ' Finds "Abstand" ignoring case and keeps its position; the code relies on the
                    ' next two properties being the angle and then the grip point.
                    Dim pPropIdx As Integer = 0
                    Dim pVisiIdx As Integer = -1
                    Dim pDynProps As Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferencePropertyCollection = pDynPropColl

                    For Each pProp As Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferenceProperty In pDynProps
                        If pProp.PropertyName.ToUpper = "Abstand".ToUpper Then pVisiIdx = pPropIdx : Exit For
                        pPropIdx += 1
                    Next

                    If pVisiIdx >= 0 Then
                        ' The grip point is in block coordinates. It is moved to world space with
                        ' BlockTransform, the vector to the curve start is taken there, and that
                        ' vector is mapped back with the inverse. Example without scale or
                        ' rotation: block at (100,0), grip at (10,0), curve start at (120,0) gives
                        ' vector (10,0), length 10, angle 0.
                        Dim pAbstand As Point3d = CType(pDynProps(pVisiIdx + 2).Value, Point3d)
                        Dim pVec As Vector3d = pAbstand.TransformBy(pBlRef.BlockTransform).GetVectorTo(pAchsepStart).TransformBy(pBlRef.BlockTransform.Inverse)

                        ' The block-space length is stored, as the reference scale already
                        ' applies to it. Example: at scale 2, a world distance of 10 becomes 5 in
                        ' block space, and 5 is stored.
                        pDynProps(pVisiIdx).Value = pVec.Length
                        ' AngleOnPlane on the default XY plane measures from the X axis. When
                        ' AcadApp_VersionMain is "16" the angle is turned by π: a vector (0,5,0)
                        ' is written as π/2, or as 3π/2 for "16".
                        If AcadApp_VersionMain = "16" Then
                            pDynProps(pVisiIdx + 1).Value = pVec.AngleOnPlane(New Plane) + Math.PI
                        Else
                            pDynProps(pVisiIdx + 1).Value = pVec.AngleOnPlane(New Plane)
                        End If

                        ' The COM reference is taken before the commit and handed to the project
                        ' only after the lock is released, and only on this path.
                        pBlRefCOM = pBlRef.AcadObject
                        ' Commits and clears pTrAct, so the abort in Finally is skipped.
                        TransAction_Close(pTrAct, True)
                    End If
                End If
            End If
        Catch ex As Exception
            MessageAdd("Fehler bei Achsenzuweisung", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_ProjBlockSelAchse", ex)
        Finally
            TransAction_Close(pTrAct, False)

            If Not pAcadDocLock Is Nothing Then
                pAcadDocLock.Dispose()
                pAcadDocLock = Nothing
            End If
        End Try

        If Not pBlRefCOM Is Nothing Then
            HMapSKProject.myInitialize(False)
            HMapSKProject.ProjBlRefCOM = pBlRefCOM
        End If


    End Sub
    ''' <summary>
    ''' Same procedure as HMapSK_ProjBlockSelAchse, but the target is the insertion point of a
    ''' picked vehicle block and the properties start at "Abstand1". A pick that HMapSKFzg.isFzg
    ''' rejects is reported, and an empty pick ends silently.
    ''' </summary>
    Public Shared Sub HMapSK_ProjBlockSelFzg()
        Dim AcadDoc As Document = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing

        Dim BlRef As BlockReference = Nothing
        Dim BlRefCOM As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = Nothing
        Try
            AcadDoc = AcadDocument_Current
            AcadDocLock = AcadDoc.LockDocument

            Dim BlRef_found As Boolean = True
            TrAct = TransAction_Create(AcadDoc.Database)

            If HMapSKProject.ProjBlRefCOM Is Nothing Then
                Dim pProjBlId As ObjectId = selectSingle_byBlockName(TrAct, AcadDoc, HMapSKProject.HMapSkProjBlockName, vbCrLf & "HMapSK ProjektInformationsBlock wählen: ")

                If pProjBlId.IsValid AndAlso pProjBlId.IsErased = False Then
                    BlRef = getObjectByObjectID(TrAct, pProjBlId)
                End If
                BlRef_found = False
            Else
                BlRef = getObjectByHandle(TrAct, AcadDoc.Database, HMapSKProject.ProjBlRefCOMHandle, OpenMode.ForWrite)
            End If

            If Not BlRef Is Nothing Then
                ' Only block references are offered in the pick, through the type name passed as
                ' filter.
                Dim pFzg As Autodesk.AutoCAD.DatabaseServices.BlockReference = selectSingle_byGeomName(TrAct, AcadDoc, vbCrLf & "HMapSK Zugfahrzeug wählen: ", GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference).ToString)
                If Not pFzg Is Nothing AndAlso HMapSKFzg.isFzg(TrAct, pFzg) Then

                    Dim pFzgPnt As Point3d = pFzg.Position
                    Dim pDynPropColl As Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferencePropertyCollection

                    pDynPropColl = BlRef.DynamicBlockReferencePropertyCollection
                    pDynPropColl = BlRef.DynamicBlockReferencePropertyCollection

                    Dim pPropIdx As Integer = 0
                    Dim pVisiIdx As Integer = -1
                    Dim pDynProps As Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferencePropertyCollection = pDynPropColl

                    For Each pProp As Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferenceProperty In pDynProps
                        If pProp.PropertyName.ToUpper = "Abstand1".ToUpper Then pVisiIdx = pPropIdx : Exit For
                        pPropIdx += 1
                    Next

                    If pVisiIdx >= 0 Then
                        Dim pAbstand As Point3d = CType(pDynProps(pVisiIdx + 2).Value, Point3d)

                        ' Example: block rotated 90° at the origin, grip at block (0,0), vehicle
                        ' at world (0,8). The world vector (0,8) maps back to block vector (8,0),
                        ' so length 8 and angle 0 are stored.
                        Dim pVec As Vector3d = pAbstand.TransformBy(BlRef.BlockTransform).GetVectorTo(pFzgPnt).TransformBy(BlRef.BlockTransform.Inverse)

                        pDynProps(pVisiIdx).Value = pVec.Length

                        If AcadApp_VersionMain = "16" Then
                            pDynProps(pVisiIdx + 1).Value = pVec.AngleOnPlane(New Plane) + Math.PI
                        Else
                            pDynProps(pVisiIdx + 1).Value = pVec.AngleOnPlane(New Plane)
                        End If

                        BlRefCOM = BlRef.AcadObject
                        TransAction_Close(TrAct, True)
                    End If
                ElseIf Not pFzg Is Nothing AndAlso HMapSKFzg.isFzg(TrAct, pFzg) = False Then
                    MessageAdd("gewähltes Element ist kein Fahrzeug", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_ProjBlockSelFzg")
                End If
            End If
        Catch ex As Exception
            MessageAdd("Fehler bei Achsenzuweisung", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_ProjBlockSelAchse", ex)
        Finally
            TransAction_Close(TrAct, False)

            If Not AcadDocLock Is Nothing Then
                AcadDocLock.Dispose()
                AcadDocLock = Nothing
            End If
        End Try

        If Not BlRefCOM Is Nothing Then
            HMapSKProject.myInitialize(False)
            HMapSKProject.ProjBlRefCOM = BlRefCOM
        End If


    End Sub

    ''' <summary>
    ''' Draws the vehicle on the vehicle layer at one or several positions along the track, with the
    ''' positions read from the main form.
    ''' </summary>
    Public Shared Sub HMapSK_FzgDraw()
        Dim AcadDoc As Document = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing

        Try
            AcadDoc = AcadDocument_Current
            AcadDocLock = AcadDoc.LockDocument

            Dim ModelSpace As BlockTableRecord
            Dim FzgLayerID As ObjectId
            Dim IsPosStart As Integer
            Dim IsPosEnd As Integer
            Dim IsPosStep As Integer

            TrAct = TransAction_Create(AcadDoc.Database)

            ModelSpace = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
            ' Layer name and color index come from settings; the other createLayer arguments are
            ' fixed.
            FzgLayerID = createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_FzgLayerName, My.Settings.HMapSK_FzgLayerColorIndex, -1, 0, "", True, True, Nothing)

            ' Val reads the leading number of the text and Int floors it: "12.7" gives 12, and
            ' text without a leading number gives 0.
            IsPosStart = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosStart.Text))
            IsPosEnd = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosEnd.Text))
            IsPosStep = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosStepSize.Text))

            ' A range is drawn only when end exceeds start and step is positive. Start 0, end 100,
            ' step 20 draws several positions; 50, 50, 10 or a step of 0 falls back to a single
            ' drawing at the start position.
            If (IsPosEnd > IsPosStart AndAlso IsPosStep > 0) Then
                HMapSKFzg.drawFzgMultiple(TrAct, AcadDoc, ModelSpace, FzgLayerID, HMapSKSpur.Spur, IsPosStart, IsPosEnd, IsPosStep, HMapSKProject.SharedInstance.AchseSegDist, False)
            Else
                HMapSKFzg.drawFzgSingle(TrAct, AcadDoc, ModelSpace, FzgLayerID, HMapSKSpur.Spur, IsPosStart, HMapSKProject.SharedInstance.AchseSegDist, False)
            End If

            ' The commit clears TrAct so the Finally close does nothing. An earlier exception
            ' leaves TrAct set, and the Finally then aborts everything drawn in this call.
            TransAction_Close(TrAct, True)
        Catch ex As Exception
            MessageAdd("Fehler bei Zeichnen des Fahrzeugs", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_FzgDraw", ex)
        Finally
            TransAction_Close(TrAct, False)

            If Not AcadDocLock Is Nothing Then
                AcadDocLock.Dispose()
                AcadDocLock = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Same flow as HMapSK_FzgDraw; the only difference is the True flag and GetType(Hatch) passed
    ''' to the drawing routines.
    ''' </summary>
    Public Shared Sub HMapSK_FzgDrawHatchOnly()
        Dim AcadDoc As Document = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing

        Try
            AcadDoc = AcadDocument_Current
            AcadDocLock = AcadDoc.LockDocument

            Dim ModelSpace As BlockTableRecord
            Dim FzgLayerID As ObjectId
            Dim IsPosStart As Integer
            Dim IsPosEnd As Integer
            Dim IsPosStep As Integer

            TrAct = TransAction_Create(AcadDoc.Database)

            ModelSpace = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
            FzgLayerID = createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_FzgLayerName, My.Settings.HMapSK_FzgLayerColorIndex, -1, 0, "", True, True, Nothing)

            IsPosStart = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosStart.Text))
            IsPosEnd = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosEnd.Text))
            IsPosStep = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosStepSize.Text))

            If (IsPosEnd > IsPosStart AndAlso IsPosStep > 0) Then
                HMapSKFzg.drawFzgMultiple(TrAct, AcadDoc, ModelSpace, FzgLayerID, HMapSKSpur.Spur, IsPosStart, IsPosEnd, IsPosStep, HMapSKProject.SharedInstance.AchseSegDist, True, GetType(Hatch))
            Else
                HMapSKFzg.drawFzgSingle(TrAct, AcadDoc, ModelSpace, FzgLayerID, HMapSKSpur.Spur, IsPosStart, HMapSKProject.SharedInstance.AchseSegDist, True, GetType(Hatch))
            End If

            TransAction_Close(TrAct, True)
        Catch ex As Exception
            MessageAdd("Fehler bei Erstellen der Hüllkruvenschraffur", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_FzgDrawHatchOnly", ex)
        Finally
            TransAction_Close(TrAct, False)

            If Not AcadDocLock Is Nothing Then
                AcadDocLock.Dispose()
                AcadDocLock = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Same flow as HMapSK_FzgDraw, passing True and GetType(Region) to the drawing routines.
    ''' </summary>
    Public Shared Sub HMapSK_FzgDrawRegionOnly()
        Dim AcadDoc As Document = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing

        Try
            AcadDoc = AcadDocument_Current
            AcadDocLock = AcadDoc.LockDocument

            Dim ModelSpace As BlockTableRecord
            Dim FzgLayerID As ObjectId
            Dim IsPosStart As Integer
            Dim IsPosEnd As Integer
            Dim IsPosStep As Integer

            TrAct = TransAction_Create(AcadDoc.Database)

            ModelSpace = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
            FzgLayerID = createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_FzgLayerName, My.Settings.HMapSK_FzgLayerColorIndex, -1, 0, "", True, True, Nothing)

            IsPosStart = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosStart.Text))
            IsPosEnd = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosEnd.Text))
            IsPosStep = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosStepSize.Text))

            If (IsPosEnd > IsPosStart AndAlso IsPosStep > 0) Then
                HMapSKFzg.drawFzgMultiple(TrAct, AcadDoc, ModelSpace, FzgLayerID, HMapSKSpur.Spur, IsPosStart, IsPosEnd, IsPosStep, HMapSKProject.SharedInstance.AchseSegDist, True, GetType(Region))
            Else
                HMapSKFzg.drawFzgSingle(TrAct, AcadDoc, ModelSpace, FzgLayerID, HMapSKSpur.Spur, IsPosStart, HMapSKProject.SharedInstance.AchseSegDist, True, GetType(Region))
            End If

            TransAction_Close(TrAct, True)
        Catch ex As Exception
            MessageAdd("Fehler bei Erstellen der Hüllkurven", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_FzgDrawRegionOnly", ex)
        Finally
            TransAction_Close(TrAct, False)

            If Not AcadDocLock Is Nothing Then
                AcadDocLock.Dispose()
                AcadDocLock = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Uses the MarkLWMax layer settings instead of the vehicle layer and calls one routine for
    ''' both single and multiple positions.
    ''' </summary>
    Public Shared Sub HMapSK_FzgDrawLWUeberSchreitungen()
        Dim AcadDoc As Document = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing

        Try
            AcadDoc = AcadDocument_Current
            AcadDocLock = AcadDoc.LockDocument

            Dim ModelSpace As BlockTableRecord
            Dim FzgLayerID As ObjectId
            Dim IsPosStart As Integer
            Dim IsPosEnd As Integer
            Dim IsPosStep As Integer

            TrAct = TransAction_Create(AcadDoc.Database)

            ModelSpace = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
            FzgLayerID = createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_MarkLWMaxLayerName, My.Settings.HMapSK_MarkLWMaxLayerColorIndex, -1, 0, "", True, True, Nothing)

            IsPosStart = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosStart.Text))
            IsPosEnd = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosEnd.Text))
            IsPosStep = Int(Val(HMapSKLoad.HMapSKMainUI.TXT_FzgPosStepSize.Text))

            ' An invalid range collapses to the start position: start 30, end 10 sets end to 30,
            ' so start and end are equal.
            If Not (IsPosEnd > IsPosStart AndAlso IsPosStep > 0) Then IsPosEnd = IsPosStart

            HMapSKFzg.drawFzgLWUeberschreitungen(TrAct, AcadDoc, ModelSpace, FzgLayerID, HMapSKSpur.Spur, IsPosStart, IsPosEnd, IsPosStep, HMapSKProject.SharedInstance.AchseSegDist)

            TransAction_Close(TrAct, True)
        Catch ex As Exception
            MessageAdd("Fehler bei Erstellung der LW-Überschreitungen", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_FzgDrawLWUeberSchreitungen", ex)
        Finally
            TransAction_Close(TrAct, False)

            If Not AcadDocLock Is Nothing Then
                AcadDocLock.Dispose()
                AcadDocLock = Nothing
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Builds view-field results for a vehicle. It takes the view-field lines defined by the
    ''' vehicle block, trims them against boundary curves the user picks, optionally hatches grouped
    ''' lines, and draws the lines. With both a document and a transaction passed in, it works
    ''' inside the caller's transaction without locking or closing. Otherwise it locks the current
    ''' document, and commits or aborts its own transaction only when none was passed.
    ''' </summary>
    Public Shared Sub HMapSK_SichtfeldDraw(Optional ByRef AcadDoc As Document = Nothing, Optional ByRef TrAct As Transaction = Nothing)
        Dim pAcadDoc As Document = Nothing
        Dim pAcadDocLock As DocumentLock = Nothing
        Dim pTrAct As Transaction = Nothing
        ' Released through myFinalize in Finally whether or not drawing succeeded.
        Dim pSichtFeldLinien As HMapSKSichtFeldLines = Nothing
        Dim pCutEntsColl As DBObjectCollection = Nothing

        ''' Editor Transaction möglich ?
        Dim pEdTrActPoss As Boolean = False

        Try
            Dim pModSpace As BlockTableRecord

            ' A transaction passed without a document is used with the current document, but it is
            ' still not closed here, because the close below depends on TrAct being Nothing.
            If (AcadDoc Is Nothing OrElse TrAct Is Nothing) Then
                ''' >> nicht EditorTransaction möglich

                pEdTrActPoss = False

                pAcadDoc = AcadDocument_Current
                pAcadDocLock = pAcadDoc.LockDocument

                If TrAct Is Nothing Then
                    pTrAct = TransAction_Create(pAcadDoc.Database)
                Else
                    pTrAct = TrAct
                End If

            Else
                ''' >> EditorTransaction möglich

                pEdTrActPoss = True

                pAcadDoc = AcadDoc
                pAcadDocLock = Nothing
                pTrAct = TrAct

            End If

            ' Model space is opened for write in whichever transaction is in use, since lines and
            ' hatches are appended to it.
            pModSpace = getModelSpace(pTrAct, pAcadDoc.Database, OpenMode.ForWrite)
            Dim pFzgBlRef As BlockReference = Nothing
            ' The first quick-draw object serves as the vehicle; the user is asked to pick a block
            ' reference only when there are none.
            Dim pFzgQDItemCOL As ObjectIdCollection = HMapSKFzg.getFzgQD_ObjIDs()
            If pFzgQDItemCOL Is Nothing = False AndAlso pFzgQDItemCOL.Count > 0 Then
                pFzgBlRef = getObjectByObjectID(pTrAct, pFzgQDItemCOL(0))
            Else
                pFzgBlRef = selectSingle_byGeomName(pTrAct, pAcadDoc, "Fahrzeug fuer Sichtfeldanalyse zeigen: ", GetType(BlockReference).ToString)
            End If

            If Not pFzgBlRef Is Nothing Then

                Dim pToolLayerID As ObjectId = ObjectId.Null

                ' ToolLayerID erstellen
                If My.Settings.HMapSK_SichtFeldErgLayerSuffix Is Nothing OrElse My.Settings.HMapSK_SichtFeldErgLayerSuffix.Length = 0 Then
                    ' The layer is made only when no result-layer suffix is set; with a suffix,
                    ' the ID stays ObjectId.Null and is passed as such to the hatch and line
                    ' drawing.
                    pToolLayerID = createLayer(pTrAct, pAcadDoc.Database, My.Settings.HMapSK_SichtFeldErgLayerName, CType(7, Int16))
                End If

                ' The view-field type comes from HMapSKLoad.SichtFeldType. A Nothing result or
                ' zero lines ends with a message, unless online drawing is on.
                pSichtFeldLinien = HMapSKSichtFeldLines.getSichtFeldDefs(pTrAct, pFzgBlRef, HMapSKLoad.SichtFeldType)
                If Not pSichtFeldLinien Is Nothing AndAlso pSichtFeldLinien.LineCount > 0 Then

                    ' A False result means no boundary elements were picked; the lines are still
                    ' drawn below, without the trimming step.
                    If pSichtFeldLinien.getCuttingCurves(pAcadDoc, pTrAct, pFzgQDItemCOL) Then
                        ' begrenzende Elementele wurden gewählt
                        If My.Settings.HMapSK_SichtFeldDrawOnline = False Then
                            If pCutEntsColl Is Nothing = False Then
                                AcSendMessage(pCutEntsColl.Count.ToString & " CutEnts / " &
                                                pSichtFeldLinien.LineCount.ToString & " SichtEnts selektiert", True, False, True)
                            End If
                        End If

                        Dim pCutObjColl As New DBObjectCollection
                        Dim pFzgBlRefNullPoint As Point3d = pFzgBlRef.Position

                        ' Trimming works relative to the vehicle's insertion point; hatches are
                        ' considered only when trimming returns True and the online-hatch setting
                        ' is on.
                        If pSichtFeldLinien.trimSichtFeldLinien(pFzgBlRefNullPoint) Then
                            If My.Settings.HMapSK_SichtFeldDrawOnline_Hatch Then

                                ' Minimum sizes are in metres. Grouping gets 0.12 and 0.75, while
                                ' the hatch call gets the width divided by 1000, 0.00012, and the
                                ' height unchanged at 0.75.
                                Dim pMinHatchBreite As Double = 0.12    ' m
                                Dim pMinHatchHeight As Double = 0.75    ' m
                                If pSichtFeldLinien.groupSichtFeldLinien(pMinHatchBreite, pMinHatchHeight) Then
                                    pSichtFeldLinien.drawSichtFeldHatches(pTrAct, pModSpace, pToolLayerID, pMinHatchBreite / 1000, pMinHatchHeight)
                                End If
                            End If
                        End If
                    Else
                        If My.Settings.HMapSK_SichtFeldDrawOnline = False Then
                            AcSendMessage(vbCr & "keine Grenzeelemente fuer Sichtfeld gewaehlt!", True, False, True)
                        End If
                    End If

                    ' Runs on both branches above, after any trimming and hatching.
                    If pSichtFeldLinien.drawSichtFeldLinien(pAcadDoc, pTrAct, pModSpace, pToolLayerID) Then
                    End If

                    ' Commits only when this call created the transaction; a caller's transaction
                    ' is left open.
                    If pEdTrActPoss = False Then
                        ' normale Transaction
                        If TrAct Is Nothing Then TransAction_Close(pTrAct, True)
                    Else
                        ' Editor Transaction
                    End If
                Else
                    If My.Settings.HMapSK_SichtFeldDrawOnline = False Then
                        AcSendMessage(vbCr & "Aus gezeigter Fahrzeugblockreferenz konnten keine SichtFeld-Definitionslinien erkannt werden", True, False, True)
                    End If
                End If
            End If
        Catch ex As Exception
            MessageAdd("Fehler bei Erstellen von Sichtbereich-Ergebnis", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_SichtfeldDraw", ex)
        Finally
            Try
                If pSichtFeldLinien Is Nothing = False Then
                    pSichtFeldLinien.myFinalize()
                    pSichtFeldLinien = Nothing
                End If
            Catch ex As Exception
                MessageAdd("Fehler bei Lösen von temporaerem Sichtbereich-Ergebnis", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_SichtfeldDraw", ex)
            End Try
            ' In caller-transaction mode there is no lock to release and no transaction to abort.
            If pEdTrActPoss = False Then
                If TrAct Is Nothing Then TransAction_Close(pTrAct, False)

                If Not pAcadDocLock Is Nothing Then
                    pAcadDocLock.Dispose()
                    pAcadDocLock = Nothing
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Erases every entity that getSelectionSet returns for the result-layer name, or for "*" plus
    ''' the suffix, e.g. "*_SF" for suffix "_SF". A transaction is started only when something was
    ''' found, unless the caller supplied one together with a document.
    ''' </summary>
    Public Shared Sub HMapSK_SichtfeldErase(Optional ByRef AcadDoc As Document = Nothing, Optional ByRef TrAct As Transaction = Nothing)
        Dim pAcadDoc As Document = Nothing
        Dim pAcadDocLock As DocumentLock = Nothing
        Dim pTrAct As Transaction = Nothing

        ''' Editor Transaction möglich ?
        Dim pEdTrActPoss As Boolean = False

        Try
            If AcadDoc Is Nothing OrElse TrAct Is Nothing Then

                ''' >> nicht EditorTransaction möglich

                pEdTrActPoss = False

                pAcadDoc = AcadDocument_Current
                pAcadDocLock = pAcadDoc.LockDocument
            Else

                ''' >> EditorTransaction möglich

                pEdTrActPoss = True

                pAcadDoc = AcadDoc
                pAcadDocLock = Nothing
            End If

            Dim pSS As Autodesk.AutoCAD.EditorInput.SelectionSet = Nothing

            ' An empty suffix setting means the single result-layer name is used.
            If My.Settings.HMapSK_SichtFeldErgLayerSuffix Is Nothing OrElse My.Settings.HMapSK_SichtFeldErgLayerSuffix.Length = 0 Then
                pSS = getSelectionSet(pAcadDoc.Editor, My.Settings.HMapSK_SichtFeldErgLayerName)
            Else
                pSS = getSelectionSet(pAcadDoc.Editor, "*" & My.Settings.HMapSK_SichtFeldErgLayerSuffix)
            End If
            If Not pSS Is Nothing AndAlso pSS.Count > 0 Then
                If pEdTrActPoss AndAlso Not TrAct Is Nothing Then
                    pTrAct = TrAct
                Else
                    ' Created only after a non-empty selection; an empty one leaves pTrAct
                    ' Nothing, and the Finally close then does nothing.
                    pTrAct = TransAction_Create(pAcadDoc.Database)
                End If

                For Each pSO As Autodesk.AutoCAD.EditorInput.SelectedObject In pSS
                    If pSO.ObjectId.IsValid AndAlso pSO.ObjectId.IsErased = False Then
                        Dim pEnt As Entity = getObjectByObjectID(pTrAct, pSO.ObjectId, OpenMode.ForWrite)
                        ' Erase(True) marks the entity erased; the change becomes permanent only
                        ' when the owning transaction commits.
                        pEnt.Erase(True)
                    End If
                Next

                If pEdTrActPoss = False Then
                    ' normale Transaction
                    If Not pTrAct Is Nothing Then TransAction_Close(pTrAct, True)
                Else
                    ' Editor Transaction
                End If
            End If


        Catch ex As Exception
            MessageAdd("Fehler bei Löschen der Elemente von Sichtbereich-Ergebnis-Layer", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_SichtfeldErase", ex)
        Finally
            If pEdTrActPoss = False Then
                If TrAct Is Nothing Then TransAction_Close(pTrAct, False)

                If Not pAcadDocLock Is Nothing Then
                    pAcadDocLock.Dispose()
                    pAcadDocLock = Nothing
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Draws the approach-view area from the first and last vehicle of the quick-draw set. It draws
    ''' a circle around the front point, a circle around the rear point, or, when both distances are
    ''' set, one closed outline joining both. In caller-transaction mode it draws only when the
    ''' online setting is on; otherwise pTrAct stays Nothing and the call does nothing.
    ''' </summary>
    Public Shared Sub HMapSK_SichtAnfahrtDraw(Optional ByRef AcadDoc As Document = Nothing, Optional ByRef TrAct As Transaction = Nothing)
        Dim pAcadDoc As Document = Nothing
        Dim pAcadDocLock As DocumentLock = Nothing
        Dim pTrAct As Transaction = Nothing
        Dim pEdTrActPoss As Boolean = False
        Try
            If AcadDoc Is Nothing OrElse TrAct Is Nothing Then
                ''' >> nicht EditorTransaction möglich

                pEdTrActPoss = False

                pAcadDoc = AcadDocument_Current
                pAcadDocLock = pAcadDoc.LockDocument

                If TrAct Is Nothing Then
                    pTrAct = TransAction_Create(pAcadDoc.Database)
                Else
                    pTrAct = TrAct
                End If

            Else
                If My.Settings.HMapSK_SichtAnfahrtDrawOnline Then ''' nur Zeichnen wenn online relevant

                    ''' >> EditorTransaction möglich

                    pEdTrActPoss = True

                    pAcadDoc = AcadDoc
                    pAcadDocLock = Nothing
                    pTrAct = TrAct

                End If
            End If

            ' pTrAct is Nothing only in the caller-transaction case with online drawing off.
            If Not pTrAct Is Nothing Then

                Dim ModSpace As BlockTableRecord = getModelSpace(pTrAct, pAcadDoc.Database, OpenMode.ForWrite)
                Dim pFzgBlRefFrst As BlockReference = Nothing
                Dim pFzgBlRefLast As BlockReference = Nothing
                Dim pQDObjIDs As ObjectIdCollection = HMapSKFzg.getFzgQD_ObjIDs()
                ' An empty or missing quick-draw set gives message (2); failing to open either
                ' vehicle gives message (1).
                If pQDObjIDs Is Nothing = False AndAlso pQDObjIDs.Count > 0 Then
                    ' Fzg.ProjektAchse_index Basiselement
                    pFzgBlRefFrst = getObjectByObjectID(pTrAct, pQDObjIDs(0))
                    ' Walks back from the last quick-draw object and stops at the first whose
                    ' block name, ignoring case, does not start with SK_FZ_ACHSE. [tractor,
                    ' trailer, SK_FZ_ACHSE_1] picks trailer; if every entry matches, the loop ends
                    ' on index 0.
                    For ip As Integer = pQDObjIDs.Count - 1 To 0 Step -1
                        pFzgBlRefLast = getObjectByObjectID(pTrAct, pQDObjIDs(ip))
                        If getBlockName(pTrAct, pFzgBlRefLast, True).ToUpper.StartsWith("SK_FZ_ACHSE") = False Then Exit For
                    Next

                    If Not pFzgBlRefFrst Is Nothing AndAlso Not pFzgBlRefLast Is Nothing Then
                        ' The front point comes from the first vehicle and the rear point from the
                        ' last; their block rotations set the outline's direction below.
                        Dim pPntFrst As Point3d = HMapSKFzg.getFrontPoint(pFzgBlRefFrst)
                        Dim pPntRear As Point3d = HMapSKFzg.getRearPoint(pFzgBlRefLast)

                        Dim pAnfahrtSichtVorne As String = HMapSKLoad.HMapSKMainUI.COMB_AnfahrtSichtVorne.Text
                        Dim pAnfahrtSichtHinten As String = HMapSKLoad.HMapSKMainUI.COMB_AnfahrtSichtHinten.Text
                        Dim pDistFrst As Double = 0.0
                        Dim pDistRear As Double = 0.0

                        ' Text containing '(' is cut with TORTERIO_StringPart2 before Val. Plain
                        ' text goes straight to Val, and text that does not start with a number
                        ' gives 0, so that side is not drawn.
                        If pAnfahrtSichtVorne.IndexOf("("c) < 0 Then
                            pDistFrst = Val(pAnfahrtSichtVorne)
                        Else
                            pDistFrst = Val(TORTERIO_StringPart2(pAnfahrtSichtVorne, 0))
                        End If
                        If pAnfahrtSichtHinten.IndexOf("("c) < 0 Then
                            pDistRear = Val(pAnfahrtSichtHinten)
                        Else
                            pDistRear = Val(TORTERIO_StringPart2(pAnfahrtSichtHinten, 0))
                        End If

                        ' At least one positive distance is needed; with both at 0, nothing is
                        ' drawn and an own transaction is aborted at the end.
                        If pDistFrst > 0.0 OrElse pDistRear > 0.0 Then
                            Dim pToolLayerID As ObjectId
                            Dim circleFrst As Circle = Nothing
                            Dim circleRear As Circle = Nothing

                            ' Name, color and linetype come from the approach-view settings; the
                            ' two omitted arguments take createLayer's defaults.
                            pToolLayerID = createLayer(pTrAct, pAcadDoc.Database, My.Settings.HMapSK_SichtAnfahrtLayerName, My.Settings.HMapSK_SichtAnfahrtLayerColorIndex, , , My.Settings.HMapSK_SichtAnfahrtLayerLineType)

                            ''' Kreise für Visualisierung
                            If pDistFrst > 0.0 Then circleFrst = New Circle(pPntFrst, New Vector3d(0.0, 0.0, 1.0), pDistFrst)
                            ' The circles are built in memory first; which of them reach the
                            ' drawing depends on which distances are set.
                            If pDistRear > 0.0 Then circleRear = New Circle(pPntRear, New Vector3d(0.0, 0.0, 1.0), pDistRear)

                            If Not circleFrst Is Nothing AndAlso Not circleRear Is Nothing Then
                                ''' Kiestenviereck aus zwei Kreisen
                                Dim p2dLine As New Polyline

                                ' Each vertex is inserted at index 0, so the final order reverses
                                ' the calls: rear −π/2, rear +π/2, front +π/2, front −π/2. A bulge
                                ' of 1.0 makes the segment from its vertex a half circle. The
                                ' outline therefore runs half circle at the rear, straight side,
                                ' half circle at the front, and the closing straight side.
                                ' Convert2d projects each point onto the XY plane.
                                p2dLine.AddVertexAt(0, getPolarPoint(pPntFrst, pDistFrst, pFzgBlRefFrst.Rotation - Math.PI / 2).Convert2d(New Plane), 0.0, 0.0, 0.0)
                                p2dLine.AddVertexAt(0, getPolarPoint(pPntFrst, pDistFrst, pFzgBlRefFrst.Rotation + Math.PI / 2).Convert2d(New Plane), 1.0, 0.0, 0.0)
                                p2dLine.AddVertexAt(0, getPolarPoint(pPntRear, pDistRear, pFzgBlRefLast.Rotation + Math.PI / 2).Convert2d(New Plane), 0.0, 0.0, 0.0)
                                p2dLine.AddVertexAt(0, getPolarPoint(pPntRear, pDistRear, pFzgBlRefLast.Rotation - Math.PI / 2).Convert2d(New Plane), 1.0, 0.0, 0.0)
                                ' Closed adds the segment from the last vertex back to the first.
                                p2dLine.Closed = True

                                p2dLine.LayerId = pToolLayerID

                                ModSpace.AppendEntity(p2dLine)
                                pTrAct.AddNewlyCreatedDBObject(p2dLine, True)

                                ' With the outline drawn, both circles are disposed without ever
                                ' being added to the database.
                                circleFrst.Dispose() : circleFrst = Nothing
                                circleRear.Dispose() : circleRear = Nothing
                            ElseIf Not circleFrst Is Nothing Then

                                circleFrst.LayerId = pToolLayerID

                                ModSpace.AppendEntity(circleFrst)
                                pTrAct.AddNewlyCreatedDBObject(circleFrst, True)

                            ElseIf Not circleRear Is Nothing Then

                                circleRear.LayerId = pToolLayerID

                                ModSpace.AppendEntity(circleRear)
                                pTrAct.AddNewlyCreatedDBObject(circleRear, True)

                            End If

                            If pEdTrActPoss = False Then
                                '' normale Transaction
                                If TrAct Is Nothing Then TransAction_Close(pTrAct, True)
                            Else
                                ' Editor Transaction
                            End If
                        End If
                    Else
                        MessageAdd("Keine Fahrzeuge in Schnellansicht positioniert (1)", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_SichtAnfahrtDraw")
                    End If
                Else
                    MessageAdd("Keine Fahrzeuge in Schnellansicht positioniert (2)", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_SichtAnfahrtDraw")
                End If
            End If
        Catch ex As Exception
            MessageAdd("Fehler bei Erstellung der Anfahrtssicht-Geometrie", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_SichtAnfahrtDraw", ex)
        End Try
        ' Cleanup sits after the Try rather than in a Finally; the Catch takes every Exception, so
        ' it still runs after a failure. The abort does nothing when the commit above already
        ' cleared pTrAct.
        If pEdTrActPoss = False Then
            If TrAct Is Nothing Then TransAction_Close(pTrAct, False)

            If Not pAcadDocLock Is Nothing Then
                pAcadDocLock.Dispose()
                pAcadDocLock = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Erases all entities that getSelectionSet returns for the approach-view layer name; an empty
    ''' layer setting skips the search. Transaction and lock handling follow HMapSK_SichtfeldErase.
    ''' </summary>
    Public Shared Sub HMapSK_SichtAnfahrtErase(Optional ByRef AcadDoc As Document = Nothing, Optional ByRef TrAct As Transaction = Nothing)
        Dim pAcadDoc As Document = Nothing
        Dim pAcadDocLock As DocumentLock = Nothing
        Dim pTrAct As Transaction = Nothing

        ''' Editor Transaction möglich ?
        Dim pEdTrActPoss As Boolean = False

        Try
            If AcadDoc Is Nothing OrElse TrAct Is Nothing Then
                ''' >> nicht EditorTransaction möglich

                pEdTrActPoss = False

                pAcadDoc = AcadDocument_Current
                pAcadDocLock = pAcadDoc.LockDocument
            Else
                ''' >> EditorTransaction möglich

                pEdTrActPoss = True

                pAcadDoc = AcadDoc
                pAcadDocLock = Nothing
            End If


            Dim pSS As Autodesk.AutoCAD.EditorInput.SelectionSet = Nothing
            If Not My.Settings.HMapSK_SichtAnfahrtLayerName Is Nothing AndAlso My.Settings.HMapSK_SichtAnfahrtLayerName.Length > 0 Then
                pSS = getSelectionSet(pAcadDoc.Editor, My.Settings.HMapSK_SichtAnfahrtLayerName)
            End If
            If Not pSS Is Nothing AndAlso pSS.Count > 0 Then
                If pEdTrActPoss AndAlso Not TrAct Is Nothing Then
                    pTrAct = TrAct
                Else
                    pTrAct = TransAction_Create(pAcadDoc.Database)
                End If

                For Each pSO As Autodesk.AutoCAD.EditorInput.SelectedObject In pSS
                    If pSO.ObjectId.IsValid AndAlso pSO.ObjectId.IsErased = False Then
                        Dim pEnt As Entity = getObjectByObjectID(pTrAct, pSO.ObjectId, OpenMode.ForWrite)
                        pEnt.Erase(True)
                    End If
                Next
                If pEdTrActPoss = False Then
                    ' normale Transaction
                    If Not pTrAct Is Nothing Then TransAction_Close(pTrAct, True)
                Else
                    ' Editor Transaction
                End If
            End If
        Catch ex As Exception
            MessageAdd("Fehler bei Löschen der Elemente von SichtAnfahrts-Layer", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_SichtAnfahrtErase", ex)
        Finally
            If pEdTrActPoss = False Then
                If TrAct Is Nothing Then TransAction_Close(pTrAct, False)


                If Not pAcadDocLock Is Nothing Then
                    pAcadDocLock.Dispose()
                    pAcadDocLock = Nothing
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Delegates to HMapSKProject.delQuickDrawEntities without taking a document lock here.
    ''' </summary>
    Public Shared Sub HMapSK_QuickDrawClear()
        HMapSKProject.delQuickDrawEntities()
    End Sub

    ''' <summary>
    ''' Turns selected quick-draw entities into permanent ones. It strips their extended data down
    ''' to application names and moves them to the layer named without the quick-draw suffix,
    ''' obtained through createLayer with the old layer's color index.
    ''' </summary>
    Public Shared Sub HMapSK_QuickDrawFixObjects()
        ''' QuickDraws -Elemente fixieren
        Dim AcadDoc As Document = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing

        Dim ModelSpace As BlockTableRecord = Nothing

        Try
            AcadDoc = AcadDocument_Current
            AcadDocLock = AcadDoc.LockDocument

            ' The user picks from entities matched by "*" plus the quick-draw suffix; the two True
            ' flags and the prompt are handed to getSelectionSet.
            Dim pSS As Autodesk.AutoCAD.EditorInput.SelectionSet = getSelectionSet(AcadDoc.Editor, "*" & My.Settings.HMapSK_QuickDrawLayerSuffix, True, True, vbCr & "zu fixierende Elemente wählen: ")
            If Not pSS Is Nothing AndAlso pSS.Count > 0 Then

                ' The transaction starts only after a non-empty selection.
                TrAct = TransAction_Create(AcadDoc.Database)
                ModelSpace = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)

                For Each pSO As Autodesk.AutoCAD.EditorInput.SelectedObject In pSS
                    If pSO.ObjectId.IsValid AndAlso pSO.ObjectId.IsErased = False Then
                        Dim pEnt As Entity = getObjectByObjectID(TrAct, pSO.ObjectId, OpenMode.ForWrite)
                        ' Only entities with non-empty extended data are rewritten.
                        If pEnt.XData Is Nothing = False AndAlso Not pEnt.XData.AsArray() Is Nothing AndAlso pEnt.XData.AsArray().GetUpperBound(0) >= 0 Then
                            '' QuickDraws sind ev. mit Aktuators-Infos versehen ...
                            Dim pResBuf As New ResultBuffer
                            ' Keeps each ExtendedDataRegAppName entry and drops the values after
                            ' it: [app "X", string "A", real 1.5] becomes [app "X"]. Assigning an
                            ' app name with no values removes that application's data from the
                            ' entity.
                            For Each pTypVal As TypedValue In pEnt.XData.AsArray()
                                If pTypVal.TypeCode = DxfCode.ExtendedDataRegAppName Then
                                    pResBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, pTypVal.Value.ToString))  '' Applikationsname
                                End If
                            Next
                            pEnt.XData = pResBuf
                        End If
                        Dim pSym As LayerTableRecord = getObjectByObjectID(TrAct, pEnt.LayerId)
                        ' Cuts the suffix off the end of the layer name: "Fahrzeug_QD" with suffix
                        ' "_QD" gives "Fahrzeug".
                        Dim pLayerName As String = Left(pSym.Name, pSym.Name.Length - My.Settings.HMapSK_QuickDrawLayerSuffix.Length)
                        ' The target layer receives the quick-draw layer's color index.
                        Dim pLayerID As ObjectId = createLayer(TrAct, AcadDoc.Database, pLayerName, pSym.Color.ColorIndex)
                        pEnt.LayerId = pLayerID
                    End If
                Next
                TransAction_Close(TrAct, True)
            End If
        Catch ex As Exception
            MessageAdd("Fehler bei Fixieren der Elemente aus der Fahrzeug-Schnellansicht", "TORTERIO.HMapSkNET.AppGlobal.HMapSK_SichtfeldErase", ex)
        Finally
            TransAction_Close(TrAct, False)

            If Not AcadDocLock Is Nothing Then
                AcadDocLock.Dispose()
                AcadDocLock = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Adds one line between two coordinate arrays, in the given color index, in its own
    ''' transaction; Point3d is built straight from each array, so each must hold three values.
    ''' </summary>
    Public Shared Sub DebugDrawLine(Pnt1() As Double, Pnt2() As Double, ColIndex As Integer, DoDraw As Boolean)

        Dim AcadDoc As Document = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing

        Try
            AcadDoc = AcadDocument_Current
            AcadDocLock = AcadDoc.LockDocument

            Dim ModelSpace As BlockTableRecord

            TrAct = TransAction_Create(AcadDoc.Database)
            ModelSpace = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)

            Dim pPnt1 As Point3d = New Point3d(Pnt1)
            Dim pPnt2 As Point3d = New Point3d(Pnt2)
            Dim pLine As Line = New Line(pPnt1, pPnt2)
            pLine.ColorIndex = ColIndex

            ModelSpace.AppendEntity(pLine)
            TrAct.AddNewlyCreatedDBObject(pLine, True)

            TransAction_Close(TrAct, True)
        Catch ex As Exception

        Finally
            TransAction_Close(TrAct, False)

            If Not AcadDocLock Is Nothing Then
                AcadDocLock.Dispose()
                AcadDocLock = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Wird von Formular aufgerufen. Zweck: AutoCAD-Command starten. Für Aufruf von HMapSK-Aktionen
    ''' </summary>
    ''' <param name="HMapSKFunctionName"></param>
    ''' <returns></returns>
    Public Shared Function HMapSKCommandStartFromInternal(ByVal HMapSKFunctionName As String) As Boolean
        ' Only queues the action. When a document exists and the editor is idle, it stores the
        ' method name and sends the HMapSKCommand command, so the action itself runs later under
        ' an AutoCAD command. A busy editor or missing document is reported in a message box.
        HMapSKCommandStartFromInternal = False

        If AcadDocument_Current Is Nothing = False Then
            If AcadDocEditor_Current.IsQuiescent Then
                If Not HMapSKFunctionName Is Nothing AndAlso HMapSKFunctionName.Length > 0 Then
                    pHMapSKLastCommand = HMapSKFunctionName
                    AcSendCommand("HMapSKCommand" & vbCr)
                Else
                    MessageAdd("Kein gültiger Befehl '" & HMapSKFunctionName & "'", "TORTERIO.HMapSK.AppGlobal.HMapSKCommandStart")
                End If
            Else
                MsgBox("AutoCAD-Befehl ist aktiv")
            End If
        Else
            MsgBox("HMapSK-AutoCAD Handler nicht initialisiert (AcadDoc)")
        End If
    End Function

    ''' <summary>
    ''' Runs the method stored by HMapSKCommandStartFromInternal, framed by HMapSKCommandBeforeStart
    ''' and HMapSKCommandAfterEnd. The after-step runs even when the call throws, but only when the
    ''' before-step succeeded.
    ''' </summary>
    Public Shared Function HMapSKCommandStartFromCommandLine() As Boolean
        ''' Als AutoCAD-Command aktiviert. Ausführung der HMapSK-Funktion
        Dim LastErrID As Int64 = MessagesLastID()

        If HMapSKCommandBeforeStart(False) Then
            Try
                ' Late-bound call by name: the stored string must name a parameterless method
                ' reachable on the instance, such as "HMapSK_FzgDraw"; a wrong name ends in the
                ' catch.
                CallByName(pAppGlobal, pHMapSKLastCommand, CallType.Method)
            Catch ex As Exception
                MessageAdd("Befehlsaufruf fehlgeschlagen" & vbCrLf & "Funktion: " & pHMapSKLastCommand, "TORTERIO.HMapSK.AppGlobal.HMapSKCommandStartFromCommandLine", ex)
            Finally
                HMapSKCommandAfterEnd()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Returns True only if a document exists and, unless NoCommand is set, a method name is stored
    ''' and HMapSKCommand is the command now in progress. On success it saves the active layer and
    ''' OSMODE, sets focus, and marks the current message ID for HMapSKCommandAfterEnd.
    ''' </summary>
    Public Shared Function HMapSKCommandBeforeStart(Optional NoCommand As Boolean = False) As Boolean
        HMapSKCommandBeforeStart = True

        Try
            ''' check
            If HMapSKCommandBeforeStart AndAlso AcadDocument_Current Is Nothing Then HMapSKCommandBeforeStart = False
            If HMapSKCommandBeforeStart AndAlso Not NoCommand AndAlso (pHMapSKLastCommand Is Nothing OrElse pHMapSKLastCommand.Length = 0) Then HMapSKCommandBeforeStart = False
            ' IsQuiescent is True when no command runs, so with a command expected this check
            ' fails unless HMapSKCommand is active; CommandInProgress is compared ignoring case.
            If HMapSKCommandBeforeStart AndAlso Not NoCommand AndAlso (AcadDocEditor_Current.IsQuiescent OrElse AcadDocument_Current.CommandInProgress.ToUpper <> "HMapSKCommand".ToUpper) Then HMapSKCommandBeforeStart = False

            ''' save env
            If HMapSKCommandBeforeStart Then
                ' Captured before the action runs, so HMapSKCommandAfterEnd can undo any layer or
                ' snap change the action made.
                pAcadSave_CurrentLayer = AcadDocCOM.ActiveLayer.Name
                pAcadSave_Osnap = CType(AcadDocCOM.GetVariable("OSMODE"), Integer)

                ''' set env
                AcSetFocus()

                pLastErrID = MessagesLastID()
            End If

        Catch ex As Exception
            MessageAdd("Fehler von Command-Start", "TORTERIO.HMapSK.AppGlobal.HMapSKCommandBeforeStart", ex)
            HMapSKCommandBeforeStart = False
        End Try
    End Function

    ''' <summary>
    ''' Restores the layer and object snap saved at start, each only when it differs now, then shows
    ''' the messages logged since the start. The display sits outside the Try, so it runs even when
    ''' the restore fails.
    ''' </summary>
    Public Shared Function HMapSKCommandAfterEnd() As Boolean
        HMapSKCommandAfterEnd = True

        Try
            ''' restore env

            If AcadDocCOM.ActiveLayer.Name <> pAcadSave_CurrentLayer Then AcadDocCOM.ActiveLayer = AcadDocCOM.Layers.Item(pAcadSave_CurrentLayer)
            If CType(AcadDocCOM.GetVariable("OSMODE"), Integer) <> pAcadSave_Osnap Then AcadDocCOM.SetVariable("OSMODE", pAcadSave_Osnap)

            AcSetFocus()

        Catch ex As Exception

            MessageAdd("Fehler von Command-End", "TORTERIO.HMapSK.AppGlobal.HMapSKCommandAfterEnd", ex)
            HMapSKCommandAfterEnd = False
        Finally
        End Try

        ' Messages with IDs above the one saved at start are shown. Without a preceding
        ' HMapSKCommandBeforeStart, the saved ID is whatever the last run left, or 0.
        If MessagesLastID() > pLastErrID Then MessagesShow(pLastErrID)

    End Function

    ''' <summary>
    ''' Replaces a leading placeholder with TORTERIOAcadAppsPath; the prefix test ignores case. Mid
    ''' is 1-based, so length + 1 starts right after the 22-character placeholder. When the path
    ''' already ends with "\", length + 2 also skips the separator that follows the placeholder.
    ''' Example: "&lt;TORTERIOAcadAppsPath&gt;\Sym" with path "D:\Apps\" gives "D:\Apps\Sym".
    ''' </summary>
    Public Shared Function HMapSKDirName(DirName As String) As String
        If DirName.ToUpper.StartsWith("<TORTERIOAcadAppsPath>".ToUpper) Then
            If My.Settings.TORTERIOAcadAppsPath.EndsWith("\") Then
                Return My.Settings.TORTERIOAcadAppsPath & Mid(DirName, "<TORTERIOAcadAppsBase>".Length + 2)
            Else
                Return My.Settings.TORTERIOAcadAppsPath & Mid(DirName, "<TORTERIOAcadAppsBase>".Length + 1)
            End If
        Else
            Return DirName
        End If
    End Function
    ''' <summary>
    ''' Applies the same placeholder expansion as HMapSKDirName to a file path.
    ''' </summary>
    Public Shared Function HMapSKFileName(FileName As String) As String
        HMapSKFileName = HMapSKDirName(FileName)
    End Function
End Class
