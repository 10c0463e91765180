' Reads a chain of linked block references from the current drawing and loads their marker data
' into shared arrays. getFzgList starts from a leading handle and follows each block's "AH" marker
' to the next block inserted at that spot. getFzgInfosToArrays then turns each handle into aTFzg
' entries and aTFzgPkt point slots, and publishes them as Fzg and FP. calcFzgOnTrack places every
' row along HMapSKSpur.Spur into FzSp, which the draw and angle functions then read for chosen
' track indices. All state is Shared, so loading must come before calcFzgOnTrack, and
' calcFzgOnTrack before any drawing; myInitialize and myFinalize empty Fzg and FP again.
Imports TORTERIO.TORTERIOAcadConn
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports System.Math
Imports TORTERIO.TORTERIOTools


Partial Public Class HMapSKFzg
    'Fahrzeug-Details für jedes Fzg (max. 30): Lvv, Br, Bezeichnung)
    '-----------------------------------------
    Public Structure TFzg
        ''' <summary>
        ''' Assigned 1, 2, 3 … in load order so it always equals the array index, and written back
        ''' into the block's FZGNR attribute; index 0 of the entry arrays is never filled.
        ''' </summary>
        Dim Nr As Integer       'Fzg-Nummer (Rückgägnig gemacht 03.2014: nicht mehr über ID PM ermttelt, sondern fortlaufend 1,2,.... durch NameSuggestion)
        ''' <summary>
        ''' Set to "RE" for an entry read from an LP* marker, or to the AP marker's BEZ text with
        ''' "&lt;" and "&gt;" removed.
        ''' </summary>
        Dim Lw As String        'Lenkwinkel (Verwendung Lenkwinkel, bzw. aktuell berechneter Radwinkel)
        ''' <summary>
        ''' Kept in degrees as parsed from the LP marker's BEZ; it is converted to radians only when
        ''' handed to HMapSKLoad.setLwMax, and drawFzgLWUeberschreitungen compares it against a
        ''' difference in degrees.
        ''' </summary>
        Dim LwMax As Double     'zulässiger Lenkwinkel (neu 06.03.2014)
        ''' <summary>
        ''' Holds either "RE" or "FZ" followed by the number of a neighbouring entry, as written in
        ''' getFzgInfosToArrays.
        ''' </summary>
        Dim DRi As String       'Drehrichtung
        ''' <summary>
        ''' Parsed from the second "/" part of the LP marker's BEZ; stays 0 for entries taken from
        ''' an AP marker.
        ''' </summary>
        Dim LzMax As Double     'zulässige Lenkzeit
        ''' <summary>
        ''' Taken from the block-local X of the LP or AP marker; drawFzgSingle treats a magnitude
        ''' below 0.000001 as unset and falls back to the distance between the row's XG/YG and XS/YS
        ''' points.
        ''' </summary>
        Dim Dl As Double        'Abstand Zugdeichsel zum Fahrzeug
        ''' <summary>
        ''' Read from the FZGBEZ attribute and used as the tree node label when the tree is built.
        ''' </summary>
        Dim Bez As String       'Bezeichnung aus PlanungsMerkmal für LWmin/max, LzMin/Max
        ''' <summary>
        ''' Used by drawFzgSingle as the block to insert for BP slots whose type has no "-" in third
        ''' place.
        ''' </summary>
        Dim BlName As String    'Block-name (ohne Sub-Block-Suffix);(wird aus BezStr()() entfert)

        ''' <summary>
        ''' Upper-case hex of the block's handle; the two entries made from one block with an exact
        ''' "LP" marker share it, which is what the swap check in getFzgInfosToArrays relies on.
        ''' </summary>
        Dim AcadHandle As String    'Acad-Handle der Fzg-Block-Referenz
        ''' <summary>
        ''' Set to the running counter, one less than Nr, and renumbered together with Nr when two
        ''' entries are swapped.
        ''' </summary>
        Dim DrawOrder As Integer    'Zeichenreihenfolge in der Acad-Objekte-Selektion (Umkehrung der Objekt-Nr)

        ''' <summary>
        ''' Array from getFzgPMs: index 0 is an empty placeholder and real markers start at 1; both
        ''' entries of one block point at the same array object, so changes through one are seen
        ''' through the other.
        ''' </summary>
        Dim PMs() As PM
    End Structure

    ''' <summary>
    ''' One SK_FZ_PM marker found at the top level of a block definition, with its attribute values
    ''' and its position in definition coordinates.
    ''' </summary>
    Public Structure PM
        Dim ID As String        'Planungsmerkmal-ID
        Dim Bez As String       'Planungsmerkmal-Bezeichnung / oder Koordinatenwerte
        Dim Layer As String     'Planungsmerkmal-Layer
        ''' <summary>
        ''' Position as stored in the block definition, not transformed by the insertion, so X, Y
        ''' and Z are local offsets.
        ''' </summary>
        Dim X As Double         'Planungsmerkmal-X-Position (in Korrektur ErddeckenpkteVar)
        Dim Y As Double         'Planungsmerkmal-Y-Position
        Dim Z As Double         'Planungsmerkmal-Z-Position
    End Structure

    ''' <summary>
    ''' One point slot of a row in aTFzgPkt/FP, given as offsets that getFahrzeugpunkt applies from
    ''' the row's XG/YG point.
    ''' </summary>
    Public Structure TFzgPkt
        ''' <summary>
        ''' Offset along the row's direction Ri.
        ''' </summary>
        Dim Lvv As Double       'Fahrzeug (Fzg-Nr=aTFzg) Punkt (Punktindex PktNr) Länge-Vorne
        ''' <summary>
        ''' Offset at Ri + PI/2, so positive values lie to the left of the direction.
        ''' </summary>
        Dim Br As Double        'Fahrzeug (Fzg-Nr=aTFzg) Punkt (Punktindex PktNr) Breite
        ''' <summary>
        ''' Slot 0 holds "LP", slots 100 and up hold types starting with "BP"; only those BP slots
        ''' are drawn.
        ''' </summary>
        Dim Typ As String       'Fahrzeug (Fzg-Nr=        ) Punkt Typ
        ''' <summary>
        ''' For BP slots whose type has "-" in third place, drawFzgSingle reads a block name, a
        ''' rotation rule and a scale from this text.
        ''' </summary>
        Dim Bez As String       'Fahrzeug (Fzg-Nr=        ) Punkt Bezeichnung (z.B. Sperrbereich-Punkte oder Fahrzeug-Namen)
        ''' <summary>
        ''' In quick-draw mode the stored reference is moved and rotated on later calls instead of
        ''' inserting a new one.
        ''' </summary>
        Dim QuickDrawObjID As ObjectId     'QuickDraw_Modus: ACAD-Block-ObjID des Fzg-Blocks der gezeichnet wurde. Damit beim 2. und Folge zeichnen lediglich der Reacallblocks nötig ist.
        ''' <summary>
        ''' Id of the angle text placed beside the quick-draw reference, reused the same way.
        ''' </summary>
        Dim QuickDrawObjID2 As ObjectId     'QuickDraw_Modus: ACAD-BlockTex-ObjID des Fzg-Blocks der gezeichnet wurde. Damit beim 2. und Folge zeichnen lediglich der Reacallblocks nötig ist.
    End Structure

    ''' <summary>
    ''' State of one row at one track index, stored in FzSp(row, track index).
    ''' </summary>
    Public Structure TSpFzg
        ''' <summary>
        ''' XG/YG is where getFahrzeugpunkt starts its offsets; at index 0 the XS/YS of one row
        ''' becomes the XG/YG of the next.
        ''' </summary>
        Dim XG As Double        'Spurpunkt Ziehdeichselpunkt XG (X-Ausss der Spur 'Pktobj minus DeichselAbstand in Jeweilige Fahrzeugrichtung
        Dim YG As Double        'Spurpunkt Ziehdeichselpunkt YG
        ''' <summary>
        ''' Direction in radians; at track index 0 it is wrapped into [-PI, PI] by getAngleKorr.
        ''' </summary>
        Dim Ri As Double        'Spurpunkt Richtung Ri
        Dim Lw As Double        'Spurpunkt Lenkwinkel (Radwinkel)
        ''' <summary>
        ''' drawFzgSingle reads this negated from the following track index.
        ''' </summary>
        Dim LwKorr As Double    'Spurpunkt Lenkwinkel (Prüf-)-Korrektur
        ''' <summary>
        ''' Written by drawFzgSingle with the signed largest angle found among the row's "-" slots,
        ''' or 0.
        ''' </summary>
        Dim LwGroupMax As Double    'Spurpunkt Lenkwinkel Gruppenmax
        Dim Weg As Double       'Spurpunkt Lenkweg
        ''' <summary>
        ''' End point XS/YS: at index 0 it is the slot 1 point of the row, computed from XG/YG.
        ''' </summary>
        Dim XS As Double        'Spurpunkt Spitzenpunkt XS 
        Dim YS As Double        'Spurpunkt Spitzenpunkt YS
    End Structure

    'Public Properties
    '-----------------
    Public Shared LastLWMax As Double = 0        'Diese Variable ist von der Basisklasse nach außen gegeben bzw. muss von ihr gesetzt werden
    ''' <summary>
    ''' Filled by getFzgInfosToArrays with upper bound aTFzg_c + 1 and then handed to Fzg, which
    ''' afterwards refers to the same array.
    ''' </summary>
    Public Shared aTFzg() As TFzg       'Achtung: in Anwendungen bzw. HKlasse kein Zugriff da Property mit Name FZG und Typen existent
    ''' <summary>
    ''' Bound -1 gives an empty array, so GetUpperBound(0) &lt; 0 marks "nothing loaded" for
    ''' calcFzgOnTrack and the getters.
    ''' </summary>
    Public Shared Fzg(-1) As TFzg         'Pakt: Fahrzeug-Array
    ''' <summary>
    ''' Second dimension runs 0..150: slot 0 the LP point, slot 1 the AH marker, slots 2..99
    ''' numbered markers (ID + 1), slot 100 a fixed base entry and slots 101 on the BP markers.
    ''' </summary>
    Public Shared aTFzgPkt(,) As TFzgPkt 'Fahrzeug-Punkte (Achtung: aTFzgPktc: nicht alle Punkte / bzw. tlw. nicht geprüfte)
    ''' <summary>
    ''' After a successful load this is the same array object as aTFzgPkt; every draw routine reads
    ''' it.
    ''' </summary>
    Public Shared FP(-1, -1) As TFzgPkt       'FahrzeugPunkte (nur FP sind die tatsächlich zur Prüfung herangezogenen Punkte des Fzg)
    ''' <summary>
    ''' Resized in calcFzgOnTrack to (last row, last track index), so row 0 and track index 0 both
    ''' exist.
    ''' </summary>
    Public Shared FzSp(-1, -1) As TSpFzg     'SpurFahrzeug-Punkt Array

    ''' <summary>
    ''' Counts blocks that carry an LP* marker, once per block even when two entries are made;
    ''' drawFzgSingle compares it with the row number before applying LwKorr.
    ''' </summary>
    Public Shared LPCount As Integer = 0 'Anzahl der Lenkpunkte

    ''' <summary>
    ''' Distance in drawing units within which an AH marker and the next block's insertion point
    ''' count as the same place.
    ''' </summary>
    Public Const FzgNext_Tolerance As Double = 0.001
    ''' <summary>
    ''' Compared with an upper-cased block name, so it has to stay upper case.
    ''' </summary>
    Public Const PM_BlName = "SK_FZ_PM"
    Public Const PM_ID = "ID"
    Public Const PM_Bez = "BEZ"
    ''' <summary>
    ''' Marker ID that getFzgList follows to the next block and that getFzgInfosToArrays copies into
    ''' slot 1.
    ''' </summary>
    Public Const Fzg_SubBlockTypeStr_AH = "AH"
    Public Shared aTFzg_c As Integer = 0
    Public Shared aTFzgPkt_c As Integer = 0
    ''' <summary>
    ''' Highest BP slot number filled during the last load, starting from 0.
    ''' </summary>
    Public Shared aTFzgPkt_max As Integer = 0


    ''' <summary>
    ''' Last point slot, matching the literal 150 in the ReDim of aTFzgPkt; the draw loops run from
    ''' 100 to this value.
    ''' </summary>
    Public Const FpMax As Integer = 150
    ''' <summary>
    ''' Added to the counter in each ReDim Preserve so the upper bound is always aTFzg_c + 1 and
    ''' entries stay 1-based.
    ''' </summary>
    Public Const aTFzg_sc As Integer = 1         'Shift-/Zugriffsweisen Variablen
    Public Const aTFzgPkt_sc As Integer = 1
    ''' <summary>
    ''' Row whose slot 0 holds the LP point; getFirstPosition starts its placement from this row and
    ''' walks both ways.
    ''' </summary>
    Public Shared LpFzg As Integer = 1           'Lenkpunkt FzgNr (=Nr des Fahrzeuges auf das sich der Lenkpunkt bezieht)
    ''' <summary>
    ''' Column of that point in FP, always 0 after a load.
    ''' </summary>
    Public Shared LpNr As Integer = 0            'Lenkpunkt Laenge und Breite (Position und Maße) liegen in FzgPkt(1, 0) !

    'Public Subs
    '-----------

    Public Shared Sub myInitialize()
        '************************
        ReDim Fzg(-1)       'Handle nur auf Class-Level (not transaction-save)
        ' Emptying Fzg and FP makes calcFzgOnTrack and getFzgQD_ObjIDs treat the data as not
        ' loaded; aTFzg, aTFzgPkt and FzSp keep their contents.
        ReDim FP(-1, -1)

        ' Reset together with the arrays so no limit from the previous load stays visible.
        LastLWMax = 0
    End Sub

    ''' <summary>
    ''' Performs the same reset as myInitialize.
    ''' </summary>
    Public Shared Sub myFinalize()
        '*************************
        ReDim Fzg(-1)       'Handle nur auf Class-Level (not transaction-save)
        ReDim FP(-1, -1)

        LastLWMax = 0
    End Sub

    ''' <summary>
    ''' Returns hex handles joined and ended by ";", e.g. "2A;3F;". Each pass gets the world
    ''' position of the current block's AH marker and takes the first FZGNR block not yet listed
    ''' whose insertion point lies within FzgNext_Tolerance of it. The chain ends when a block has
    ''' no AH marker or nothing matches; since a listed block is never chosen again, the loop ends
    ''' after at most as many steps as there are candidate blocks. On any error only the leading
    ''' handle is returned.
    ''' </summary>
    Public Shared Function getFzgList(ByRef LeadingFzgHandle As String, ByRef TrAct As Transaction) As String
        '***************************************************************************************************
        getFzgList = ""

        Dim AcDoc As Document = TORTERIOAcConn.AcadDocument_Current

        ' A missing or empty leading handle gives an empty list.
        If IsNothing(LeadingFzgHandle) OrElse LeadingFzgHandle.Length <= 0 Then Return getFzgList

        Try
            ' The candidate collection is built once, from a selection of every INSERT entity, and
            ' reused for each step.
            Dim colFzgBlRefs As DBObjectCollection = getFzgBlRefsInDwg(TrAct, AcDoc)

            ' Handles added later come from Hex(), which writes upper-case digits without leading
            ' zeros.
            Dim oBlRef As BlockReference = TORTERIOAcTools.getObjectByHandle(TrAct, AcDoc.Database, LeadingFzgHandle)
            getFzgList = LeadingFzgHandle & ";"
            Do
                Dim oPos As Point3d = getFzgDetailPos(TrAct, AcDoc, oBlRef, Fzg_SubBlockTypeStr_AH)
                ' Point3d.Origin is getFzgDetailPos's "no marker" result, so an AH marker lying
                ' exactly at world origin also ends the chain.
                If oPos.Equals(Point3d.Origin) Then Exit Do
                Dim BrefFound As Boolean = False
                For Each oBlRefNext As BlockReference In colFzgBlRefs
                    ' Wrapping both sides in ";" forces a whole-token match, so "2A" is not found
                    ' inside "12A".
                    If (";" & getFzgList).IndexOf(";" & Hex(oBlRefNext.Handle.Value) & ";") < 0 Then
                        ' Only the insertion point is compared; rotation and scale of the next
                        ' block play no part.
                        If oBlRefNext.Position.DistanceTo(oPos) < FzgNext_Tolerance Then
                            oBlRef = oBlRefNext
                            getFzgList = getFzgList & Hex(oBlRefNext.Handle.Value) & ";"
                            BrefFound = True
                            Exit For
                        End If
                    End If
                Next
                ' Without a match the Do loop would repeat the same search forever, so it stops
                ' here.
                If Not BrefFound Then Exit Do
            Loop
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Fahrzeuglistenerstellung", "TORTERIO.HMapSkNET.HMapSKFzg.getFzgList", ex)
            ' An error keeps only the start of the chain, dropping any blocks already linked.
            getFzgList = LeadingFzgHandle & ";"
        Finally
            'Nothing to do.
        End Try


        If getFzgList.Length > 0 Then
            ' A single Replace turns ";;;" into ";;", so it repeats until no doubled separator
            ' remains, e.g. "2A;;;3F;" becomes "2A;3F;".
            Do Until getFzgList.IndexOf(";;") < 0
                getFzgList = getFzgList.Replace(";;", ";")
            Loop
        End If

    End Function

    ''' <summary>
    ''' Looks at the top-level entities of the block's definition for an SK_FZ_PM reference whose ID
    ''' attribute equals PunktTypStr, ignoring case, and returns its position in world coordinates.
    ''' The first match wins; Point3d.Origin means no input, no match or an error.
    ''' </summary>
    Private Shared Function getFzgDetailPos(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef Fzg As BlockReference, ByVal PunktTypStr As String) As Point3d
        '********************************************************************************************************************************************************************
        getFzgDetailPos = Point3d.Origin

        ' Returns the origin when any input is missing.
        If IsNothing(TrAct) OrElse IsNothing(AcadDoc) OrElse IsNothing(Fzg) Then Return getFzgDetailPos

        'Aktuellen Fahrzeug-BlockDef-Name ermittlen
        Try
            Dim oBlockTable As BlockTableRecord = TORTERIOAcTools.getBlockDef(TrAct, Fzg)
            If Not IsNothing(oBlockTable) Then
                For Each mObjID As ObjectId In oBlockTable
                    Dim oObj As DBObject = TORTERIOAcTools.getObjectByObjectID(TrAct, mObjID)
                    ' Exact type test, so only plain BlockReference objects are looked at, not
                    ' derived types.
                    If oObj.GetType().Equals(GetType(BlockReference)) Then
                        Dim oBRF As BlockReference = oObj
                        If TORTERIOAcTools.getBlockName(TrAct, oBRF, True).ToUpper = PM_BlName Then
                            Dim AttRef As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct, oBRF.AttributeCollection, PM_ID)
                            If Not IsNothing(AttRef) Then
                                If AttRef.TextString.ToUpper = PunktTypStr.ToUpper Then
                                    ' The marker's position is in definition coordinates;
                                    ' BlockTransform applies the outer block's insertion point,
                                    ' rotation and scale.
                                    getFzgDetailPos = oBRF.Position.TransformBy(Fzg.BlockTransform)
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
            Else
                ' No block definition was found for the reference.
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Auswertung der Fzg-Details (2)", "TORTERIO.HMapSkNET.HMapSKFzg.getFzgDetailPos_AH")
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Auswertung der Fzg-Details", "TORTERIO.HMapSkNET.HMapSKFzg.getFzgDetailPos_AH", ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns every valid, non-erased INSERT in the drawing that isFzg accepts; an empty or
    ''' missing selection gives an empty collection.
    ''' </summary>
    Private Shared Function getFzgBlRefsInDwg(ByRef TrAct As Transaction, ByRef AcadDoc As Document) As DBObjectCollection
        '*************************************************************************************************************************
        getFzgBlRefsInDwg = New DBObjectCollection

        Dim oBlRefSSet As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT")

        If Not IsNothing(oBlRefSSet) AndAlso oBlRefSSet.Count > 0 Then
            For Each oSSObj As Autodesk.AutoCAD.EditorInput.SelectedObject In oBlRefSSet
                If oSSObj.ObjectId.IsValid AndAlso Not oSSObj.ObjectId.IsErased Then
                    ' Opened through the caller's transaction, so the objects stay valid only
                    ' while that transaction is open.
                    Dim oBRE As BlockReference = TORTERIOAcTools.getObjectByObjectID(TrAct, oSSObj.ObjectId)
                    If isFzg(TrAct, oBRE) Then
                        getFzgBlRefsInDwg.Add(oBRE)
                    End If
                    oBRE = Nothing
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' True only when both arguments are set, the reference has attributes, and one of them is
    ''' tagged FZGNR; the attribute's value is not checked.
    ''' </summary>
    Public Shared Function isFzg(ByRef TrAct As Transaction, ByRef BlRef As BlockReference) As Boolean
        '**************************************************************************************************

        isFzg = False
        If Not IsNothing(TrAct) AndAlso Not IsNothing(BlRef) Then
            If Not IsNothing(BlRef.AttributeCollection) AndAlso BlRef.AttributeCollection.Count > 0 Then
                If Not IsNothing(TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "FZGNR")) Then
                    isFzg = True
                End If
            End If
        End If

        Return isFzg
    End Function

    ''' <summary>
    ''' Explodes the reference and keeps each exploded curve whose upper-cased layer matches one
    ''' filter of the HMapSK_SichtFeldGrenzenLayerNameFilter setting. Exploded objects are not in
    ''' the database: unmatched ones are disposed here and matched ones go to the caller, who must
    ''' dispose them. Errors are reported and an empty or partial collection is returned.
    ''' </summary>
    Public Shared Function getSichtFeldGrenzen(ByRef TrAct As Transaction, ByRef BlRef As BlockReference) As DBObjectCollection
        '***************************************************************************************************************************
        Dim colSfg As New DBObjectCollection
        Dim oBlObjs As New DBObjectCollection

        'Sichtfenster-Layer sind als UserSettings abgelegt
        Try
            'Sichtfeldgrenzen finden: Pruefe JEDE 2D-Kurve im Fahrzueg-Block which first level
            ' - LayerName wildcard match (if * or ? in Filter strings)
            ' - Add to DBObjectCollection (if LayerName filter matching)
            BlRef.Explode(oBlObjs)
            ' Explode gives copies already placed by the reference's transform, so the curves are
            ' in world coordinates.
            If Not IsNothing(oBlObjs) AndAlso oBlObjs.Count > 0 Then
                'Konfig-Settings für SichtfeldgrenzenLayer aufbereiten (always uppercase)
                Dim SfgLayers() As String = My.Settings.HMapSK_SichtFeldGrenzenLayerNameFilter.ToUpper.Split(";"c)

                If Not SfgLayers Is Nothing AndAlso Not SfgLayers.GetUpperBound(0) < 0 Then
                    For Each oBlObj As Entity In oBlObjs
                        Dim IsSfg As Boolean = False
                        If TypeOf oBlObj Is Curve Then
                            Dim Lay As String = oBlObj.Layer.ToUpper
                            For Each Filter As String In SfgLayers
                                ' A filter holding "*" or "?" is applied with Like, any other
                                ' filter must equal the layer name exactly.
                                If Filter.IndexOfAny("*?".ToCharArray) >= 0 Then
                                    If Lay Like Filter Then IsSfg = True
                                Else
                                    If Lay = Filter Then IsSfg = True
                                End If
                                ' The first matching filter is enough.
                                If IsSfg Then Exit For
                            Next
                        End If
                        If IsSfg Then
                            colSfg.Add(oBlObj)
                        Else
                            ' Non-curves and unmatched curves are disposed because nothing else
                            ' refers to them.
                            oBlObj.Dispose()
                        End If
                    Next
                Else
                    'WarnMeldung wenn SfgLayers nicht vorhanden/nicht erkennbar
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Filtern der Sichtfeldgrenzen (LayerFilter)", "TORTERIO.HMapSkNET.HMapSKFzg.getSichtFeldGrenzen")
                    ' The exploded collection itself is disposed when no filter could be built.
                    If Not IsNothing(oBlObjs) Then oBlObjs.Dispose()
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Filtern der Sichtfeldgrenzen (BlockExplode)", "TORTERIO.HMapSkNET.HMapSKFzg.getSichtFeldGrenzen")
                If Not IsNothing(oBlObjs) Then oBlObjs.Dispose()
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Filtern der Sichtfeldgrenzen", "TORTERIO.HMapSkNET.HMapSKFzg.getSichtFeldGrenzen", ex)
            ' On an error every exploded object is disposed before the collection.
            If Not IsNothing(oBlObjs) Then
                If oBlObjs.Count > 0 Then
                    For Each oBLO As DBObject In oBlObjs
                        oBLO.Dispose()
                    Next
                End If
                oBlObjs.Dispose()
            End If
        End Try

        Return colSfg

    End Function

    ''' <summary>
    ''' Finds the smallest X of all hatch extents in the block definition and maps the point (that
    ''' X, 0, 0) through the reference's transform. The result lies on the block's local X axis at
    ''' the leftmost hatch edge; without any hatch, or with no reference, it is Point3d.Origin.
    ''' </summary>
    Public Shared Function getFrontPoint(ByRef BlRef As BlockReference) As Point3d
        '*****************************************************************************
        getFrontPoint = Point3d.Origin

        'Achtung derzeit wird einfacher MinX der GesamtHatchs des BlRef als Frontpunkt genommen, besser ist der Kontakt mit den SFG.

        If Not IsNothing(BlRef) Then
            ' A temporary reference at the origin of the same definition, never added to the
            ' database, so exploded extents come out in definition coordinates.
            Dim oTempBlRef As BlockReference = New BlockReference(Point3d.Origin, BlRef.BlockTableRecord)
            If Not IsNothing(oTempBlRef) Then
                Dim oObjs As DBObjectCollection = New DBObjectCollection
                ' MaxValue marks "no hatch seen yet" and is tested afterwards.
                Dim FrontX As Double = Double.MaxValue
                oTempBlRef.Explode(oObjs)
                If Not IsNothing(oObjs) AndAlso oObjs.Count > 0 Then
                    For Each acent As Entity In oObjs
                        If TypeOf acent Is Hatch Then
                            Dim orgExt As Extents3d = TORTERIOAcTools.getAcadOrigExtents3D(acent)
                            If orgExt.MinPoint.X < FrontX Then FrontX = orgExt.MinPoint.X
                        End If
                        ' Every exploded entity is disposed, hatch or not, since none is in the
                        ' database.
                        acent.Dispose()
                    Next
                End If
                If Not IsNothing(oObjs) Then oObjs.Dispose()
                oTempBlRef.Dispose()
                If FrontX < Double.MaxValue Then
                    ' With a leftmost hatch X of -2.5 and a reference at (10,5) rotated by 90°,
                    ' local (-2.5,0,0) maps to (10, 2.5).
                    getFrontPoint = New Point3d(FrontX, 0, 0).TransformBy(BlRef.BlockTransform)
                End If
            End If
        End If

        Return getFrontPoint

    End Function

    ''' <summary>
    ''' Same method as getFrontPoint but with the largest X of the hatch extents, giving the
    ''' opposite end on the local X axis.
    ''' </summary>
    Public Shared Function getRearPoint(ByRef BlRef As BlockReference) As Point3d
        '****************************************************************************
        getRearPoint = Point3d.Origin

        If Not IsNothing(BlRef) Then
            Dim oTempBlRef As BlockReference = New BlockReference(Point3d.Origin, BlRef.BlockTableRecord)
            If Not IsNothing(oTempBlRef) Then
                Dim oObjs As DBObjectCollection = New DBObjectCollection
                ' MinValue marks "no hatch seen yet"; the result stays the origin when it is
                ' unchanged.
                Dim RearX As Double = Double.MinValue
                oTempBlRef.Explode(oObjs)
                If Not IsNothing(oObjs) AndAlso oObjs.Count > 0 Then
                    For Each acent As Entity In oObjs
                        If TypeOf acent Is Hatch Then
                            Dim orgExt As Extents3d = TORTERIOAcTools.getAcadOrigExtents3D(acent)
                            If orgExt.MaxPoint.X > RearX Then RearX = orgExt.MaxPoint.X
                        End If
                        acent.Dispose()
                    Next
                End If
                If Not IsNothing(oObjs) Then oObjs.Dispose()
                oTempBlRef.Dispose()
                If RearX > Double.MinValue Then
                    ' Y and Z stay 0 in block space, so only the X extent of the hatches decides
                    ' the point.
                    getRearPoint = New Point3d(RearX, 0, 0).TransformBy(BlRef.BlockTransform)
                End If
            End If
        End If

        Return getRearPoint

    End Function

    ''' <summary>
    ''' Builds aTFzg from a ";"-separated handle list, one entry per block and two for a block whose
    ''' LP marker ID is exactly "LP". It writes the running numbers back into FZGNR, then fills the
    ''' point slots of every row, builds the tree view when it was empty at the start, and sets the
    ''' LP point. Fzg and FP are published in Finally, or emptied when a marker number is too high.
    ''' The return value is set per handle, so it reflects the last handle that either loaded or
    ''' failed.
    ''' </summary>
    Public Shared Function getFzgInfosToArrays(ByVal FzgList As String) As Boolean
        '*******************************************************************************

        getFzgInfosToArrays = False
        Dim oStopExit As Boolean = False
        ' Whether the tree was empty is decided once, before loading, so an existing tree is never
        ' rebuilt here.
        Dim oNewTreeViewNodes As Boolean = HMapSKProject.FzgTreeView.Nodes.Count = 0

        Dim AcDoc As Document = TORTERIOAcConn.AcadDocument_Current
        Dim acDoc_Lock As DocumentLock = Nothing        '26.08.2014
        Dim TrAct As Transaction = Nothing

        ' A lock and own transaction are opened only when none is active; otherwise the caller's
        ' top transaction is reused and left open.
        Try
            'Start Transaction 
            If AcDoc.Database.TransactionManager.NumberOfActiveTransactions = 0 Then
                acDoc_Lock = AcDoc.LockDocument      '26.08.2014
                TrAct = AppGlobal.TransAction_Create(AcDoc.Database)
            Else
                ' The top transaction belongs to the caller, so Finally does not close it.
                TrAct = AcDoc.Database.TransactionManager.TopTransaction
            End If

            'Globale Propertie-Arrays re-dim
            aTFzg_c = -1                'Referenz auf letzten Index in aTFzg()
            ' Emptied before loading so no entries of an earlier chain survive.
            ReDim aTFzg(-1)
            ReDim aTFzgPkt(-1, -1)
            LPCount = 0

            ' The list's trailing ";" gives an empty last token, which the Trim check skips.
            Dim FzgLstArr() As String = FzgList.Split(";"c)
            ' Counts only blocks with an LP* marker; it is the index passed to
            ' HMapSKLoad.setLwMax.
            Dim FzgLstArrIdx As Integer = 0
            For Each oHdl As String In FzgLstArr
                If oHdl.Trim.Length > 0 Then
                    Dim oBlRef As BlockReference = Nothing
                    Try
                        ' A handle that resolves to Nothing is skipped without changing the result
                        ' or the counters.
                        oBlRef = TORTERIOAcTools.getObjectByHandle(TrAct, AcDoc.Database, oHdl.Trim)
                        If Not IsNothing(oBlRef) Then
                            aTFzg_c += 1
                            ' For the first block aTFzg_c becomes 0, the upper bound 1, and the
                            ' entry is written at index 1.
                            ReDim Preserve aTFzg(aTFzg_c + aTFzg_sc)
                            aTFzg(aTFzg_c + 1).Nr = aTFzg_c + 1 '(20.02) neu aTFzg_c + 1                  'Achtung Index 1 .. n weil 0 bedeutet keinen Fahrzeug Spurverlauf etc.
                            ' The block's FZGNR attribute is overwritten with the new running
                            ' number.
                            TORTERIOAcTools.BlockRefSetAttValue(TrAct, oBlRef.AttributeCollection, "FZGNR", aTFzg(aTFzg_c + 1).Nr.ToString)
                            aTFzg(aTFzg_c + 1).Bez = TORTERIOAcTools.BlockRefGetAttValue(TrAct, oBlRef.AttributeCollection, "FZGBEZ")
                            aTFzg(aTFzg_c + 1).BlName = TORTERIOAcTools.getBlockName(TrAct, oBlRef, False)
                            ' DrawOrder lags Nr by one, e.g. Nr 3 gets DrawOrder 2.
                            aTFzg(aTFzg_c + 1).DrawOrder = aTFzg_c
                            aTFzg(aTFzg_c + 1).AcadHandle = Hex(oBlRef.Handle.Value)
                            'Alle PlaMerkmale indeß Fzg-SubBlockRef einlesen und Werte ermitteln
                            Dim oFzgPMs() As PM = getFzgPMs(TrAct, AcDoc, oBlRef)
                            ' The same array object is stored; later changes to oFzgPMs show up in
                            ' this entry.
                            aTFzg(aTFzg_c + 1).PMs = oFzgPMs
                            'Lenkpunkt aus PM einlesen (Achtung: Lenkpunkt Layer so wie Lenkdeichsellayer) und in die aTFzgPkt(x,0) geladen (wenn nur ein Lenkpunkt dann ist max=min) 
                            Dim FndLp As Boolean = False
                            ' The "*" makes getFzgPMbyID use Like, so "LP", "LP1" or "LP2" all
                            ' match; the first such marker in definition order is used.
                            Dim oLpNr As Integer = getFzgPMbyID(oFzgPMs, "LP*")
                            If Not oLpNr < 0 Then
                                Dim oLp As PM = oFzgPMs(oLpNr)
                                aTFzg(aTFzg_c + 1).Dl = oLp.X
                                ' LwMax and LzMax come from BEZ: "<" is removed before reading
                                ' part 0 of the "/"-split text, ">" before reading part 1, and ","
                                ' becomes "." because Val reads only a dot as decimal separator
                                ' and gives 0 for text not starting with a number.
                                aTFzg(aTFzg_c + 1).Lw = "RE"
                                'LpMax in Klammer LpMin/LpMax
                                aTFzg(aTFzg_c + 1).LwMax = Val(TORTERIOString.TORTERIO_StringPart(oLp.Bez.Replace("<", ""), 0, "/").Replace(",", "."))      'lenkwinkelMax
                                'LzMax in Klammer LzMin/LzMax
                                aTFzg(aTFzg_c + 1).LzMax = Val(TORTERIOString.TORTERIO_StringPart(oLp.Bez.Replace(">", ""), 1, "/").Replace(",", "."))      'lenkzeitMax
                                ' The number written is that of the entry after this one (aTFzg_c
                                ' + 2).
                                aTFzg(aTFzg_c + 1).DRi = "FZ" & (aTFzg_c + 1 + 1).ToString              '1.12.2019 neu (statt "RE")
                                'Lenkwinkel in globale Group-Array stellen
                                Call HMapSKLoad.setLwMax(FzgLstArrIdx, aTFzg(aTFzg_c + 1).LwMax / 180 * PI)
                                ' Just before, LwMax was passed in radians, e.g. 30 degrees
                                ' becomes 30 / 180 × PI ≈ 0.5236.
                                FzgLstArrIdx += 1
                                FndLp = True
                                ' Only the exact ID "LP" adds a second entry for the same block,
                                ' copying Bez, BlName, handle and PMs; its Dl, Lw, LwMax, LzMax
                                ' and DRi start at defaults until the AP step below fills them.
                                If oLp.ID = "LP" Then
                                    aTFzg_c += 1
                                    ReDim Preserve aTFzg(aTFzg_c + aTFzg_sc)
                                    aTFzg(aTFzg_c + 1).Nr = aTFzg_c + 1 '(20.02) neu aTFzg_c + 1                  'Achtung Index 1 .. n weil 0 bedeutet keinen Fahrzeug Spurverlauf etc.
                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, oBlRef.AttributeCollection, "FZGNR", aTFzg(aTFzg_c + 1).Nr.ToString)
                                    aTFzg(aTFzg_c + 1).Bez = aTFzg(aTFzg_c).Bez
                                    aTFzg(aTFzg_c + 1).BlName = aTFzg(aTFzg_c).BlName
                                    aTFzg(aTFzg_c + 1).DrawOrder = aTFzg_c
                                    aTFzg(aTFzg_c + 1).AcadHandle = Hex(oBlRef.Handle.Value)
                                    aTFzg(aTFzg_c + 1).PMs = oFzgPMs
                                End If
                                ' Counted once per block, even when two entries were made.
                                LPCount += 1
                            End If
                            'Aufsatzpunkt bestimmen
                            Dim oAP As Integer = getFzgPMbyID(oFzgPMs, "AP")
                            ' An AP marker (exact ID) overwrites Dl, Lw, LwMax, LzMax and DRi of
                            ' the last entry: the second entry for an exact "LP" block, otherwise
                            ' the values just taken from the LP* marker.
                            If Not oAP < 0 Then
                                Dim oAPPM As PM = oFzgPMs(oAP)
                                aTFzg(aTFzg_c + 1).Dl = oAPPM.X
                                aTFzg(aTFzg_c + 1).Lw = oAPPM.Bez.Replace("<", "").Replace(">", "").Trim
                                aTFzg(aTFzg_c + 1).LwMax = 0.0
                                aTFzg(aTFzg_c + 1).LzMax = 0.0
                                ' Entries set from an AP marker carry no limits, so LwMax and
                                ' LzMax are 0.
                                aTFzg(aTFzg_c + 1).DRi = "RE"
                            End If

                            '23.03.2014 "ZugFzg-Deichsellänge ist unpassend"  (LP)-1 201-101 / LPMin-LPMax
                            If FndLp Then
                                ' The swap needs an AP marker, an AP X smaller than the LP X, and
                                ' the last two entries coming from the same block. Example: LP X =
                                ' 4 and AP X = 2.5 puts the AP entry first with Dl 2.5 and the LP
                                ' entry second with Dl 1. Nr and DrawOrder are then set to match
                                ' the new positions.
                                If Not oAP < 0 AndAlso aTFzg(aTFzg_c + 1).Dl < aTFzg(1 + aTFzg_c - 1).Dl AndAlso aTFzg(aTFzg_c + 1).AcadHandle = aTFzg(1 + aTFzg_c - 1).AcadHandle Then
                                    'Tausch der Lenkpunkt-Reihenfolge (Indizes nur Ending-belegt) 
                                    Dim oMerker As TFzg = aTFzg(aTFzg_c)
                                    aTFzg(aTFzg_c + 1 - 1) = aTFzg(aTFzg_c + 1)
                                    aTFzg(aTFzg_c + 1) = oMerker
                                    aTFzg(aTFzg_c + 1 - 1).Nr = aTFzg_c
                                    aTFzg(aTFzg_c + 1).Nr = aTFzg_c + 1
                                    aTFzg(aTFzg_c + 1 - 1).DrawOrder = aTFzg_c
                                    aTFzg(aTFzg_c + 1).DrawOrder = aTFzg_c + 1
                                    'LP2 nicht beeinflussbar
                                    aTFzg(aTFzg_c + 1).Dl = 1
                                    ' After the swap the second entry's DRi names the first
                                    ' entry's number.
                                    aTFzg(aTFzg_c + 1).DRi = "FZ" & aTFzg_c.ToString        '2.12.2019 neu statt "RE"
                                Else
                                    ' Without a swap a zero Dl on the entry before the last
                                    ' becomes 1, so drawFzgSingle does not fall back to the point
                                    ' distance.
                                    If aTFzg(aTFzg_c + 1 - 1).Dl = 0 Then
                                        aTFzg(aTFzg_c + 1 - 1).Dl = 1       '2.12.2019 neu: Deichsel-Liegen statt DrehKreis
                                    End If
                                End If

                                'LP-Merker
                                TORTERIOAcTools.BlockRefSetAttValue(TrAct, oBlRef.AttributeCollection, "FZGNR", (aTFzg_c + 1).ToString)
                            End If
                            ' Set per loaded block; a later failing handle turns it back to False.
                            getFzgInfosToArrays = True
                        End If
                    Catch ex As Exception
                        ' oBlRef can still be Nothing when the handle lookup itself threw.
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Fahrzeugdetails (Block: '" & TORTERIOAcTools.getBlockName(TrAct, oBlRef, False) & "')", "TORTERIO.HMapSkNET.HMapSKFzg.getFzgInfosToArrays", ex)
                        getFzgInfosToArrays = False
                    End Try
                End If
            Next

            '--------------------------------------------
            'Extrahieren der Fahrzeug-Punkt-Informationen
            aTFzgPkt_max = 0
            ' Rows match the aTFzg indices, slots run 0..150 as FpMax expects; the ReDim clears
            ' every slot of an earlier load.
            ReDim aTFzgPkt(aTFzg_c + aTFzg_sc, 150)
            ' Row 0 is never filled, because entries start at 1.
            For FzgNr As Integer = 1 To aTFzg.GetUpperBound(0)
                Dim oFzgPMs() As PM = aTFzg(FzgNr).PMs
                'Zunächst Aufsatzpunkt in aTFzgPkt(x,1) eintragen
                Dim oAP As Integer = getFzgPMbyID(oFzgPMs, Fzg_SubBlockTypeStr_AH)
                ' The AH marker goes into slot 1, which getFirstPosition uses for each row's XS/YS
                ' at track index 0.
                If Not oAP < 0 Then
                    Dim oAPPM As PM = oFzgPMs(oAP)
                    ' Row 1 always gets Lvv 1 here, whatever the marker's X.
                    If FzgNr = 1 Then aTFzgPkt(FzgNr, 1).Lvv = 1 Else aTFzgPkt(FzgNr, 1).Lvv = oAPPM.X
                    aTFzgPkt(FzgNr, 1).Br = oAPPM.Y
                    aTFzgPkt(FzgNr, 1).Bez = oAPPM.Bez
                    aTFzgPkt(FzgNr, 1).Typ = oAPPM.ID
                End If
                ' BP slots are filled only from row 2 on, so the draw loops, which handle only BP
                ' slots, insert nothing for row 1.
                If FzgNr > 1 Then       'Lenkpunktkorrektur soll nur für die Folgefahrzeuge gemacht werden (FzgNr = 0 ist die ZMaschine und FzgNr = 1 ist das Lenkpunkt-Fzg)
                    ' Slot 100 is a fixed "BP" entry with zero offsets, so each row from 2 on gets
                    ' its BlName block at its XG/YG point rotated by Ri.
                    aTFzgPkt_c = 100         'NextBasic: aTFzgPkt_c = aTFzgPkt_c + 100
                    aTFzgPkt(FzgNr, aTFzgPkt_c).Typ = "BP"
                    aTFzgPkt(FzgNr, aTFzgPkt_c).Bez = "BPK"         '22.07.2014 neu durch Änderung: Key und Value vertauscht, weil Value kann mehrfach vorhanden sein, Key nicht. HMap.SK: Filter IISBez -> BezLang (ASC-Bez)
                    aTFzgPkt(FzgNr, aTFzgPkt_c).Br = 0
                    aTFzgPkt(FzgNr, aTFzgPkt_c).Lvv = 0
                    ' Markers whose trimmed, upper-cased ID starts with "BP" fill slots 101, 102 …
                    ' in definition order, and aTFzgPkt_max records the highest slot used.
                    For PNr As Integer = oFzgPMs.GetLowerBound(0) To oFzgPMs.GetUpperBound(0)
                        If Left(UCase(Trim(oFzgPMs(PNr).ID)), 2) = "BP" Then
                            aTFzgPkt_c = aTFzgPkt_c + 1
                            If aTFzgPkt_max < aTFzgPkt_c Then aTFzgPkt_max = aTFzgPkt_c
                            ' The full upper-cased ID is kept, so a third character "-" later
                            ' selects the special drawing rule.
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Typ = UCase(Trim(oFzgPMs(PNr).ID))
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Bez = UCase(Trim(oFzgPMs(PNr).Bez))       '22.07.2014 neu durch Änderung: Key und Value vertauscht, weil Value kann mehrfach vorhanden sein, Key nicht. HMap.SK: Filter IISBez -> BezLang (ASC-Bez)
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Br = oFzgPMs(PNr).Y
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Lvv = oFzgPMs(PNr).X
                        End If
                    Next
                End If

                'Extrahieren BP und andere Fzg-Informationen
                Dim FzgTreeNodeAct As TreeNode = Nothing        '22.10.2014 neu: für TreeView aufbauen nur wenn TV empty am Start
                ' Numbered markers and tree nodes are handled only from row 2 on.
                If FzgNr > 1 Then
                    aTFzgPkt_c = 1        'Beginn Absetzpunkte ab aTFzgPkt_c = 1 weil Nr = 0 ist Lenkpunktdaten und ab Nr 1 und Folgende die Zugfahrzeug-Detail-Punkte
                    'TreeView vollständig newstart
                    If oNewTreeViewNodes Then       '22.10.2014 neu: für TV aufbauen 
                        If FzgNr > 1 Then
                            ' One parent node per row, labelled with Bez and tagged with the row
                            ' number.
                            FzgTreeNodeAct = HMapSKProject.FzgTreeView.Nodes.Add(aTFzg(FzgNr).Bez)
                            FzgTreeNodeAct.Tag = FzgNr.ToString
                        Else
                            FzgTreeNodeAct = Nothing
                        End If
                    End If

                    ' Starts at 1 to skip the placeholder at index 0.
                    For BpNr As Integer = 1 To oFzgPMs.GetUpperBound(0)
                        Dim PmID As String = Trim(oFzgPMs(BpNr).ID)
                        ' Only markers whose ID is numeric become numbered detail points.
                        If IsNumeric(PmID) Then
                            ' The slot is the ID plus 1, e.g. ID "5" goes to slot 6 and ID "0" to
                            ' slot 1.
                            aTFzgPkt_c = 1 + CInt(Trim(oFzgPMs(BpNr).ID))                 's/BPValue shift needed (refer ASC-Daten-Import)
                            If aTFzgPkt_c > 99 Then
                                ' An ID of 99 or more gives slot 100 or more and stops the whole
                                ' load; Finally then empties Fzg and FP.
                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Zu hohe Karosseriepunktnummer (>89)", "TORTERIO.HMapSkNET.HMapSKFzg.getFzgInfosToArrays")
                                oStopExit = True
                                Exit For
                            End If
                            ' The type is the upper-cased text after the last "_" of the marker's
                            ' layer, e.g. "FZ_PKT_RAD" gives "RAD"; a layer without "_" is taken
                            ' whole, since InStrRev returns 0.
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Typ = UCase(Trim(Mid(oFzgPMs(BpNr).Layer, InStrRev(oFzgPMs(BpNr).Layer, "_") + 1)))       '22.07.2014 neu durch Änderung: Key undValue vertauscht, LayerNamen anstatt BezLang key
                            ' The upper-cased BEZ becomes the tree node label below.
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Bez = UCase(Trim(oFzgPMs(BpNr).Bez))       'Aenderung 2.5.2014 (vorher oFzgPMs(BpNr).ID)
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Br = oFzgPMs(BpNr).Y
                            aTFzgPkt(FzgNr, aTFzgPkt_c).Lvv = oFzgPMs(BpNr).X
                            'Achtung: oFzgPMs(BpNr).ID  löschen weil ID vorerst nur als Index einzig im Array aTFzgPkt(x,0) gefuehrt wird.
                            oFzgPMs(BpNr).ID = ""
                            ' The ID was just cleared in the PMs array shared with the entry, so
                            ' these markers no longer count as numeric if read again.
                            If oNewTreeViewNodes Then       '22.10.2014 neu: TV Objekte der TV einfügen
                                ' Node tags take the form "row,slot", e.g. "3,6".
                                Dim FzgPktTreeNode As TreeNode = FzgTreeNodeAct.Nodes.Add(aTFzgPkt(FzgNr, aTFzgPkt_c).Bez)
                                FzgPktTreeNode.Tag = FzgNr.ToString & "," & aTFzgPkt_c.ToString
                                'check TypeInSet
                                If Not HMapSKProject.SharedInstance.TreeViewFzgPktList.IndexOf(";" & FzgPktTreeNode.Tag.ToString & ";") < 0 Then
                                    FzgPktTreeNode.Checked = True
                                    FzgPktTreeNode.EnsureVisible()
                                End If
                                'evtl. Parents.Nodes updaten
                                Dim oAllNodesAreChecked As Boolean = True
                                ' Checked again after each child is added, so the parent is marked
                                ' once all children so far are checked.
                                For Each CNode As TreeNode In FzgTreeNodeAct.Nodes
                                    If Not CNode.Checked Then
                                        oAllNodesAreChecked = False
                                        Exit For
                                    End If
                                Next
                                If oAllNodesAreChecked Then
                                    FzgTreeNodeAct.Checked = True        '(Signal für alle FzgPkte enthalten)
                                End If
                            End If
                        End If
                    Next
                End If
                ' A too-high marker number ends processing of all remaining rows.
                If oStopExit Then Exit For
            Next

            'TV update FzgList
            If oNewTreeViewNodes Then       '22.10.2014 neu: für TV Aufbauen 
                ' The list is rebuilt from the new tree so its tags match the new row and slot
                ' numbers.
                HMapSKProject.SharedInstance.TreeViewFzgPktList = HMapSKLoad.HMapSKMainUI.recalcFzgPktList()
            End If

            'Lenkpunkt und Zugpkt Kontrolle
            'ZugPkt auf Lenkpunkt setzen (anstatt Default FzgNr=1)
            Dim oFzgNr As Integer = HMapSKProject.SharedInstance.ZugPktFzgNr
            ' The LP point goes into slot 0 of the project's chosen row when that row exists (1 up
            ' to the last row), with the project's length and width.
            If oFzgNr >= aTFzg.GetLowerBound(0) + 1 AndAlso oFzgNr <= aTFzg.GetUpperBound(0) Then
                aTFzgPkt(oFzgNr, 0).Lvv = HMapSKProject.SharedInstance.ZugPktLaenge
                aTFzgPkt(oFzgNr, 0).Br = HMapSKProject.SharedInstance.ZugPktBreite
                aTFzgPkt(oFzgNr, 0).Typ = "LP"
                LpFzg = oFzgNr
                LpNr = 0
            Else
                ' Otherwise row 1 gets an LP point one unit along its direction with no side
                ' offset.
                aTFzgPkt(1, 0).Lvv = 1
                aTFzgPkt(1, 0).Br = 0
                aTFzgPkt(1, 0).Typ = "LP"
                LpFzg = 1
                LpNr = 0
            End If


        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Fahrzeugdatenimport", "TORTERIO.HMapSkNET.HMapSKFzg.getFzgInfosToArrays", ex)
            getFzgInfosToArrays = False
        Finally
            ' Only the transaction opened by this call is closed, and its lock released.
            If Not acDoc_Lock Is Nothing Then
                Call AppGlobal.TransAction_Close(TrAct, False)
                acDoc_Lock.Dispose()
                acDoc_Lock = Nothing
            End If

            ' Plain array assignment, so Fzg and aTFzg, and FP and aTFzgPkt, afterwards name the
            ' same arrays.
            If Not oStopExit Then
                Fzg = aTFzg
                FP = aTFzgPkt
            Else
                'Cancel Command and clean arais
                aTFzg_c = -1                'Referenz auf letzten Index in aTFzg()
                ReDim Fzg(-1)
                ReDim FP(-1, -1)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Collects every top-level SK_FZ_PM reference of the block's definition, in definition order,
    ''' with layer, local position and ID and BEZ values. Index 0 of the result is always an empty
    ''' placeholder, so real markers sit at 1..count. Missing input gives just the placeholder; on
    ''' an error the markers read so far are kept.
    ''' </summary>
    Private Shared Function getFzgPMs(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef Fzg As BlockReference) As PM()
        '***********************************************************************************************************************

        Dim PMCount As Integer = 0
        ' Starts with one element so the result is never Nothing.
        ReDim getFzgPMs(PMCount)

        'Aktuellen Fahrzeug-BlockDef-Name ermittlen
        If Not IsNothing(TrAct) AndAlso Not IsNothing(AcadDoc) AndAlso Not IsNothing(Fzg) Then
            Try
                Dim oBlockTable As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(TrAct, Fzg)
                If Not IsNothing(oBlockTable) Then
                    For Each mObjID As ObjectId In oBlockTable
                        Dim oObj As DBObject = TORTERIOAcTools.getObjectByObjectID(TrAct, mObjID)
                        ' Exact type test; nested markers deeper than the first level are not
                        ' looked at.
                        If oObj.GetType().Equals(GetType(BlockReference)) Then
                            Dim oBRF As BlockReference = oObj
                            If TORTERIOAcTools.getBlockName(TrAct, oBRF, True).ToUpper = PM_BlName Then
                                PMCount += 1
                                ' The array grows by one for each marker found.
                                ReDim Preserve getFzgPMs(PMCount)
                                getFzgPMs(PMCount).Layer = oBRF.Layer
                                ' Positions are not transformed by the outer insertion, so they
                                ' stay offsets inside the block.
                                getFzgPMs(PMCount).X = oBRF.Position.X
                                getFzgPMs(PMCount).Y = oBRF.Position.Y
                                getFzgPMs(PMCount).Z = oBRF.Position.Z
                                getFzgPMs(PMCount).ID = TORTERIOAcTools.BlockRefGetAttValue(TrAct, oBRF.AttributeCollection, PM_ID)
                                getFzgPMs(PMCount).Bez = TORTERIOAcTools.BlockRefGetAttValue(TrAct, oBRF.AttributeCollection, PM_Bez)
                            End If
                        End If
                    Next
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Auswertung der Fzg-Details (2)", "TORTERIO.HMapSkNET.HMapSKFzg.getFzgDetailPoints")
                End If

            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Auswertung der Fzg-Details", "TORTERIO.HMapSkNET.HMapSKFzg.getFzgDetailPoints", ex)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Returns the index of the first PM whose ID matches, or -1. A pattern with "*" after its
    ''' first character is matched with Like, e.g. "LP*"; any other string, including one starting
    ''' with "*", must be equal, e.g. "AP".
    ''' </summary>
    Private Shared Function getFzgPMbyID(ByRef PMs() As PM, ByVal IDStr As String) As Integer
        '****************************************************************************************
        getFzgPMbyID = -1
        Dim PMCount As Integer = -1
        For Each oPM As PM In PMs
            PMCount += 1
            ' IndexOf > 0 rather than >= 0, so a "*" in first place is compared literally.
            If IDStr.IndexOf("*"c) > 0 Then
                If oPM.ID Like IDStr Then
                    getFzgPMbyID = PMCount
                    Exit For
                End If
            Else
                If oPM.ID = IDStr Then
                    getFzgPMbyID = PMCount
                    Exit For
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Places every row along HMapSKSpur.Spur: FzSp is sized, track index 0 is laid out by
    ''' getFirstPosition, and each later index up to the second-to-last is filled by
    ''' getAllPktForSpNr. Returns the last index of Spur, or -1 when no data is loaded or Spur has
    ''' fewer than two points.
    ''' </summary>
    Public Shared Function calcFzgOnTrack() As Integer
        '********************************************************
        'Ermittlung der Daten (Fahrzeug/LenkPunkt-Position) für jede Spur
        calcFzgOnTrack = -1

        'Spur bereits geprüft?
        If IsNothing(Fzg) OrElse Fzg.GetUpperBound(0) < 0 OrElse IsNothing(FP) OrElse FP.GetUpperBound(0) < 0 Then Exit Function

        ' At least two track points are needed, since getFirstPosition takes its direction from
        ' Spur(0) to Spur(1).
        If Not IsNothing(HMapSKSpur.Spur) AndAlso HMapSKSpur.Spur.GetUpperBound(0) > 0 Then
            'Spurpunkte und (Berechnung) Fahrzeugpunkte initialisieren
            ReDim FzSp(Fzg.GetUpperBound(0), HMapSKSpur.Spur.GetUpperBound(0))

            ' Called before the placement of index 0, so it acts on the freshly sized array.
            Call HMapSKSpur.setLWxInfoToArray(FzSp, True)
            getFirstPosition(HMapSKSpur.Spur)

            Dim SpNr As Integer = 0
            ' The last track index is left out; only indices up to upper - 1 are filled here.
            For SpNr = 1 To HMapSKSpur.Spur.GetUpperBound(0) - 1             '- 1 weil in HMapSKSpur.Spur (0 bis GetUpperBound(0)-1 Länge haben nur die Spurobjekte)
                For FzNr As Integer = 1 To Fzg.GetUpperBound(0)
                    Call getAllPktForSpNr(HMapSKSpur.Spur, SpNr)
                Next

                ' Progress every 100 indices; the carriage return and 79 spaces overwrite the
                ' previous text on the command line.
                If SpNr Mod 100 = 0 Then _
                    TORTERIOAcConn.AcSendMessage(vbCr & Space(79) & vbCr & "Berechne SpurPkt: " & SpNr.ToString)
            Next
            ' After the loop SpNr is one past its last value, which equals Spur's upper bound.
            TORTERIOAcConn.AcSendMessage(vbCr & Space(79) & vbCr & "Berechne SpurPkt: " & SpNr.ToString)

            ' This is an index, not a count: a track of 201 points returns 200.
            calcFzgOnTrack = HMapSKSpur.Spur.GetUpperBound(0)       'Info: gibt den letzten Punkt im Array (und nicht die Anzahl der Punkte im Array an) 
            TORTERIOAcConn.AcSendMessage(" ........ abgeschlossen", True)
            TORTERIOAcConn.AcSendCommandPrompt()
        End If

    End Function

    ''' <summary>
    ''' Lays out every row at track index 0 in a straight line along the first track segment. The LP
    ''' point comes from Spur(0) offset by FP(LpFzg, LpNr), facing opposite to the direction from
    ''' Spur(0) to Spur(1). Rows after LpFzg start at the previous row's XS/YS and rows before it
    ''' end at the next row's XG/YG, all with the same direction, with slot 1 giving the length
    ''' between start and end.
    ''' </summary>
    Private Shared Sub getFirstPosition(ByRef Spur As HMapSKSpur.TSpPkt())
        '**************************************************************
        'Position einen definierten Startpunkt ermitteln

        Dim PLast(2) As Double      'spur(spnr - 1)
        Dim PAct(2) As Double       'spur(spnr)
        Dim PAct_lp(2) As Double    'Ermittlung lp auf Spur(spnr)
        Dim PAct_lp_GL(2) As Double 'Ermittlung lp auf Spur(spnr) rotiert in GL

        ' Z stays 0, so the placement is planar.
        PLast(0) = Spur(0).X
        PLast(1) = Spur(0).Y
        PLast(2) = 0

        PAct(0) = Spur(1).X
        PAct(1) = Spur(1).Y
        PAct(2) = 0

        'LP als Hauptfahrzeug verschieben und dann drehen
        Dim FzgDrehWinkel As Double = TORTERIOAcTools.getAngle(PLast, PAct)

        ' First the length offset along the segment direction.
        PAct_lp = TORTERIOAcTools.getPolarPoint(PLast, FP(LpFzg, LpNr).Lvv, FzgDrehWinkel)
        PLast(0) = PAct_lp(0)
        PLast(1) = PAct_lp(1)
        PLast(2) = PAct_lp(2)
        ' Then the side offset at direction + PI/2, so a positive Br lies to the left of the
        ' track.
        PAct_lp = TORTERIOAcTools.getPolarPoint(PLast, FP(LpFzg, LpNr).Br, FzgDrehWinkel + PI / 2)

        'Lenkpunkt-Fahrzeug ermitteln
        FzSp(LpFzg, 0).XG = PAct_lp(0)          'Ist lp-Position
        FzSp(LpFzg, 0).YG = PAct_lp(1)
        ' Reversed by PI and wrapped, so the LP row points back along the track.
        FzSp(LpFzg, 0).Ri = getAngleKorr(FzgDrehWinkel + PI)   'Lenkpunkt zeigt immer in -Fahrtrichtung der Zugmaschine
        ' Zero angles at index 0 give later track indices a defined starting value.
        FzSp(LpFzg, 0).Lw = 0       'Nullsetzen Lenkwinkel wichtig!!
        ' XS/YS is slot 1 (the AH point) offset from XG/YG along Ri.
        PAct_lp_GL = getFahrzeugpunkt(LpFzg, 1, 0)
        FzSp(LpFzg, 0).XS = PAct_lp_GL(0)          'Ist lp-Position
        FzSp(LpFzg, 0).YS = PAct_lp_GL(1)

        'Fahrzeuge ab Nachläuger Anhängekupplung zur Deichsel zeigen
        For FzNr As Integer = LpFzg + 1 To Fzg.GetUpperBound(0)
            'XG und YG entsprechen den XS und YS vom VorgängerFzg
            FzSp(FzNr, 0).XG = FzSp(FzNr - 1, 0).XS
            FzSp(FzNr, 0).YG = FzSp(FzNr - 1, 0).YS
            ' The angle is already wrapped, so each following row copies the direction of the one
            ' before it.
            FzSp(FzNr, 0).Ri = getAngleKorr(FzSp(FzNr - 1, 0).Ri)   'Zugfahrzeug zeigt in Drehrichtung der Lenkpunktfahrzeug (+PI nicht)
            FzSp(FzNr, 0).Lw = 0       'Nullsetzen Lenkwinkel wichtig!!
            FzSp(FzNr, 0).Weg = 0      'Nullsetzen Laenge wichtig!!
            PAct_lp_GL = getFahrzeugpunkt(FzNr, 1, 0)           '1 = Länge, 0 = Spur0
            FzSp(FzNr, 0).XS = PAct_lp_GL(0)          'Ist lp-Position
            FzSp(FzNr, 0).YS = PAct_lp_GL(1)
        Next

        'Fahrzeuge im Rücklauf parametrieren
        For FzNr As Integer = LpFzg - 1 To 1 Step -1
            ' Walking back from LpFzg, each row ends where the next row starts.
            FzSp(FzNr, 0).XS = FzSp(FzNr + 1, 0).XG
            FzSp(FzNr, 0).YS = FzSp(FzNr + 1, 0).YG
            FzSp(FzNr, 0).Ri = getAngleKorr(FzSp(FzNr + 1, 0).Ri)   'Zugfahrzeug zeigt in Drehrichtung der Lenkpunktfahrzeug (+PI nicht)
            FzSp(FzNr, 0).Lw = 0       'Nullsetzen Lenkwinkel wichtig!!
            ' getFahrzeugpunktVonXS subtracts slot 1's offsets from XS/YS to find XG/YG.
            PAct_lp_GL = getFahrzeugpunktVonXS(FzNr, 1, 0)           '1 = Länge, 0 = Spur0
            FzSp(FzNr, 0).XG = PAct_lp_GL(0)          'Ist lp-Position
            FzSp(FzNr, 0).YG = PAct_lp_GL(1)
        Next

    End Sub

    ''' <summary>
    ''' Wraps an angle into [-PI, PI] by whole turns, e.g. 4 becomes 4 - 2PI ≈ -2.283 and 7 becomes
    ''' ≈ 0.717; exactly PI and -PI stay unchanged.
    ''' </summary>
    Private Shared Function getAngleKorr(ByVal w As Double) As Double
        '**********************************************************
        getAngleKorr = w
        While getAngleKorr > PI
            getAngleKorr = getAngleKorr - 2 * PI
        End While
        While getAngleKorr < -1 * PI
            getAngleKorr = getAngleKorr + 2 * PI
        End While

    End Function

    ''' <summary>
    ''' Returns the world point of slot FpNr of row FzgNr at track index SpNr: from XG/YG it moves
    ''' Lvv along Ri and then Br along Ri + PI/2. The returned array has three elements and Z is
    ''' never set.
    ''' </summary>
    Public Shared Function getFahrzeugpunkt(ByVal FzgNr As Integer, ByVal FpNr As Integer, ByVal SpNr As Integer) As Double()
        '*********************************************************************************************************************
        'Ausgehend vom Fahrzeug, den Fahrzeug-Punkt berechnen (in Global Coords) und zurückgeben

        Dim FP_Local(2) As Double
        Dim FP_Global(2) As Double

        'Ausgangslos in Pktlist (Global Coords)
        FP_Global(0) = FzSp(FzgNr, SpNr).XG
        FP_Global(1) = FzSp(FzgNr, SpNr).YG

        ' The Lvv step comes first so the Br step starts from its end point.
        FP_Local = TORTERIOAcTools.getPolarPoint(FP_Global, FP(FzgNr, FpNr).Lvv, FzSp(FzgNr, SpNr).Ri)
        FP_Local = TORTERIOAcTools.getPolarPoint(FP_Local, FP(FzgNr, FpNr).Br, FzSp(FzgNr, SpNr).Ri + PI / 2)

        Return FP_Local

    End Function

    ''' <summary>
    ''' Inverse of getFahrzeugpunkt: starting at XS/YS it subtracts Lvv along Ri and Br along Ri +
    ''' PI/2, so applying both with the same slot and Ri returns the start point.
    ''' </summary>
    Private Shared Function getFahrzeugpunktVonXS(ByVal FzgNr As Integer, ByVal FpNr As Integer, ByVal SpNr As Integer) As Double()
        '***********************************************************************************************************************
        'Ausgehend von uns Fahrzeug, den Fahrzeug-Punkt berechnen (in Global Coords) und zurückgeben

        Dim FP_Local(2) As Double
        Dim FP_Global(2) As Double

        'Ausgangslos in Pktlist (Global Coords)
        FP_Global(0) = FzSp(FzgNr, SpNr).XS
        FP_Global(1) = FzSp(FzgNr, SpNr).YS

        FP_Local = TORTERIOAcTools.getPolarPoint(FP_Global, -1 * FP(FzgNr, FpNr).Lvv, FzSp(FzgNr, SpNr).Ri)
        FP_Local = TORTERIOAcTools.getPolarPoint(FP_Local, -1 * FP(FzgNr, FpNr).Br, FzSp(FzgNr, SpNr).Ri + PI / 2)

        Return FP_Local

    End Function

    ''' <summary>
    ''' Scans track indices from the lower bound to upper - 2 with getLw and keeps the smallest and
    ''' largest angle. Both outputs start at 0, so LwMinUsed is never above 0 and LwMaxUsed never
    ''' below. Returns False when nothing is loaded, Spur has fewer than two points, or an error
    ''' occurs; the outputs then keep whatever was reached.
    ''' </summary>
    Public Shared Function getLwMinMaxUsed(ByRef Spur As HMapSKSpur.TSpPkt(), _
                                           ByRef LwMinUsed As Double, ByRef LwMaxUsed As Double) _
                                                                            As Boolean
        '*******************************************************************************************************************************
        getLwMinMaxUsed = False
        LwMinUsed = 0
        LwMaxUsed = 0

        Try
            If Not IsNothing(Fzg) AndAlso Fzg.GetUpperBound(0) > 0 AndAlso Not IsNothing(Spur) AndAlso Spur.GetUpperBound(0) > 0 Then
                For SpNr As Integer = Spur.GetLowerBound(0) To Spur.GetUpperBound(0) - 2        'Ende -2 weil max SpurIdx = Spur.GetUpperBound(0) - 1 und Fzg-Idx = FzSp.GetUpperBound(1) - 1        
                    'Winkeldifferenz zwischen (LP oder ZugMaschine) und Deichselfahrzeug ermitteln
                    Dim w As Double = getLw(SpNr)
                    If w < LwMinUsed Then LwMinUsed = w
                    If w > LwMaxUsed Then LwMaxUsed = w
                Next
                getLwMinMaxUsed = True
            End If
        Catch ex As Exception
            getLwMinMaxUsed = False
        End Try

    End Function

    ''' <summary>
    ''' Direction of row 2 minus row 1 at the given track index, wrapped once: 3.0 - (-3.0) = 6.0
    ''' becomes 6.0 - 2PI ≈ -0.283. One correction is enough when both directions lie within [-PI,
    ''' PI]. On an error, such as a missing row 2, the message is logged and 0 returned.
    ''' </summary>
    Public Shared Function getLw(ByVal SpNr As Integer) As Double
        '************************************************************
        'Winkeldifferenz zwischen (LP oder ZugMaschine) und Deichselfahrzeug ermitteln
        getLw = 0
        Try
            Dim w As Double = FzSp(2, SpNr).Ri - FzSp(1, SpNr).Ri
            If w > PI Then w -= 2 * PI
            If w < -PI Then w += 2 * PI
            getLw = w
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Lenkwinkelermittlung", "TORTERIO.HMapSkNET.HMapSKFzg.getLw", ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds a profile of how fast the angle between rows 1 and 2 changes: X is BasePnt.X plus
    ''' index × AchseSegDist, Y is BasePnt.Y plus |angle change in degrees| / (segment length /
    ''' SpeedMS). The values are then averaged over ±GlaettDistPos indices, and MinLZ receives the
    ''' largest averaged value above BasePnt.Y. On an error the collection is cleared and MinLZ is
    ''' 0.
    ''' </summary>
    Public Shared Function getLzProfilePoints(ByRef Spur As HMapSKSpur.TSpPkt(), ByRef BasePnt As Point3d, ByVal SpeedMS As Double, ByRef MinLZ As Double) As Point3dCollection
        '**************************************************************************************************************************
        getLzProfilePoints = New Point3dCollection
        Try

            ' Spacing of profile points along X, independent of the real segment lengths used in
            ' the rate.
            Dim AchseSegDist As Double = HMapSKProject.SharedInstance.AchseSegDist
            Dim GlaettDistPos As Integer = HMapSKProject.getGlaettDistAsPositions()

            ' The profile always compares rows 1 and 2, whatever the chain length.
            Dim ZugMaschIdx As Integer = 1
            Dim DeichselIdx As Integer = 2

            ' Factor from radians to degrees.
            Dim r As Double = 180 / PI

            Dim MaxDiff As Double = 0
            ' Runs to upper - 3 because each step also reads index SpNr + 1.
            For SpNr As Integer = 0 To HMapSKSpur.Spur.GetUpperBound(0) - 3
                Dim SpLngd As Double = SpNr * AchseSegDist
                Dim rZm As Double = AngKorr(FzSp(ZugMaschIdx, SpNr).Ri - FzSp(DeichselIdx, SpNr).Ri) * r      'Winkelverdrehung zw. Zmaschine und diesem Deichselfahrzeug
                Dim rZm1 As Double = AngKorr(FzSp(ZugMaschIdx, SpNr + 1).Ri - FzSp(DeichselIdx, SpNr + 1).Ri) * r      'Winkelverdrehung zw. Zmaschine und diesem Deichselfahrzeug

                ' Planar distance between consecutive track points; Z is ignored.
                Dim dist As Double = Sqrt((Spur(SpNr).X - Spur(SpNr + 1).X) * (Spur(SpNr).X - Spur(SpNr + 1).X) + (Spur(SpNr).Y - Spur(SpNr + 1).Y) * (Spur(SpNr).Y - Spur(SpNr + 1).Y))
                ' Example: a 2° change over a 0.5 segment with SpeedMS 1 takes 0.5, giving 4.
                ' Double division does not throw: duplicate points make the time 0 and the value
                ' infinite or NaN, and SpeedMS 0 makes every value 0.
                Dim wLz As Double = Abs((rZm - rZm1) / (dist / SpeedMS))
                getLzProfilePoints.Add(New Point3d(BasePnt.X + SpLngd, BasePnt.Y + wLz, 0))
            Next

            'Glättung (Mittelwertbildung) nach GlättungsDistanz
            Dim istStart As Integer = 0
            Dim istEnd As Integer = 0
            ' Point3d is a structure, so this array holds copies that the in-place smoothing below
            ' cannot change.
            Dim RawLz As Point3d() = getLzProfilePoints.Cast(Of Point3d).ToArray()
            ' Same index range as the points just built, so every point gets averaged.
            For p As Integer = LBound(Spur) To UBound(Spur) - 3     '-3  geht von 0 bis x.GetUpper-2 und das ist wiederum die Grenze (oder weniger) vom Point-Array
                istStart = p - GlaettDistPos
                ' The window is clipped at both ends, e.g. GlaettDistPos 2 at the last index n
                ' averages n-2..n.
                If istStart < LBound(Spur) Then istStart = LBound(Spur)
                istEnd = p + GlaettDistPos
                If istEnd > UBound(Spur) - 3 Then istEnd = UBound(Spur) - 3
                For z As Integer = istStart To istEnd
                    ' The neighbours are taken from RawLz, the values before smoothing. Example:
                    ' GlaettDistPos 2 at p = 0 averages items 0, 1 and 2.
                    If z <> p Then getLzProfilePoints.Item(p) = New Point3d(getLzProfilePoints.Item(p).X, getLzProfilePoints.Item(p).Y + RawLz(z).Y, 0)
                Next
                ' Every summed Y holds BasePnt.Y once, so dividing by the window size gives
                ' BasePnt.Y plus the mean rate.
                getLzProfilePoints.Item(p) = New Point3d(getLzProfilePoints.Item(p).X, getLzProfilePoints.Item(p).Y / (istEnd - istStart + 1), 0)

                'MaxLz Diff ermitteln
                If MaxDiff < getLzProfilePoints.Item(p).Y - BasePnt.Y Then MaxDiff = getLzProfilePoints.Item(p).Y - BasePnt.Y
            Next
            ' The largest smoothed rate, never below 0.
            MinLZ = MaxDiff
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Lenkzeitdiagramm-Punktermittlung", "TORTERIO.HMapSkNET.HMapSKFzg.getLzProfilePoints", ex)
            ' The out value is reset so callers do not see a partial maximum.
            MinLZ = 0
            getLzProfilePoints.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Same wrapping into [-PI, PI] as getAngleKorr.
    ''' </summary>
    Private Shared Function AngKorr(ByVal Ang As Double) As Double
        '***********************************************************
        AngKorr = Ang
        While AngKorr > Math.PI
            AngKorr = AngKorr - 2 * Math.PI
        End While
        While AngKorr < -1 * Math.PI
            AngKorr = AngKorr + 2 * Math.PI
        End While

    End Function

    ''' <summary>
    ''' Draws the rows for track indices SpNrStart to SpNrEnd by SpNrStep into one block definition
    ''' instead of model space, stopping at the first index that yields nothing. Afterwards either
    ''' all region references in that definition are exploded and united into region(s) in model
    ''' space, or a single reference to the definition is inserted at the origin on FzgLayObjID.
    ''' Returns False when the definition cannot be made, an index draws nothing, or the final step
    ''' fails.
    ''' </summary>
    Public Shared Function drawFzgMultiple(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef ModSp As BlockTableRecord, _
                                      ByRef FzgLayObjID As ObjectId, _
                                      ByRef Spur() As HMapSKSpur.TSpPkt, _
                                      ByVal SpNrStart As Integer, ByVal SpNrEnd As Integer, ByVal SpNrStep As Integer, _
                                      ByVal SpurSegDist As Double, ByVal reduceToHuellkurve As Boolean, ByVal ReduceType As System.Type _
                                     ) As Boolean
        '****************************************************************************
        Dim oBlRefIDs As ObjectIdCollection = New ObjectIdCollection

        drawFzgMultiple = True

        ' The name carries a timestamp to the second; a second call in the same second reuses the
        ' same definition through createBlockDef and adds to it.
        Dim TempBlockName As String = My.Settings.HMapSK_BlockZusammenStellungPrefix & HMapSKProject.ProjBlRefCOMHandle & "_" & Format(Now, "yyyyMMddHHmmss")

        Dim BlockDef As BlockTableRecord = createBlockDef(TrAct, AcadDoc, TempBlockName)
        If Not IsNothing(BlockDef) Then
            For SpNr As Integer = SpNrStart To SpNrEnd Step SpNrStep
                ' BlockDef is passed as the target record, and quick draw is off so every index
                ' adds new references.
                oBlRefIDs = drawFzgSingle(TrAct, AcadDoc, BlockDef, FzgLayObjID, Spur, SpNr, SpurSegDist, reduceToHuellkurve, ReduceType, False)
                ' An index that yields no ids stops the loop and makes the result False.
                If Not oBlRefIDs.Count > 0 Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Vorzeitiger Abbruch bei Fzg-zeichnen", "TORTERIO.HMapSkNET.HMapSKFzg.drawFzgMultiple")
                    drawFzgMultiple = False
                    Exit For
                End If
            Next
        Else
            drawFzgMultiple = False
        End If

        'now we have to create one single multiBlock
        If drawFzgMultiple Then
            'Huellkurve: alle Regionen per Boolean-Vereinigung zusammenfassen
            If reduceToHuellkurve AndAlso ReduceType.Equals(GetType(Region)) Then
                ' Any error during the union, including a non-region object, makes the result
                ' False.
                Try
                    Dim regObjs As New DBObjectCollection       '22.08.2014 war: DBObject
                    ' Each entity in the definition is expected to be a reference inserted by
                    ' drawFzgSingle from the reduced region block; exploding it gives regions
                    ' already in their drawn position.
                    For Each oID As ObjectId In BlockDef
                        If oID.IsValid AndAlso Not oID.IsErased Then
                            Dim oAcPoly As Entity = TORTERIOAcTools.getObjectByObjectID(TrAct, oID)
                            Debug.Print("")
                            '22.08.2014neu: Explode und add only region (und nicht wie vorher DBObject der eigentlich nur im Invervall drin ist)
                            Dim eCol As New DBObjectCollection
                            ' CType throws for any other entity type, which ends the union through
                            ' the outer Catch.
                            CType(oAcPoly, BlockReference).Explode(eCol)
                            If Not IsNothing(eCol) AndAlso eCol.Count > 0 Then
                                For Each eObj As DBObject In eCol
                                    regObjs.Add(eObj)
                                Next
                            End If
                            '22.08.2014 ende
                        End If
                    Next

                    If Not IsNothing(regObjs) AndAlso regObjs.Count > 0 Then
                        Dim JoinRegion As Autodesk.AutoCAD.DatabaseServices.Region = Nothing
                        Dim cI As Integer = 0
                        Dim cStep As Integer = 0
                        Dim ErrCout As Integer = 0

                        ' The loop variable is typed Region, so any exploded object of another
                        ' type throws here.
                        For Each Reg As Region In regObjs
                            cI += 1
                            cStep += 1

                            ' The first region becomes the running union.
                            If IsNothing(JoinRegion) Then
                                'First object
                                JoinRegion = Reg
                            Else
                                ' The clone keeps the state before this union. If the union fails,
                                ' the clone is written to model space as its own region and
                                ' uniting starts afresh with the region that failed.
                                Dim JoinRegionClone As Region = JoinRegion.Clone
                                ' A failed union is logged with the positions of the two regions
                                ' involved.
                                Try
                                    JoinRegion.BooleanOperation(BooleanOperationType.BoolUnite, Reg)
                                Catch ex As Exception
                                    ErrCout += 1
                                    'Fehler wird protokolliert ViewJoinpoints kann helfen 
                                    TORTERIOAcConn.AcSendMessage(vbCr & "Fehler in Huellkurvenerstellung aufgetreten zwischen Region: " & (cI - 1).ToString & " und " & cI.ToString, True)
                                    ' The union so far goes to model space as its own region.
                                    JoinRegionClone.SetDatabaseDefaults()
                                    ModSp.AppendEntity(JoinRegionClone)
                                    TrAct.AddNewlyCreatedDBObject(JoinRegionClone, True)
                                    JoinRegion.Dispose()
                                    ' Uniting starts again from the region that could not be
                                    ' joined.
                                    JoinRegion = Reg            'Neuer Startwert
                                    JoinRegionClone = Nothing   'Immer gleichen Startobjekt nehmen wenn nächster Fehler eintritt
                                End Try
                                ' After a successful union the clone is no longer needed.
                                If Not IsNothing(JoinRegionClone) Then
                                    JoinRegionClone.Dispose()
                                    JoinRegionClone = Nothing
                                End If

                                ' A region merged into the union is disposed; one that became the
                                ' new start is kept.
                                If Not Reg Is JoinRegion Then Reg.Dispose()
                            End If
                        Next
                        ' The last running union is always added, so failures split the hull into
                        ' several regions rather than losing parts.
                        If Not IsNothing(JoinRegion) Then
                            ' The error count is reported once at the end in addition to each
                            ' single message.
                            If ErrCout > 0 Then TORTERIOAcConn.AcSendMessage(vbCr & "Fehler in Huellkurvenerstellung aufgetreten (Anzahl Fehler: " & ErrCout.ToString & ")", True)
                            ModSp.AppendEntity(JoinRegion)
                            TrAct.AddNewlyCreatedDBObject(JoinRegion, True)
                        End If
                    End If
                Catch ex As Exception
                    drawFzgMultiple = False
                End Try
            Else        'Save More complex Entities into Block including all DXF-Data
                '--------------------------------------------
                'Block-Referenzierung
                Try
                    'Create a new block reference    (18.7.2014: aus BLockDef)
                    Dim BlRef As BlockReference = New BlockReference(New Point3d(0, 0, 0), BlockDef.ObjectId)
                    ' One reference to the assembled definition stands for all indices drawn.
                    If Not IsNothing(BlRef) Then
                        ' The reference is put on the caller's layer; the entities inside keep
                        ' their own layers.
                        BlRef.LayerId = FzgLayObjID
                        ModSp.AppendEntity(BlRef)
                        TrAct.AddNewlyCreatedDBObject(BlRef, True)
                    End If
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Block-Zusammenstellung fehlgeschlagen", "TORTERIO.HMapSkNET.HMapSKFzg.drawFzgMultiple", ex)
                    drawFzgMultiple = False
                End Try
            End If
        End If

    End Function


    ''' <summary>
    ''' Draws every row for one track index: it publishes the angle between rows 1 and 2 and the
    ''' track position to HMapSKLoad, then inserts or moves a block for each BP slot 100..FpMax of
    ''' each row. BP slots with "-" in third place of their type take block name, rotation rule and
    ''' scale from Bez, feed the row's largest angle into HMapSKLoad and FzSp, and get an angle
    ''' text. Returns the ids placed; on the first insertion error the collection is cleared and
    ''' drawing stops.
    ''' </summary>
    Public Shared Function drawFzgSingle(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef ModSp As BlockTableRecord, _
                                      ByRef FzgLayObjID As ObjectId, _
                                      ByRef Spur() As HMapSKSpur.TSpPkt, _
                                      ByVal SpNr As Integer, _
                                      ByVal SpurSegDist As Double, ByVal reduceToHuellkurve As Boolean, ByVal ReduceType As System.Type, _
                                      ByVal isQuickDraw As Boolean _
                                     ) As ObjectIdCollection
        '*************************************************************************************************

        drawFzgSingle = New ObjectIdCollection

        Dim BreakErr As Boolean = False  '13.08.2014
        Dim FzgPktGlob() As Double
        Dim Drw_RiRad As Double
        Dim Drw_BlockName As String = ""

        If Not IsNothing(TrAct) AndAlso Not IsNothing(AcadDoc) AndAlso Not IsNothing(Spur) AndAlso Spur.GetUpperBound(0) > 0 Then

            'Spurpunkt und ggf. wertbegrenzen
            If SpNr < Spur.GetLowerBound(0) Then SpNr = Spur.GetLowerBound(0)
            ' Out-of-range indices are clamped, e.g. -5 becomes the lower bound.
            If SpNr > Spur.GetUpperBound(0) Then SpNr = Spur.GetUpperBound(0)

            'WinkelPositionsDifferenzen setzen (Zugfahrzeug zu Folgefahrzeuge), bis letzten SpurIdx
            Dim LW As Double = (FzSp(2, SpNr).Ri - FzSp(1, SpNr).Ri) / PI * 180       'Winkeldifferenz von Fzg(2) zu Fzg 1
            If LW > 180 Then LW -= 360
            If LW < -180 Then LW += 360
            HMapSKLoad.LW = LW / 180 * PI
            ' Track position as index × segment length, e.g. 40 × 0.25 gives 10.
            HMapSKLoad.SpurPos = SpNr * SpurSegDist
            HMapSKLoad.SpurSegDist = SpurSegDist
            ' Taken from the project once per call, before any row is drawn.
            HMapSKLoad.SpeedMS = HMapSKProject.getSpeedMS()

            ' Rows from 1 on; row 1 reads row 0 of FzSp and Fzg as its predecessor.
            For FzNr As Integer = 1 To Fzg.GetUpperBound(0)
                ' Starting rotation is the previous row's direction; only the "-" rules below
                ' change it.
                Drw_RiRad = FzSp(FzNr - 1, SpNr).Ri     'Winkel eines vorausfahrenden Fahzeuges (zunächst) weil * Radial ist auf einem Kreis
                Dim LwKorr As Double = 0
                ' LwKorr is taken from the next track point (the same point at the last column).
                ' It is used only from the third vehicle on, and only while LPCount is at least
                ' FzNr - 1.
                If FzNr > 2 AndAlso LPCount >= FzNr - 1 Then
                    ' The next track index is used, or the same one at the last column; the
                    ' correction applies only from row 3 on and only while LPCount ≥ row - 1.
                    LwKorr = -FzSp(FzNr, CInt(IIf(SpNr < FzSp.GetUpperBound(1), SpNr + 1, SpNr))).LwKorr     'oder anderer Lenkschritt; dort korrigieren (umgekehrt weil Zugmaschine zu letzter Nachläufer)
                End If
                ' Start point of this row at this index.
                Dim PA As Point3d = New Point3d(FzSp(FzNr, SpNr).XG, FzSp(FzNr, SpNr).YG, 0)     'Liegeposition des Fahrzeug(FzNr)s
                Dim PE As Point3d = New Point3d(FzSp(FzNr, SpNr).XS, FzSp(FzNr, SpNr).YS, 0)     'Spitzenposition des Fahrzeug(FzNr)s
                Dim FzLng As Double = Fzg(FzNr).Dl             'Fahrzeuglänge (auch 0 wenn nicht vorhanden = SpitzenPos)
                ' Example: PA (0,0) and PE (3,4) give a fallback length of 5.
                If Abs(FzLng) < 0.000001 Then FzLng = PA.GetVectorTo(PE).Length      'Wenn FzLng undefinied from Dimload (zur Not Länge PA nach PE nehmen
                ' The point at Dl along this row's direction, used as the start of this row's
                ' construction line.
                Dim PEDk As Point3d = TORTERIOAcTools.getPolarPoint(PA, FzLng, FzSp(FzNr, SpNr).Ri)
                '22.08.2014 Fahrzeug2 Rumpel
                Dim oRearPSt As Point3d = New Point3d(FzSp(FzNr - 1, SpNr).XG, FzSp(FzNr - 1, SpNr).YG, 0)     'Liegeposition des FahrPreVorVordzeuges (1 Position vor FzNr)
                ' End point of the previous row.
                Dim oRearPEd As Point3d = New Point3d(FzSp(FzNr - 1, SpNr).XS, FzSp(FzNr - 1, SpNr).YS, 0)     'Spitzenposition des Fahr (1 Position vor FzNr)
                '24.12.20: Damit heck Ende und Front Anfang (das Line-Polar-Verzerrungen vermieden werden)
                Dim RPEg As Double = Fzg(FzNr - 1).Dl             'Fahrzeuglänge (auch 0 wenn nicht vorhanden = SpitzenPos)
                If Abs(RPEg) < 0.000001 Then RPEg = oRearPSt.GetVectorTo(oRearPEd).Length      'Wenn FzLng undefinied from Dimload (zur Not Länge PA nach PE nehmen
                ' The previous row's point at its Dl, start of the second construction line.
                Dim oRearPEdKorr As Point3d = TORTERIOAcTools.getPolarPoint(oRearPSt, RPEg, FzSp(FzNr - 1, SpNr).Ri)           '20.12.2020 für reare convergenz (PEDK3)
                '22.08.2014 Ende Fahrzeug2 Rumpel
                Dim PSt3 As Point3d = PEDk
                ' The 20 only fixes a direction; getIntersectionPoint2D works with unbounded
                ' lines, so the length does not limit where they meet.
                Dim PEd3 As Point3d = TORTERIOAcTools.getPolarPoint(PEDk, 20, FzSp(FzNr, SpNr).Ri + LwKorr - PI / 2)         'Richtung Lückenwinkel
                Dim PSt3b As Point3d = oRearPEdKorr
                ' The second line is perpendicular to the previous row's direction and has no
                ' LwKorr term.
                Dim PEd3b As Point3d = TORTERIOAcTools.getPolarPoint(oRearPEdKorr, 20, FzSp(FzNr - 1, SpNr).Ri - PI / 2) 'Richtung Lückenwinkel

                ' pIns is used only by the "AW" rule.
                Dim pIns As Double()

                ' With parallel lines the denominator is 0, and Double division yields infinite or
                ' NaN coordinates instead of an exception.
                Try
                    'Achtung: Geradenschnittpunktermittlung im 3D funktioniert nicht zuverlässig
                    'Nur im 2D wird zuverlässig ein Schnittpunkt gefunden.
                    pIns = getIntersectionPoint2D(PSt3.ToArray, PEd3.ToArray, PSt3b.ToArray, PEd3b.ToArray)
                Catch ex As Exception
                    Debug.Print("Div/0")
                End Try

                'Lückenwinkel für mehrteilige Fahrzeuge/Fahrzeugzüge ermitteln (max Lückenwinkel GruppenFzg FzNr in Gruppe aller Objekte ermittelt)
                Dim FzNrLwMaxGroup As Double = 0

                ' Covers the fixed base slot 100 and all BP slots; other slots are never drawn.
                For i As Integer = 100 To FpMax    'NächstFahrzeugBase Punkt 100 bis FpMax
                    Dim SkipLwMaxCalc As Boolean = False

                    ' Slots without a BP type, including unused ones, are skipped.
                    If Left(FP(FzNr, i).Typ, 2) = "BP" Then
                        ' World position of the slot for this row and index.
                        FzgPktGlob = getFahrzeugpunkt(FzNr, i, SpNr)

                        ' A "-" in third place of the type marks a slot with its own block and
                        ' rotation rule.
                        If Mid(FP(FzNr, i).Typ, 3, 1) = "-" Then
                            'HMapSK_Default_FzgPkt
                            SkipLwMaxCalc = True
                            Drw_BlockName = FP(FzNr, i).Bez
                            Drw_BlockName = Mid(Drw_BlockName, 2)
                            ' Bez loses its first character and is cut before the first "/", e.g.
                            ' "[RAD1/FW/0,5]" gives "RAD1".
                            Drw_BlockName = Left(Drw_BlockName, InStr(1, Drw_BlockName, "/") - 1)

                            Dim RotationType As String
                            Dim LwScale As Double
                            Dim BlockName As String = ""
                            RotationType = TORTERIOString.TORTERIO_StringPart(FP(FzNr, i).Bez, 1, "/").Trim.ToUpper

                            ' Default angle is the previous row's direction minus this row's;
                            ' "LW", "SW" and unknown rules keep it and the previous row's
                            ' rotation.
                            Dim ReferLwDiff As Double = Drw_RiRad - FzSp(FzNr, SpNr).Ri
                            LwScale = 1
                            Select Case RotationType
                                Case "AW"       'AbsRotationswinkel 
                                    ' "AW" points the block towards pIns, folded into (-PI/2,
                                    ' PI/2]: 2.0 becomes 2.0 - PI ≈ -1.142, and 4.0 becomes 4.0 -
                                    ' PI ≈ 0.858.
                                    ReferLwDiff = TORTERIOAcTools.getAngle(FzgPktGlob, pIns) - FzSp(FzNr, SpNr).Ri + PI / 2
                                    Do While (ReferLwDiff < 0)
                                        ReferLwDiff += 2 * PI
                                    Loop
                                    Do While (ReferLwDiff > 2 * PI)
                                        ReferLwDiff -= 2 * PI
                                    Loop
                                    If ReferLwDiff > PI Then ReferLwDiff = ReferLwDiff - PI
                                    If ReferLwDiff > PI / 2 Then ReferLwDiff = ReferLwDiff - PI
                                    ' The block's rotation is the folded angle added to this row's
                                    ' direction.
                                    Drw_RiRad = ReferLwDiff + FzSp(FzNr, SpNr).Ri
                                Case "LW"       'RelRotationswinkel (Relative LW-Rotation)
                                Case "FW"       'SonderRotation am Teilobjekt
                                    ' "FW" keeps the default angle but reads a scale from the part
                                    ' after the second "/".
                                    LwScale = Val(TORTERIOString.TORTERIO_StringPart(FP(FzNr, i).Bez, 2, "/").Trim.Replace(","c, "."c))
                                Case "SW"       'Spezial Rotation 
                                Case "XW"       'ExakterRotationswinkel
                                    ' "XW" uses the next index's LwKorr, negated, and also reads a
                                    ' scale.
                                    ReferLwDiff = -FzSp(FzNr, CInt(IIf(SpNr < FzSp.GetUpperBound(1), SpNr + 1, SpNr))).LwKorr
                                    Drw_RiRad = ReferLwDiff + FzSp(FzNr, SpNr).Ri
                                    LwScale = Val(TORTERIOString.TORTERIO_StringPart(FP(FzNr, i).Bez, 2, "/").Trim.Replace(","c, "."c))
                            End Select

                            ' Val of a missing scale gives 0, which turns the angle to 0 and the
                            ' rotation to the row's own direction.
                            If LwScale <> 1 Then
                                ReferLwDiff *= LwScale
                                Drw_RiRad = ReferLwDiff + FzSp(FzNr, SpNr).Ri
                            End If

                            'Winkelabsolutwert
                            Dim oLw As Double = Abs(ReferLwDiff)
                            If oLw > (2 * PI) Then
                                oLw -= (2 * PI)
                            End If
                            If oLw > PI Then
                                oLw = (2 * PI) - oLw
                            End If
                            ' Keeps the largest magnitude with the sign of -ReferLwDiff; a zero
                            ' angle gives sign 0.
                            If oLw > Abs(FzNrLwMaxGroup) Then
                                FzNrLwMaxGroup = oLw * Math.Sign(-ReferLwDiff)
                            End If

                        Else
                            ' Slots without "-" use the row's own direction and BlName.
                            Drw_RiRad = FzSp(FzNr, SpNr).Ri
                            Drw_BlockName = Fzg(FzNr).BlName        'Drehrichtungsabhängig RE/LI Spiegeln
                        End If

                        'FzgBlock rendern (setzen)
                        Dim ReturnBlockID As ObjectId = ObjectId.Null
                        Try
                            ' In quick-draw mode a stored, valid, non-erased reference is moved
                            ' and rotated instead of inserting a new one.
                            If isQuickDraw AndAlso FP(FzNr, i).QuickDrawObjID.IsValid AndAlso Not FP(FzNr, i).QuickDrawObjID.IsErased Then
                                ReturnBlockID = FP(FzNr, i).QuickDrawObjID      'tatsächlich bereits gezeichnet dann genügt Update (Position/Rotation)
                                Dim BRef As BlockReference = TORTERIOAcTools.getObjectByObjectID(TrAct, ReturnBlockID, OpenMode.ForWrite)
                                ' Position and rotation are set separately on the stored
                                ' reference.
                                TORTERIOAcTools.BlockRefMove(TrAct, BRef, New Point3d(FzgPktGlob))
                                TORTERIOAcTools.BlockRefRotation(TrAct, BRef, Drw_RiRad)
                                BRef.Draw()
                            Else
                                Dim DefinitiveBlockName As String = ""
                                ' With reduction the block comes from createReducedBlockDef, which
                                ' makes the hatch- or region-only definition once and reuses it.
                                If reduceToHuellkurve Then
                                    DefinitiveBlockName = createReducedBlockDef(TrAct, AcadDoc, Drw_BlockName, ReduceType)     '18.7 alle Typen als once einmal darstellen
                                Else
                                    DefinitiveBlockName = TORTERIOAcTools.BlockNameToFullName(TrAct, AcadDoc, Drw_BlockName, AppGlobal.getConfigBlockPaths())
                                End If
                                ' An empty name inserts nothing and leaves ReturnBlockID null, so
                                ' no id is added.
                                If DefinitiveBlockName.Trim.Length > 0 Then
                                    ReturnBlockID = TORTERIOAcTools.BlockRefInsert(TrAct, AcadDoc, ModSp, DefinitiveBlockName, New Point3d(FzgPktGlob), FzgLayObjID, New Scale3d(1), Drw_RiRad)
                                    'QuickDrawObjID (ACAD-BlockRefObjID Speicherung, damit weitere Spuren nur Updateposition/Rotation erlauben 
                                    If ReturnBlockID.IsValid Then
                                        ' The new reference is stored only in quick-draw mode, so
                                        ' full draws always insert fresh references.
                                        If isQuickDraw Then FP(FzNr, i).QuickDrawObjID = ReturnBlockID
                                    End If
                                End If
                            End If

                            ' Only valid ids are returned to the caller.
                            If ReturnBlockID.IsValid Then
                                drawFzgSingle.Add(ReturnBlockID)
                                'Beim DrehKreispunkt gleich Radwinkel mitlaufen lassen
                                If SkipLwMaxCalc Then
                                    ' Angle texts are drawn only for "-" slots, next to their
                                    ' block.
                                    Dim ReturnTextID As ObjectId = drawFzg_RadWinkelText(TrAct, ModSp, FzgLayObjID, FzSp(FzNr, SpNr).Ri, ReturnBlockID, FP(FzNr, i).QuickDrawObjID2, isQuickDraw)
                                    If ReturnTextID.IsValid Then
                                        'Radwinkeltext-Quickdraw text update
                                        FP(FzNr, i).QuickDrawObjID2 = ReturnTextID
                                        drawFzgSingle.Add(ReturnTextID)
                                    End If
                                End If
                            End If

                        Catch ex As Exception       '26.08.2014
                            ' Any insertion error aborts this index and clears all ids, which
                            ' drawFzgMultiple treats as failure.
                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Fahrzeugblock setzen", "TORTERIO.HMapSkNET.HMapSKFzg.drawFzgSingle", ex)
                            BreakErr = True
                            drawFzgSingle.Clear()
                        Finally
                        End Try
                    End If

                    ' Leaves the slot loop; the row loop below checks the flag too.
                    If BreakErr Then Exit For
                Next

                'Lückenwinkel Einzelfahrzeug (Gesichtspunkt FzNr) ermitteln
                If Abs(FzNrLwMaxGroup) > 0.00001 Then
                    ' The row's largest angle is passed to HMapSKLoad with a 0-based index and
                    ' stored in FzSp.
                    HMapSKLoad.setLwGroupMax(FzNr - 1, FzNrLwMaxGroup)        'Lückenwinkel behalten
                    FzSp(FzNr, SpNr).LwGroupMax = FzNrLwMaxGroup
                Else
                    HMapSKLoad.setLwGroupMax(FzNr - 1, 0)
                    ' Angles below 0.00001 count as none and are stored as 0.
                    FzSp(FzNr, SpNr).LwGroupMax = 0
                End If
                'CheckFzg: Vorzeitig AusstiegsBedingung checken
                If BreakErr Then Exit For
            Next
        Else
            ' Missing transaction, document or track points yield an empty collection.
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Fahrzeugblock setzen (Transaction not initialized)", "TORTERIO.HMapSkNET.HMapSKFzg.drawFzgSingle")
        End If

    End Function

    ''' <summary>
    ''' Only when the HMapSK_FzgDrawAngleAsText setting is on and isQuickDraw is set does it write
    ''' the difference between FzgWinkel and the block's rotation, in degrees with two decimals,
    ''' centred on the block and rotated with it. An existing text is updated in place, otherwise a
    ''' new one is appended to ModSp. In every other case, and on an error, a null ObjectId is
    ''' returned.
    ''' </summary>
    Public Shared Function drawFzg_RadWinkelText(ByRef TrAct As Transaction, ByRef ModSp As BlockTableRecord, ByVal LayerID As ObjectId, _
                                                 ByRef FzgWinkel As Double, ByRef RadBlRefID As ObjectId, ByRef ExistingRadTextID As ObjectId, _
                                                 ByVal isQuickDraw As Boolean) _
                                                                            As ObjectId
        '**************************************************************************************************************
        'Gelenkwinkel (RadWinkel zu FahrzeugWinkel feststellen und als Text bei jedem Radblock eintragen) 
        If My.Settings.HMapSK_FzgDrawAngleAsText AndAlso isQuickDraw Then
            Try
                Dim RadBlRef As BlockReference = TrAct.GetObject(RadBlRefID, OpenMode.ForRead)
                ' The difference is taken as radians and converted to degrees below.
                Dim RadLwDeg As Double = TORTERIOAcTools.getAngleDiff(FzgWinkel, RadBlRef.Rotation)
                Dim RadLwDBText As DBText = Nothing
                ' Reuses the text from the previous quick draw when its id is valid.
                If ExistingRadTextID.IsValid Then
                    RadLwDBText = TrAct.GetObject(ExistingRadTextID, OpenMode.ForWrite)
                Else
                    'Neuen Text erzeugen
                    RadLwDBText = New DBText()
                End If
                With RadLwDBText
                    ' Example: 0.1 radians is written as "5.73".
                    .TextString = Format(RadLwDeg / PI * 180, "0.00")
                    .Position = RadBlRef.Position
                    .HorizontalMode = TextHorizontalMode.TextCenter
                    .VerticalMode = TextVerticalMode.TextVerticalMid
                    ' With centred and middle alignment the text is placed by AlignmentPoint, so
                    ' it is set to the same spot as Position.
                    .AlignmentPoint = RadBlRef.Position
                    .Rotation = RadBlRef.Rotation
                    .Height = 0.2
                    If LayerID.IsValid Then .LayerId = LayerID
                End With
                ' Only a new text is added to the record and the transaction.
                If Not ExistingRadTextID.IsValid Then
                    ModSp.AppendEntity(RadLwDBText)
                    TrAct.AddNewlyCreatedDBObject(RadLwDBText, True)
                End If
                RadLwDBText.Draw()
                ' The caller stores this id for the next update.
                Return RadLwDBText.ObjectId
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Beschriftung des Radwinkels", "TORTERIO.HMapSkNET.HMapSKFzg.drawFzg_RadWinkelText")
            End Try

        End If

    End Function

    ''' <summary>
    ''' Collects the stored quick-draw references of every BP slot 100..FpMax that are still valid
    ''' and not erased. The angle texts in QuickDrawObjID2 are not included. Nothing is loaded when
    ''' Fzg or FP has no row 1.
    ''' </summary>
    Public Shared Function getFzgQD_ObjIDs() As ObjectIdCollection
        '***********************************************************
        getFzgQD_ObjIDs = New ObjectIdCollection
        If Not IsNothing(Fzg) AndAlso Fzg.GetUpperBound(0) > 0 AndAlso Not IsNothing(FP) AndAlso FP.GetUpperBound(0) > 0 Then
            For FzNr As Integer = 1 To Fzg.GetUpperBound(0)
                For FpNr As Integer = 100 To FpMax
                    If Left(FP(FzNr, FpNr).Typ, 2) = "BP" AndAlso FP(FzNr, FpNr).QuickDrawObjID.IsValid AndAlso Not FP(FzNr, FpNr).QuickDrawObjID.IsErased Then
                        getFzgQD_ObjIDs.Add(FP(FzNr, FpNr).QuickDrawObjID)
                    End If
                Next
            Next
        End If

    End Function

    ''' <summary>
    ''' Returns LwMax of entry 1 in degrees, or 0 when there is no entry 1.
    ''' </summary>
    Public Shared Function getFzgLwMinMax() As Double
        '********************************************
        getFzgLwMinMax = 0
        Try
            getFzgLwMinMax = Fzg(1).LwMax
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Returns LzMax of entry 1, or 0 when there is no entry 1.
    ''' </summary>
    Public Shared Function getFzgLzMinMax() As Double
        '********************************************
        getFzgLzMinMax = 0
        Try
            getFzgLzMinMax = Fzg(1).LzMax
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' For each track index in the range, marks with a circle of radius 0.25 the spot where the
    ''' angle between rows 1 and 2, in degrees, exceeds Fzg(1).LwMax, as long as that limit is above
    ''' 0. The circles are put into one new block definition and one reference to it is added to
    ''' ModSp on LayObjID. Returns True only when at least one circle was made and nothing failed.
    ''' </summary>
    Public Shared Function drawFzgLWUeberschreitungen(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef ModSp As BlockTableRecord, _
                                      ByRef LayObjID As ObjectId, _
                                      ByRef Spur() As HMapSKSpur.TSpPkt, _
                                      ByVal SpNrStart As Integer, ByVal SpNrEnd As Integer, ByVal SpNrStep As Integer, _
                                      ByVal SpurSegDist As Double _
                                     ) As Boolean
        '**************************************************************************************

        drawFzgLWUeberschreitungen = False

        Dim BreakErr As Boolean = False
        Dim oCol As New DBObjectCollection

        ' The step must move from start towards end for any index to be checked.
        For Si As Integer = SpNrStart To SpNrEnd Step SpNrStep
            'WinkelPositionsDifferenzen setzen (Zugfahrzeug zu Folgefahrzeuge), bis letzten SpurIdx
            Dim LW As Double = (FzSp(2, Si).Ri - FzSp(1, Si).Ri) / PI * 180       'Winkeldifferenz von Fzg(2) zu Fzg 1
            If LW > 180 Then LW -= 360
            If LW < -180 Then LW += 360

            ' The nested loops act only at row 1 and slot 100, so there is one check per track
            ' index.
            For FzNr As Integer = 1 To Fzg.GetUpperBound(0)
                For FpNr As Integer = 100 To FpMax
                    If FzNr = 1 And FpNr = 100 Then
                        ' LW is in degrees, the same unit as LwMax.
                        If Abs(LW) > Fzg(1).LwMax Then
                            If Fzg(FzNr).LwMax > 0.0 Then
                                Try
                                    ' Slot 100 of row 1 is never filled, so its zero offsets place
                                    ' the circle at row 1's XG/YG point.
                                    Dim globPts() As Double = getFahrzeugpunkt(FzNr, FpNr, Si)
                                    Dim oCircle As Autodesk.AutoCAD.DatabaseServices.Circle = New Autodesk.AutoCAD.DatabaseServices.Circle(New Point3d(globPts), New Vector3d(0, 0, 1), 0.25)
                                    If Not IsNothing(oCircle) Then
                                        oCircle.LayerId = LayObjID
                                        oCol.Add(oCircle)
                                        drawFzgLWUeberschreitungen = True
                                    End If
                                Catch ex As Exception
                                    ' An error stops all further checks and makes the result
                                    ' False.
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Vorzeitiger Abbruch bei LW-Überschreitungen-zeichnen", "TORTERIO.HMapSkNET.HMapSKFzg.drawFzgMultiple")
                                    BreakErr = True
                                    drawFzgLWUeberschreitungen = False
                                End Try
                            End If

                        End If
                    End If
                    If BreakErr Then Exit For
                Next
                If BreakErr Then Exit For
            Next
            If BreakErr Then Exit For
        Next

        ' Without any circle no definition or reference is created.
        If drawFzgLWUeberschreitungen AndAlso Not BreakErr AndAlso oCol.Count > 0 Then
            'now we have to create one single multiBlock
            Try
                ' Same naming scheme as drawFzgMultiple, so calls within one second share the
                ' definition.
                Dim TempBlockName As String = My.Settings.HMapSK_BlockZusammenStellungPrefix & HMapSKProject.ProjBlRefCOMHandle & "_" & Format(Now, "yyyyMMddHHmmss")
                Dim BlockDef As BlockTableRecord = createBlockDef(TrAct, AcadDoc, TempBlockName)
                If Not IsNothing(BlockDef) Then
                    For Each acEnt As Entity In oCol
                        ' The circles join the database only here, inside the new definition.
                        BlockDef.AppendEntity(acEnt)
                        TrAct.AddNewlyCreatedDBObject(acEnt, True)
                    Next
                    'Create a new block reference
                    Dim BlRef As BlockReference = New BlockReference(New Point3d(0, 0, 0), BlockDef.ObjectId)
                    ' One reference at the origin shows all circles, which already carry world
                    ' positions.
                    If Not IsNothing(BlRef) Then
                        BlRef.LayerId = LayObjID
                        ModSp.AppendEntity(BlRef)
                        TrAct.AddNewlyCreatedDBObject(BlRef, True)
                    End If
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Block-Zusammenstellung fehlgeschlagen", "TORTERIO.HMapSkNET.HMapSKFzg.drawFzgLWUeberschreitungen", ex)
                drawFzgLWUeberschreitungen = False
            End Try
        End If

    End Function

    ''' <summary>
    ''' Returns the block definition of that name opened for write, adding a new one when none
    ''' exists. Returns Nothing after reporting an error.
    ''' </summary>
    Private Shared Function createBlockDef(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal BlockDefName As String) As BlockTableRecord
        '******************************************************************************************************************************************
        Dim BlockDef As BlockTableRecord = Nothing
        Try
            'Get the block table from the drawing
            Dim acBlkTbl As BlockTable = TORTERIOAcTools.getObjectByObjectID(TrAct, AcadDoc.Database.BlockTableId, OpenMode.ForWrite)
            Dim myBlock As New BlockTableRecord
            myBlock.Name = BlockDefName
            ' An existing name is reused, so earlier content stays and new entities are added to
            ' it.
            If acBlkTbl.Has(BlockDefName) Then
                'Use existing one
                myBlock = TORTERIOAcTools.getObjectByObjectID(TrAct, acBlkTbl(BlockDefName), OpenMode.ForWrite)
            Else
                'Add to BlockTable and Transaction
                acBlkTbl.Add(myBlock)
                ' A new record must be registered with the transaction to be committed with it.
                TrAct.AddNewlyCreatedDBObject(myBlock, True)
            End If
            'ReturnValue
            BlockDef = myBlock
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Erstellung des Blockzusammenstellung", "TORTERIO.HMapSkNET.HMapSKFzg.createBlockDef", Nothing)
            BlockDef = Nothing
        End Try
        Return BlockDef
    End Function

    ''' <summary>
    ''' Returns the name of a block that holds only the entities of ReduceType from FromBlockName,
    ''' creating it on first use. The name is FromBlockName with "*" replaced by "UNNAMED_" plus a
    ''' suffix from the settings for hatch or region. An existing block of that name, matched
    ''' exactly or ignoring case, is reused. For regions without any region in the source, closed
    ''' LWPOLYLINEs on filter layers are turned into regions. Returns "" when there is nothing to
    ''' copy or on an error.
    ''' </summary>
    Private Shared Function createReducedBlockDef(ByRef Tract As Transaction, ByRef AcadDoc As Document, ByVal FromBlockName As String, ByVal ReduceType As System.Type) As String
        '********************************************************************************************************************************************************************
        'ReduceType: Hatch or Region
        '========================
        createReducedBlockDef = ""
        Try

            ' Example: "*U12" becomes "UNNAMED_U12".
            Dim oBlkNr As String = FromBlockName.Replace("*", "UNNAMED_")
            Dim oHuellkurvenBlkNr As String = ""
            If ReduceType.Equals(GetType(Hatch)) Then
                oHuellkurvenBlkNr = oBlkNr & My.Settings.HMapSK_FzgHatchOnlySuffix
            ElseIf ReduceType.Equals(GetType(Region)) Then
                oHuellkurvenBlkNr = oBlkNr & My.Settings.HMapSK_FzgRegionOnlySuffix
            Else
                oHuellkurvenBlkNr = oBlkNr & "_unknown"
            End If

            'BlockRef und BlockDef suchen und neu anlegen
            Dim oBlkTbl As BlockTable = TORTERIOAcTools.getObjectByObjectID(Tract, AcadDoc.Database.BlockTableId, OpenMode.ForWrite)

            ' An exact name match needs no further work.
            If oBlkTbl.Has(oHuellkurvenBlkNr) Then
                'Es existiert bereits eine Flächenschraffierte BlockDefinition für diesen Block
                createReducedBlockDef = oHuellkurvenBlkNr
            Else
                'Check existing differnt Blockname case character check
                For Each vOID As ObjectId In oBlkTbl
                    ' Second search ignoring case, so a name differing only in case is reused.
                    Dim oblkTblRec As BlockTableRecord = TORTERIOAcTools.getObjectByObjectID(Tract, vOID)
                    If oblkTblRec.Name.ToUpper = oHuellkurvenBlkNr.ToUpper Then
                        createReducedBlockDef = oblkTblRec.Name
                        Exit For
                    End If
                Next
                ' Only when no such block exists is a new one built.
                If createReducedBlockDef = "" Then

                    Dim oSchraffs As DBObjectCollection = New DBObjectCollection

                    'First Hatch for SchraffBlock of Fahrzeug
                    Dim oBLkRec As BlockTableRecord = TORTERIOAcTools.getObjectByObjectID(Tract, oBlkTbl.Item(FromBlockName))

                    ' Only top-level entities of the source block are looked at.
                    For Each oID As ObjectId In oBLkRec
                        Dim oAcadObj As DBObject = TORTERIOAcTools.getObjectByObjectID(Tract, oID)
                        ' Exact type match, so derived types are not collected.
                        If oAcadObj.GetType.Equals(ReduceType) Then
                            oSchraffs.Add(oAcadObj)
                        End If
                    Next

                    'Wenn keine Regionen im Block vorhanden sind, dann aus geschlossenen Polylinien erzeugen
                    If ReduceType = GetType(Region) AndAlso oSchraffs.Count = 0 Then
                        ' Here the setting is split on "," as well as ";", and every filter goes
                        ' through Like.
                        Dim oFzgSLayers() As String = My.Settings.HMapSK_SichtFeldGrenzenLayerNameFilter.Replace(",", ";").ToUpper.Split(";"c)
                        For Each oBlEntID As ObjectId In oBLkRec
                            ' The DxfName check avoids opening entities that are not lightweight
                            ' polylines.
                            If oBlEntID.ObjectClass.DxfName.ToUpper = "LWPOLYLINE" Then
                                Dim oAcPoly As Polyline = Tract.GetObject(oBlEntID, OpenMode.ForRead)
                                ' Only closed polylines give a region.
                                If oAcPoly.Closed Then
                                    'Prüfe Layer gegen Filter
                                    Dim oUse As Boolean = False
                                    For Each oLfilter As String In oFzgSLayers
                                        If oAcPoly.Layer.ToUpper Like oLfilter Then
                                            oUse = True
                                            Exit For
                                        End If
                                    Next
                                    If oUse Then
                                        'Add Poly to Region
                                        Dim regCol As New DBObjectCollection
                                        regCol.Add(oAcPoly)
                                        ' Each polyline becomes its own region; CreateFromCurves
                                        ' builds regions that are not in the database.
                                        Dim polReg As DBObjectCollection = Autodesk.AutoCAD.DatabaseServices.Region.CreateFromCurves(regCol)
                                        If Not IsNothing(polReg) AndAlso polReg.Count > 0 Then
                                            For Each oRegion As Region In polReg
                                                'Default setting: Layer Name sample
                                                Dim oLayerId As ObjectId = TORTERIOAcTools.createLayer(Tract, oAcPoly.Database, _
                                                                                                  My.Settings.HMapSK_FzgHuellkurveLayerName, My.Settings.HMapSK_FzgHuellkurveLayerColorIndex)
                                                ' The regions are moved to the layer named in the
                                                ' settings, created with its colour index when
                                                ' needed.
                                                If oLayerId.IsValid Then
                                                    oRegion.LayerId = oLayerId
                                                End If
                                                ' The new regions are collected with the others and
                                                ' copied into the new block below.
                                                oSchraffs.Add(oRegion)
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    'Create definitive BlockDef and add to Acad Objects
                    If oSchraffs.Count > 0 Then
                        ' The new definition gets the reduced name, so later calls find it and
                        ' reuse it.
                        Dim oBlkRecNew As BlockTableRecord = New BlockTableRecord()
                        oBlkRecNew.Name = oHuellkurvenBlkNr
                        oBlkTbl.Add(oBlkRecNew)
                        Tract.AddNewlyCreatedDBObject(oBlkRecNew, True)
                        For Each oSchraff As DBObject In oSchraffs
                            Dim oSchraffEnt As Entity = oSchraff.Clone      '.Clone: Without Clone Program and Fahrzeug-Block crashes after DistanceHatch.
                            oBlkRecNew.AppendEntity(oSchraffEnt)
                            Tract.AddNewlyCreatedDBObject(oSchraffEnt, True)
                            ' Objects without an ObjectId, i.e. the regions just made, are
                            ' disposed after cloning; entities read from the source definition
                            ' stay untouched.
                            If oSchraff.ObjectId.IsNull Then oSchraff.Dispose()
                        Next
                        'Return
                        createReducedBlockDef = oHuellkurvenBlkNr
                    End If

                End If

            End If

        Catch ex As Exception
            ' Errors are reported and "" returned, so the caller inserts nothing.
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei SchraffurBlockDefintion", "TORTERIO.HMapSkNET.HMapSKFzg.createReducedBlockRef", ex)
        End Try

    End Function

    ''' <summary>
    ''' Intersection of the unbounded lines P1–P2 and P3–P4 in the XY plane; fs is the position
    ''' along P1–P2 and Z stays 0. Example: P1 (0,0), P2 (2,0), P3 (1,-1), P4 (1,1) give fs = 2 / 4
    ''' = 0.5 and the point (1,0). Parallel lines make the denominator 0 and the coordinates
    ''' infinite or NaN.
    ''' </summary>
    Private Shared Function getIntersectionPoint2D(ByVal P1() As Double, ByVal P2() As Double, ByVal P3() As Double, ByVal P4() As Double) As Double()
        '*************************************************************************************************************************************
        'Geradenschnittpunkt 2D berechnen/ermitteln
        ReDim getIntersectionPoint2D(2)
        Dim fs As Double = ((P4(0) - P3(0)) * (P1(1) - P3(1)) - (P4(1) - P3(1)) * (P1(0) - P3(0)))
        fs = fs / ((P4(1) - P3(1)) * (P2(0) - P1(0)) - (P4(0) - P3(0)) * (P2(1) - P1(1)))
        getIntersectionPoint2D(0) = P1(0) + fs * (P2(0) - P1(0))
        getIntersectionPoint2D(1) = P1(1) + fs * (P2(1) - P1(1))
    End Function

End Class
