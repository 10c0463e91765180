' Draws vehicle swept paths and turning-angle warning markers into an AutoCAD drawing. It also
' keeps the project's current alignment and vehicle chain, both found through reference attributes
' of the project info block. drawFzgMultiple and drawFzgLWUeberschreitungen collect entities per
' track number inside a new block definition named with a timestamp. They then place one block
' reference at the origin or, for region hulls, unite the regions into model space.
' getFahrzeugpunkt turns stored track data into vehicle point coordinates, which the warning
' markers use. The set and get-by-position methods of the Alignment_ and FzgList_ groups clear
' their cached value first and then rebuild it, so a failed lookup leaves nothing cached.
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry


Imports TORTERIO.HMapSkNET.HMapSkTools.AlignmentTools
Imports TORTERIO.HMapSkNET.HMapSkTools.FzgTools


Partial Public Class HMapSkProject

    ''' <summary>
    ''' The Name for the registered EED-AppName for extended-entity-data
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const EEDAppName_LWDiag As String = "ISHXHMapSK_LWDiag"

    ''' <summary>
    ''' The Name for the registered EED-AppName for extended-entity-data
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const EEDAppName_LZDiag As String = "ISHXHMapSK_LZDiag"

    ''' <summary>
    ''' The Name for the registered EED-AppName for extended-entity-data
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const EEDAppName_QDObjects2 As String = "ISHXHMapSK_QD2"

    ''' <summary>
    ''' The Name of the BlockAttribute for the Alignment (Achse) Reference to the Achsaufzeichnung
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const BlockAttName_AchseVerweis As String = "ACHSE_VERWEIS"

    ''' <summary>
    ''' The Name of the BlockAttribute for the Fahrzeug-Referenz to the Fahrzeugverfolgung
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const BlockAttName_FzgVerweis As String = "FZG_VERWEIS"

#Region "Declarations"


    '***Structure for LW- and LZ-Diagram
    Public Class LWxInfo
        Public LWID As Integer
        Public Dist As Double   ' Distanz bei der der Wert (LW oder LZ) erstmals überschritten wird
        Public LW As Double     ' LW oder LZ
        ''' <summary>
        ''' Plain value holder: the constructor copies its three arguments without any checks.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, ByVal Dist As Double, ByVal LW As Double)
            LWID = ID
            Me.Dist = Dist
            Me.LW = LW
        End Sub
    End Class

    Partial Public Class ProjectGlobalInfo
        Private pProjName As String = ""        '= pProjName
        Private pProjName2 As String = ""
        Private pVersion As String = ""
        Private pDate As String = ""
        Private pUser As String = ""
        Private pAchseSegDist As Double = 0         '= pMinAltDist  'Langenabstand der Teilsehnen; Euclid. Distanz zwischen 2 Punkten
        Private pFzgSpeed As Double = 0             '= pFzgSpeed   m/s
        Private pFzgSpeedUnits As Short = 0         '= FzgSpeedUnits
        Private pZugPktFzgNr As Integer = 1         '= pZugPkt1
        Private pZugPktLaenge As Double = 1         '= pZugPktLaenge
        Private pZugPktBreite As Double = 0         '= pZugPktBreite
        Private pDiagLW_GridX As Double = 0         '= pGridXDist             'Distanz X-Gitterlinien Diagramm in m
        Private pDiagLW_GridY As Double = 0         '= pGridYDist 
        Private pDiagLW_TextSize As Double = 0      '= pTXTheight             'Textgrösse Diagramm
        Private pDiagLW_Active As Boolean = False   '= pDiagLW_Active         ' LW-Diagramm generieren wenn True
        Private pDiagLZ_GridX As Double = 0         '= pDiagLZ_GridX 
        Private pDiagLZ_GridY As Double = 0         '= pDiagLZ_GridY
        Private pDiagLZ_TextSize As Double = 0      '= pDiagLZ_TextSize
        Private pDiagLZ_GlaettDist As Double = 0    '= pDiagLZ_GlaettDist
        Private pDiagLZ_GlaettDistUnits As Short = 0  '= pDiagLZ_GlaettDistUnits
        Private pDiagLZ_Active As Boolean = False    '= pDiagLZ_Active  ' LZ-Diagramm generieren wenn True
        Private pAchseVerweisPos As Point3d = Nothing   ' Punkt auf der Achse die in der Aufzeichnung enthalten ist. 
        Private pFzg1VerweisPos As Point3d = Nothing    ' Punkt entlang des Fzg 1 in der Aufzeichnung 
        Private pDiagLWVerweisPos As Point3d = Nothing ' Punkt an der oberen linken Ecke des LWDiagrammes für Lokalisierung von vorhandenem LW-Diagramm
        Private pDiagLZVerweisPos As Point3d = Nothing ' Punkt an der oberen linken Ecke des LZDiagrammes für Lokalisierung von vorhandenem LZ-Diagramm
        Private pFzgPointsToDrawCurves As String = ""
        ''' <summary>
        ''' Back reference to the owning project; AcadDoc and ProjectInfoBlRefID read through it and
        ''' fall back to Nothing and ObjectId.Null while it is Nothing.
        ''' </summary>
        Private pParent As HMapSkProject = Nothing
