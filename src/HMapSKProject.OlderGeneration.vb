' Keeps one shared project record whose fields mirror the attributes of the active project-info
' block reference in the AutoCAD drawing, and writes property changes back into those attributes.
' Assigning ProjBlRefCOM tears down any previous binding, initializes the singleton, reads every
' attribute into the fields, switches the block's SICHTBARKEIT dynamic property and raises
' ProjBlockActivated. Attribute, block and axis changes only set shared flags. When the editor is
' quiescent, those flags lead to execValuesChanged. That routine finds the axis curve and vehicle
' block whose positions match the reference attributes, then redraws diagrams and curves in one
' locked transaction. PLineDriveEdit rotates the axis tail at the last drive distance and moves
' that distance along the track.
Option Explicit On

Imports Autodesk.AutoCAD.Geometry
Imports System.Reflection
Imports System.ComponentModel
Imports System.Drawing

Imports AcadColl = Autodesk.AutoCAD.Interop.Common
Imports DB = Autodesk.AutoCAD.DatabaseServices

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput

''' <summary>
''' Klasse enthält Projektinformationen
''' </summary>
''' <remarks></remarks>
Partial Public Class HMapSKProject

    ''' <summary>
    ''' Konstante, zur Angabe, ob Informationen zu Projekt/Attributen/Polylinie als Information via Messenger ausgegeben werden sollen.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const pDebug_SendMessages As Boolean = True

    ''' <summary>
    ''' Dokumentensammlung der Anwendung (für Dokument-Events)
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared WithEvents pAcadDocColl As DocumentCollection = Nothing

    ''' <summary>
    ''' Folgende private Variablen beinhalten den Pointer auf das Projektinformations-BlockReferenz-Objekt, sowie irgendwelcher Werte daraus oder sonstiger Aufzeichnungen in Bezug zum Projektinfoblock
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared WithEvents pProjBlRefCOM As AcadColl.AcadBlockReference = Nothing
    ''' <summary>
    ''' A non-null list marks an active binding. myFinalize raises ProjBlockDeActivated only while
    ''' it is set, and the parameterless setAttValuesToProperties reads every entry in it.
    ''' </summary>
    Private Shared pProjAttRefsCOM As Generic.List(Of AcadColl.AcadAttributeReference) = Nothing

    ''' <summary>
    ''' Eigentlicher HMapSK-Polyline (=Layername) auf dem die Fahrdynamik passiert
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared WithEvents pProjPolyCOM As AcadColl.AcadObject = Nothing

    ''' <summary>
    ''' Konstante, die eine Abweichung "der Verweise" zu den Objekten wiedergibt.
    ''' Hintergrund: wenn jemand die TextPos oder einen Verweis anfährt, wird versucht dieser auf einem bestimmten Punkt (z.B. Startpunkt)
    '''              zu platzieren, leider ist dieser Punkte selten gleich bzw. z.B. bei Curves das Ergebnis einer Grafischen Berechnung,
    '''              somit kann das Ergebnis selbst bei stark regulärer Linie Ver-Rundungs-Bedingt gering abweichen,
    '''              desshalb dieser Tolerancewert
    ''' </summary>
    ''' <remarks></remarks>
    Const pVerweisPosTolerance As Double = 0.0001

    ''' <summary>
    ''' enthält Values der Block-Attribute (siehe Infoblock-Datei 'HMapSK_InfoBlock.dwg')
    ''' </summary>
    ''' <remarks></remarks>
    Private pProjName As String = ""
    Private pProjName2 As String = ""
    Private pVersion As String = ""
    Private pDate As String = ""
    Private pUser As String = ""
    Private pAchseSegDist As Double = 0.0
    Private pFzgSpeed As Double = 0.0
    ''' <summary>
    ''' 0 means km/h and 1 means m/s. getSpeedMS divides by 3.6 only for 0 and returns 0 for any
    ''' other value.
    ''' </summary>
    Private pFzgSpeedUnits As Short = 0
    ''' <summary>
    ''' Stays at the default of 1 until the ZUGPKT_FZGNR attribute is read. The property setter
    ''' accepts only values above 0, but the attribute path applies no such check.
    ''' </summary>
    Private pZugPktFzgNr As Integer = 1
    Private pZugPktLaenge As Double = 1.0
    Private pZugPktBreite As Double = 0.0
    Private pDiagLW_GridX As Double = 0.0
    Private pDiagLW_GridY As Double = 0.0
    Private pDiagLW_TextSize As Double = 0.0
    ''' <summary>
    ''' On reading, the text is trimmed and counts as False only if it starts with N. "J", "ja" and
    ''' an empty text all give True.
    ''' </summary>
    Private pDiagLW_Active As Boolean = False 'Tag als String N o der J
    Private pDiagLZ_GridX As Double = 0.0
    Private pDiagLZ_GridY As Double = 0.0
    Private pDiagLZ_TextSize As Double = 0.0
    Private pDiagLZ_GlaettDist As Double = 0.0
    ''' <summary>
    ''' Reading the attribute yields 0 for text starting with M (meters) and 1 for anything else
    ''' (track steps). Writing back produces "m" or "S". getGlaettDistAsPositions turns the distance
    ''' into a step count according to this unit.
    ''' </summary>
    Private pDiagLZ_GlaettDistUnits As Short = 0
    Private pDiagLZ_Active As Boolean = False 'Tag als String N o der J
    ''' <summary>
    ''' Holds the FZG_SKNAMES text without delimiters. The TreeViewFzgPktList getter adds the
    ''' surrounding semicolons.
    ''' </summary>
    Private pTreeViewFzgPktList As String = ""
    ''' <summary>
    ''' Taken from the text positions of the *_VERWEIS attributes, not their texts.
    ''' execValuesChanged_PreFunction looks for the curve whose start point, or the vehicle block
    ''' whose insertion point, lies within pVerweisPosTolerance of these points.
    ''' </summary>
    Private pAchseVerweisPos As Point3d = Point3d.Origin
    Private pFzgVerweisPos As Point3d = Point3d.Origin
    ''' <summary>
    ''' Only X and Y of the two diagram positions reach callers, through DiagLWPos and DiagLZPos.
    ''' </summary>
    Private pDiagLWVerweisPos As Point3d = Point3d.Origin
    Private pDiagLZVerweisPos As Point3d = Point3d.Origin

    ''' <summary>
    ''' diverse Variablen
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared WithEvents pEventEditor As Editor = Nothing
    ''' <summary>
    ''' The single instance is created by myInitialize and dropped only by myFinalize(True). The
    ''' shared attribute routines dereference it directly, so myInitialize must run before any
    ''' attribute is read.
    ''' </summary>
    Private Shared pMyInstance As HMapSKProject = Nothing

    ''' <summary>
    ''' ProjBlockActivated is raised after a new block is bound and read. ProjBlockDeActivated is
    ''' raised in myFinalize while the attribute list is still set. ProjBlockAttributesModified is
    ''' raised from the quiescent-state handler for block or attribute changes, not for axis-only
    ''' changes.
    ''' </summary>
    Public Shared Event ProjBlockActivated()
    Public Shared Event ProjBlockDeActivated()
    Public Shared Event ProjBlockAttributesModified()

    ''' <summary>
    ''' While True, execValuesChanged returns at once, so quiescent-state processing still clears
    ''' the flags but redraws nothing.
    ''' </summary>
    Friend Shared DeactivateUpdate As Boolean = False
    ''' <summary>
    ''' True for the whole run of execValuesChanged. During that time the TreeViewFzgPktList setter
    ''' stores its value without writing attributes back into the block.
    ''' </summary>
    Public Shared RecalcIsActive As Boolean = False
    ''' <summary>
    ''' Indikator für AttributeRef-Modified.
    ''' Anpassung der Attribute-Werte-> Felder passiert nur bei Modified,
    ''' ev. muss noch Publiziert werden (z.B. wenn Werte von Attributefelder hier separat geändert werden)
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared pModifiedProjBlRef As Boolean = False
    ''' <summary>
    ''' The flags are set by block, attribute and axis events and by
    ''' ActivateEvent_AttributesModified. Only pEventEdit_EnteringQuiescentState clears them.
    ''' </summary>
    Private Shared pModifiedAttribues As Boolean = False
    Private Shared pModifiedPoly As Boolean = False
    ''' <summary>
    ''' Re-entry guard while quiescent-state processing runs. Axis modifications caused by the
    ''' update itself are ignored during that time.
    ''' </summary>
    Private Shared pModifiedHandlingActive As Boolean = False

