' Keeps the attributes of the project-info block reference in the drawing in step with the
' in-memory ProjectGlobalInfo values. Each property setter below stores its value and then calls
' saveValuesToProjInfoBlock with no transaction, so every edit opens its own transaction, writes
' only the attributes whose text differs, and commits. The save routine maps attribute tags to
' fields, formats numbers, units and flags as text, and moves the reference-position attributes
' when they have drifted. Whenever at least one attribute changed, it flags the project block for
' update and triggers the main project update.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.HMapSkNET.HMapSkTools
Imports TORTERIO.SKAddInGlobals


Partial Public Class HMapSkProject

    Partial Class ProjectGlobalInfo

        ''' <summary>
        ''' Writes the current field values into the matching attributes of the block at
        ''' ProjectInfoBlRefID and returns True if at least one attribute text or position was
        ''' changed. With a caller-supplied TrAct the writes join that transaction and are left for
        ''' the caller to commit. Without one, it locks the document if needed, runs its own
        ''' transaction and commits it here.
        ''' </summary>
        Friend Function saveValuesToProjInfoBlock(Optional ByVal TrAct As Transaction = Nothing) As Boolean
            ' The function name doubles as the result variable and starts at False; any branch
            ' below that writes an attribute sets it to True, so unchanged values leave it False.
            saveValuesToProjInfoBlock = False

            ' With no usable block reference or no document there is nothing to write, so the
            ' function returns False without locking or opening a transaction.
            If Not ProjectInfoBlRefID.IsValid OrElse ProjectInfoBlRefID.IsErased OrElse AcadDoc Is Nothing Then
                Exit Function
            End If

            'DocLock Status
            Dim DocLocked As Boolean = AppLoad.AppInitialize.DocumentLockIsActive()

            ' trAct1 is the transaction actually used: either the caller's or one started here.
            ' Only a transaction started here is committed or disposed by this routine.
            Dim trAct1 As Transaction = Nothing
            Try
                If TrAct IsNot Nothing Then
                    trAct1 = TrAct
                Else
                    ' The lock is taken only when this routine owns the transaction and the
                    ' document was not already locked on entry, as recorded in DocLocked.
                    If Not DocLocked Then AppLoad.AppInitialize.DocumentLock()
                    trAct1 = AcadDoc.Database.TransactionManager.StartTransaction
                End If

                ' The block reference only needs reading; each attribute is opened for write
                ' separately below.
                Dim blref As BlockReference = trAct1.GetObject(ProjectInfoBlRefID, OpenMode.ForRead)

                ' Each attribute is handled in its own Try, so an error on one attribute is
                ' reported and the loop moves on to the rest.
                For Each attid As ObjectId In blref.AttributeCollection
                    Try
                        Dim atref As AttributeReference = trAct1.GetObject(attid, OpenMode.ForWrite)
                        ' The attribute's current text position is read before the tag switch so
                        ' the reference-position cases at the end can compare it with the stored
                        ' positions.
                        Dim textpos As Point3d = TORTERIOAcTools2.Text.getTextPositionPoint(atref)
                        ' Tags are matched in upper case, so attribute tags differing only in case
                        ' hit the same branch. Tags not listed here are left untouched.
                        Select Case atref.Tag.ToUpper
                            Case "PROJEKT"
                                ' Every text branch follows one pattern: compare the attribute
                                ' text with the formatted field and write only on a difference.
                                ' This leaves unchanged attributes unmodified and keeps the result
                                ' False when nothing differs.
                                If atref.TextString <> pProjName Then
                                    atref.TextString = pProjName
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "PROJEKT2"
                                If atref.TextString <> pProjName2 Then
                                    atref.TextString = pProjName2
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "VERSION"
                                If atref.TextString <> pVersion Then
                                    atref.TextString = pVersion
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "DATUM"
                                If atref.TextString <> pDate Then
                                    atref.TextString = pDate
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "ERSTELLER"
                                If atref.TextString <> pUser Then
                                    atref.TextString = pUser
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "ACHSE_SEGDIST"
                                ' Numbers are written with ToString under the current culture, so
                                ' 2.5 becomes "2.5" or "2,5". An attribute holding the other form
                                ' counts as different and is rewritten.
                                If atref.TextString <> pAchseSegDist.ToString Then
                                    atref.TextString = pAchseSegDist.ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "FZG_SPEED"
                                If atref.TextString <> pFzgSpeed.ToString Then
                                    atref.TextString = pFzgSpeed.ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "FZG_SPEEDUNIT"
                                ' Only speed_kmh gives "km/h"; every other value of pFzgSpeedUnits
                                ' is written as "m/s".
                                Dim unittext As String = IIf(pFzgSpeedUnits = SpeedUnits.speed_kmh, "km/h", "m/s").ToString
                                If atref.TextString <> unittext Then
                                    atref.TextString = unittext
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "ZUGPKT_FZGNR"
                                If atref.TextString <> pZugPktFzgNr.ToString Then
                                    atref.TextString = pZugPktFzgNr.ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "ZUGPKT_LAENGE"
                                If atref.TextString <> pZugPktLaenge.ToString Then
                                    atref.TextString = pZugPktLaenge.ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "ZUGPKT_BREITE"
                                If atref.TextString <> pZugPktBreite.ToString Then
                                    atref.TextString = pZugPktBreite.ToString
                                    saveValuesToProjInfoBlock = True
                                End If

                            Case "DIAGLZ_GRIDX"
                                If atref.TextString <> pDiagLZ_GridX.ToString Then
                                    atref.TextString = pDiagLZ_GridX.ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "DIAGLZ_GRIDY"
                                If atref.TextString <> pDiagLZ_GridY.ToString Then
                                    atref.TextString = pDiagLZ_GridY.ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "DIAGLZ_TEXTSIZE"
                                If atref.TextString <> pDiagLZ_TextSize.ToString Then
                                    atref.TextString = pDiagLZ_TextSize.ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "DIAGLZ_ACTIVE"
                                ' Booleans are stored as "J" for True and "N" for False. The same
                                ' text is built for the comparison and for the write.
                                If atref.TextString <> IIf(pDiagLZ_Active, "J", "N").ToString Then
                                    atref.TextString = IIf(pDiagLZ_Active, "J", "N").ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "DIAGLZ_GLAETTDIST"
                                If atref.TextString <> pDiagLZ_GlaettDist.ToString Then
                                    atref.TextString = pDiagLZ_GlaettDist.ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "DIAGLZ_GLAETTDISTUNITS"
                                ' Only dist_meter gives "m"; any other unit value is written as
                                ' "S".
                                Dim unittext As String = IIf(pDiagLZ_GlaettDistUnits = DistanceUnits.dist_meter, "m", "S").ToString
                                If atref.TextString <> unittext Then
                                    atref.TextString = unittext
                                    saveValuesToProjInfoBlock = True
                                End If

                            Case "DIAGLW_GRIDX"
                                If atref.TextString <> pDiagLW_GridX.ToString Then
                                    atref.TextString = pDiagLW_GridX.ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "DIAGLW_GRIDY"
                                If atref.TextString <> pDiagLW_GridY.ToString Then
                                    atref.TextString = pDiagLW_GridY.ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "DIAGLW_TEXTSIZE"
                                If atref.TextString <> pDiagLW_TextSize.ToString Then
                                    atref.TextString = pDiagLW_TextSize.ToString
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case "DIAGLW_ACTIVE"
                                If atref.TextString <> IIf(pDiagLW_Active, "J", "N").ToString Then
                                    atref.TextString = IIf(pDiagLW_Active, "J", "N").ToString
                                    saveValuesToProjInfoBlock = True
                                End If

                            Case "FZG_SKNAMES"
                                If atref.TextString <> pFzgPointsToDrawCurves Then
                                    atref.TextString = pFzgPointsToDrawCurves
                                    saveValuesToProjInfoBlock = True
                                End If

                            ' The reference-position cases compare points rather than text. If the
                            ' stored position lies more than VerweisPosTolerance from the
                            ' attribute's text position, setVerweisPos moves it on the block
                            ' reference. For example, stored (10,0,0) against text at (10,0.3,0)
                            ' gives a distance of 0.3, so it is moved only when 0.3 exceeds the
                            ' tolerance.
                            Case BlockAttName_AchseVerweis
                                If pAchseVerweisPos.DistanceTo(textpos) > VerweisPosTolerance Then
                                    ' Each reference-position attribute passes its own label
                                    ' string to setVerweisPos: "Abstand", "Abstand1", "Abstand2"
                                    ' or "Abstand3".
                                    ProjInfoBlockTools.setVerweisPos(blref, pAchseVerweisPos, "Abstand")
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case BlockAttName_FzgVerweis
                                If pFzg1VerweisPos.DistanceTo(textpos) > VerweisPosTolerance Then
                                    ProjInfoBlockTools.setVerweisPos(blref, pFzg1VerweisPos, "Abstand1")
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case BlockAttName_DiagLwVerweis
                                If pDiagLWVerweisPos.DistanceTo(textpos) > VerweisPosTolerance Then
                                    ProjInfoBlockTools.setVerweisPos(blref, pDiagLWVerweisPos, "Abstand2")
                                    saveValuesToProjInfoBlock = True
                                End If
                            Case BlockAttName_DiagLzVerweis
                                If pDiagLZVerweisPos.DistanceTo(textpos) > VerweisPosTolerance Then
                                    ProjInfoBlockTools.setVerweisPos(blref, pDiagLZVerweisPos, "Abstand3")
                                    saveValuesToProjInfoBlock = True
                                End If
                        End Select
                    Catch ex As Exception
                        ' A failure on one attribute is only reported through the messaging
                        ' helper. Changes already made to other attributes stay in the transaction
                        ' and are still committed below.
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMessage, False, Nothing)
                    End Try
                Next
                ' Only a transaction started here is committed and disposed. Setting it to Nothing
                ' stops the Finally block from disposing it a second time.
                If TrAct Is Nothing Then
                    trAct1.Commit()
                    trAct1.Dispose()
                    trAct1 = Nothing
                End If
            Catch ex As Exception
                ' Errors outside the attribute loop, such as failing to open the block reference,
                ' land here. An own transaction that was never committed is then disposed in
                ' Finally, which aborts its changes.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMessage, False, Nothing)
            Finally
                ' This catches the case where an own transaction is still open because an
                ' exception skipped the commit. A caller's transaction is never disposed here.
                If TrAct Is Nothing AndAlso trAct1 IsNot Nothing Then
                    trAct1.Dispose()
                    trAct1 = Nothing
                End If
                ' The unlock is keyed on the lock state recorded at entry, so a lock that was
                ' already active when the routine started is left in place.
                If Not DocLocked Then AppLoad.AppInitialize.DocumentUnLock()
            End Try

            ' The follow-up update runs only after an actual change. It runs even when the changes
            ' sit in a caller's uncommitted transaction.
            If saveValuesToProjInfoBlock Then

                'MAIN UPDATE
                HMapSkProjectCurrentShared.setUpdateNeeded_PROJBLOCK()
                ' The project block is first marked as needing an update, then the main update
                ' runs, so the update sees that flag.
                HMapSkProjectCurrentShared.updateProjectMain()
            End If

        End Function

        '#######################################
        '########  G L O B A L    I N F O
        '#######################################

#Region "Globale Projektinfo"

        ''' <summary>
        ''' The ComponentModel attributes control how the property appears in a property grid: its
        ''' label, help text and category. DefaultValue only affects the grid's display and reset
        ''' and does not set the field.
        ''' </summary>
        <System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue(""),
         System.ComponentModel.DisplayName("Bezeichnung"), System.ComponentModel.Description("Projektbezeichnung"),
         System.ComponentModel.Category("allgemein")>
        Public Property ProjName() As String
            Get
                Return pProjName
            End Get
            Set(value As String)
                ' The field is assigned before the save, because saveValuesToProjInfoBlock reads
                ' the fields rather than the incoming value. Any string, including an empty one,
                ' is accepted.
                pProjName = value
                ' The save runs without a transaction, so each property assignment is written and
                ' committed to the block immediately.
                Call saveValuesToProjInfoBlock()
            End Set
        End Property

        <System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue(""),
         System.ComponentModel.DisplayName("Bezeichnung 2"), System.ComponentModel.Description("Projektbezeichnung 2"),
         System.ComponentModel.Category("allgemein")>
        Public Property ProjName2() As String
            Get
                Return pProjName2
            End Get
            Set(value As String)
                pProjName2 = value
                Call saveValuesToProjInfoBlock()
            End Set
        End Property

        <System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue(""),
        System.ComponentModel.DisplayName("Version"), System.ComponentModel.Description("Version"),
        System.ComponentModel.Category("allgemein")>
        Public Property Version() As String
            Get
                Return pVersion
            End Get
            Set(value As String)
                pVersion = value
                Call saveValuesToProjInfoBlock()
            End Set
        End Property

        <System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue(""),
        System.ComponentModel.DisplayName("Versionsdatum"), System.ComponentModel.Description("Versionsdatum"),
        System.ComponentModel.Category("allgemein")>
        Public Property ProjDate() As String
            Get
                Return pDate
            End Get
            Set(value As String)
                pDate = value
                Call saveValuesToProjInfoBlock()
            End Set
        End Property

        <System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue(""),
        System.ComponentModel.DisplayName("Ersteller"), System.ComponentModel.Description("Name des Erstellers/Bearbeiters"),
        System.ComponentModel.Category("allgemein")>
        Public Property User() As String
            Get
                Return pUser
            End Get
            Set(value As String)
                pUser = value
                Call saveValuesToProjInfoBlock()
            End Set
        End Property