#Region "Project-Info-Block-Public Properties"

        ''' <summary>
        ''' The parent may be Nothing; both lookups through pParent check for that instead of
        ''' failing.
        ''' </summary>
        Public Sub New(ByVal ParentObj As HMapSkProject)
            MyBase.New()
            pParent = ParentObj
        End Sub

        Private ReadOnly Property AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document
            Get
                AcadDoc = Nothing
                If Not pParent Is Nothing Then
                    AcadDoc = pParent.pAcadDoc
                End If
            End Get
        End Property

        Private ReadOnly Property ProjectInfoBlRefID As ObjectId
            Get
                ProjectInfoBlRefID = ObjectId.Null
                If Not pParent Is Nothing Then
                    ProjectInfoBlRefID = pParent.pProjectInfoBlRefID
                End If
            End Get
        End Property

        ''' <summary>
        ''' Opens the project info block reference in the given transaction and hands each live
        ''' attribute to the AttributeReference overload. The result is True when at least one of
        ''' those calls returns True. It returns False when the block id is invalid or erased or the
        ''' transaction is Nothing. Any exception also returns False, even after earlier successes,
        ''' and posts an error message.
        ''' </summary>
        Public Function getValuesFromProjInfoBlock(ByVal TrAct As Transaction) As Boolean
            getValuesFromProjInfoBlock = False
            Try
                If ProjectInfoBlRefID.IsValid AndAlso Not ProjectInfoBlRefID.IsErased _
                    AndAlso Not TrAct Is Nothing Then
                    Dim curBlRef As BlockReference = TrAct.GetObject(ProjectInfoBlRefID, OpenMode.ForRead)
                    ' Invalid or erased attribute ids are skipped, because opening them with
                    ' GetObject would throw.
                    For Each attID As ObjectId In curBlRef.AttributeCollection
                        If attID.IsValid AndAlso Not attID.IsErased Then
                            Dim curBlRefAtt As AttributeReference = TrAct.GetObject(attID, OpenMode.ForRead)
                            If Me.getValuesFromProjInfoBlock(curBlRefAtt) Then getValuesFromProjInfoBlock = True
                        End If
                    Next
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Error", ex, True, False, Nothing)
                getValuesFromProjInfoBlock = False
            End Try
        End Function

#End Region


    End Class

#End Region


    ''' <summary>
    ''' Draws the vehicle at each track number from SpNrStart to SpNrEnd in steps of SpNrStep into
    ''' one new block definition through drawFzgSingle; for example, start 1, end 10 and step 3 draw
    ''' tracks 1, 4, 7 and 10. A track that yields no objects stops the loop and makes the result
    ''' False. On success the block content is either reduced to a united region hull in model
    ''' space, when reduceToHuellkurve is set and ReduceType is Region, or inserted once as a block
    ''' reference.
    ''' </summary>
    Public Function drawFzgMultiple(ByVal TrAct As Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, _
                                    ByVal ModSp As BlockTableRecord, ByVal FzgLayObjID As ObjectId, _
                                    ByVal Alignment As cAlignment, ByVal SpNrStart As Integer, ByVal SpNrEnd As Integer, ByVal SpNrStep As Integer, _
                                    ByVal SpurSegDist As Double, ByVal reduceToHuellkurve As Boolean, ByVal ReduceType As Type) As Boolean
        drawFzgMultiple = True
        Dim createdFzgObjIds As New ObjectIdCollection()
        ' The name joins the settings prefix, the hex handle of the shared project info block and
        ' a timestamp to the second; a handle value of 255 contributes "FF".
        Dim FzgBlName As String = My.Settings.HMapSK_BlockZusammenStellungPrefix & Hex(HMapSkProjectCurrentShared.pProjectInfoBlRefID.Handle.Value) & "_" & Format(Now, "yyyyMMddHHmmss") 'See HMapSKStatic.cProjekteSubs.AppendFzgBl(...)
        ' If the definition cannot be created, nothing is drawn and the method returns False.
        Dim FzgBlDef As BlockTableRecord = TORTERIOAcTools2.Blocks.BlockDefCreate(TrAct, AcadDoc, FzgBlName)
        If Not FzgBlDef Is Nothing Then
            For FzgSPNr As Integer = SpNrStart To SpNrEnd Step SpNrStep
                ' Only the count of the returned ids is checked; the collection is overwritten on
                ' every pass.
                createdFzgObjIds = drawFzgSingle(TrAct, AcadDoc, FzgBlDef, FzgLayObjID, Alignment, FzgSPNr, SpurSegDist, reduceToHuellkurve, ReduceType, False)
                If createdFzgObjIds.Count <= 0 Then
                    TORTERIOMessaging.MessageAdd2("Vorzeitiger Abbruch bei Fzg-zeichnen", Nothing, True, False, Nothing)
                    drawFzgMultiple = False
                    Exit For
                End If
            Next
        Else
            drawFzgMultiple = False
        End If
        If drawFzgMultiple Then
            ' ReduceType is only inspected when reduceToHuellkurve is True, because AndAlso
            ' short-circuits.
            If reduceToHuellkurve AndAlso ReduceType.Equals(GetType(Region)) Then
                'Add all objects in the Fzg-Blockdefinition to a collection
                '   and union all Regions with a Boolean-Union.
                '   At the end add the resulting "big" region to the model-Space
                Try
                    Dim curFzgObjColl As DBObjectCollection = New DBObjectCollection()
                    ' Each entity of the new definition is treated as a block reference and
                    ' exploded, so the resulting pieces, not the nested references, feed the
                    ' union.
                    For Each curObjID As ObjectId In FzgBlDef
                        If curObjID.IsValid AndAlso Not curObjID.IsErased Then
                            Dim curEnt As Autodesk.AutoCAD.DatabaseServices.Entity = TrAct.GetObject(curObjID, OpenMode.ForRead)
                            Debug.Print("")
                            ' get all objects in BlockReference
                            Dim curFzgEntColl As New DBObjectCollection()
                            CType(curEnt, Autodesk.AutoCAD.DatabaseServices.BlockReference).Explode(curFzgEntColl)
                            If Not curFzgEntColl Is Nothing AndAlso curFzgEntColl.Count > 0 Then
                                For Each curPgonDbO As DBObject In curFzgEntColl
                                    curFzgObjColl.Add(curPgonDbO)
                                Next
                            End If
                        End If
                    Next

                    If Not curFzgObjColl Is Nothing AndAlso curFzgObjColl.Count > 0 Then
                        '   and union all Regions with a Boolean-Union.
                        '   At the end add the resulting "big" region to the model-Space
                        Dim regFzgHK As Region = Nothing
                        Dim regFzgHKCount As Integer = 0
                        Dim regFzgCount As Integer = 0
                        Dim regFzgErrCount As Integer = 0
                        ' Each exploded piece is taken as a Region for the union.
                        For Each curFzgReg As Region In curFzgObjColl
                            regFzgHKCount += 1
                            regFzgCount += 1
                            ' The first region becomes the accumulator and is not disposed.
                            ' Every later region is united into it. After a failed union the
                            ' region that failed to unite becomes the new accumulator, so it
                            ' starts a new one.
                            If regFzgHK Is Nothing Then
                                regFzgHK = curFzgReg
                            Else
                                ' A copy of the hull built so far is taken before the union, so
                                ' that if the union throws, that state can still be written to
                                ' model space from the copy.
                                Dim destReg As Region = CType(regFzgHK.Clone(), Region)
                                Try
                                    regFzgHK.BooleanOperation(Autodesk.AutoCAD.DatabaseServices.BooleanOperationType.BoolUnite, curFzgReg)
                                Catch ex As Exception
                                    regFzgErrCount += 1
                                    ' Regions are numbered by position, so a failure on the third
                                    ' region reports regions 2 and 3.
                                    TORTERIOAcTools2.CommandLine.AcSendMessage(vbCr & "Fehler in Huellkurvenerstellung aufgetreten zwischen Region: " & (regFzgHKCount - 1).ToString & " und " & (regFzgHKCount).ToString, True, False, True)
                                    destReg.SetDatabaseDefaults()
                                    ' Example: with regions 1 to 5 and a failure while uniting
                                    ' region 3, the copy of 1∪2 is stored in model space here.
                                    ' Region 3 then starts a new hull that collects 4 and 5 and is
                                    ' appended after the loop.
                                    ModSp.AppendEntity(destReg)
                                    TrAct.AddNewlyCreatedDBObject(destReg, True)
                                    regFzgHK.Dispose()
                                    regFzgHK = curFzgReg
                                    destReg = Nothing
                                End Try
                                ' After a successful union the copy is not needed and is disposed;
                                ' after a failure it was set to Nothing because the database now
                                ' owns it.
                                If Not destReg Is Nothing Then
                                    destReg.Dispose()
                                    destReg = Nothing
                                End If
                                ' A region merged into the hull is disposed, but the one that just
                                ' became the accumulator must stay alive.
                                If Not curFzgReg Is regFzgHK Then curFzgReg.Dispose()
                            End If
                        Next
                        ' The last accumulator is appended even after errors, so model space
                        ' receives one region per unbroken run of successful unions. In this
                        ' branch the block definition itself gets no reference.
                        If Not regFzgHK Is Nothing Then
                            If regFzgErrCount > 0 Then
                                TORTERIOAcTools2.CommandLine.AcSendMessage(vbCr & "Fehler in Huellkurvenerstellung aufgetreten (Anzahl Fehler: " & regFzgErrCount.ToString & ")", True, False, True)
                            End If
                            ModSp.AppendEntity(regFzgHK)
                            TrAct.AddNewlyCreatedDBObject(regFzgHK, True)
                        End If
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Error", ex, CType(160, TORTERIOMessaging.MsgTypes), False, Nothing)
                    drawFzgMultiple = False
                End Try
            Else
                Try
                    ' Without hull reduction, the definition is placed once at the origin on
                    ' FzgLayObjID, so block coordinates map one to one onto model space.
                    Dim newBlRef As BlockReference = New BlockReference(New Point3d(0.0, 0.0, 0.0), FzgBlDef.ObjectId)
                    If Not newBlRef Is Nothing Then
                        newBlRef.LayerId = FzgLayObjID
                        ModSp.AppendEntity(newBlRef)
                        TrAct.AddNewlyCreatedDBObject(newBlRef, True)
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Block-Zusammenstellung fehlgeschlagen", ex, True, False, Nothing)
                    drawFzgMultiple = False
                End Try
            End If
        End If

    End Function

    ''' <summary>
    ''' Marks each track position where the turning angle of vehicle 1 exceeds its LwMax, using a
    ''' circle of radius 0.25 at vehicle point 100. The circles are collected in memory first. They
    ''' go into a new block definition, inserted at the origin on LayObjID, only when at least one
    ''' was made and no error occurred. The result is True in that case unless the block step
    ''' throws.
    ''' </summary>
    Public Function drawFzgLWUeberschreitungen(ByVal TrAct As Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, _
                                    ByVal ModSp As BlockTableRecord, ByVal LayObjID As ObjectId, _
                                    ByVal Alignment As cAlignment, ByVal SpNrStart As Integer, ByVal SpNrEnd As Integer, ByVal SpNrStep As Integer, _
                                    ByVal SpurSegDist As Double) As Boolean
        drawFzgLWUeberschreitungen = False
        Dim BreakErr As Boolean = False
        Dim ObjColl As New DBObjectCollection()

        'draw Warning-Ciecles
        ' Step 1: Find place where LW exceeds warning-setting
        For SpDurNr As Integer = SpNrStart To SpNrEnd Step SpNrStep
            ' getLw is converted from radians to degrees for the comparison; for example, 0.5 rad
            ' gives about 28.65°, which exceeds a LwMax of 25.
            Dim LWJk As Double = Me.getLw(SpDurNr) / Math.PI * 180.0
            ' Vehicle numbers start at 1, so index 0 of Fzg is never read; with an upper bound
            ' below 1, no marker is drawn.
            For FzgNr As Integer = 1 To Me.Fzg.GetUpperBound(0)
                Dim FzgPktNr As Integer = 100 'LW-Ecke am Mulden- und Wendekreis
                '***Bestimmung der Koordinanten der LW-Ecke an Mulden- und Wendekreis
                Do
                    ' The Do loop walks point numbers from 100 up to FpMax, but only the pair
                    ' vehicle 1 / point 100 is tested, so at most one circle is made per track.
                    If FzgNr = 1 And FzgPktNr = 100 Then 'LW nur von Schlepperecke berechnet
                        ' Both limits come from Fzg(1) here, because FzgNr is 1. Abs covers turns
                        ' to either side, and a LwMax of zero or less switches the check off.
                        If System.Math.Abs(LWJk) > Me.Fzg(1).LwMax AndAlso Me.Fzg(FzgNr).LwMax > 0 Then 'FzgNr=1 ...Grösser Abs. LW-Wert des Fzg1
                            Try
                                Dim cirPos As Double() = Me.getFahrzeugpunkt(FzgNr, FzgPktNr, SpDurNr)
                                ' Draw a filled Circle
                                Dim curColouredCircle As Autodesk.AutoCAD.DatabaseServices.Circle
                                curColouredCircle = New Autodesk.AutoCAD.DatabaseServices.Circle(New Autodesk.AutoCAD.Geometry.Point3d(cirPos), New Autodesk.AutoCAD.Geometry.Vector3d(0, 0, 1), 0.25)
                                If Not curColouredCircle Is Nothing Then
                                    curColouredCircle.LayerId = LayObjID
                                    ObjColl.Add(curColouredCircle)
                                    drawFzgLWUeberschreitungen = True
                                End If
                            Catch ex As Exception
                                ' An exception stops all loops through BreakErr, and no collected
                                ' circle is written to the drawing.
                                TORTERIOMessaging.MessageAdd2("Vorzeitiger Abbruch bei LW-Überschreitungen-zeichnen", Nothing, True, False, Nothing)
                                BreakErr = True
                                drawFzgLWUeberschreitungen = False
                            End Try
                        End If
                    End If
                    If BreakErr Then Exit Do
                    FzgPktNr += 1 'LW-Ecke am Mulden- und Wendekreis
                Loop While FzgPktNr <= FpMax
                If BreakErr Then Exit For
            Next
            If BreakErr Then Exit For
        Next
        If drawFzgLWUeberschreitungen AndAlso Not BreakErr Then
            If ObjColl.Count > 0 Then
                Try
                    ' Uses the same name scheme as drawFzgMultiple: prefix, hex handle of the
                    ' project block and a timestamp.
                    Dim FzgBlName As String = My.Settings.HMapSK_BlockZusammenStellungPrefix & Hex(HMapSkProjectCurrentShared.pProjectInfoBlRefID.Handle.Value) & "_" & Format(Now, "yyyyMMddHHmmss") 'See HMapSKStatic.cProjekteSubs.AppendFzgBl(...)
                    Dim FzgBlDef As BlockTableRecord = TORTERIOAcTools2.Blocks.BlockDefCreate(TrAct, AcadDoc, FzgBlName)
                    If Not FzgBlDef Is Nothing Then
                        For Each curEnt As Autodesk.AutoCAD.DatabaseServices.Entity In ObjColl
                            ' The circles become database objects only here; until now they
                            ' existed only in ObjColl.
                            FzgBlDef.AppendEntity(curEnt)
                            TrAct.AddNewlyCreatedDBObject(curEnt, True)
                        Next
                        Dim newBlRef As BlockReference = New BlockReference(New Point3d(0.0, 0.0, 0.0), FzgBlDef.ObjectId)
                        If Not newBlRef Is Nothing Then
                            newBlRef.LayerId = LayObjID
                            ModSp.AppendEntity(newBlRef)
                            TrAct.AddNewlyCreatedDBObject(newBlRef, True)
                        End If
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Block-Zusammenstellung fehlgeschlagen", ex, True, False, Nothing)
                    drawFzgLWUeberschreitungen = False
                End Try
            End If
        End If
    End Function