#Region "Attribute für PlineEdit"

    ''' <summary>
    ''' Can be called again and again. The document collection is bound only once, and an existing
    ''' singleton is reused with its field values. The editor hook and the Spur/Fzg state are
    ''' renewed on every call.
    ''' </summary>
    Public Shared Function myInitialize(Optional ByVal LoadIsActive As Boolean = False) As HMapSKProject

        'Dokumentenroutine muss eingeschaltet und aktiv sein sonst macht es keinen Sinn
        If pAcadDocColl Is Nothing Then pAcadDocColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocCOLL

        ' Callers pass LoadIsActive = True to skip registering the application names, for example
        ' during loading.
        If Not LoadIsActive Then
            'Registrierung von EEDAppNames nur möglich, wenn im Studio-Dokument 
            Try
                ' Passing no transaction makes registerEEDAppNames lock the document and open and
                ' close its own transaction.
                registerEEDAppNames(Nothing, TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current)
            Catch ex As Exception
                ' A failure is shown in a message box only on machines whose name matches this
                ' pattern. Everywhere else it is silently ignored.
                If My.Computer.Name.ToUpper Like "*TORTERIO_LT_*" Then
                    MsgBox("MsgPortierung2009: fehler bei registrierung der eed's in 'TORTERIO.HMapSkNET.HMapSKProject.myInitialize'" + vbCrLf + ex.Message)
                End If
            End Try
        End If

        'Projektinfo aufbauen
        If pMyInstance Is Nothing Then
            ' Because the existing instance is kept, re-binding another block keeps the old field
            ' values until setAttValuesToProperties overwrites them with the attributes that block
            ' has.
            pMyInstance = New TORTERIO.HMapSkNET.HMapSKProject
        End If

        ' Assigning the WithEvents field moves the EnteringQuiescentState subscription to the
        ' editor of the document that is current now.
        pEventEditor = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current
        ' -1 marks that no track is calculated. getSpurLength then gives a negative length, and
        ' getGlaettDistAsPositions returns 0 for any positive step count.
        TORTERIO.HMapSkNET.HMapSKLoad.SpurStepMaxCount = -1
        TORTERIO.HMapSkNET.HMapSKSpur.myInitialize()
        TORTERIO.HMapSkNET.HMapSKFzg.myInitialize()


        Return pMyInstance
    End Function

    ''' <summary>
    ''' Teardown order: clear the tree, erase quick-draw entities, finalize Spur/Fzg, reset the load
    ''' counters, unhook the editor, raise the deactivation event, then drop the COM references.
    ''' With closeAcadDocColl False, the document collection and singleton survive, so IsInitialized
    ''' stays True and document events keep arriving.
    ''' </summary>
    Public Shared Sub myFinalize(ByVal closeAcadDocColl As Boolean)

        FzgTreeView.Nodes.Clear()

        'quickdraw-entities löschen (wennauch nur vorübergehend)
        delQuickDrawEntities()

        TORTERIO.HMapSkNET.HMapSKSpur.myFinalize()
        TORTERIO.HMapSkNET.HMapSKFzg.myFinalize()

        HMapSKLoad.SpurStepMaxCount = -1
        TORTERIO.HMapSkNET.HMapSKLoad.LW = 0.0
        TORTERIO.HMapSkNET.HMapSKLoad.SpurPos = 0.0
        TORTERIO.HMapSkNET.HMapSKLoad.SpurCountMin = -1
        TORTERIO.HMapSkNET.HMapSKLoad.SpurCountMax = -1

        ' Setting the WithEvents field to Nothing detaches the quiescent-state handler. Pending
        ' flags are not processed again until myInitialize hooks an editor.
        If Not pEventEditor Is Nothing Then
            pEventEditor = Nothing
        End If

        ' The event is raised before removeAttRefEvents and before the list is cleared, so
        ' listeners can still read ProjAttRefsCOM and ProjBlRefCOM.
        If Not pProjAttRefsCOM Is Nothing Then
            RaiseEvent ProjBlockDeActivated()
            removeAttRefEvents()
            pProjAttRefsCOM = Nothing
        End If

        If Not pProjPolyCOM Is Nothing Then
            pProjPolyCOM = Nothing
        End If

        If Not pProjBlRefCOM Is Nothing Then
            pProjBlRefCOM = Nothing
        End If

        ' The singleton is discarded only on a full close. Every other finalize keeps the last
        ' read field values.
        If closeAcadDocColl Then
            If Not pAcadDocColl Is Nothing Then
                pAcadDocColl = Nothing
            End If
        End If

        If closeAcadDocColl Then
            If Not pMyInstance Is Nothing Then
                pMyInstance = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Retourniert, ob Instanz bereits erstellt wurde
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property IsInitialized() As Boolean
        Get
            ' Both references are needed. After myFinalize(False), this stays True even though no
            ' block is bound.
            Return (pAcadDocColl IsNot Nothing AndAlso pMyInstance IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Shared-Instance-Property (wird über die Initialize erstellt)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property SharedInstance() As HMapSKProject
        Get
            Return pMyInstance
        End Get
    End Property
    ''' <summary>
    ''' Every access goes through HMapSKLoad.HMapSKMainUI, so that UI object must exist before the
    ''' tree is cleared or read.
    ''' </summary>
    Public Shared ReadOnly Property FzgTreeView() As TreeView
        Get
            Return HMapSKLoad.HMapSKMainUI.TREE_FzgStruktur
        End Get
    End Property

    ''' <summary>
    ''' FzgBlockReference-Projektinfo aktiv definieren 
    ''' (eigentlich nur Start-Interface-externe Möglichkeit um den eigentlich den Projekt-Info-Block incl. Lesen/Schreiben einzuspeisen/auszulesen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(False)> _
    Public Shared Property ProjBlRefCOM() As AcadColl.AcadBlockReference
        Get
            Return pProjBlRefCOM
        End Get
        Set(ByVal value As AcadColl.AcadBlockReference)
            ' An empty Handle stands for no usable previous block in the comparison below.
            Dim Handle As String = ""
            ' Reading the handle of a COM object whose entity was erased can throw. The reference
            ' is then dropped, so the new value is bound as if nothing had been active.
            Try
                If pProjBlRefCOM IsNot Nothing Then
                    Handle = CType(pProjBlRefCOM, AcadColl.IAcadBlockReference).Handle
                End If
            Catch ex As Exception
                pProjBlRefCOM = Nothing
            End Try

            ' Rebinding happens when the value is Nothing, when nothing is bound, or when the
            ' handle differs. Assigning the block that is already bound does nothing, so
            ' ProjBlockActivated is not raised twice for one block.
            If value Is Nothing OrElse pProjBlRefCOM Is Nothing OrElse CType(value, AcadColl.IAcadBlockReference).Handle <> Handle Then
                ' The previous binding is torn down first, so its events and the quick-draw
                ' entities are gone before the new block is read.
                myFinalize(False)
                If Not value Is Nothing Then
                    ' The order matters. myInitialize creates the singleton that
                    ' setAttValuesToProperties writes into, and addAttRefEvents runs before the
                    ' attributes are read.
                    pProjBlRefCOM = value
                    myInitialize(False)
                    addAttRefEvents(value)

                    'Properties mit Attributewerten nachjustieren
                    setAttValuesToProperties()

                    'Eigenschaft Der Darstellung (Auzug Layer und Verweis-Status ändern, so das in etwa nur dieser Projektinfo-Block sichtbar ist
                    setDisplayActiveStatus(Nothing, Nothing, CType(value, AcadColl.IAcadBlockReference).Handle, True)

                    ' setAttValuesToProperties may already have run a full update through
                    ' ActivateEvent_AttributesModified if the editor was quiescent. These flags
                    ' are set afterwards, so one more update follows at the next quiescent state.
                    pModifiedAttribues = True 'erstmal auf true, damit alle Properties intitialisiert (upgedated) werden
                    pModifiedPoly = True 'erstmal auf true, damit alle Properties intitialisiert (upgedated) werden
                    pModifiedProjBlRef = True

                    RaiseEvent ProjBlockActivated()
                Else
                    ' Assigning Nothing leaves the binding cleared, since myFinalize(False) has
                    ' already run above.
                    pProjBlRefCOM = Nothing
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns an empty string when no block is bound. Otherwise it returns the COM handle, the hex
    ''' text that the other handle comparisons in this class use.
    ''' </summary>
    <Browsable(False), Description("Handle von COM-basiertem Element als HexWert")> _
    Public Shared ReadOnly Property ProjBlRefCOMHandle() As String
        Get
            Dim Handle As String = ""
            If ProjBlRefCOM IsNot Nothing Then
                Handle = CType(ProjBlRefCOM, AcadColl.IAcadBlockReference).Handle
            End If
            Return Handle
        End Get
    End Property
    <Browsable(False)> _
    Public Shared ReadOnly Property ProjAttRefsCOM() As Generic.List(Of AcadColl.AcadAttributeReference)
        Get
            Return pProjAttRefsCOM
        End Get
    End Property
    ''' <summary>
    ''' The settings value may name the block file. A trailing ".dwg" in any case is cut off, so
    ''' "Info.DWG" becomes "Info". setDisplayActiveStatus and the document handler pass the raw
    ''' setting instead.
    ''' </summary>
    <Browsable(False)> _
    Public Shared ReadOnly Property HMapSkProjBlockName() As String
        Get
            Dim tmpStr As String = My.Settings.HMapSK_ProjInfoBlockName
            If tmpStr.ToUpper.EndsWith(".DWG") Then
                tmpStr = Left(tmpStr, tmpStr.Length - 4)
            End If
            Return tmpStr
        End Get
    End Property

    ''' <summary>
    ''' FahrzeugSchlepperkurven Polyline-Property aktiv definieren 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property ProjPolyCOM() As AcadColl.AcadObject
        Get
            Return pProjPolyCOM
        End Get
    End Property
    ''' <summary>
    ''' Any exception while reading the handle is ignored and yields an empty string, the same
    ''' result as having no axis.
    ''' </summary>
    <Browsable(False)> _
    Public Shared ReadOnly Property ProjPolyCOMHandle() As String
        Get
            Dim Handle As String = ""
            Try
                If pProjPolyCOM IsNot Nothing Then
                    Handle = CType(pProjPolyCOM, AcadColl.IAcadObject).Handle
                End If
            Catch ex As Exception

            End Try
            Return Handle
        End Get
    End Property

    ''' <summary>
    ''' setzt Im ProjektInfoBlock alle DynaProps "Sichtbarkeit" auf Default außer das übergebene Objekt
    ''' </summary>
    ''' <param name="BlRefHandleHex">Objekt auf das Po 'SICHTBARKEIT'="Activated" gesetzt werden soll</param>
    ''' <remarks></remarks>
    Private Shared Sub setDisplayActiveStatus(ByRef TrAct As DB.Transaction, ByRef AcadDoc As Document, ByRef BlRefHandleHex As String, ByVal Activated As Boolean)

        Dim lrAcadDoc As Document
        Dim AcadDLock As DocumentLock
        Dim lrTA As DB.Transaction

        ' A null or empty handle makes the whole method do nothing.
        If BlRefHandleHex IsNot Nothing AndAlso BlRefHandleHex.Length > 0 Then
            lrAcadDoc = AcadDoc
            AcadDLock = Nothing
            lrTA = TrAct
            Try
                If lrAcadDoc Is Nothing Then lrAcadDoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                ' The document is locked only when no transaction is active in it. When a
                ' transaction is already running, the caller is expected to hold the lock.
                If lrAcadDoc.TransactionManager.NumberOfActiveTransactions = 0 Then AcadDLock = lrAcadDoc.LockDocument
                ' A transaction is created only when none is passed in. Only then is it committed
                ' at the end of the Try. The Finally call with False runs on every path, including
                ' the exception path where the commit was skipped.
                If lrTA Is Nothing Then lrTA = TORTERIO.HMapSkNET.AppGlobal.TransAction_Create(lrAcadDoc.Database)
                Dim BlRef As DB.BlockReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(lrTA, lrAcadDoc.Database, BlRefHandleHex, DB.OpenMode.ForWrite)
                ' If the block has no SICHTBARKEIT property, ToString on the result throws. The
                ' exception is logged and no visibility is changed.
                Dim currValue As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetDynamicPropValue(BlRef, "SICHTBARKEIT").ToString


                ' There are three cases. Activating a block that already reads ACTIVATED in any
                ' case leaves it untouched. Activating any other state sets "Activated".
                ' Deactivating always sets "Default".
                If Activated AndAlso currValue.ToUpper = "ACTIVATED" Then
                    'bereits Activated -> nichts mehr ändern!
                ElseIf Activated AndAlso currValue.ToUpper <> "ACTIVATED" Then
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetDynamicPropValue(BlRef, "SICHTBARKEIT", "Activated", False)
                ElseIf Not Activated Then
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetDynamicPropValue(BlRef, "SICHTBARKEIT", "Default", False)
                End If

                'sicherheitshalber ALLE anderen ProjectInfo-Blocks auf Default setzen
                If Activated Then
                    ' Only on activation, every other reference of the configured block name is
                    ' set to Default, so at most one info block stays Activated. A count of 1
                    ' means only this block exists.
                    Dim AllOtherblRefObjColl As DB.ObjectIdCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockRefsByName(lrTA, lrAcadDoc.Database, My.Settings.HMapSK_ProjInfoBlockName)
                    If AllOtherblRefObjColl IsNot Nothing AndAlso AllOtherblRefObjColl.Count > 1 Then
                        For Each ObjID As DB.ObjectId In AllOtherblRefObjColl
                            ' Handle values are compared so the block just activated is skipped.
                            ' The inner calls pass Activated False, so they never search again and
                            ' the recursion is one level deep.
                            If Not ObjID.Handle.Value = BlRef.ObjectId.Handle.Value Then
                                setDisplayActiveStatus(lrTA, lrAcadDoc, ObjID, False)
                            End If
                        Next
                    End If
                End If

                If TrAct Is Nothing Then AppGlobal.TransAction_Close(lrTA, True)
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei ProjektInfoBlock-Darstellung", "TORTERIO.HMapSkNET.HMapSKProject.setDisplayActiveStatus", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Finally
                If TrAct Is Nothing Then AppGlobal.TransAction_Close(lrTA, False)
                If AcadDLock IsNot Nothing Then
                    AcadDLock.Dispose()
                    AcadDLock = Nothing
                End If
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Converts an ObjectId into the hex handle the main overload expects. Invalid or erased ids
    ''' are skipped, and the shared transaction and document are passed through so all changes
    ''' commit together.
    ''' </summary>
    Private Shared Sub setDisplayActiveStatus(ByRef TrAct As DB.Transaction, ByRef AcadDoc As Document, ByVal ObjID As DB.ObjectId, ByVal Activated As Boolean)
        If ObjID.IsValid AndAlso Not ObjID.IsErased Then
            Try
                setDisplayActiveStatus(TrAct, AcadDoc, Hex(ObjID.Handle.Value), Activated)
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei ProjektInfoBlock-Darstellung (ObjID_to_Handle)", "TORTERIO.HMapSkNET.HMapSKProject.setDisplayActiveStatus", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Eventhandler für einzelne Attribute falls in der ansicht modifiziert / gelöscht / ...
    ''' </summary>
    ''' <param name="pObject"></param>
    ''' <remarks></remarks>
    Private Shared Sub AttRefCOM_Modified(ByVal pObject As AcadColl.AcadObject)
        ' Reads tag, text and text position of one attribute reference and feeds them to
        ' setAttValuesToProperties. A failed cast or a failed read on an erased object is
        ' swallowed without a message.
        Dim pAttRefCOM As AcadColl.AcadAttributeReference = CType(pObject, AcadColl.AcadAttributeReference)
        Try
            'AttCaptureEventArgs hat Handle zwar modifiziert, aber keine Werte -> diese müssen in einem seperaten Event gebracht werden
            If setAttValuesToProperties(pAttRefCOM.TagString, pAttRefCOM.TextString, TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(pAttRefCOM)) Then
                ActivateEvent_AttributesModified()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Makes sure the three application names exist in the RegAppTable of the document. It returns
    ''' False only when an exception was logged. DocumentBecameCurrent calls it on every activation,
    ''' which stays harmless because existing names are skipped.
    ''' </summary>
    Private Shared Function registerEEDAppNames(ByRef TrAct As DB.Transaction, ByRef AcadDoc As Document) As Boolean
        Dim pReturn As Boolean = True

        Dim lrAppRec As DB.RegAppTableRecord = Nothing 'LayerTableRecord
        Dim lrAppTab As DB.RegAppTable = Nothing
        Dim lrAcadDocLock As DocumentLock = Nothing
        Dim lrTA As DB.Transaction = Nothing        'Transaktion
        Try
            ' The lock is taken only when no transaction is active, matching the rule in
            ' setDisplayActiveStatus.
            If AcadDoc.TransactionManager.NumberOfActiveTransactions = 0 Then lrAcadDocLock = AcadDoc.LockDocument ' händische LockDocument

            'Transaktion
            'transaktion sofort nutzen, UpgradeOpen für RegAppTab prüft derweil ob RegAppEntry voranden ist und erzeugt es in den Open-Modus.
            'somit sollte in einer Transaction im Upgrade-Open-State geregistrierung der EED's durchgeführt werden können, ohne diese anschließend selbst zu öffnen/schließen
            If TrAct Is Nothing Then
                lrTA = TORTERIO.HMapSkNET.AppGlobal.TransAction_Create(AcadDoc.Database) ' händsiche transaktion öffnen
            Else
                lrTA = TrAct
            End If


            ' The table is opened for write directly. The last argument False means erased objects
            ' are not opened.
            lrAppTab = lrTA.GetObject(AcadDoc.Database.RegAppTableId, DB.OpenMode.ForWrite, False)
            ' Each name is added only when Has reports it missing, so repeated calls add nothing.
            If Not lrAppTab.Has("ISHXHMapSK_LWDiag") Then
                lrAppRec = New DB.RegAppTableRecord
                lrAppRec.Name = "ISHXHMapSK_LWDiag"
                lrAppTab.Add(lrAppRec)
                ' The new record must be registered with the transaction. It is committed only
                ' when this method owns the transaction, otherwise when the caller commits.
                lrTA.TransactionManager.AddNewlyCreatedDBObject(lrAppRec, True)
            End If


            If Not lrAppTab.Has("ISHXHMapSK_LZDiag") Then
                lrAppRec = New DB.RegAppTableRecord
                lrAppRec.Name = "ISHXHMapSK_LZDiag"
                lrAppTab.Add(lrAppRec)
                lrTA.TransactionManager.AddNewlyCreatedDBObject(lrAppRec, True)
            End If


            If Not lrAppTab.Has("ISHXHMapSK_SKCurve") Then
                lrAppRec = New DB.RegAppTableRecord
                lrAppRec.Name = "ISHXHMapSK_SKCurve"
                lrAppTab.Add(lrAppRec)
                lrTA.TransactionManager.AddNewlyCreatedDBObject(lrAppRec, True)
            End If
            If TrAct Is Nothing Then AppGlobal.TransAction_Close(lrTA, True)         ' händische TransAktion schließen
        Catch ex As Exception
            ' Logs the legacy Err object instead of ex, under a message source string that differs
            ' from this method's name.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Could not register EED-AppName in Drawing", "TORTERIO.OOC.OOCAcad.OOCGeomObject.RegisterEEDAppNames", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            pReturn = False
        Finally
            If TrAct Is Nothing Then AppGlobal.TransAction_Close(lrTA, False)
            If lrAcadDocLock IsNot Nothing Then
                lrAcadDocLock.Dispose()
                lrAcadDocLock = Nothing
            End If
        End Try

        Return pReturn
    End Function

    ''' <summary>
    ''' soll alle Attributwerte in die Properties übertragen
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Function setAttValuesToProperties() As Boolean
        ' Returns True if any attribute changed a field. It returns False when the list is Nothing
        ' or empty.
        Dim pReturn As Boolean = False

        If pProjAttRefsCOM IsNot Nothing AndAlso pProjAttRefsCOM.Count > 0 Then
            For Each AttElement As AcadColl.AcadAttributeReference In pProjAttRefsCOM
                Dim AttPos As Point3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(AttElement)
                ' Or, unlike OrElse, always evaluates the call, so every attribute is read even
                ' after an earlier one has already reported a change.
                pReturn = pReturn Or setAttValuesToProperties(CType(AttElement, AcadColl.IAcadAttributeReference).TagString, CType(AttElement, AcadColl.IAcadAttributeReference).TextString, AttPos)
            Next
        End If

        Return pReturn
    End Function
    ''' <summary>
    ''' Maps one tag, case-insensitively, to its field and returns True only when the stored value
    ''' really changes. Numbers go through Val after replacing the comma with a dot, so "12,5" gives
    ''' 12.5, "3 m" gives 3, and "abc" or an empty text gives 0.
    ''' </summary>
    Private Shared Function setAttValuesToProperties(ByVal TagString As String, ByVal TextString As String, ByVal AttPos As Point3d) As Boolean
        Dim pReturn As Boolean = False

        Select Case TagString.ToUpper
            Case "PROJEKT"
                If pMyInstance.pProjName <> TextString Then
                    pMyInstance.pProjName = TextString
                    pReturn = True
                End If
            Case "PROJEKT2"
                If pMyInstance.pProjName2 <> TextString Then
                    pMyInstance.pProjName2 = TextString
                    pReturn = True
                End If
            Case "VERSION"
                If pMyInstance.pVersion <> TextString Then
                    pMyInstance.pVersion = TextString
                    pReturn = True
                End If
            Case "DATUM"
                If pMyInstance.pDate <> TextString Then
                    pMyInstance.pDate = TextString
                    pReturn = True
                End If
            Case "ERSTELLER"
                If pMyInstance.pUser <> TextString Then
                    pMyInstance.pUser = TextString
                    pReturn = True
                End If

            Case "ACHSE_SEGDIST"
                If pMyInstance.pAchseSegDist <> Val(Replace(TextString, ",", ".")) Then
                    pMyInstance.pAchseSegDist = Val(Replace(TextString, ",", "."))
                    pReturn = True
                End If


            Case "FZG_SPEED"
                If pMyInstance.pFzgSpeed <> Val(Replace(TextString, ",", ".")) Then
                    pMyInstance.pFzgSpeed = Val(Replace(TextString, ",", "."))
                    pReturn = True
                End If
            Case "FZG_SPEEDUNIT"
                ' After ToUpper, only text starting with K counts as km/h (0). "m/s", any other
                ' text and an empty text give 1. IIf returns Object, which is converted to Short
                ' here.
                Dim tmpEigeneinheit As Short = IIf(TextString.ToUpper.StartsWith("K"), 0, 1)
                If pMyInstance.pFzgSpeedUnits <> tmpEigeneinheit Then
                    pMyInstance.pFzgSpeedUnits = tmpEigeneinheit
                    pReturn = True
                End If

            Case "ZUGPKT_FZGNR"
                ' Int rounds down before conversion. "2,7" gives 2 and "-1,5" gives -2. Values of
                ' 0 or below are accepted here, even though the property setter refuses them.
                If pMyInstance.pZugPktFzgNr <> CInt(Int(Val(Replace(TextString, ",", ".")))) Then
                    pMyInstance.pZugPktFzgNr = CInt(Int(Val(Replace(TextString, ",", "."))))
                    pReturn = True
                End If
            Case "ZUGPKT_LAENGE"
                If pMyInstance.pZugPktLaenge <> Val(Replace(TextString, ",", ".")) Then
                    pMyInstance.pZugPktLaenge = Val(Replace(TextString, ",", "."))
                    pReturn = True
                End If
            Case "ZUGPKT_BREITE"
                If pMyInstance.pZugPktBreite <> Val(Replace(TextString, ",", ".")) Then
                    pMyInstance.pZugPktBreite = Val(Replace(TextString, ",", "."))
                    pReturn = True
                End If


            Case "DIAGLW_GRIDX"
                If pMyInstance.pDiagLW_GridX <> Val(Replace(TextString, ",", ".")) Then
                    pMyInstance.pDiagLW_GridX = Val(Replace(TextString, ",", "."))
                    pReturn = True
                End If
            Case "DIAGLW_GRIDY"
                If pMyInstance.pDiagLW_GridY <> Val(Replace(TextString, ",", ".")) Then
                    pMyInstance.pDiagLW_GridY = Val(Replace(TextString, ",", "."))
                    pReturn = True
                End If
            Case "DIAGLW_TEXTSIZE"
                If pMyInstance.pDiagLW_TextSize <> Val(Replace(TextString, ",", ".")) Then
                    pMyInstance.pDiagLW_TextSize = Val(Replace(TextString, ",", "."))
                    pReturn = True
                End If
            Case "DIAGLW_ACTIVE"
                ' Trim and ToUpper run before the N test, so " n" gives False. The comparison
                ' against the negated flag sets pReturn only on a real change.
                If pMyInstance.pDiagLW_Active <> Not (TextString.Trim.ToUpper.StartsWith("N")) Then
                    pMyInstance.pDiagLW_Active = Not (TextString.Trim.ToUpper.StartsWith("N"))
                    pReturn = True
                End If


            Case "DIAGLZ_GRIDX"
                If pMyInstance.pDiagLZ_GridX <> Val(Replace(TextString, ",", ".")) Then
                    pMyInstance.pDiagLZ_GridX = Val(Replace(TextString, ",", "."))
                    pReturn = True
                End If
            Case "DIAGLZ_GRIDY"
                If pMyInstance.pDiagLZ_GridY <> Val(Replace(TextString, ",", ".")) Then
                    pMyInstance.pDiagLZ_GridY = Val(Replace(TextString, ",", "."))
                    pReturn = True
                End If
            Case "DIAGLZ_TEXTSIZE"
                If pMyInstance.pDiagLZ_TextSize <> Val(Replace(TextString, ",", ".")) Then
                    pMyInstance.pDiagLZ_TextSize = Val(Replace(TextString, ",", "."))
                    pReturn = True
                End If
            Case "DIAGLZ_ACTIVE"
                If pMyInstance.pDiagLZ_Active <> Not (TextString.Trim.ToUpper.StartsWith("N")) Then
                    pMyInstance.pDiagLZ_Active = Not (TextString.Trim.ToUpper.StartsWith("N"))
                    pReturn = True
                End If

                'Diag-Glättung Parameter via Property

            Case "DIAGLZ_GLAETTDIST"
                If pMyInstance.pDiagLZ_GlaettDist <> Val(Replace(TextString, ",", ".")) Then
                    pMyInstance.pDiagLZ_GlaettDist = Val(Replace(TextString, ",", "."))
                    pReturn = True
                End If
            Case "DIAGLZ_GLAETTDISTUNITS"
                ' Only text starting with M after ToUpper gives meters (0). "S", "Spurschritte"
                ' and an empty text all give track steps (1).
                Dim tmpEigeneinheit As Short = IIf(TextString.ToUpper.StartsWith("M"), 0, 1)

                If pMyInstance.pDiagLZ_GlaettDistUnits <> tmpEigeneinheit Then
                    pMyInstance.pDiagLZ_GlaettDistUnits = tmpEigeneinheit
                    pReturn = True
                End If

                'Verweise werden auch via PROPs bearbeitet (da sonst die Werte via Property und über aussehende Werte via Attributes anscheinend nicht überinstimmen!)
            Case "ACHSE_VERWEIS"
                ' Reference tags take the attribute text position instead of the text. A move
                ' counts only if it is larger than 0.0001, so a shift of 0.00005 from rounding
                ' leaves the field and the return value unchanged.
                If pMyInstance.pAchseVerweisPos.DistanceTo(AttPos) > pVerweisPosTolerance Then
                    pMyInstance.pAchseVerweisPos = AttPos
                    pReturn = True
                End If
            Case "FZG_VERWEIS"
                If pMyInstance.pFzgVerweisPos.DistanceTo(AttPos) > pVerweisPosTolerance Then
                    pMyInstance.pFzgVerweisPos = AttPos
                    pReturn = True
                End If
            Case "DIAGLW_VERWEIS"
                If pMyInstance.pDiagLWVerweisPos.DistanceTo(AttPos) > pVerweisPosTolerance Then
                    pMyInstance.pDiagLWVerweisPos = AttPos
                    pReturn = True
                End If
            Case "DIAGLZ_VERWEIS"
                If pMyInstance.pDiagLZVerweisPos.DistanceTo(AttPos) > pVerweisPosTolerance Then
                    pMyInstance.pDiagLZVerweisPos = AttPos
                    pReturn = True
                End If

            ' The raw text is stored. The TreeViewFzgPktList getter adds the enclosing semicolons
            ' later.
            Case "FZG_SKNAMES"
                If pMyInstance.pTreeViewFzgPktList <> TextString Then
                    pMyInstance.pTreeViewFzgPktList = TextString
                    pReturn = True
                End If
            ' Unknown tags leave every field alone and return False.
            Case Else
        End Select

        ' Every real change marks the attributes as modified. If the editor is quiescent, this
        ' starts the full update at once, before the caller continues.
        If pReturn Then ActivateEvent_AttributesModified()

        Return pReturn
    End Function

    ''' <summary>
    ''' soll die Projektinfo-relevante Values in den Attributwert übertragen (nur aktiver Infoblock)
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Function setAttValuesFromProperties() As Boolean

        ' Writes every field into the attribute that matches it in the bound block and returns
        ' True if any text changed. Without a bound block, or when the block has no attributes,
        ' nothing is written and False is returned.
        Dim pReturn As Boolean = False

        'Block-Attribute
        If ProjBlRefCOM IsNot Nothing AndAlso CType(ProjBlRefCOM, AcadColl.IAcadBlockReference).HasAttributes Then
            ' GetAttributes returns a zero-based COM array of objects. Each entry is cast to an
            ' attribute reference inside its own Try.
            Dim myAttributes() As Object = CType(ProjBlRefCOM, AcadColl.IAcadBlockReference).GetAttributes
            For z As Integer = myAttributes.GetLowerBound(0) To myAttributes.GetUpperBound(0)
                Try
                    Dim myAttref As AcadColl.AcadAttributeReference = myAttributes(z)
                    ' The *_VERWEIS tags have no case here, so reference positions are only ever
                    ' read from the block, never written.
                    Select Case CType(myAttref, AcadColl.IAcadAttributeReference).TagString.ToUpper
                        Case "PROJEKT"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pProjName Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pProjName
                                pReturn = True
                            End If
                        Case "PROJEKT2"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pProjName2 Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pProjName2
                                pReturn = True
                            End If
                        Case "VERSION"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pVersion Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pVersion
                                pReturn = True
                            End If
                        Case "DATUM"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pDate Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pDate
                                pReturn = True
                            End If
                        Case "ERSTELLER"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pUser Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pUser
                                pReturn = True
                            End If

                        Case "ACHSE_SEGDIST"
                            ' Double.ToString uses the current culture, so 12.5 may become "12,5".
                            ' The reading path accepts that form because it replaces the comma
                            ' before Val. A text is only rewritten when the strings differ.
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pAchseSegDist.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pAchseSegDist.ToString
                                pReturn = True
                            End If

                        Case "FZG_SPEED"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pFzgSpeed.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pFzgSpeed.ToString
                                pReturn = True
                            End If
                        Case "FZG_SPEEDUNIT"
                            ' Produces the texts that the reading path maps back: "km/h" starts
                            ' with K and gives 0, and "m/s" gives 1. Any non-zero unit is written
                            ' as "m/s".
                            Dim tmpEigeneinheit As String = IIf(pMyInstance.pFzgSpeedUnits = 0, "km/h", "m/s").ToString
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> tmpEigeneinheit Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = tmpEigeneinheit
                                pReturn = True
                            End If


                        Case "ZUGPKT_FZGNR"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pZugPktFzgNr.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pZugPktFzgNr.ToString
                                pReturn = True
                            End If
                        Case "ZUGPKT_LAENGE"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pZugPktLaenge.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pZugPktLaenge.ToString
                                pReturn = True
                            End If
                        Case "ZUGPKT_BREITE"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pZugPktBreite.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pZugPktBreite.ToString
                                pReturn = True
                            End If


                        Case "DIAGLZ_GRIDX"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pDiagLZ_GridX.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pDiagLZ_GridX.ToString
                                pReturn = True
                            End If
                        Case "DIAGLZ_GRIDY"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pDiagLZ_GridY.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pDiagLZ_GridY.ToString
                                pReturn = True
                            End If
                        Case "DIAGLZ_TEXTSIZE"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pDiagLZ_TextSize.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pDiagLZ_TextSize.ToString
                                pReturn = True
                            End If
                        Case "DIAGLZ_ACTIVE"
                            ' Booleans are written as "J" or "N". Reading treats only a leading N
                            ' as False, so the round trip keeps the value.
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> IIf(pMyInstance.pDiagLZ_Active, "J", "N").ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = IIf(pMyInstance.pDiagLZ_Active, "J", "N").ToString
                                pReturn = True
                            End If

                            'Diag-Glättung Parameter via Property
                        Case "DIAGLZ_GLAETTDIST"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pDiagLZ_GlaettDist.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pDiagLZ_GlaettDist.ToString
                                pReturn = True
                            End If
                        Case "DIAGLZ_GLAETTDISTUNITS"
                            ' Written as "m" or "S", which the reading path maps back to 0 and 1
                            ' through the leading M.
                            Dim tmpEigeneinheit As String = IIf(pMyInstance.pDiagLZ_GlaettDistUnits = 0, "m", "S").ToString
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> tmpEigeneinheit Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = tmpEigeneinheit
                                pReturn = True
                            End If

                        Case "DIAGLW_GRIDX"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pDiagLW_GridX.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pDiagLW_GridX.ToString
                                pReturn = True
                            End If
                        Case "DIAGLW_GRIDY"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pDiagLW_GridY.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pDiagLW_GridY.ToString
                                pReturn = True
                            End If
                        Case "DIAGLW_TEXTSIZE"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pDiagLW_TextSize.ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pDiagLW_TextSize.ToString
                                pReturn = True
                            End If
                        Case "DIAGLW_ACTIVE"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> IIf(pMyInstance.pDiagLW_Active, "J", "N").ToString Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = IIf(pMyInstance.pDiagLW_Active, "J", "N").ToString
                                pReturn = True
                            End If

                        Case "FZG_SKNAMES"
                            If CType(myAttref, AcadColl.IAcadAttributeReference).TextString <> pMyInstance.pTreeViewFzgPktList Then
                                CType(myAttref, AcadColl.IAcadAttributeReference).TextString = pMyInstance.pTreeViewFzgPktList
                                pReturn = True
                            End If
                    End Select
                Catch ex As Exception
                    ' A failure on one attribute is logged and the loop moves on to the next, so
                    ' the other attributes are still written.
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Übertragung eines Attributwertes", "TORTERIO.HMapSkNET.HMapSKProject.setAttValuesFromProperties", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                End Try
            Next
            If pReturn Then
                ' Update is called only after at least one text changed, so the block reference is
                ' redrawn with the new attribute texts.
                CType(ProjBlRefCOM, AcadColl.IAcadBlockReference).Update()
            End If
        End If
        ' After a write-back, the modified flag is raised just like for edits made in the drawing,
        ' so the results are recalculated.
        If pReturn Then ActivateEvent_AttributesModified()
        Return pReturn
    End Function

    <Browsable(True), DefaultValue(""), DisplayName("Bezeichnung")> _
    <Description("Projektbezeichnung")> _
    <Category("allgemein")> _
    Public Property ProjName() As String
        Get
            Return pProjName
        End Get
        Set(ByVal value As String)
            ' The field is set even when no block is bound. The write-back then finds no block and
            ' changes nothing in the drawing.
            pProjName = value
            setAttValuesFromProperties()
        End Set
    End Property
    <Browsable(True), DefaultValue(""), DisplayName("Bezeichnung 2")> _
    <Description("Projektbezeichnung 2")> _
    <Category("allgemein")> _
    Public Property ProjName2() As String
        Get
            Return pProjName2
        End Get
        Set(ByVal value As String)
            pProjName2 = value
            setAttValuesFromProperties()
        End Set
    End Property
    <Browsable(True), DefaultValue(""), DisplayName("Version")> _
    <Description("Version")> _
    <Category("allgemein")> _
    Public Property Version() As String
        Get
            Return pVersion
        End Get
        Set(ByVal value As String)
            pVersion = value
            setAttValuesFromProperties()
        End Set
    End Property
    <Browsable(True), DefaultValue(""), DisplayName("Versionsdatum")> _
    <Description("Versionsdatum")> _
    <Category("allgemein")> _
    Public Property ProjDate() As String
        Get
            Return pDate
        End Get
        Set(ByVal value As String)
            pDate = value
            setAttValuesFromProperties()
        End Set
    End Property
    <Browsable(True), DefaultValue(""), DisplayName("Ersteller")> _
    <Description("Name des Erstellers/Bearbeiters")> _
    <Category("allgemein")> _
    Public Property User() As String
        Get
            Return pUser
        End Get
        Set(ByVal value As String)
            pUser = value
            setAttValuesFromProperties()
        End Set
    End Property

    ''' <summary>
    ''' Properties für Achse und Fahrzeug
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(True), DisplayName("Segmentierung")> _
    <Description("Segmentierung der Berechnung (Strecke auf Achse in m)")> _
    <Category("SK - Achse")> _
    Public Property AchseSegDist() As Double
        Get
            Return pAchseSegDist
        End Get
        Set(ByVal value As Double)
            ' Values of 0 or below are refused with a message box, and the previous value stays.
            ' The same rule applies to the other setters that test value > 0.
            If value > 0 Then
                pAchseSegDist = value
                setAttValuesFromProperties()
            Else
                MsgBox("Wert muß > 0.0 sein")
            End If
        End Set
    End Property
    <Browsable(True), DisplayName("Geschwindigkeit")> _
    <Description("Geschwindigkeit des Fahrzeuges")> _
    <Category("SK - Fahrzeug")> _
    Public Property FzgSpeed() As Double
        Get
            Return pFzgSpeed
        End Get
        Set(ByVal value As Double)
            If value > 0 Then
                pFzgSpeed = value
                setAttValuesFromProperties()
            Else
                MsgBox("Wert muß > 0.0 sein")
            End If
        End Set
    End Property

#Region "UC_HMapSKLWStrg2.SpeedUnitConverter"

    ''' <summary>
    ''' Gives the Short unit property a drop-down list in a property grid. The display texts in pArr
    ''' line up with the ids in pID by index.
    ''' </summary>
    Public Class SpeedUnitConverter
        Inherits StringConverter
        Private pID() As Short = {0, 1}
        Private pArr() As String = {"km/h", "m/s"}

        Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return New TypeConverter.StandardValuesCollection(pArr)
        End Function
        ''' <summary>
        ''' Only an exact, case-sensitive match of "km/h" or "m/s" is converted to an id. Any other
        ''' text returns -1.
        ''' </summary>
        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            Dim ReturnVal As Short = -1
            Dim tmpFound As Boolean = False

            For z As Integer = pID.GetLowerBound(0) To pID.GetUpperBound(0)
                If pArr(z) = CType(value, String) Then
                    ReturnVal = pID(z)
                    tmpFound = True
                    Exit For
                End If
            Next

            Return ReturnVal
        End Function
        ''' <summary>
        ''' The id arrives as a Short and is compared through its string form, so 0 becomes "km/h"
        ''' and 1 becomes "m/s". Any other value falls back to the normal StringConverter
        ''' conversion.
        ''' </summary>
        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            Dim ReturnVal As String = ""
            Dim tmpFound As Boolean = False

            For z As Integer = pID.GetLowerBound(0) To pID.GetUpperBound(0)
                If pID(z).ToString = CType(value, String) Then
                    ReturnVal = pArr(z)
                    tmpFound = True
                    Exit For
                End If
            Next

            If Not tmpFound Then
                ReturnVal = MyBase.ConvertTo(context, culture, value, destinationType)
            End If

            Return ReturnVal
        End Function
    End Class

#End Region

    <Browsable(True), DisplayName("Geschwindigkeit-Einheit")> _
    <DefaultValue(0)> _
    <Description("Einheit der Geschwindigkeit des Fahrzeuges")> _
    <Category("SK - Fahrzeug")> _
    <TypeConverter(GetType(SpeedUnitConverter))> _
    Public Property FzgSpeedUnits() As Short
        Get
            Return pFzgSpeedUnits
        End Get
        Set(ByVal value As Short)
            ' There is no range check. A unit other than 0 or 1 is written to the attribute as
            ' "m/s" but makes getSpeedMS return 0.
            pFzgSpeedUnits = value
            setAttValuesFromProperties()
        End Set
    End Property
    <Browsable(True), DisplayName("Fahrzeugnummer")> _
    <DefaultValue(1)> _
    <Description("Nummer des Fahrzeugs, für welches Zugachse gerechnet wird")> _
    <Category("SK - Zugpunkt")> _
    Public Property ZugPktFzgNr() As Integer
        Get
            Return pZugPktFzgNr
        End Get
        Set(ByVal value As Integer)
            ' The vehicle number must be at least 1. An attribute can still bring in 0 or a
            ' negative value through setAttValuesToProperties.
            If value > 0 Then
                pZugPktFzgNr = value
                setAttValuesFromProperties()
            Else
                MsgBox("Wert muß > 0 sein")
            End If
        End Set
    End Property
    <Browsable(True), DisplayName("Zugversatz-Längsrichtung")> _
    <DefaultValue(1.0)> _
    <Description("Zugpunktversatz in Längsrichtung des Fahrzeugs")> _
    <Category("SK - Zugpunkt")> _
    Public Property ZugPktLaenge() As Double
        Get
            Return pZugPktLaenge
        End Get
        Set(ByVal value As Double)
            ' Only exactly 0.0 is refused. Negative offsets are stored.
            If value <> 0.0 Then
                pZugPktLaenge = value
                setAttValuesFromProperties()
            Else
                MsgBox("Wert muß >= 0.0 sein")
            End If
        End Set
    End Property
    <Browsable(True), DisplayName("Zugversatz-Querrichtung")> _
    <DefaultValue(0.0)> _
    <Description("Zugpunktversatz quer zu Fahrzeugrichtung (positiv=links, negativ=rechts)")> _
    <Category("SK - Zugpunkt")> _
    Public Property ZugPktBreite() As Double
        Get
            Return pZugPktBreite
        End Get
        Set(ByVal value As Double)
            ' Accepts any value, since the sign gives the side: positive is left, negative is
            ' right.
            pZugPktBreite = value
            setAttValuesFromProperties()
        End Set
    End Property

    ''' <summary>
    ''' Properties für LenkeinschlagwinkelDiagramm
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(True), DefaultValue(10.0), DisplayName("DiagRaster X")> _
    <Description("Hilfsliniendistanz X-Achse")> _
    <Category("SK - Diagramm Lenkwinkel")> _
    Public Property DiagLW_GridX() As Double
        Get
            Return pDiagLW_GridX
        End Get
        Set(ByVal value As Double)
            If value > 0 Then
                pDiagLW_GridX = value
                setAttValuesFromProperties()
            Else
                MsgBox("Wert muß > 0.0 sein")
            End If
        End Set
    End Property
    <Browsable(True), DefaultValue(10.0), DisplayName("DiagRaster Y")> _
    <Description("Hilfsliniendistanz Y-Achse")> _
    <Category("SK - Diagramm Lenkwinkel")> _
    Public Property DiagLW_GridY() As Double
        Get
            Return pDiagLW_GridY
        End Get
        Set(ByVal value As Double)
            If value > 0 Then
                pDiagLW_GridY = value
                setAttValuesFromProperties()
            Else
                MsgBox("Wert muß > 0.0 sein")
            End If
        End Set
    End Property
    <Browsable(True), DefaultValue(1.0), DisplayName("Texthöhe Beschriftung")> _
    <Description("Texthöhe der Beschriftungen im Diagramm")> _
    <Category("SK - Diagramm Lenkwinkel")> _
    Public Property DiagLW_TextSize() As Double
        Get
            Return pDiagLW_TextSize
        End Get
        Set(ByVal value As Double)
            If value > 0 Then
                pDiagLW_TextSize = value
                setAttValuesFromProperties()
            Else
                MsgBox("Wert muß > 0.0 sein")
            End If
        End Set
    End Property
    <Browsable(True), DefaultValue(False), DisplayName("Aktiv")> _
    <Description("bei Status AKTIV wird das Diagramm upgedatet (so alle anderen Voraussetzungen/Einstellungen gültig sind)")> _
    <Category("SK - Diagramm Lenkwinkel")> _
    Public Property DiagLW_Active() As Boolean
        Get
            Return pDiagLW_Active
        End Get
        Set(ByVal value As Boolean)
            ' No validation for the diagram flag. It is written back as "J" or "N".
            pDiagLW_Active = value
            setAttValuesFromProperties()
        End Set
    End Property

    ''' <summary>
    ''' Properties für LenkeinschlagZeitDiagramm
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(True), DefaultValue(10.0), DisplayName("DiagRaster X ")> _
    <Description("Hilfsliniendistanz X-Achse")> _
    <Category("SK - Diagramm Lenkzeit")> _
    Public Property DiagLZ_GridX() As Double
        Get
            Return pDiagLZ_GridX
        End Get
        Set(ByVal value As Double)
            If value > 0 Then
                pDiagLZ_GridX = value
                setAttValuesFromProperties()
            Else
                MsgBox("Wert muß > 0.0 sein")
            End If
        End Set
    End Property
    <Browsable(True), DefaultValue(10.0), DisplayName("DiagRaster Y ")> _
    <Description("Hilfsliniendistanz Y-Achse")> _
    <Category("SK - Diagramm Lenkzeit")> _
    Public Property DiagLZ_GridY() As Double
        Get
            Return pDiagLZ_GridY
        End Get
        Set(ByVal value As Double)
            If value > 0 Then
                pDiagLZ_GridY = value
                setAttValuesFromProperties()
            Else
                MsgBox("Wert muß > 0.0 sein")
            End If
        End Set
    End Property
    <Browsable(True), DefaultValue(1.0), DisplayName("Texthöhe Beschriftung ")> _
    <Description("Texthöhe der Beschriftungen im Diagramm")> _
    <Category("SK - Diagramm Lenkzeit")> _
    Public Property DiagLZ_TextSize() As Double
        Get
            Return pDiagLZ_TextSize
        End Get
        Set(ByVal value As Double)
            If value > 0 Then
                pDiagLZ_TextSize = value
                setAttValuesFromProperties()
            Else
                MsgBox("Wert muß > 0.0 sein")
            End If
        End Set
    End Property
    <Browsable(True), DefaultValue(False), DisplayName("Aktiv ")> _
    <Description("bei Status AKTIV wird das Diagramm upgedatet (so alle anderen Voraussetzungen/Einstellungen gültig sind)")> _
    <Category("SK - Diagramm Lenkzeit")> _
    Public Property DiagLZ_Active() As Boolean
        Get
            Return pDiagLZ_Active
        End Get
        Set(ByVal value As Boolean)
            pDiagLZ_Active = value
            setAttValuesFromProperties()
        End Set
    End Property


    <Browsable(True), DefaultValue(0.0), DisplayName("Glättung-Abstand")> _
    <Description("Glättungsabstand in nachfolgenden Einheiten")> _
    <Category("SK - Diagramm Lenkzeit")> _
    Public Property DiagLZ_GlaettDist() As Double
        Get
            Return pDiagLZ_GlaettDist
        End Get
        Set(ByVal value As Double)
            ' Zero is allowed here, unlike for the grid values, and gives a smoothing step count
            ' of 0 in getGlaettDistAsPositions.
            If value >= 0 Then
                pDiagLZ_GlaettDist = value
                setAttValuesFromProperties()
            Else
                MsgBox("Wert muß >= 0.0 sein")
            End If
        End Set
    End Property

#Region "UC_HMapSKLWStrg2.GlättDistUnitConverter"

    ''' <summary>
    ''' Same drop-down mechanism as SpeedUnitConverter. Here the ids 0 and 1 map to "Meter" and
    ''' "Spurschritte", and unmatched text returns -1.
    ''' </summary>
    Public Class GlaettDistUnitConverter
        Inherits StringConverter
        Private pID() As Short = {0, 1}
        Private pArr() As String = {"Meter", "Spurschritte"}

        Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return New TypeConverter.StandardValuesCollection(pArr)
        End Function
        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            Dim ReturnVal As Short = -1
            Dim tmpFound As Boolean = False

            For z As Integer = pID.GetLowerBound(0) To pID.GetUpperBound(0)
                If pArr(z) = CType(value, String) Then
                    ReturnVal = pID(z)
                    tmpFound = True
                    Exit For
                End If
            Next

            Return ReturnVal

        End Function
        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            Dim ReturnVal As String = ""
            Dim tmpFound As Boolean = False

            For z As Integer = pID.GetLowerBound(0) To pID.GetUpperBound(0)
                If pID(z).ToString = CType(value, String) Then
                    ReturnVal = pArr(z)
                    tmpFound = True
                    Exit For
                End If
            Next

            If Not tmpFound Then
                ReturnVal = MyBase.ConvertTo(context, culture, value, destinationType)
            End If

            Return ReturnVal
        End Function
    End Class

#End Region

    <Browsable(True), DisplayName("Glättung-Einheit")> _
    <DefaultValue(0)> _
    <Description("Einheit der Glättung (m..Meter, s..Spurschritte)")> _
    <Category("SK - Diagramm Lenkzeit")> _
    <TypeConverter(GetType(GlaettDistUnitConverter))> _
    Public Property DiagLZ_GlaettDistUnits() As Short
        Get
            Return pDiagLZ_GlaettDistUnits
        End Get
        Set(ByVal value As Short)
            ' No range check. Values other than 0 and 1 make getGlaettDistAsPositions return 0 and
            ' are written back as "S".
            pDiagLZ_GlaettDistUnits = value
            setAttValuesFromProperties()
        End Set
    End Property

    ''' <summary>
    ''' Lage des DiagrammVerweises für Lenkeinschlagwinkel- und Lenkeinschlagzeitdiagramm
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DiagLWPos() As System.Drawing.PointF
        Get
            ' Z is dropped, and the Double coordinates are narrowed to Single by the PointF
            ' constructor.
            Dim ReturnPosition As System.Drawing.PointF = New System.Drawing.PointF(pDiagLWVerweisPos.X, pDiagLWVerweisPos.Y)
            Return ReturnPosition
        End Get
    End Property
    Public ReadOnly Property DiagLZPos() As System.Drawing.PointF
        Get
            Dim ReturnPosition As System.Drawing.PointF = New System.Drawing.PointF(pDiagLZVerweisPos.X, pDiagLZVerweisPos.Y)
            Return ReturnPosition
        End Get
    End Property

    <Browsable(False)> _
    Public Property TreeViewFzgPktList() As String
        Get
            ' The semicolons on both ends let callers search for ";name;" and match whole entries
            ' only. For example, "A;B" is returned as ";A;B;".
            Return ";" & pTreeViewFzgPktList & ";"
        End Get
        Set(ByVal value As String)
            pTreeViewFzgPktList = value
            ' While execValuesChanged is running, the new list is only stored. It reaches the
            ' FZG_SKNAMES attribute at the next write-back outside a recalculation.
            If Not RecalcIsActive Then setAttValuesFromProperties()
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Länge der Spur incl. Zugachse, ens. Anbauten, Anhänger usw.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getSpurLength() As Double
        ' Step count times segment length. For example, 40 steps of 0.5 m give 20.0. It is -1
        ' without an instance, and negative while SpurStepMaxCount is still -1.
        Dim ReturnLength As Double = -1
        If SharedInstance IsNot Nothing Then
            ReturnLength = HMapSKLoad.SpurStepMaxCount * SharedInstance.AchseSegDist
        End If
        Return ReturnLength
    End Function

    ''' <summary>
    ''' ermittelt Wert für distance in positions, abhängig von Glätt-Dist-Unit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(False)> _
    Public Shared Function getGlaettDistAsPositions() As Integer
        ' In meters, the distance is divided by the segment length and rounded down: 2.3 m at 0.5
        ' m per step gives 4 steps. In step units, the value itself is rounded down: 3.9 gives 3.
        ' Any other unit, or a segment length of 0, gives 0.
        Dim ReturnSteps As Integer = 0
        If SharedInstance IsNot Nothing Then
            Select Case SharedInstance.pDiagLZ_GlaettDistUnits
                Case 0
                    If SharedInstance.AchseSegDist > 0 Then ReturnSteps = CInt(Int(SharedInstance.pDiagLZ_GlaettDist / SharedInstance.AchseSegDist))
                Case 1
                    ReturnSteps = CInt(Int(SharedInstance.pDiagLZ_GlaettDist))
            End Select
        End If
        ' A step count larger than SpurStepMaxCount falls back to 0, which means no smoothing. While
        ' SpurStepMaxCount is negative, any positive count is reset to 0.
        If ReturnSteps > HMapSKLoad.SpurStepMaxCount Then
            ReturnSteps = 0
        End If
        Return ReturnSteps
    End Function

    ''' <summary>
    ''' retourniert die Geschwindigkeit in M/S, egal welch Unit und Value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getSpeedMS() As Double
        ' km/h is divided by 3.6, so 36 km/h gives 10 m/s. m/s is returned unchanged. It returns 0
        ' without an instance or for an unknown unit.
        Dim ReturnSpeed As Double = 0.0

        If SharedInstance IsNot Nothing Then
            Select Case SharedInstance.FzgSpeedUnits
                Case 0
                    ReturnSpeed = SharedInstance.FzgSpeed / 3.6
                Case 1
                    ReturnSpeed = SharedInstance.FzgSpeed
            End Select

        End If

        Return ReturnSpeed
    End Function


#Region "Funktionen für Projektinfo-Element-Überwachung (ProjektInfoBlock und Achse - Polyline)"

    ''' <summary>
    ''' Event-Routine der Editor-Klasse (aktives zugeordnetes Editorfenster)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Shared Sub pEventEdit_EnteringQuiescentState(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pEventEditor.EnteringQuiescentState
        ' Skips the handler while it is already running. The execValuesChanged work below can
        ' trigger ActivateEvent_AttributesModified again through property setters.
        If Not pModifiedHandlingActive Then
            If (pModifiedAttribues OrElse pModifiedPoly) OrElse pModifiedProjBlRef Then
                ' The global event flag is forced to True for the update. The saved value only
                ' decides whether a command prompt is sent afterwards.
                Dim pEventHandling_IsActive_Stored As Boolean = AppGlobal.pEventHandling_IsActive

                AppGlobal.pEventHandling_IsActive = True
                Try
                    pModifiedHandlingActive = True
                    ' The event fires for block or attribute changes only. A change that touched
                    ' only the axis goes straight to recalculation.
                    If pModifiedProjBlRef OrElse pModifiedAttribues Then
                        RaiseEvent ProjBlockAttributesModified()
                    End If
                    execValuesChanged()
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei Aktualisierung HMapSK-Attribute und/oder -Poly", "TORTERIO.HMapSkNET.HMapSKProject.pEventEdit_EnteringQuiescentState", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                Finally
                    ' All flags are cleared even after an exception, so a failing update is not
                    ' repeated at every later quiescent state.
                    pModifiedProjBlRef = False
                    pModifiedAttribues = False
                    pModifiedPoly = False
                    pModifiedHandlingActive = False
                End Try

                ' The command prompt is sent only when event handling was not already marked
                ' active before this run.
                If Not pEventHandling_IsActive_Stored Then
                    pModifiedHandlingActive = False
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' EventSwitch für Änderung Projektinfo-Polyline - aktuell nur Prüfung, ob Attribute auch geändert werden könnten ohne Poly-Änderung
    ''' </summary>
    ''' <param name="pObject"></param>
    ''' <remarks></remarks>
    Private Shared Sub pPoly_ModifiedNew(ByVal pObject As AcadColl.AcadObject)
        ' Changes made while the flags are being processed come from the update itself. They are
        ' ignored so they do not schedule another recalculation.
        If Not pModifiedHandlingActive Then pModifiedPoly = True
    End Sub

    ''' <summary>
    ''' Marks the attributes as modified. If the editor is quiescent, the update runs at once.
    ''' Otherwise it waits for EnteringQuiescentState. With no hooked editor, the flag stays set
    ''' until myInitialize hooks one.
    ''' </summary>
    Public Shared Sub ActivateEvent_AttributesModified()
        pModifiedAttribues = True
        Debug.Print("BlockModified (ActivateEvent_AttributesModified)")
        If Not pEventEditor Is Nothing AndAlso pEventEditor.IsQuiescent Then
            'ebene muß Quiessent sein, sonst kommt es ev. zu Laufzeitfehler, wenn im aktuellen Event weitere Edit-Schritte folgen.
            pEventEdit_EnteringQuiescentState(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Eventhandler für ProjektinfoBlockModified-Methode
    ''' </summary>
    ''' <param name="pObject"></param>
    ''' <remarks></remarks>
    Private Shared Sub BlRefCOM_Modified(ByVal pObject As AcadColl.AcadObject)

        ' Reading Name is only a probe that the COM block is still alive. If the probe throws, for
        ' example because the block was erased, the whole binding is finalized instead of
        ' scheduling an update.
        Dim tmpString As String
        Try
            'Abfrage, ob BlRef fehlerfrei existiert
            tmpString = CType(CType(pObject, AcadColl.AcadBlockReference), AcadColl.IAcadBlockReference).Name
            ' Only the flag is set here. A quiescent editor processes it at once, otherwise the
            ' next EnteringQuiescentState does.
            pModifiedProjBlRef = True
            Debug.Print("BlockModified (BlRefCOM_Modified)")
            If Not pEventEditor Is Nothing AndAlso pEventEditor.IsQuiescent Then
                'ebene muß Quiessent sein, sonst kommt es ev. zu Laufzeitfehler, wenn im aktuellen Event weitere Edit-Schritte folgen.
                pEventEdit_EnteringQuiescentState(Nothing, Nothing)
            End If
        Catch ex As Exception
            'Falls ProjInfoblock gelöscht wird, eingefügt usw...
            myFinalize(False)
            Debug.Print("BlockDeleted")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Methode soll, wenn Drive übergeben wird, die Polyline vorbei an der Zugpolyline verlängern/verkürzen, je nach Step
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PLineDriveEdit(ByVal Drive As UC_HMapSKLWStrg2.DriveDir, ByVal AngleDegreePerStep As Double, ByVal ForwardSizeSteps As Integer) As Boolean

        ' Steering rotates the part of the axis after UC_HMapSKMainUI.LastDistOnPoly and replaces
        ' the axis with the joined curve. Driving forward or back only moves LastDistOnPoly by
        ' whole segments. The result is True when a new axis was written or a drive direction bit
        ' was set.
        Dim ReturnValue As Boolean = False
        Dim lrAcadDoc As Document = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
        Dim lrAcadDLock As DocumentLock = Nothing
        Dim lrTA As DB.Transaction = Nothing
        Dim lrBTR As DB.BlockTableRecord = Nothing
        Try

            'Transaktion
            lrAcadDLock = lrAcadDoc.LockDocument()
            ' The document is locked and a transaction opened in every case. That transaction is
            ' committed only on the steering path, and the Finally block closes it on every path.
            lrTA = TORTERIO.HMapSkNET.AppGlobal.TransAction_Create(lrAcadDoc.Database) ' händsiche transaktion eröffnen
            Dim tmpRot As Double = 0
            ' Direction bits are tested with And. Left gives a positive angle (counter-clockwise
            ' about Z) and right a negative one. If both bits are set, left wins. For example, 5
            ' degrees per step gives about 0.0873 rad.
            If UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveLeft = (Drive.Value And UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveLeft) Then
                tmpRot = Math.Abs(AngleDegreePerStep) / 180 * Math.PI
            ElseIf UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveRight = (Drive.Value And UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveRight) Then
                tmpRot = -1 * Math.Abs(AngleDegreePerStep) / 180 * Math.PI
            End If

            ' With no steering bit, the axis is left untouched and only the drive distance below
            ' changes.
            If tmpRot <> 0 Then
                ' The pre-function resolves pProjPolyCOM from the axis reference position. Its
                ' handle is read right after, so the axis must be found first.
                If execValuesChanged_PreFunction(lrTA, lrAcadDoc) Then
                    lrBTR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(lrTA, lrAcadDoc.Database, DB.OpenMode.ForWrite)
                    Dim tmpDist As Double = UC_HMapSKMainUI.LastDistOnPoly
                    Dim tmpAchse As DB.Curve = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(lrTA, lrAcadDoc.Database, CType(HMapSKProject.pProjPolyCOM, AcadColl.IAcadObject).Handle, DB.OpenMode.ForWrite)

                    Dim tmpCurve() As DB.Curve
                    tmpCurve = splitCurvesAtDist(tmpAchse, tmpDist)

                    ' The tail is rotated about its own start point, which is the split point. The
                    ' head, and with it the axis start point that the reference attribute matches,
                    ' stays where it is.
                    If tmpCurve(1) IsNot Nothing Then

                        Dim mat As Matrix3d
                        mat = Matrix3d.Rotation(tmpRot, New Autodesk.AutoCAD.Geometry.Vector3d(0, 0, 1), tmpCurve(1).StartPoint)
                        tmpCurve(1).TransformBy(mat)
                    ElseIf tmpCurve(0) IsNot Nothing Then
                    End If

                    Dim NewAchse As DB.Curve = Nothing
                    ' Two pieces are joined. A single piece appears when the split point lies on
                    ' the start or end, and in that case it is the existing axis object itself.
                    If tmpCurve(0) IsNot Nothing AndAlso tmpCurve(1) IsNot Nothing Then
                        NewAchse = joinCurves(tmpCurve(0), tmpCurve(1))
                        If NewAchse IsNot Nothing Then
                            NewAchse.SetPropertiesFrom(tmpAchse)
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Join der neuen Zugachse, Basiselement (möglicherweise keine Polylinie/Spline)", "TORTERIO.HMapSkNET.HMapSKProject.PLineDriveEdit", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                        End If
                    ElseIf tmpCurve(0) IsNot Nothing Then
                        NewAchse = tmpCurve(0)
                    ElseIf tmpCurve(1) IsNot Nothing Then
                        NewAchse = tmpCurve(1)
                    Else
                        MsgBox("keine Curve")
                    End If

                    ' Only a curve not yet in the database is appended, after which the old axis
                    ' is erased. If the result is the original axis, its ObjectId is valid and
                    ' nothing is added or erased.
                    If NewAchse IsNot Nothing AndAlso Not NewAchse.ObjectId.IsValid Then
                        lrBTR.AppendEntity(NewAchse)
                        lrTA.AddNewlyCreatedDBObject(NewAchse, True)
                        ' The information moves from the old axis to the new one before the old
                        ' axis is erased.
                        HMapSKSpur.transferLWxInfo(lrTA, CType(tmpAchse, DB.Entity), CType(NewAchse, DB.Entity))

                        'TmpAchse-Vorgängerpolyline löschen
                        tmpAchse.Erase()
                    End If
                    ' Dropping the COM reference makes the next pre-function search the axis
                    ' again. It finds the new curve because the start point did not move.
                    pProjPolyCOM = Nothing
                    AppGlobal.TransAction_Close(lrTA, True)
                    If NewAchse IsNot Nothing Then
                        ' The new handle is handed to the main UI. ReturnValue becomes True only
                        ' when some curve came out of the join step.
                        UC_HMapSKMainUI.LastPolyHandle = Hex(NewAchse.Handle.Value)
                        ReturnValue = True
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Keine ZugAchse aktuell", "TORTERIO.HMapSkNET.HMapSKProject.PLineDriveEdit", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                End If
            End If

            ' Forward adds steps times the segment length, capped at SpurCountMax segments. For
            ' example, with a distance of 3.0, 2 steps of 0.5 and SpurCountMax 10, the result is
            ' 4.0, while 4.8 would be capped to 5.0. Backward stops at 0.0.
            Dim tmpFzgMoveSteps As Integer = 0
            'Richtung des Debugging festhalten (für redraw Last-Pos)
            If UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveForward = (Drive.Value And UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveForward) Then
                'Richtung Vorwärts
                If UC_HMapSKMainUI.LastDistOnPoly + (ForwardSizeSteps * pAchseSegDist) < HMapSKLoad.SpurCountMax * pAchseSegDist Then
                    UC_HMapSKMainUI.LastDistOnPoly = UC_HMapSKMainUI.LastDistOnPoly + (ForwardSizeSteps * pAchseSegDist)
                Else
                    UC_HMapSKMainUI.LastDistOnPoly = HMapSKLoad.SpurCountMax * pAchseSegDist
                End If
                ReturnValue = True
            ElseIf UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveBack = (Drive.Value And UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveBack) Then
                'Richtung Rückwärts
                If UC_HMapSKMainUI.LastDistOnPoly - (ForwardSizeSteps * pAchseSegDist) > 0.0 Then
                    UC_HMapSKMainUI.LastDistOnPoly = UC_HMapSKMainUI.LastDistOnPoly - (ForwardSizeSteps * pAchseSegDist)
                Else
                    UC_HMapSKMainUI.LastDistOnPoly = 0.0
                End If
                ReturnValue = True
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Lenk-/Fahrtrichtungsbestimmung", "TORTERIO.HMapSkNET.HMapSKProject.PLineDriveEdit", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
        Finally
            ' Runs after the commit on the steering path too, and as the only close on every other
            ' path. The lock is released and the screen refreshed even after an error.
            TORTERIO.HMapSkNET.AppGlobal.TransAction_Close(lrTA, False)
            If lrAcadDLock IsNot Nothing Then
                lrAcadDLock.Dispose()
                lrAcadDLock = Nothing
            End If

            lrAcadDoc.Editor.UpdateScreen()
        End Try


        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns two slots: the part before the distance in index 0 and the part after it in index 1.
    ''' If the point falls on the start, the whole axis goes to index 1. If it falls on the end, the
    ''' whole axis goes to index 0. An exception, for example from a distance beyond the curve
    ''' length, is logged and leaves both slots Nothing.
    ''' </summary>
    Private Function splitCurvesAtDist(ByRef Achse As DB.Curve, ByVal Dist As Double) As DB.Curve()
        Dim ReturnCurves(1) As DB.Curve
        Try
            Dim tmpPt As Point3d = Achse.GetPointAtDist(Dist)
            ' Only an inner point is split, since splitting exactly at an end would give no usable
            ' second piece.
            If tmpPt.DistanceTo(Achse.StartPoint) > 0 AndAlso tmpPt.DistanceTo(Achse.EndPoint) > 0 Then
                Dim ptcol As New Point3dCollection
                ptcol.Add(tmpPt)
                ' GetSplitCurves returns new curves that are not in the database. PLineDriveEdit
                ' therefore appends the joined result to model space.
                Dim tmpcol As DBObjectCollection = Achse.GetSplitCurves(ptcol)
                If tmpcol IsNot Nothing AndAlso tmpcol.Count > 0 Then
                    If tmpcol(0) IsNot Nothing Then ReturnCurves(0) = CType(tmpcol(0), DB.Curve)
                    If tmpcol(1) IsNot Nothing Then ReturnCurves(1) = CType(tmpcol(1), DB.Curve)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Aufteilen der Zugachse fehlerhaft (1)", "TORTERIO.HMapSkNET.HMapSKProject.splitCurvesAtDist", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                End If
            Else
                If tmpPt.DistanceTo(Achse.StartPoint) = 0 Then
                    ReturnCurves(1) = Achse
                Else
                    ReturnCurves(0) = Achse
                End If
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Aufteilen der Zugachse fehlerhaft (2)", "TORTERIO.HMapSkNET.HMapSKProject.splitCurvesAtDist", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
        End Try
        Return ReturnCurves
    End Function

    Private Function joinCurves(ByRef Curve1 As DB.Curve, ByRef Curve2 As DB.Curve) As DB.Curve
        Dim pReturn As DB.Curve = Nothing
        ' Types are compared by their full name, so only exact Spline, Polyline or Polyline2d
        ' instances take the branches below.
        Dim tmpType As String = Curve1.GetType.ToString

        If tmpType = GetType(DB.Spline).ToString Then
            Dim SplineCurve1 As DB.Spline = CType(Curve1, DB.Spline)
            Dim splineCurve2 As DB.Spline = CType(Curve2, DB.Spline)
            Dim tmpNewSpline As DB.Spline = SplineCurve1

            ' With fit data, the fit points of the second part after its first, the split point,
            ' are appended to the end of the first spline. The first spline object itself is
            ' changed and returned, and the second is disposed.
            If splineCurve2.HasFitData Then
                For i As Integer = 1 To splineCurve2.NumFitPoints - 1
                    tmpNewSpline.InsertFitPointAt(SplineCurve1.NumFitPoints, splineCurve2.GetFitPointAt(i))
                Next
                pReturn = tmpNewSpline
                splineCurve2.Dispose()
            Else
                ' Without fit data, control points and weights of both parts are simply appended
                ' one after the other.
                Dim tmpKnots As New Point3dCollection
                Dim tmpKnotValues As New DoubleCollection
                Dim tmpWeights As New DoubleCollection
                Dim spNewKnotValuesTmp As Autodesk.AutoCAD.Geometry.DoubleCollection
                Dim spNewKnotValues1 As Integer
                For i As Integer = 0 To SplineCurve1.NumControlPoints - 1
                    tmpKnots.Add(SplineCurve1.GetControlPointAt(i))
                    tmpWeights.Add(SplineCurve1.WeightAt(i))
                Next
                For i As Integer = 0 To splineCurve2.NumControlPoints - 1
                    tmpKnots.Add(splineCurve2.GetControlPointAt(i))
                    tmpWeights.Add(splineCurve2.WeightAt(i))
                Next
                spNewKnotValuesTmp = SplineCurve1.NurbsData.GetKnots
                ' The last Degree+1 knots of the first spline are left out before all knots of the
                ' second are appended. For example, with degree 3 and 10 knots, the count is
                ' 10-1-3-1 = 5, so indices 0 to 5 are kept.
                spNewKnotValues1 = spNewKnotValuesTmp.Count - 1 - SplineCurve1.Degree - 1
                For i As Integer = 0 To spNewKnotValues1
                    tmpKnotValues.Add(spNewKnotValuesTmp.Item(i))
                Next
                For Each ts As Double In splineCurve2.NurbsData.GetKnots
                    tmpKnotValues.Add(ts)
                Next
                ' The spline is rebuilt with the degree, rational and periodic flags and
                ' tolerances of the first part, and both inputs are disposed. The closed argument
                ' is always False.
                tmpNewSpline = New DB.Spline(SplineCurve1.Degree, SplineCurve1.IsRational, False, SplineCurve1.IsPeriodic, tmpKnots, tmpKnotValues, tmpWeights, SplineCurve1.NurbsData.ControlPointTolerance, SplineCurve1.NurbsData.KnotTolerance)
                pReturn = tmpNewSpline
                SplineCurve1.Dispose()
                splineCurve2.Dispose()

            End If
        ElseIf tmpType = GetType(DB.Polyline).ToString OrElse tmpType = GetType(DB.Polyline2d).ToString Then
            MsgBox("")
        Else
            ' Other curve types are only logged. Nothing is returned, and PLineDriveEdit reports
            ' that the join failed.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Nicht unterstützer ElementTyp für 'PLineDriveEdit'", "TORTERIO.HMapSkNET.HMapSKProject.joinCurves", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
        End If

        Return pReturn
    End Function


    ''' <summary>
    ''' ruft alle HMapSK-relevanten Funktionen auf, um die ValuesChanged-Funktionen abzuarbeiten
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub execValuesChanged()

        ' The full recalculation erases the old quick-draw entities, resets the load counters and
        ' runs the pre-function. When vehicles are found, it updates both diagrams and the curves
        ' in one transaction, then publishes the new step range and redraws at the last position.
        If Not DeactivateUpdate Then  'Variable, um während andere Routinen aktiv sind kein Update zu erzwingen, sonst können Aufgerufene Routinen abstürzen

            ' While True, writes from the tree-view list do not reach the block attributes.
            RecalcIsActive = True

            ' Stays -1 unless calcFzgOnTrack runs, which makes SpurStepMaxCount -2. With 12
            ' positions, SpurStepMaxCount becomes 11 and SpurCountMax becomes 9.
            Dim FzgCount As Integer = -1
            ' Becomes True only after the diagram and curve transaction was committed, so the
            ' redraw at the last position never runs on a failed calculation.
            Dim debugExecDrawOnLastLoadPos As Boolean = False
            Dim debugReInitUI As Boolean = True

            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("DebugAN: execValuesChanged (01)", True, False, True)

            'zuallererst mal alle bestehenden QuickDraw Objekte löschen und dann erst Schleppkurven etc. berechnen und anzeigen
            delQuickDrawEntities()

            ' The counters are reset before recalculating, so no caller works with the range from
            ' the previous result if this run fails.
            HMapSKLoad.LW = 0.0
            HMapSKLoad.SpurPos = 0.0
            HMapSKLoad.SpurCountMin = -1
            HMapSKLoad.SpurCountMax = -1
            FzgTreeView.Nodes.Clear()

            ' Without an instance, only the cleanup above and the step count reset below take
            ' place.
            If pMyInstance IsNot Nothing Then

                Dim lrAcadDoc As Document = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                Dim lrAcadDLock As DocumentLock = Nothing
                Dim lrTA As DB.Transaction = Nothing
                Dim lrBTR As DB.BlockTableRecord = Nothing
                Try


                    'Transaktion
                    lrAcadDLock = lrAcadDoc.LockDocument()
                    ' Diagrams and curves are written in this one transaction under this lock, and
                    ' they are committed together only after all three updates succeed.
                    lrTA = TORTERIO.HMapSkNET.AppGlobal.TransAction_Create(lrAcadDoc.Database) ' händsiche transaktion eröffnen

                    ' The pre-function must resolve the axis and the vehicle block and load track
                    ' and vehicle data. Otherwise nothing is drawn.
                    If execValuesChanged_PreFunction(lrTA, lrAcadDoc) Then
                        'alle SpurPositionen berechnen
                        FzgCount = HMapSKFzg.calcFzgOnTrack()
                        If FzgCount > 0 Then
                            'Spuren und Fahrzeug laden
                            lrBTR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(lrTA, lrAcadDoc.Database, DB.OpenMode.ForWrite)
                            HMapSKDiag.LWDiag.updateDiag(lrTA, lrAcadDoc, lrBTR)
                            HMapSKDiag.LZDiag.updateDiag(lrTA, lrAcadDoc, lrBTR)

                            HMapSKCurves.updateCurves(lrTA, lrAcadDoc, lrBTR, True)

                            TORTERIO.HMapSkNET.AppGlobal.TransAction_Close(lrTA, True)

                            HMapSKLoad.SpurCountMin = 0     'in Loop herum resetten, da neue Werte für Berechnung, sonst erfolgt keine berechnung mehr
                            HMapSKLoad.SpurCountMax = FzgCount - 1 - 2  '-2, damit die 2Spuren nicht mitgerechnet werden, da hier move und rotate passieren und somit vorige berechnete Positionen unbrauchbar sind

                            debugExecDrawOnLastLoadPos = True

                        End If
                    End If

                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Neuzeichnen der HMapSK-Ergebnisse (Schleppkurven, Diagramme, Fahrzeuge)", "TORTERIO.HMapSkNET.HMapSKProject.execValuesChanged", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                Finally
                    ' The Finally close runs after the commit too, and it is the only close when
                    ' the pre-function or a drawing step failed.
                    TORTERIO.HMapSkNET.AppGlobal.TransAction_Close(lrTA, False)
                    If lrAcadDLock IsNot Nothing Then
                        lrAcadDLock.Dispose()
                        lrAcadDLock = Nothing
                    End If

                    ' The screen is refreshed on every path, including after an error, so erased
                    ' quick-draw entities disappear either way.
                    lrAcadDoc.Editor.UpdateScreen()
                End Try
            End If


            Dim tmpDebugValueChanged As Boolean = True


            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("DebugAN: execValuesChanged (02)", True, False, True)

            'Spurlänge zuweisen, damit Move und Rotate-Buttons freigeschalten werden
            HMapSKLoad.SpurStepMaxCount = FzgCount - 1

            'Spuren und Fahrzeug laden
            If debugExecDrawOnLastLoadPos Then
                ' The redraw runs only after the transaction and the document lock have been
                ' released.
                HMapSKLoad.HMapSKMainUI.drawOnLastPosition()
            End If

            RecalcIsActive = False
            Dim tmpDebugValueChangedFini As Boolean = True

            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("DebugAN: execValuesChanged (03)", True, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Funktion ermittelt zugeordnete HMapSk-Pline und Fahrzeug um damit SKs und Diagramme aufbereiten zu können.
    ''' Aufzufen aus execValuesChanged, allerdings meldungsfrei - die Meldungen erfassen was nicht vorhanden ist
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function execValuesChanged_PreFunction(ByRef TrAct As DB.Transaction, ByRef AcadDoc As Document) As Boolean
        ' Returns True only when axis, vehicle block, track details and vehicle arrays were all
        ' obtained and a project block is bound. On any other outcome, the cached axis reference
        ' is cleared in Finally.
        Dim pReturn As Boolean = False

        Try

            ' The axis is the curve whose start point lies at the ACHSE_VERWEIS attribute
            ' position. No handles are excluded.
            Dim pProjPolyHandleAsHex As String = getCurveHandlebyAttPos(TrAct, AcadDoc, pMyInstance.pAchseVerweisPos, "")
            If Not pProjPolyHandleAsHex = "" Then

                ' The COM object is fetched again only when none is cached or the found handle
                ' differs, so an unchanged axis keeps its reference.
                If pProjPolyCOM Is Nothing OrElse CType(pProjPolyCOM, AcadColl.IAcadObject).Handle <> pProjPolyHandleAsHex Then
                    Try
                        ' "&h" plus the hex handle converts to a Long, so "2A" becomes 42. The
                        ' object is opened for read only to get its COM wrapper.
                        pProjPolyCOM = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TrAct, AcadDoc.Database, CType("&h" & pProjPolyHandleAsHex, Long), DB.OpenMode.ForRead), DB.DBObject).AcadObject

                    Catch ex As Exception
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Spur-/Fzgberechnung", "TORTERIO.HMapSkNET.HMapSKProject.execValuesChanged_PreFunction", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                        pProjPolyCOM = Nothing
                    End Try

                End If


                ' The bound info block is excluded by its handle, so it is never taken as the
                ' vehicle, even when its insertion point matches. If no block is bound, reading
                ' its Handle throws and the method returns False.
                Dim pBlRefHandleAsHex As String = getBlRefHandlebyAttPos(TrAct, AcadDoc, pMyInstance.pFzgVerweisPos, ProjBlRefCOM.Handle)
                If Not pBlRefHandleAsHex = "" Then

                    'VorAbklärung, ob FzgName schon bekannt -> erstes Aufrufen Null -> sonst Node.Text=drawnNode.Text
                    If FzgTreeView.Tag Is Nothing OrElse FzgTreeView.Tag.ToString <> pBlRefHandleAsHex Then
                        FzgTreeView.Nodes.Clear()
                    End If


                    Dim tmpFzgListFromAttrib As String = ""
                    If Not pBlRefHandleAsHex = "" Then tmpFzgListFromAttrib = HMapSKFzg.getFzgList(pBlRefHandleAsHex, TrAct)

                    'alles berechnen
                    If pBlRefHandleAsHex.Length > 0 AndAlso pProjPolyHandleAsHex.Length > 0 Then
                        ' Track details are loaded for the axis before the vehicle arrays are
                        ' filled from the attribute list. Both must succeed.
                        If HMapSKSpur.getSpurDetails(pProjPolyHandleAsHex) Then

                            'alle SpurPositionen berechnen und verpacken
                            If HMapSKFzg.getFzgInfosToArrays(tmpFzgListFromAttrib) Then
                                pReturn = (pProjBlRefCOM IsNot Nothing)
                            End If

                        End If
                    End If
                Else
                    FzgTreeView.Nodes.Clear()
                End If
            Else
                ' Without a matching axis, the cached reference is dropped at once.
                pProjPolyCOM = Nothing

            End If

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Spur-/Fzgberechnung", "TORTERIO.HMapSkNET.HMapSKProject.execValuesChanged_PreFunction", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)

            pReturn = False

        Finally
            If Not pReturn Then
                If Not pProjPolyCOM Is Nothing Then pProjPolyCOM = Nothing
            End If
        End Try

        Return pReturn

    End Function

    ''' <summary>
    ''' Funktion zum ermitteln der Handles, die via Attributvalues den Abhängigen Pl-Elementen vorgeben
    ''' </summary>
    ''' <param name="AcadDoc"></param>
    ''' <param name="Pos"></param>
    ''' <param name="HandlesNotToInclude">mit ';' getrennte Handle-String-Liste (kann leer sein), die nicht zurückgegeben werden sollen</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>changed to transactions</history>
    Private Shared Function getCurveHandlebyAttPos(ByRef TrAct As DB.Transaction, ByRef AcadDoc As Document, ByRef Pos As Point3d, ByVal HandlesNotToInclude As String) As String
        ' Returns the hex handle of the first valid, non-excluded curve in the selection set whose
        ' start point lies within pVerweisPosTolerance of Pos. It returns "" when there is none.
        ' When several curves qualify, selection order decides.
        Dim pReturn As String = ""
        Dim EditorForSelSet As Editor = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current
        Dim PlSelSet As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(EditorForSelSet, "*LINE*,*ALIGNMENT", "*", True, False, "")
        If Not PlSelSet Is Nothing AndAlso PlSelSet.Count > 0 Then
            ' Wrapping both the list and each handle in semicolons matches whole handles only. For
            ' example, "1A;2B" becomes ";1A;2B;", and "B" does not match.
            Dim tHandlesNotToInclude As String = (";" & HandlesNotToInclude & ";").ToUpper
            Try
                For Each tmpSelEntry As SelectedObject In PlSelSet
                    If tmpSelEntry.ObjectId.IsValid AndAlso Not tmpSelEntry.ObjectId.IsErased Then
                        Dim tmpHandleUcase As String = Hex(tmpSelEntry.ObjectId.Handle.Value).ToUpper
                        If tHandlesNotToInclude.IndexOf(";" & tmpHandleUcase & ";") < 0 Then
                            ' TryCast skips entities that are not curves instead of throwing.
                            Dim tmpCurveSelObj As DB.Curve = TryCast(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, tmpSelEntry.ObjectId, DB.OpenMode.ForRead), DB.Curve)
                            If tmpCurveSelObj IsNot Nothing AndAlso tmpCurveSelObj.StartPoint.DistanceTo(Pos) < pVerweisPosTolerance Then
                                pReturn = Hex(tmpSelEntry.ObjectId.Handle.Value)
                                Exit For
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End If
        Return pReturn
    End Function

    ''' <summary>
    ''' Funktion zum ermitteln der Handles, die via Attributvalues den Abhängigen Blöcken vorgeben
    ''' </summary>
    ''' <param name="AcadDoc"></param>
    ''' <param name="Pos"></param>
    ''' <param name="HandlesNotToInclude">mit ';' getrennte Handle-String-Liste (kann leer sein), die nicht zurückgegeben werden sollen</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>changed to transactions</history>
    Private Shared Function getBlRefHandlebyAttPos(ByRef TrAct As DB.Transaction, ByRef AcadDoc As Document, ByRef Pos As Point3d, ByVal HandlesNotToInclude As String) As String
        ' Same search as getCurveHandlebyAttPos, but over block references. A block counts only
        ' when HMapSKFzg.isFzg accepts it and its insertion point lies within tolerance of Pos.
        ' Exceptions end the search silently.
        Dim pReturn As String = ""
        Dim EditorForSelSet As Editor = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current
        Dim FzgSelSet As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(EditorForSelSet, "INSERT", "*", True, False, "")
        If Not FzgSelSet Is Nothing AndAlso FzgSelSet.Count > 0 Then
            Dim tHandlesNotToInclude As String = (";" & HandlesNotToInclude & ";").ToUpper
            Try
                For Each tmpSelEntry As SelectedObject In FzgSelSet
                    If tmpSelEntry.ObjectId.IsValid AndAlso Not tmpSelEntry.ObjectId.IsErased Then
                        Dim tmpHandleUcase As String = Hex(tmpSelEntry.ObjectId.Handle.Value).ToUpper
                        If tHandlesNotToInclude.IndexOf(";" & tmpHandleUcase & ";") < 0 Then
                            Dim tmpFzgSelObj As DB.BlockReference = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, tmpSelEntry.ObjectId, DB.OpenMode.ForRead), DB.BlockReference)

                            If TORTERIO.HMapSkNET.HMapSKFzg.isFzg(TrAct, tmpFzgSelObj) Then
                                If tmpFzgSelObj.Position.DistanceTo(Pos) < pVerweisPosTolerance Then
                                    pReturn = Hex(tmpSelEntry.ObjectId.Handle.Value)
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End If
        Return pReturn

    End Function

    ''' <summary>
    ''' lösscht alle QuickDraw-Entities aus Akt-Doc
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub delQuickDrawEntities()

        ' Erases every entity on layers whose names end with the configured quick-draw suffix. It
        ' does nothing without a current document or when nothing is selected. Errors are
        ' swallowed, so an erase that fails leaves the remaining entities as they are.
        Dim lrAcadDoc As Document = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
        Dim lrAcadDLock As DocumentLock = Nothing
        Dim lrTA As DB.Transaction = Nothing

        If Not lrAcadDoc Is Nothing Then
            'alte LayerEntities (QuickDraw) löschen
            Dim DelSelectionset As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(lrAcadDoc.Editor, "*" & My.Settings.HMapSK_QuickDrawLayerSuffix, True, False, "")

            If Not DelSelectionset Is Nothing AndAlso DelSelectionset.Count > 0 Then

                Try
                    lrAcadDLock = lrAcadDoc.LockDocument()
                    lrTA = TORTERIO.HMapSkNET.AppGlobal.TransAction_Create(lrAcadDoc.Database) ' händsiche transaktion eröffnen

                    For Each tmpSelEntry As SelectedObject In DelSelectionset
                        If tmpSelEntry.ObjectId.IsValid AndAlso Not tmpSelEntry.ObjectId.IsErased Then
                            ' Erase(True) marks each entity erased inside the transaction. The
                            ' commit after the loop makes the deletions final.
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(lrTA, tmpSelEntry.ObjectId, DB.OpenMode.ForWrite).Erase(True)
                        End If
                    Next
                    TORTERIO.HMapSkNET.AppGlobal.TransAction_Close(lrTA, True)
                Catch ex As Exception

                Finally
                    TORTERIO.HMapSkNET.AppGlobal.TransAction_Close(lrTA, False)
                    If lrAcadDLock IsNot Nothing Then
                        lrAcadDLock.Dispose()
                        lrAcadDLock = Nothing
                    End If
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sobald geöffnetes Dokument aktiviert wird (angezeigt wird), wird die neue Version als aktuell übernommen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Shared Sub pAcadDocColl_DocumentBecameCurrent(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs) Handles pAcadDocColl.DocumentBecameCurrent

        'Prüfung auf aktiven Infoblock im aktivierten Dokument (getStudio)
        'Wenn vorhanden, dann als aktiven Infoblock verwenden.
        Dim lrAcadDLock As DocumentLock = Nothing
        Dim lrTA As DB.Transaction = Nothing
        Dim lrFzgBlRef As AcadColl.AcadBlockReference = Nothing
        Dim lrAcadDoc As Document
        ' Only events for the document that is also current are handled, compared by name.
        If Not e.Document Is Nothing AndAlso Not TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current Is Nothing Then
            If e.Document.Name = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Name Then
                Try
                    lrAcadDoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                    lrAcadDLock = lrAcadDoc.LockDocument()
                    ' The application names are registered and the activated block is searched for
                    ' in one transaction under one lock.
                    lrTA = HMapSkNET.AppGlobal.TransAction_Create(lrAcadDoc.Database)

                    'permanent registrierung der ZugehörigkeitsEED's
                    registerEEDAppNames(lrTA, lrAcadDoc)

                    If TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockExistsInDocument(lrTA, lrAcadDoc, My.Settings.HMapSK_ProjInfoBlockName) Then
                        Dim ProjIBAlRefObjColl As DB.ObjectIdCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockRefsByName(lrTA, lrAcadDoc.Database, My.Settings.HMapSK_ProjInfoBlockName)
                        If Not ProjIBAlRefObjColl Is Nothing AndAlso ProjIBAlRefObjColl.Count > 0 Then
                            For Each DBObjID As DB.ObjectId In ProjIBAlRefObjColl
                                If DBObjID.IsValid AndAlso Not DBObjID.IsErased Then
                                    Dim BlRef As DB.BlockReference = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(lrTA, DBObjID, DB.OpenMode.ForRead), DB.BlockReference)
                                    ' The first reference whose SICHTBARKEIT is exactly
                                    ' "Activated" is chosen. This test is case-sensitive, unlike
                                    ' the one in setDisplayActiveStatus.
                                    If TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetDynamicPropValue(BlRef, "SICHTBARKEIT").ToString = "Activated" Then
                                        lrFzgBlRef = BlRef.AcadObject
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                    AppGlobal.TransAction_Close(lrTA, True)
                Catch ex As Exception
                    'keine Registrierung der EED's falls nicht vorhanden 'Infoblock nicht vorhanden
                Finally
                    AppGlobal.TransAction_Close(lrTA, False)
                    If Not lrAcadDLock Is Nothing Then
                        lrAcadDLock.Dispose()
                        lrAcadDLock = Nothing
                    End If
                End Try
                ' Assigning runs the full binding in the property setter after lock and
                ' transaction are released. If the same block is already bound, nothing happens.
                If Not lrFzgBlRef Is Nothing Then ProjBlRefCOM = lrFzgBlRef 'Auslösung des ProjektHasToBeActivatedEvents

                ' Without an activated block in this document, any binding left from the previous
                ' document is torn down. The document collection and singleton remain.
                If ProjBlRefCOM Is Nothing OrElse lrFzgBlRef Is Nothing Then
                    'wenn kein Block in dieses Dokument vorhanden, gleich die bind resetten.
                    myFinalize(False)
                End If
            End If
        End If

    End Sub

    Private Shared Sub pAcadDocColl_DocumentToBeDeactivated(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs) Handles pAcadDocColl.DocumentToBeDeactivated
    End Sub

    ''' <summary>
    ''' Closing a document drops the block and axis binding, but the document collection and
    ''' singleton stay for the next document.
    ''' </summary>
    Private Shared Sub pAcadDocColl_DocumentToBeDestroyed(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs) Handles pAcadDocColl.DocumentToBeDestroyed
        myFinalize(False)
    End Sub

End Class