#End Region


        '#######################################
        '########  G L O B A L    P A R A M E T E R S
        '#######################################

#Region "Globale Parameter"

#Region "Segmentierung"

        <System.ComponentModel.Browsable(True),
        System.ComponentModel.DisplayName("Segmentierung"), System.ComponentModel.Description("Segmentierung der Berechnung (Strecke auf Achse in m)"),
        System.ComponentModel.Category("SK - Achse")>
        Public Property AchseSegDist() As Double
            Get
                Return pAchseSegDist
            End Get
            Set(value As Double)
                ' Zero and negative segment distances are rejected. The user gets a message box,
                ' and both the field and the block keep their old value.
                If value > 0.0 Then
                    pAchseSegDist = value
                    Call saveValuesToProjInfoBlock()
                Else
                    MsgBox("Wert muß > 0.0 sein")
                End If
            End Set
        End Property

#End Region

#Region "Fahrzeug"

        <System.ComponentModel.Browsable(True),
        System.ComponentModel.DisplayName("Geschwindigkeit"), System.ComponentModel.Description("Geschwindigkeit des Fahrzeuges"),
        System.ComponentModel.Category("SK - Fahrzeug")>
        Public Property FzgSpeed() As Double
            Get
                Return pFzgSpeed
            End Get
            Set(value As Double)
                ' The same rule as for the segment distance applies: only a speed above zero is
                ' stored and saved.
                If value > 0.0 Then
                    pFzgSpeed = value
                    Call saveValuesToProjInfoBlock()
                Else
                    MsgBox("Wert muß > 0.0 sein")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The value is a Short shown through SpeedUnitConverter. The setter accepts any value, and
        ''' during saving anything other than speed_kmh ends up as "m/s".
        ''' </summary>
        <System.ComponentModel.Browsable(True),
        System.ComponentModel.DisplayName("Geschwindigkeit-Einheit"), System.ComponentModel.Description("Einheit der Geschwindigkeit des Fahrzeuges"),
        System.ComponentModel.DefaultValue(0S),
        System.ComponentModel.Category("SK - Fahrzeug"),
        System.ComponentModel.TypeConverter(GetType(SpeedUnitConverter))>
        Public Property FzgSpeedUnits() As Short
            Get
                Return pFzgSpeedUnits
            End Get
            Set(value As Short)
                pFzgSpeedUnits = value
                Call saveValuesToProjInfoBlock()
            End Set
        End Property