#Region "Fahrzeugpunkt"
    ''' <summary>
    ''' Starts at the stored guide point XG/YG of vehicle FzgNr on track SpNr. It moves this point
    ''' by Lvv of point FpNr along direction Ri, then by Br at right angles to the left. Example:
    ''' guide point (10, 5) with Ri = 0, Lvv = 2 and Br = 1 gives (12, 6).
    ''' </summary>
    Public Function getFahrzeugpunkt(ByVal FzgNr As Integer, ByVal FpNr As Integer, ByVal SpNr As Integer) As Double()
        'Liefert Fahrzeugpunkt (FzgNr, FpNr) auf gegebener Spur (Pl,Sp)
        'Ergebnis: X,Y,Dir
        Dim Punkt(2) As Double, Ergebnis() As Double

        'Fahrzeugachspunkt ist bereits auf Aufzeichnung gestrichen gespeichert
        Punkt(0) = FzSp(FzgNr, SpNr).XG
        ' Punkt has three elements, and the third stays 0.
        Punkt(1) = FzSp(FzgNr, SpNr).YG
        'in Fahrtrichtung nach vorn verschieben (=Lvv)
        Ergebnis = TORTERIOAcTools2.TORTERIOMath.getPolarPoint(Punkt, FP(FzgNr, FpNr).Lvv, FzSp(FzgNr, SpNr).Ri)

        'nach der Seite in Linkskurve verschieben
        Ergebnis = TORTERIOAcTools2.TORTERIOMath.getPolarPoint(Ergebnis, FP(FzgNr, FpNr).Br, FzSp(FzgNr, SpNr).Ri + Math.PI / 2)

        getFahrzeugpunkt = Ergebnis
    End Function

    ''' <summary>
    ''' Mirror of getFahrzeugpunkt, starting from XS/YS: both offsets are negated, so Ri = 0, Lvv =
    ''' 2 and Br = 1 turn a start of (10, 5) into (8, 4).
    ''' </summary>
    Private Function getFahrzeugpunktVonXS(ByVal FzgNr As Integer, ByVal FpNr As Integer, ByVal SpNr As Integer) As Double()
        'Andere Seite als getFahrzeugpunkt(...) (also um 180° gedreht)  
        'Liefert Fahrzeugpunkt (FzgNr, FpNr) auf gegebener Spur (Pl,Sp) 
        'Ergebnis: X,Y,Dir
        Dim Punkt(2) As Double, Ergebnis() As Double

        'Fahrzeugachspunkt ist bereits auf Aufzeichnung gestrichen gespeichert
        Punkt(0) = FzSp(FzgNr, SpNr).XS
        Punkt(1) = FzSp(FzgNr, SpNr).YS
        'in Fahrtrichtung nach vorn verschieben (=Lvv)
        Ergebnis = TORTERIOAcTools2.TORTERIOMath.getPolarPoint(Punkt, -1.0 * FP(FzgNr, FpNr).Lvv, FzSp(FzgNr, SpNr).Ri)

        'nach der Seite in Linkskurve verschieben
        Ergebnis = TORTERIOAcTools2.TORTERIOMath.getPolarPoint(Ergebnis, -1.0 * FP(FzgNr, FpNr).Br, FzSp(FzgNr, SpNr).Ri + Math.PI / 2)

        getFahrzeugpunktVonXS = Ergebnis
    End Function

#End Region

    ''' <summary>
    ''' Clearing the cache makes Alignment_isValid False until a new alignment is stored.
    ''' </summary>
    Public Sub Alignment_clear()
        pCurrentAlignmentA = Nothing
    End Sub
    ''' <summary>
    ''' Returns Nothing rather than an invalid alignment.
    ''' </summary>
    Public Function Alignment_getCurrent() As cAlignment
        Alignment_getCurrent = Nothing
        If Me.Alignment_isValid Then
            Alignment_getCurrent = pCurrentAlignmentA
        End If
    End Function
    ''' <summary>
    ''' Clears first, then resolves the alignment through the ACHSE_VERWEIS attribute of the project
    ''' info block. The alignment is kept only when it reports isValidA. The return value is the
    ''' cache, which is Nothing on failure.
    ''' </summary>
    Public Function Alignment_getByPos(ByVal TrAct As Transaction) As cAlignment
        Me.Alignment_clear()
        Dim curAlignment As cAlignment = getAlignmentbyPos(TrAct, Me.pAcadDoc, Me.pProjectInfoBlRefID, BlockAttName_AchseVerweis)
        If Not curAlignment Is Nothing Then
            If curAlignment.isValidA Then
                pCurrentAlignmentA = curAlignment
            End If
        End If
        Alignment_getByPos = Me.pCurrentAlignmentA
    End Function

    ''' <summary>
    ''' Builds an alignment from the curve and stores its start point as the reference position in
    ''' the project info. It then reads the alignment back through Alignment_getByPos, so the result
    ''' is whatever the position lookup finds, not the instance built here. A Nothing transaction,
    ''' an invalid curve id or an invalid project block id returns Nothing.
    ''' </summary>
    Public Function Alignment_setToCurve(ByVal TrAct As Transaction, ByVal CurveID As ObjectId) As cAlignment
        Me.Alignment_clear()
        Dim curAlignment As cAlignment = Nothing
        If Not TrAct Is Nothing AndAlso _
            CurveID.IsValid AndAlso Not CurveID.IsErased AndAlso _
            pProjectInfoBlRefID.IsValid AndAlso Not pProjectInfoBlRefID.IsErased Then
            curAlignment = New cAlignment(TrAct, CurveID)
            If Not curAlignment Is Nothing Then
                If curAlignment.isValidA Then
                    pCurrentAlignmentA = curAlignment
                    Me.pProjGlobalInfo.setAchseVerweisPos(TrAct, pCurrentAlignmentA.StartPnt)
                    Me.Alignment_getByPos(TrAct)
                End If
            End If
        End If
        Alignment_setToCurve = Me.pCurrentAlignmentA
    End Function

    Public Function Alignment_isValid() As Boolean
        Alignment_isValid = False
        If Not pCurrentAlignmentA Is Nothing AndAlso pCurrentAlignmentA.isValidA Then
            Alignment_isValid = True
        End If
    End Function

    ''' <summary>
    ''' Returns True only for a non-empty list in which every vehicle passes isValid; Nothing, an
    ''' empty list or the first invalid vehicle gives False.
    ''' </summary>
    Public Function FzgList_isValid() As Boolean
        Dim retVal As Boolean = True
        If Not pCurrentFzgList Is Nothing AndAlso pCurrentFzgList.Count > 0 Then
            For Each curFzg As HMapSkTools.FzgTools.cFZG In pCurrentFzgList.Values
                If Not curFzg.isValid() Then retVal = False : Exit Function
            Next
        Else
            retVal = False
        End If
        FzgList_isValid = retVal
    End Function

    Public Sub FzgList_clear()
        pCurrentFzgList = Nothing
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than a list that fails FzgList_isValid.
    ''' </summary>
    Public Function FzgList_getCurrent() As SortedList(Of Integer, HMapSkTools.FzgTools.cFZG)
        FzgList_getCurrent = Nothing
        If Me.FzgList_isValid Then
            FzgList_getCurrent = pCurrentFzgList
        End If
    End Function

    ''' <summary>
    ''' Stores the insertion point of the given vehicle-1 block reference as the vehicle reference
    ''' position, then rebuilds the whole chain from it through FzgList_getByPos. A non-block
    ''' object, a Nothing transaction or an invalid id leaves the list cleared and returns Nothing.
    ''' </summary>
    Public Function FzgList_setToFzg1BlockCurve(ByVal TrAct As Transaction, ByVal FZG1BlRefID As ObjectId) As SortedList(Of Integer, HMapSkTools.FzgTools.cFZG)
        Me.FzgList_clear()

        Dim retList As SortedList(Of Integer, HMapSkTools.FzgTools.cFZG) = Nothing

        If Not TrAct Is Nothing AndAlso FZG1BlRefID.IsValid AndAlso Not FZG1BlRefID.IsErased AndAlso _
            pProjectInfoBlRefID.IsValid AndAlso Not pProjectInfoBlRefID.IsErased Then

            Dim curFzgBlRef As BlockReference = TryCast(TrAct.GetObject(FZG1BlRefID, OpenMode.ForRead), BlockReference)
            If Not curFzgBlRef Is Nothing Then
                Call pProjGlobalInfo.setFzg1VerweisPos(TrAct, curFzgBlRef.Position)

                Me.FzgList_getByPos(TrAct)   'Sets the current Fzg-List to Pos

            End If
        End If
        FzgList_setToFzg1BlockCurve = Me.pCurrentFzgList
    End Function

    ''' <summary>
    ''' Resolves vehicle 1 from the FZG_VERWEIS attribute, then follows the coupling chain. The
    ''' coupling block position of the previous vehicle is moved into drawing coordinates with its
    ''' insertion matrix. The vehicle whose insertion point lies within 0.001 of that position is
    ''' appended under the next key, so keys run 1, 2, 3 without gaps. The chain ends at a vehicle
    ''' without a coupling block or without a match; an invalid vehicle 1 leaves the list Nothing.
    ''' </summary>
    Public Function FzgList_getByPos(ByVal TrAct As Transaction) As SortedList(Of Integer, HMapSkTools.FzgTools.cFZG)
        Me.FzgList_clear()

        Dim lstFzg As New SortedList(Of Integer, cFZG)

        'Create new FzgObjekte for each FzgNr
        Dim curFzg As cFZG = getFzgbyPos(TrAct, Me.pAcadDoc, Me.pProjectInfoBlRefID, BlockAttName_FzgVerweis, "")
        If Not curFzg Is Nothing AndAlso curFzg.isValid Then
            lstFzg.Add(1, curFzg)
            'Find Wagen 2 and further
            Dim allFzgBlRefsInDwg As List(Of cFZG) = getFzgBlRefsInDwg(TrAct, Me.pAcadDoc)

            'Order remaining Fzg-List by prev Fzg-InsPnt
            Dim curPrevFzg As cFZG = curFzg
            Do
                'Find next FzgNr on "koppelwinkel"
                If Not curPrevFzg.PMBlDefAH Is Nothing Then
                    Dim curInspnt As Autodesk.AutoCAD.Geometry.Point3d = curPrevFzg.PMBlDefAH.Pos.TransformBy(curPrevFzg.InsMat)
                    Dim nextFzg As cFZG = Nothing
                    For Each curFzg2 As cFZG In allFzgBlRefsInDwg
                        'Add in Order by InsPnts. CurFzgInspnt must be in Set of found allFzgBlRefsInDwg (BlRef InsPnts can be determined more accurately then the Header blDef-insPnt) 
                        If curFzg2.InsPnt.DistanceTo(curInspnt) <= 0.001 Then
                            lstFzg.Add(lstFzg.Count + 1, curFzg2)
                            nextFzg = curFzg2
                            Exit For
                        End If
                    Next
                    If Not nextFzg Is Nothing Then
                        curPrevFzg = nextFzg
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
        End If

        '****Store To Class-Variable
        If Not lstFzg Is Nothing AndAlso lstFzg.Count > 0 Then
            Me.pCurrentFzgList = lstFzg
        End If
        FzgList_getByPos = Me.pCurrentFzgList
    End Function

    ''' <summary>
    ''' Adds only valid, non-erased ids and ignores duplicates, so AllObjIDs holds each id once.
    ''' </summary>
    Public Sub addObjIDs(ByVal ObjID As ObjectId)
        If ObjID.IsValid AndAlso Not ObjID.IsErased AndAlso Not Me.AllObjIDs.Contains(ObjID) Then
            Me.AllObjIDs.Add(ObjID)
        End If
    End Sub

    ''' <summary>
    ''' Ensures that the four extended-data application names are present in the drawing's RegApp
    ''' table, adding each missing one. It works in the caller's transaction when one is given;
    ''' otherwise it starts, commits and disposes its own. The document is locked only when no
    ''' transaction is active. Any exception posts a message and returns False.
    ''' </summary>
    Private Function registerEEDAppNames(ByVal TrAct As Transaction) As Boolean
        registerEEDAppNames = True
        Dim rg As RegAppTableRecord = Nothing
        Dim rat As RegAppTable = Nothing
        Dim pAcadDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim TrActRemote As Transaction = Nothing

        Try
            If pAcadDoc.TransactionManager.NumberOfActiveTransactions = 0 Then
                pAcadDocLock = pAcadDoc.LockDocument
            End If
            If TrAct Is Nothing Then
                TrActRemote = pAcadDoc.TransactionManager.StartTransaction
            Else
                TrActRemote = TrAct
            End If

            ' The table is opened for write because records may be added; the Has checks keep
            ' repeated calls from adding a name twice.
            rat = TrActRemote.GetObject(pAcadDoc.Database.RegAppTableId, OpenMode.ForWrite, False)
            If rat.Has(EEDAppName_LWDiag) = False Then
                rg = New RegAppTableRecord
                rg.Name = EEDAppName_LWDiag
                rat.Add(rg)
                TrActRemote.TransactionManager.AddNewlyCreatedDBObject(rg, True)
            End If

            If rat.Has(EEDAppName_LZDiag) = False Then
                rg = New RegAppTableRecord
                rg.Name = EEDAppName_LZDiag
                rat.Add(rg)
                TrActRemote.TransactionManager.AddNewlyCreatedDBObject(rg, True)
            End If

            If rat.Has(EEDAppName_Curve) = False Then
                rg = New RegAppTableRecord
                rg.Name = EEDAppName_Curve
                rat.Add(rg)
                TrActRemote.TransactionManager.AddNewlyCreatedDBObject(rg, True)
            End If

            If rat.Has(EEDAppName_QDObjects2) = False Then
                rg = New RegAppTableRecord
                rg.Name = EEDAppName_QDObjects2
                rat.Add(rg)
                TrActRemote.TransactionManager.AddNewlyCreatedDBObject(rg, True)
            End If
            ' Only a transaction started here is committed; the caller's transaction is left for
            ' the caller to commit or abort.
            If TrAct Is Nothing Then
                TrActRemote.Commit()
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Could not register EED-AppName in Drawing", ex, True, False, Nothing)
            registerEEDAppNames = False
        Finally
            ' Finally runs on success and failure alike, so the method's own transaction and the
            ' lock are released either way; an uncommitted own transaction discards the additions.
            If TrAct Is Nothing AndAlso Not TrActRemote Is Nothing Then
                TrActRemote.Dispose()
                TrActRemote = Nothing
            End If
            If Not pAcadDocLock Is Nothing Then
                pAcadDocLock.Dispose()
                pAcadDocLock = Nothing
            End If
        End Try
    End Function

End Class