#End Region

#Region "Zugpunkt"

        <System.ComponentModel.Browsable(True),
        System.ComponentModel.DisplayName("Fahrzeugnummer"), System.ComponentModel.Description("Nummer des Fahrzeugs, für welches Zugachse gerechnet wird"),
        System.ComponentModel.DefaultValue(1),
        System.ComponentModel.Category("SK - Zugpunkt")>
        Public Property ZugPktFzgNr() As Int32
            Get
                Return pZugPktFzgNr
            End Get
            Set(value As Int32)
                ' Only vehicle numbers of 1 or more are stored. Zero or negative input shows a
                ' message box and keeps the old value.
                If value > 0 Then
                    pZugPktFzgNr = value
                    Call saveValuesToProjInfoBlock()
                Else
                    MsgBox("Wert muß > 0 sein")
                End If

            End Set
        End Property

        <System.ComponentModel.Browsable(True),
        System.ComponentModel.DisplayName("Zugversatz-Längsrichtung"), System.ComponentModel.Description("Zugpunktversatz in Längsrichtung des Fahrzeugs"),
        System.ComponentModel.DefaultValue(1.0),
        System.ComponentModel.Category("SK - Zugpunkt")>
        Public Property ZugPktLaenge() As Double
            Get
                Return pZugPktLaenge
            End Get
            Set(value As Double)
                ' Only exactly zero is rejected here; negative offsets are stored and saved like
                ' positive ones.
                If value <> 0 Then
                    pZugPktLaenge = value
                    Call saveValuesToProjInfoBlock()
                Else
                    MsgBox("Wert muß >= 0.0 sein")
                End If

            End Set
        End Property

        <System.ComponentModel.Browsable(True),
        System.ComponentModel.DisplayName("Zugversatz-Querrichtung"), System.ComponentModel.Description("Zugpunktversatz quer zu Fahrzeugrichtung (positiv=links, negativ=rechts)"),
        System.ComponentModel.DefaultValue(0.0),
        System.ComponentModel.Category("SK - Zugpunkt")>
        Public Property ZugPktBreite() As Double
            Get
                Return pZugPktBreite
            End Get
            Set(value As Double)
                ' Any value is accepted, since the sign carries meaning: positive is left of the
                ' vehicle and negative is right, as the Description attribute states.
                pZugPktBreite = value
                Call saveValuesToProjInfoBlock()
            End Set
        End Property

#End Region

#Region "Diagramm-Lenkwinkel"

        ''' <summary>
        ''' The grid spacings and text size of the steering-angle diagram share one rule: only
        ''' values above zero are stored, and anything else shows a message box and leaves the field
        ''' unchanged.
        ''' </summary>
        <System.ComponentModel.Browsable(True),
        System.ComponentModel.DefaultValue(10.0),
        System.ComponentModel.DisplayName("DiagRaster X"), System.ComponentModel.Description("Hilfsliniendistanz X-Achse"),
        System.ComponentModel.Category("SK - Diagramm Lenkwinkel")>
        Public Property DiagLW_GridX() As Double
            Get
                Return pDiagLW_GridX
            End Get
            Set(value As Double)
                If value > 0.0 Then
                    pDiagLW_GridX = value
                    Call saveValuesToProjInfoBlock()
                Else
                    MsgBox("Wert muß > 0.0 sein")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True),
        System.ComponentModel.DefaultValue(10.0),
        System.ComponentModel.DisplayName("DiagRaster Y"), System.ComponentModel.Description("Hilfsliniendistanz Y-Achse"),
        System.ComponentModel.Category("SK - Diagramm Lenkwinkel")>
        Public Property DiagLW_GridY() As Double
            Get
                Return pDiagLW_GridY
            End Get
            Set(value As Double)
                If value > 0.0 Then
                    pDiagLW_GridY = value
                    Call saveValuesToProjInfoBlock()
                Else
                    MsgBox("Wert muß > 0.0 sein")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True),
        System.ComponentModel.DefaultValue(1.0),
        System.ComponentModel.DisplayName("Texthöhe Beschriftung"), System.ComponentModel.Description("Texthöhe der Beschriftungen im Diagramm"),
        System.ComponentModel.Category("SK - Diagramm Lenkwinkel")>
        Public Property DiagLW_TextSize() As Double
            Get
                Return pDiagLW_TextSize
            End Get
            Set(value As Double)
                If value > 0.0 Then
                    pDiagLW_TextSize = value
                    Call saveValuesToProjInfoBlock()
                Else
                    MsgBox("Wert muß > 0.0 sein")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The active flag ends up in the DIAGLW_ACTIVE attribute as "J" or "N".
        ''' </summary>
        <System.ComponentModel.Browsable(True),
        System.ComponentModel.DefaultValue(False),
        System.ComponentModel.DisplayName("Aktiv"), System.ComponentModel.Description("bei Status AKTIV wird das Diagramm upgedatet (so alle anderen Voraussetzungen/Einstellungen gültig sind)"),
        System.ComponentModel.Category("SK - Diagramm Lenkwinkel")>
        Public Property DiagLW_Active() As Boolean
            Get
                Return pDiagLW_Active
            End Get
            Set(value As Boolean)
                ' The flag is saved on every assignment. The save writes the attribute only if the
                ' stored "J"/"N" text differs.
                pDiagLW_Active = value
                Call saveValuesToProjInfoBlock()
            End Set
        End Property

#End Region


#End Region

    End Class

End Class
