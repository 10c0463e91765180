' Builds view rays from the lines of an exploded block, cuts them back at boundary curves, and
' draws them either as lines or as one solid hatch per group of neighbouring rays.
' getSichtFeldDefs explodes a block reference and wraps each Line on a layer that matches the day,
' night or combined layer filter in an item holding the original and a trimmable clone.
' getCuttingCurves collects boundary curves from a user selection and from the other block
' references passed in, and trimSichtFeldLinien shortens or collapses each clone against them.
' drawSichtFeldLinien appends the surviving clones, while groupSichtFeldLinien numbers the rays so
' that drawSichtFeldHatches can add extra rays along curved boundaries and fill each group.
' drawSichtFeldHatches finalizes the items it used, and myFinalize releases everything no
' transaction holds.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

Public Class HMapSKSichtFeldLines

    ''' <summary>
    ''' One view ray: the exploded original line, a copy of it that trimming shortens and drawing
    ''' appends, plus the angle, group number and boundary curve that the grouping and hatch steps
    ''' read.
    ''' </summary>
    Private Class HMapSKSichtFeldLineItem
        '***** private Collections 
        Private pOrigLineObj As Line = Nothing
        ''' <summary>
        ''' The original keeps the untrimmed geometry: trimSichtFeldLinien tests from its start
        ''' point and insertLine averages its end points, so only the clone is ever moved or
        ''' appended.
        ''' </summary>
        Private pCloneLineObj As Line = Nothing
        '***** private Props
        Private pGroupIndex As Integer = -1
        ''' <summary>
        ''' Taken from Line.Angle in the constructor; groupSichtFeldLinien may add 2π to it, and
        ''' insertLine sets it to the mean of two neighbours, so it can exceed the range of
        ''' Line.Angle.
        ''' </summary>
        Private pAngle As Double = 0
        ''' <summary>
        ''' The cutting curve that last pulled the clone's end point in. It is only referenced,
        ''' never disposed here, because the curves belong to the outer pCuttingCurves collection.
        ''' </summary>
        Private pTrimCurve As Curve = Nothing
        '***** NEW
        Friend Sub New(ByRef LineObj As Line)
            ' The line passed in is kept as is, so the item owns it and disposes it in myFinalize
            ' while it is not transaction resident.
            pOrigLineObj = LineObj
            ' A separate copy, so setting its end points, layer or appending it to a space leaves
            ' the original geometry intact for later tests.
            pCloneLineObj = pOrigLineObj.Clone
            pAngle = LineObj.Angle
        End Sub
        '***** Cleanup-Method
        Friend Sub myFinalize()
            ' Finalize drops both lines, after which isValid is False, but the item stays in any
            ' list that holds it and is skipped by the steps that check isValid.
            pTrimCurve = Nothing
            If pOrigLineObj IsNot Nothing Then
                ' An entity appended through AddNewlyCreatedDBObject belongs to the transaction
                ' and must not be disposed here; one that is already disposed is only released.
                If Not pOrigLineObj.IsTransactionResident AndAlso Not pOrigLineObj.IsDisposed Then
                    pOrigLineObj.Dispose()
                End If
                pOrigLineObj = Nothing
            End If
            If pCloneLineObj IsNot Nothing Then
                If Not pCloneLineObj.IsTransactionResident AndAlso Not pCloneLineObj.IsDisposed Then
                    pCloneLineObj.Dispose()
                End If
                pCloneLineObj = Nothing
            End If
        End Sub
        '***** CloneLine
        Friend Property CloneStartPoint As Point3d
            Get
                Return pCloneLineObj.StartPoint
            End Get
            Set(value As Point3d)
                pCloneLineObj.StartPoint = value
            End Set
        End Property
        Friend Property CloneEndPoint As Point3d
            Get
                Return pCloneLineObj.EndPoint
            End Get
            Set(value As Point3d)
                pCloneLineObj.EndPoint = value
            End Set
        End Property
        Friend Property CloneLayerID As ObjectId
            Get
                Return pCloneLineObj.LayerId
            End Get
            Set(value As ObjectId)
                pCloneLineObj.LayerId = value
            End Set
        End Property
        Friend ReadOnly Property CloneLayerName As String
            Get
                CloneLayerName = pCloneLineObj.Layer
            End Get
        End Property
        Friend ReadOnly Property OrigLayerName As String
            Get
                OrigLayerName = pOrigLineObj.Layer
            End Get
        End Property
        Friend Function getCloneLineLength() As Double
            getCloneLineLength = pCloneLineObj.Length
        End Function
        '***** Props AccessMethods
        Friend ReadOnly Property OrigLine As Line
            Get
                OrigLine = pOrigLineObj
            End Get
        End Property
        Friend ReadOnly Property CloneLine As Line
            Get
                CloneLine = pCloneLineObj
            End Get
        End Property
        Friend Property Angle As Double
            Get
                Angle = pAngle
            End Get
            Set(value As Double)
                pAngle = value
            End Set
        End Property
        ''' <summary>
        ''' True only while the clone exists, is not disposed and has positive length, so items
        ''' collapsed by trimming or finalized by another step drop out of drawing and grouping.
        ''' </summary>
        Friend Function isValid() As Boolean
            isValid = False
            If pCloneLineObj IsNot Nothing Then
                If Not pCloneLineObj.IsDisposed Then
                    If pCloneLineObj.Length > 0 Then
                        isValid = True
                    End If
                End If
            End If
        End Function
        Friend Property GroupIndex As Integer
            Get
                GroupIndex = pGroupIndex
            End Get
            Set(value As Integer)
                pGroupIndex = value
            End Set
        End Property
        ''' <summary>
        ''' Key of layer and angle; the fixed-width format makes string order follow numeric order
        ''' for non-negative angles, e.g. layer "SF" at 0.5 gives "SF|||000.500000", so a SortedList
        ''' orders by layer, then angle.
        ''' </summary>
        Friend Function getGroupKey1() As String
            Dim tmpID As String = pOrigLineObj.Layer
            Dim tmpangle As String = Format(pAngle, "000.000000")
            getGroupKey1 = tmpID + "|||" + tmpangle
        End Function
        ''' <summary>
        ''' Same key prefixed by the zero-padded group number, e.g. group 12 gives
        ''' "0000012|||SF|||000.500000", so sorting puts groups first, then layer, then angle within
        ''' a group.
        ''' </summary>
        Friend Function getGroupKey2() As String
            Dim tmpID As String = pOrigLineObj.Layer
            Dim tmpangle As String = Format(pAngle, "000.000000")
            getGroupKey2 = Format(pGroupIndex, "0000000") + "|||" + tmpID + "|||" + tmpangle
        End Function
        Friend Property trimCurve As Curve
            Get
                trimCurve = pTrimCurve
            End Get
            Set(value As Curve)
                pTrimCurve = value
            End Set
        End Property
        ''' <summary>
        ''' Predecessor of this item in key order, or Nothing when it is first or not in the list.
        ''' </summary>
        Friend Function getPrevItem(ByRef Items As SortedList(Of String, HMapSKSichtFeldLineItem)) As HMapSKSichtFeldLines.HMapSKSichtFeldLineItem
            Dim tmpItem As HMapSKSichtFeldLineItem = Nothing
            ' IndexOfValue scans the values linearly and compares them with the default equality,
            ' which for this class is reference identity.
            Dim pos As Integer = Items.IndexOfValue(Me)
            If pos > 0 Then
                tmpItem = Items.Values(pos - 1)
            End If
            getPrevItem = tmpItem
        End Function
        ''' <summary>
        ''' Successor of this item in key order, or Nothing when this item is the last one.
        ''' </summary>
        Friend Function getNextItem(ByRef Items As SortedList(Of String, HMapSKSichtFeldLineItem)) As HMapSKSichtFeldLines.HMapSKSichtFeldLineItem
            Dim tmpItem As HMapSKSichtFeldLineItem = Nothing
            Dim pos As Integer = Items.IndexOfValue(Me)
            If pos < Items.Count - 1 Then
                tmpItem = Items.Values(pos + 1)
            End If
            getNextItem = tmpItem
        End Function
        ''' <summary>
        ''' Adds rays between two neighbours until the boundary is followed closely enough; each
        ''' accepted ray goes into DestItems under its group key and splits the pair into two halves
        ''' handled recursively.
        ''' </summary>
        Friend Shared Sub insertLine(ByRef Item1 As HMapSKSichtFeldLineItem,
                                    ByRef Item2 As HMapSKSichtFeldLineItem,
                                    ByVal MaxAngDiff As Double,
                                    ByRef DestItems As SortedList(Of String, HMapSKSichtFeldLineItem))
            'Linie mit Grenzen erzeugen und zu DestItems hinzufügen
            'anschliesend wird rekursiv getestet, ob der Winkelunterschied zw.
            'der neuen Linie und den Ausgangslinien MaxAngDiff übersteigt, wenn
            'ja wird nach derselben Methode in beiden Richtungen eine neue Linie
            'erzeugt und zu DestItems hinzugefügt
            If Math.Abs(getAngleDiff(Item1.Angle, Item2.Angle)) <= MaxAngDiff Then
                ' Neighbours already close enough in angle need no ray between them; this is also
                ' where the recursion ends, since each split narrows the angle range.
                Exit Sub
            End If
            ' Without a trim curve on either side there is no boundary to follow, so a middle ray
            ' would only repeat the chord between their ends.
            If Item1.trimCurve Is Nothing AndAlso Item2.trimCurve Is Nothing Then
                Exit Sub
            End If
            Dim newLine As Line = Item1.OrigLine.Clone
            ' The new ray runs from the midpoint of both original start points to the midpoint of
            ' both original end points, e.g. (0,0)-(10,0) and (0,0)-(0,10) give (0,0)-(5,5).
            newLine.StartPoint = (Item1.OrigLine.StartPoint + Item2.OrigLine.StartPoint.GetAsVector) / 2
            newLine.EndPoint = (Item1.OrigLine.EndPoint + Item2.OrigLine.EndPoint.GetAsVector) / 2
            Dim NumIntersectPoints1 As Integer = 0
            Dim NumIntersectPoints2 As Integer = 0
            Dim IntersectPoint1 As Point3d = Nothing
            Dim IntersectPoint2 As Point3d = Nothing
            ' MaxValue marks a side without a trim curve, so the comparison below always picks a
            ' side that has one.
            Dim IntersectDistance1 As Double = Double.MaxValue
            Dim IntersectDistance2 As Double = Double.MaxValue
            If Item1.trimCurve IsNot Nothing Then
                Dim tmpIntColl As Point3dCollection = getIntersectPoints(newLine, Item1.trimCurve, Intersect.OnBothOperands)
                NumIntersectPoints1 = tmpIntColl.Count
                IntersectPoint1 = getNearestPointInCollection(newLine.StartPoint, tmpIntColl)
                IntersectDistance1 = newLine.StartPoint.DistanceTo(IntersectPoint1)
            End If
            If Item2.trimCurve IsNot Nothing Then
                Dim tmpIntColl As Point3dCollection = getIntersectPoints(newLine, Item2.trimCurve, Intersect.OnBothOperands)
                NumIntersectPoints2 = tmpIntColl.Count
                IntersectPoint2 = getNearestPointInCollection(newLine.StartPoint, tmpIntColl)
                IntersectDistance2 = newLine.StartPoint.DistanceTo(IntersectPoint2)
            End If
            Dim newItem As New HMapSKSichtFeldLineItem(newLine)
            ' The trim curve hit nearest to the new ray's start is taken, so the ray stops at the
            ' first boundary it meets; on a tie the second item's curve is used.
            If IntersectDistance1 < IntersectDistance2 Then
                newItem.trimCurve = Item1.trimCurve
                If NumIntersectPoints1 > 0 Then
                    newItem.CloneEndPoint = IntersectPoint1
                End If
            Else
                newItem.trimCurve = Item2.trimCurve
                If NumIntersectPoints2 > 0 Then
                    newItem.CloneEndPoint = IntersectPoint2
                End If
            End If
            ' Both values are directions in a default Plane, from item 1's clone end to item 2's
            ' clone end and to the new clone end; they differ only when the new end leaves the
            ' straight chord.
            Dim angDiff1 As Double = Item1.CloneEndPoint.GetVectorTo(Item2.CloneEndPoint).AngleOnPlane(New Plane)
            Dim angDiff2 As Double = Item1.CloneEndPoint.GetVectorTo(newItem.CloneEndPoint).AngleOnPlane(New Plane)
            Dim dist1 As Double = Item1.CloneEndPoint.DistanceTo(newItem.CloneEndPoint)
            Dim dist2 As Double = Item2.CloneEndPoint.DistanceTo(newItem.CloneEndPoint)
            ' Example: ends (10,0) and (0,10) with the new end trimmed to (7,7) give directions of
            ' about 2.356 and 1.976 rad, a gap over 0.01 with both distances over 0.15, so the ray
            ' is kept; an untrimmed end at (5,5) lies on the chord and is dropped.
            If Math.Abs(angDiff1 - angDiff2) > 0.01 _
                AndAlso dist1 > 0.15 _
                AndAlso dist2 > 0.15 Then
                ' The kept ray inherits item 1's group and the mean angle, which places its key
                ' between its neighbours in DestItems.
                newItem.Angle = (Item1.Angle + Item2.Angle) / 2
                newItem.GroupIndex = Item1.GroupIndex
                DestItems.Add(newItem.getGroupKey2, newItem)
                ' Both halves are refined the same way, each with one neighbour's trim curve and
                ' the new one.
                insertLine(Item1, newItem, MaxAngDiff, DestItems)
                insertLine(newItem, Item2, MaxAngDiff, DestItems)
            Else
                'Meldung: neue Grenze zu nah an der Grenze 1 oder 2
                newItem.myFinalize()
            End If
        End Sub
    End Class

    '***** Klassen-Collections ***************
    Private pSichtFeldLinienColl As List(Of HMapSKSichtFeldLineItem) = Nothing
    ''' <summary>
    ''' pSichtFeldLinienColl is created by the first AddLine and keeps every item, finalized ones
    ''' included; pCuttingCurves holds the boundary curves from getCuttingCurves and is Nothing
    ''' while none were found.
    ''' </summary>
    Private pCuttingCurves As DBObjectCollection = Nothing
    '***** NEW ********************************
    Public Sub New()
    End Sub

    '***** Cleanup-Method *********************
    Public Sub myFinalize()
        ' Items are finalized before the list is dropped so that their lines not held by a
        ' transaction are disposed.
        If pSichtFeldLinienColl IsNot Nothing Then
            For Each tmpItem As HMapSKSichtFeldLineItem In pSichtFeldLinienColl
                tmpItem.myFinalize()
            Next
            pSichtFeldLinienColl.Clear()
            pSichtFeldLinienColl = Nothing
        End If
        If pCuttingCurves IsNot Nothing Then
            For Each tmpObj As Entity In pCuttingCurves
                ' Curves opened from the database through the transaction are transaction resident
                ' and are left to it; exploded or generated curves are disposed here.
                If Not tmpObj.IsDisposed AndAlso Not tmpObj.IsTransactionResident Then
                    tmpObj.Dispose()
                End If
            Next
            pCuttingCurves.Dispose()
            pCuttingCurves = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Fills pCuttingCurves from the selection and from the block references after the first one in
    ''' QDObjIDs, and returns True only when at least one curve was collected.
    ''' </summary>
    Public Function getCuttingCurves(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                     ByRef TrAct As Transaction,
                                     ByRef QDObjIDs As ObjectIdCollection) As Boolean
        ' Only the previous collection is disposed, not the curves it held.
        If pCuttingCurves IsNot Nothing Then pCuttingCurves.Dispose()
        pCuttingCurves = New DBObjectCollection
        ' The setting separates layer names with semicolons; it is handed to getSelectionSet with
        ' commas instead.
        Dim selset As SelectionSet = TORTERIOAcTools.getSelectionSet(AcadDoc.Editor,
                                                                My.Settings.HMapSK_SichtFeldGrenzenLayerNameFilter.Replace(";", ","),
                                                                True, False,
                                                                "Begrenzungen von Sichtstrahlen wählen: ")

        'Abschneidekurven in selset aufnehmen
        If selset IsNot Nothing AndAlso selset.Count > 0 Then
            For Each SSetObjID As SelectedObject In selset
                ' Erased or invalid ids in the selection are skipped before opening.
                If SSetObjID.ObjectId.IsValid AndAlso Not SSetObjID.ObjectId.IsErased Then
                    Dim SSetObj As DBObject = getObjectByObjectID(TrAct, SSetObjID.ObjectId, OpenMode.ForRead)
                    Dim typename As String = SSetObj.GetType.ToString
                    ' The comparison uses the exact type name, so subclasses of the listed types
                    ' fall into the branch that ignores them.
                    If typename = GetType(Line).ToString Then
                        pCuttingCurves.Add(SSetObj)
                    ElseIf typename = GetType(Arc).ToString Then
                        pCuttingCurves.Add(SSetObj)
                    ElseIf typename = GetType(Circle).ToString Then
                        pCuttingCurves.Add(SSetObj)
                    ElseIf typename = GetType(Polyline).ToString Then
                        pCuttingCurves.Add(SSetObj)
                    ElseIf typename = GetType(Polyline2d).ToString Then
                        pCuttingCurves.Add(SSetObj)
                    ElseIf typename = GetType(Region).ToString Then
                        Dim tmpRegParts As New DBObjectCollection
                        ' A region is exploded into its parts; only curve parts are kept as
                        ' boundaries and the rest are disposed.
                        CType(SSetObj, Region).Explode(tmpRegParts)
                        For Each tmpPart As DBObject In tmpRegParts
                            If TypeOf tmpPart Is Curve Then
                                pCuttingCurves.Add(tmpPart)
                            Else
                                tmpPart.Dispose()
                            End If
                        Next
                    ElseIf typename = GetType(BlockReference).ToString Then
                        'nun sind die Grenzen des Blockes relevant
                        Dim tmpColl As DBObjectCollection = HMapSKFzg.getSichtFeldGrenzen(TrAct, SSetObj)
                        ' For a selected block reference its view-field boundaries from
                        ' HMapSKFzg.getSichtFeldGrenzen are used in place of the block itself.
                        If tmpColl IsNot Nothing AndAlso tmpColl.Count > 0 Then
                            For Each tmpCurve As DBObject In tmpColl
                                pCuttingCurves.Add(tmpCurve)
                            Next
                        End If
                    Else
                        'alle anderen Typen unbearbeitet lassen
                    End If
                End If
            Next
        End If

        'Abschneidekurven der anderen Blöcke der ObjIDColl in pCuttingCurves aufnehmen
        'und auf Visible=False setzen
        If QDObjIDs IsNot Nothing AndAlso QDObjIDs.Count > 1 Then
            ' Index 0 is skipped, so the first id in QDObjIDs contributes no boundaries of its
            ' own.
            For ObjIDIndex As Integer = 1 To QDObjIDs.Count - 1
                Dim tmpBlkRef As BlockReference = getObjectByObjectID(TrAct, QDObjIDs.Item(ObjIDIndex), OpenMode.ForRead)
                Dim tmpColl As DBObjectCollection = HMapSKFzg.getSichtFeldGrenzen(TrAct, tmpBlkRef)
                If tmpColl IsNot Nothing AndAlso tmpColl.Count > 0 Then
                    For Each tmpCurve As DBObject In tmpColl
                        ' Visible = False marks these boundaries; trimSichtFeldLinien tests this
                        ' flag to tell them from selected curves.
                        CType(tmpCurve, Entity).Visible = False
                        pCuttingCurves.Add(tmpCurve)
                    Next
                End If
            Next
        End If
        ' An empty collection is released so that trimSichtFeldLinien sees Nothing and reports
        ' False.
        If pCuttingCurves.Count = 0 Then
            pCuttingCurves.Dispose()
            pCuttingCurves = Nothing
        End If
        getCuttingCurves = pCuttingCurves IsNot Nothing AndAlso pCuttingCurves.Count > 0
    End Function

    ''' <summary>
    ''' Shortens every clone against the cutting curves; returns False only when either collection
    ''' is missing, otherwise True.
    ''' </summary>
    Public Function trimSichtFeldLinien(BlRefInsPnt As Point3d) As Boolean

        trimSichtFeldLinien = True

        'Abschneiderelevante Punkte finden und Endpunkte
        'des Klons entsprechend verschieben
        If pSichtFeldLinienColl IsNot Nothing AndAlso pCuttingCurves IsNot Nothing Then
            ' Curves are tested in collection order, and a clone already shortened by one curve is
            ' tested against the next one with its new end.
            For Each tmpItem As HMapSKSichtFeldLineItem In pSichtFeldLinienColl
                Dim tmpStartPoint As Point3d = tmpItem.OrigLine.StartPoint
                ' Temporary test segment from the ray's origin to the block insertion point; any
                ' crossing of it means the boundary lies between the two.
                Dim tmpLine As New Line(tmpStartPoint, BlRefInsPnt)
                For Each tmpCurve As Curve In pCuttingCurves
                    Dim intPnts As Point3dCollection = getIntersectPoints(tmpLine, tmpCurve, Intersect.OnBothOperands)
                    If intPnts IsNot Nothing Then
                        ' Exactly two crossings with a hidden boundary of another block; the ray
                        ' is blocked only if the clone meets that curve with Intersect.ExtendThis,
                        ' otherwise nothing happens and the next curve is tested.
                        If intPnts.Count = 2 AndAlso Not tmpCurve.Visible Then
                            'Blockgrenze ist nicht sichtbar, der Sichtstrahl liegt
                            'vollständig innerhalb einer Existenz
                            'CloneLinie komplett sperren
                            Dim tstPnts1 As Point3dCollection = getIntersectPoints(tmpItem.CloneLine, tmpCurve, Intersect.ExtendThis)
                            ' Setting the start to the end reduces the clone to zero length, which
                            ' removes it below; Exit For stops testing further curves for this
                            ' ray.
                            If tstPnts1 IsNot Nothing AndAlso tstPnts1.Count > 0 Then
                                tmpItem.CloneStartPoint = tmpItem.CloneEndPoint
                                Exit For
                            End If
                        ElseIf intPnts.Count > 0 Then
                            'Klonstrecke ist in einer Existenz enthalten
                            tmpItem.CloneStartPoint = tmpItem.CloneEndPoint
                            ' Any crossing with a visible or otherwise counted boundary blocks the
                            ' whole ray in the same way.
                            Exit For
                        Else
                            ' The boundary is not between origin and insertion point, so only the
                            ' clone's own crossings with it matter.
                            Dim intPnts2 As Point3dCollection = getIntersectPoints(tmpItem.CloneLine, tmpCurve, Intersect.OnBothOperands)
                            If intPnts2 IsNot Nothing AndAlso intPnts2.Count > 0 Then
                                ' Starts from the current end, so only crossings nearer to the
                                ' origin than that end can shorten the clone.
                                Dim nextIntPoint As Point3d = tmpItem.CloneEndPoint
                                Dim nextDist As Double = tmpStartPoint.DistanceTo(nextIntPoint)
                                For Each tmpPnt As Point3d In intPnts2
                                    Dim tmpDist As Double = tmpStartPoint.DistanceTo(tmpPnt)
                                    If tmpDist < nextDist Then
                                        nextDist = tmpDist
                                        nextIntPoint = tmpPnt
                                        ' The curve is recorded only when it actually moved the
                                        ' end, giving insertLine the boundary that cut the ray.
                                        tmpItem.trimCurve = tmpCurve
                                    End If
                                Next
                                ' Example: crossings at distances 4 and 7 from the origin with the
                                ' end at 10 move the end to the point at 4.
                                tmpItem.CloneEndPoint = nextIntPoint
                            Else
                                'nichts tun
                            End If
                        End If
                    Else
                        'keine Aktion
                    End If
                Next
                'Lines, die auf einen Punkt reduziert sind, löschen
                If tmpItem.getCloneLineLength <= 0 Then
                    ' Collapsed rays are finalized but stay in the list; isValid then excludes
                    ' them everywhere.
                    tmpItem.myFinalize()
                End If

                If tmpLine IsNot Nothing Then tmpLine.Dispose()
            Next
        Else
            ' Without rays or cutting curves nothing is trimmed and False is reported.
            trimSichtFeldLinien = False
        End If

    End Function

    ''' <summary>
    ''' Appends the clone of every valid item to Space within TrAct; always returns True.
    ''' </summary>
    Public Function drawSichtFeldLinien(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                        ByRef TrAct As Transaction,
                                        ByRef Space As BlockTableRecord,
                                        ByRef LayerID As ObjectId) As Boolean

        drawSichtFeldLinien = True

        If pSichtFeldLinienColl IsNot Nothing Then
            For Each tmpItem As HMapSKSichtFeldLineItem In pSichtFeldLinienColl
                If tmpItem.isValid Then
                    ' With no result-layer suffix all clones go to LayerID; otherwise each clone
                    ' goes to a copy of its own layer named with the suffix, made through
                    ' createLayerCopy.
                    If My.Settings.HMapSK_SichtFeldErgLayerSuffix Is Nothing OrElse
                        My.Settings.HMapSK_SichtFeldErgLayerSuffix.Length = 0 Then
                        tmpItem.CloneLayerID = LayerID
                    Else
                        tmpItem.CloneLayerID = TORTERIOAcTools.createLayerCopy(TrAct, AcadDoc.Database,
                                                                        tmpItem.CloneLayerName + My.Settings.HMapSK_SichtFeldErgLayerSuffix, tmpItem.CloneLayerID, True)
                    End If
                    ' Once added to the transaction the clone is transaction resident, so later
                    ' myFinalize calls leave it to the database.
                    Space.AppendEntity(tmpItem.CloneLine)
                    TrAct.AddNewlyCreatedDBObject(tmpItem.CloneLine, True)
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Assigns each valid ray a group number, first by layer and angle gaps, then joining groups
    ''' across the zero angle, then splitting by start-point distance; returns False when there are
    ''' no items.
    ''' </summary>
    Public Function groupSichtFeldLinien(AngDistMax As Double, PntDistMax As Double) As Boolean

        groupSichtFeldLinien = True

        If pSichtFeldLinienColl IsNot Nothing AndAlso pSichtFeldLinienColl.Count > 0 Then
            'ursprüngliche Linien sind im pSichtFeldLinienColl enthalten (GroupIndex unbestimmt)
            'linearen Winkelabstand in Rad errechnen
            'Linien mit gleichem Layer und angDiff = 0 finden
            'zu einem Typ samt GroupIndex zusammenfügen
            'diesen für alle Linien eintragen
            'GroupIndex-Bereinigung: 
            '                       alle Linien in die Groups 0 oder 360grd hereinziehen,
            '                       die einen angDiff <60grd zu 0 <60grd haben, wobei 60grd = parAngDistMax
            'Punktabstandbereinigung: 
            '                       Linien nach Punktabstand sortieren, (pntInsbetw als
            '                       Sekundärschlüssel)
            '                       alle Linien mit gleichem Typ und angDiff=0 mit einem PunktAbstand
            '                       < parPntDistMax in vorhergehende Gruppe einsortieren
            'Linien mit gleichem Layer und angDiff = 0 finden
            Dim dictTyp1 As SortedList(Of String, HMapSKSichtFeldLineItem)
            Dim dictTyp2 As SortedList(Of String, HMapSKSichtFeldLineItem)
            ' AngDistMax is used as an absolute angle gap in radians.
            Dim linAngDistMax As Double = Math.Abs(AngDistMax)
            Dim nextAngle As Double = Double.MinValue
            Dim lastLayerName As String = ""
            Dim groupIndex As Integer = 0
            ' Rays of one layer with the same six-decimal angle share a key; only the longer clone
            ' is kept, so duplicates never get a group number and keep their previous GroupIndex.
            dictTyp1 = New SortedList(Of String, HMapSKSichtFeldLineItem)
            For Each tmpItem As HMapSKSichtFeldLineItem In pSichtFeldLinienColl
                If tmpItem.isValid Then
                    Dim newKey As String = tmpItem.getGroupKey1
                    If dictTyp1.ContainsKey(newKey) Then
                        Dim existItem As HMapSKSichtFeldLineItem = dictTyp1.Item(newKey)
                        If existItem.getCloneLineLength < tmpItem.getCloneLineLength Then
                            dictTyp1.Item(newKey) = tmpItem
                        Else
                            'die kürzere wird verworfen
                        End If
                    Else
                        dictTyp1.Add(newKey, tmpItem)
                    End If
                End If
            Next

            'Doubletten mit gleichem Winkel aussortieren, die kürzere soll verschwinden
            dictTyp2 = New SortedList(Of String, HMapSKSichtFeldLineItem)
            ' In key order a new group opens whenever the layer changes or the angle gap to the
            ' previous ray exceeds the limit; the empty start value of lastLayerName lets the
            ' first ray open group 1.
            For Each tmpItem As KeyValuePair(Of String, HMapSKSichtFeldLineItem) In dictTyp1
                Dim tmpAngle As Double = tmpItem.Value.Angle
                If lastLayerName <> tmpItem.Value.OrigLayerName _
                    OrElse Math.Abs(getAngleDiff(nextAngle, tmpAngle)) > linAngDistMax Then
                    groupIndex += 1
                End If
                tmpItem.Value.GroupIndex = groupIndex
                nextAngle = tmpItem.Value.Angle
                lastLayerName = tmpItem.Value.OrigLayerName
                dictTyp2.Add(tmpItem.Value.getGroupKey2, tmpItem.Value)
            Next

            'GroupIndex-Bereinigung: 
            '                       alle Linien in die Group 0 oder 360grd hereinziehen,
            '                       die einen angDiff < 60grd zu 0, wobei 60grd = parAngDistMax
            Dim dictTyp3 As New SortedList(Of String, HMapSKSichtFeldLineItem)
            ' Walks the rays by group, layer and angle, so the first ray seen of each group has
            ' its lowest angle.
            Dim idxEnum As IEnumerator(Of KeyValuePair(Of String, HMapSKSichtFeldLineItem)) = dictTyp2.GetEnumerator
            Dim lastId As Integer = -1
            Dim doLastId As Integer = -1
            Do While idxEnum.MoveNext
                With idxEnum.Current
                    If .Value.GroupIndex = lastId Then
                        '... nichts zu tun ist schon drin
                    Else
                        ' When a group's lowest angle is within the limit of zero, every ray of
                        ' that group is marked for the shift below.
                        If .Value.Angle <= linAngDistMax Then
                            doLastId = .Value.GroupIndex
                        Else
                            doLastId = -1
                        End If
                    End If
                    If doLastId <> -1 Then
                        .Value.GroupIndex = doLastId
                        ' Adding 2π moves these rays to the top of the range, e.g. 0.1 becomes
                        ' about 6.383, so they sort after a ray at 6.2 on the same layer and are
                        ' compared with it in the next pass; the changed angle is kept on the
                        ' item.
                        .Value.Angle += 2 * Math.PI
                    End If
                    lastId = .Value.GroupIndex
                    ' Re-keying by layer and angle only drops the old group numbers so that
                    ' numbering can be done again with the shifted angles.
                    dictTyp3.Add(.Value.getGroupKey1, .Value)
                End With
            Loop

            'Punktabstandbereinigung: 
            '                       Linien nach Punktabstand sortieren, (pntInsbetw als
            '                       Sekundärschlüssel)
            '                       alle Linien mit gleichem Typ und angDiff=0 mit einem PunktAbstand
            '                       < parPntDistMax in vorhergehende Gruppe einsortieren
            Dim dictTyp4 As New SortedList(Of String, HMapSKSichtFeldLineItem)
            ' Second numbering pass, the same rule as the first, applied to the shifted angles.
            nextAngle = Double.MinValue
            lastLayerName = ""
            groupIndex = 0
            For Each tmpItem As KeyValuePair(Of String, HMapSKSichtFeldLineItem) In dictTyp3
                Dim tmpAngle As Double = tmpItem.Value.Angle
                If lastLayerName <> tmpItem.Value.OrigLayerName _
                    OrElse Math.Abs(getAngleDiff(nextAngle, tmpAngle)) > linAngDistMax Then
                    groupIndex += 1
                End If
                tmpItem.Value.GroupIndex = groupIndex
                nextAngle = tmpItem.Value.Angle
                lastLayerName = tmpItem.Value.OrigLayerName
                dictTyp4.Add(tmpItem.Value.getGroupKey2, tmpItem.Value)
            Next
            ' New numbers start above 1000 and only increase along the sorted order, so the
            ' existing dictTyp4 order stays valid although its keys still hold the old numbers.
            Dim lastTmpID As Integer = -1
            Dim lastPoint As Point3d
            Dim newGroupIndex As Integer = 1000
            For Each tmpItem As HMapSKSichtFeldLineItem In dictTyp4.Values
                If lastTmpID <> tmpItem.GroupIndex Then
                    newGroupIndex += 1
                Else
                    'GroupIndex ist identisch, Gruppen in der Mitte aussondern
                    If tmpItem.CloneStartPoint.DistanceTo(lastPoint) > PntDistMax Then
                        ' Within one group a ray whose clone start lies farther than PntDistMax
                        ' from the previous ray's start opens a new group, e.g. starts 3 units
                        ' apart with PntDistMax 1 split group 5 into 1002 and 1003.
                        newGroupIndex += 1
                    End If
                End If
                lastTmpID = tmpItem.GroupIndex
                lastPoint = tmpItem.CloneStartPoint
                tmpItem.GroupIndex = newGroupIndex
            Next
        Else
            'pSichtFeldLinienColl ist nichts dabei
            groupSichtFeldLinien = False
        End If
    End Function

    ''' <summary>
    ''' Turns each group into a closed fan polygon filled with a solid hatch; valid rays with a
    ''' positive GroupIndex, which groupSichtFeldLinien assigns, are used, and all of them are
    ''' finalized at the end.
    ''' </summary>
    Public Function drawSichtFeldHatches(ByRef TrAct As Transaction,
                                         ByRef Space As BlockTableRecord,
                                         ByRef LayerID As ObjectId,
                                         MaxAngDiff As Double,
                                         MaxLineLengthDiff As Double) As Boolean

        drawSichtFeldHatches = True

        'pSichtFeldLinienColl enthält Linien, für die ein SichtFeldID gefunden wurde
        'nun wird auf der Suche nach gleichartigen Linien wie in GroupSichtfeldLinien
        'der ursprülgiche pSichtFeldLinienColl mit allen Linien zur Sortierung
        'verwendet

        If pSichtFeldLinienColl IsNot Nothing AndAlso pSichtFeldLinienColl.Count > 0 Then
            Dim dictTyp1 As SortedList(Of String, HMapSKSichtFeldLineItem)
            dictTyp1 = New SortedList(Of String, HMapSKSichtFeldLineItem)
            For Each tmpItem As HMapSKSichtFeldLineItem In pSichtFeldLinienColl
                ' Rays never grouped or collapsed are excluded; duplicates by group, layer and
                ' angle keep the longer clone.
                If tmpItem.isValid AndAlso tmpItem.GroupIndex > 0 Then
                    Dim newKey As String = tmpItem.getGroupKey2
                    If dictTyp1.ContainsKey(newKey) Then
                        Dim existItem As HMapSKSichtFeldLineItem = dictTyp1.Item(newKey)
                        If existItem.getCloneLineLength < tmpItem.getCloneLineLength Then
                            dictTyp1.Item(newKey) = tmpItem
                        Else
                            'die kürzere wird verworfen
                        End If
                    Else
                        dictTyp1.Add(newKey, tmpItem)
                    End If
                End If
            Next

            ' A second list with the same entries receives the inserted rays, because dictTyp1 is
            ' being enumerated below and must not change during that loop.
            Dim dictTyp2 As New SortedList(Of String, HMapSKSichtFeldLineItem)
            For Each tmpItem As KeyValuePair(Of String, HMapSKSichtFeldLineItem) In dictTyp1
                dictTyp2.Add(tmpItem.Value.getGroupKey2, tmpItem.Value)
            Next

            'nun sind die Linien sortiert, vorige korrigieren, dann Liniengruppen zu Schraffs umbauen
            Dim doCorrectTmpItem As Boolean = False
            For Each tmpItem As KeyValuePair(Of String, HMapSKSichtFeldLineItem) In dictTyp1
                Dim tmpLineMuster As HMapSKSichtFeldLineItem = tmpItem.Value

                ' Once a ray with a trim curve has been seen, the flag stays True, so from then on
                ' every ray is paired with its predecessor.
                If tmpLineMuster.trimCurve IsNot Nothing OrElse doCorrectTmpItem Then
                    Dim vorItem As HMapSKSichtFeldLineItem = tmpLineMuster.getPrevItem(dictTyp1)
                    If vorItem IsNot Nothing AndAlso vorItem.GroupIndex = tmpLineMuster.GroupIndex Then
                        ' Rays are only inserted between neighbours of the same group; the new
                        ' rays go into dictTyp2.
                        HMapSKSichtFeldLineItem.insertLine(vorItem, tmpLineMuster, MaxAngDiff, dictTyp2)
                    Else
                        'wahrscheinlich anderer Layer, wird übersprungen
                    End If
                    doCorrectTmpItem = True
                Else
                    doCorrectTmpItem = False
                End If
            Next

            Dim lastGroupIndex As Integer = -1
            Dim GroupLayerID As ObjectId = LayerID
            ' The polyline collects the outline of one group; createHatch consumes it and the
            ' variable is reset for the next group.
            Dim AddPLine As New Polyline
            For Each tmpItem As HMapSKSichtFeldLineItem In dictTyp2.Values
                If lastGroupIndex <> tmpItem.GroupIndex Then
                    ' On the first ray the polyline is still empty, so createHatch disposes it
                    ' without drawing.
                    createHatch(TrAct, Space, GroupLayerID, AddPLine)
                    lastGroupIndex = tmpItem.GroupIndex
                    AddPLine = New Polyline
                    ' Without a valid LayerID each group's hatch goes to a suffixed copy of the
                    ' layer of the group's first ray.
                    If Not LayerID.IsValid Then GroupLayerID = TORTERIOAcTools.createLayerCopy(TrAct, Space.Database, tmpItem.CloneLayerName + My.Settings.HMapSK_SichtFeldErgLayerSuffix, tmpItem.CloneLayerID, True)
                End If
                ' Start points are inserted at the front and end points appended at the back, e.g.
                ' rays a, b, c give c-start, b-start, a-start, a-end, b-end, c-end, which closes
                ' into a fan.
                AddPLine.AddVertexAt(0, New Point2d(tmpItem.CloneStartPoint.X, tmpItem.CloneStartPoint.Y), 0, 0, 0)
                AddPLine.AddVertexAt(AddPLine.NumberOfVertices, New Point2d(tmpItem.CloneEndPoint.X, tmpItem.CloneEndPoint.Y), 0, 0, 0)
            Next
            ' The last group has no following group change, so it is hatched after the loop.
            createHatch(TrAct, Space, GroupLayerID, AddPLine)
            ' Every ray used for the hatch, inserted or original, is finalized here, so afterwards
            ' isValid is False for them and drawSichtFeldLinien skips them.
            For Each tmpItem As HMapSKSichtFeldLineItem In dictTyp2.Values
                tmpItem.myFinalize()
            Next
            dictTyp2.Clear()
            dictTyp2 = Nothing
        Else
            'pSichtFeldLinienColl ist nichts dabei
            drawSichtFeldHatches = False
        End If
    End Function

    ''' <summary>
    ''' Closes the polyline, makes it database resident so its ObjectId can serve as the hatch
    ''' boundary, adds a non-associative SOLID hatch on LayerID, then erases the polyline; always
    ''' returns True.
    ''' </summary>
    Private Function createHatch(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByRef LayerID As ObjectId, ByRef PLine As Polyline) As Boolean
        createHatch = True
        If PLine IsNot Nothing Then
            ' Two vertices, such as a group of a single ray, enclose no area, so no hatch is
            ' built.
            If PLine.NumberOfVertices > 2 Then
                Try
                    PLine.Closed = True
                    Space.AppendEntity(PLine)
                    TrAct.AddNewlyCreatedDBObject(PLine, True)
                    Dim HatchBndry As New ObjectIdCollection
                    HatchBndry.Add(PLine.ObjectId)
                    Dim NewHatch As New Hatch
                    NewHatch.HatchStyle = HatchStyle.Normal
                    NewHatch.HatchObjectType = HatchObjectType.HatchObject
                    ' The hatch is not associative, so it survives erasing its boundary polyline
                    ' below.
                    NewHatch.Associative = False
                    NewHatch.AppendLoop(HatchLoopTypes.Outermost, HatchBndry)
                    NewHatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
                    NewHatch.EvaluateHatch(False)
                    NewHatch.LayerId = LayerID
                    Space.AppendEntity(NewHatch)
                    TrAct.AddNewlyCreatedDBObject(NewHatch, True)
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Erstellen der Sichtfeld-Schraffur",
                                                     "TORTERIO.HMapSkNET.HMapSKSichtFeldLines.createHatch",
                                                     ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                Finally
                    Try
                        ' Erasing in Finally removes the temporary outline whether the hatch
                        ' succeeded or not; a failure here is ignored.
                        PLine.Erase()
                    Catch ex As Exception
                        'nichts tun
                    End Try
                End Try
            Else
                'wird nicht angezeigt
                PLine.Dispose()
            End If
            ' PLine is ByRef, so the caller's reference is cleared as well.
            PLine = Nothing
        End If
    End Function

    '***** Function getSichtFeldDefs
    Public Shared Function getSichtFeldDefs(ByRef TrAct As Transaction,
                                            ByRef BlRef As BlockReference,
                                            ByVal SichtFeldType As String) As HMapSKSichtFeldLines
        ' Returns a new instance that holds only the exploded lines whose layer matches the filter
        ' chosen by the first three letters of SichtFeldType ("TAG", "NAC" or "ALL",
        ' case-insensitive); errors are reported through TORTERIOMessaging.
        getSichtFeldDefs = New HMapSKSichtFeldLines
        Dim TmpCollection As New DBObjectCollection
        'Explode
        Try
            ' Explode yields copies that are not in the database, so everything not handed to an
            ' item has to be disposed here.
            BlRef.Explode(TmpCollection)
            If TmpCollection IsNot Nothing AndAlso TmpCollection.Count > 0 Then
                Dim filters As String() = Nothing
                ' Any other prefix leaves filters as Nothing, which leads to the layer-filter
                ' error message below.
                Select Case Left(SichtFeldType, 3).ToUpper
                    Case "TAG"
                        filters = My.Settings.HMapSK_SichtFeldDefTagLayerNameFilter.ToUpper.Split(";"c)
                    Case "NAC"
                        filters = My.Settings.HMapSK_SichtFeldDefNachtLayerNameFilter.ToUpper.Split(";"c)
                    Case "ALL"
                        filters = (My.Settings.HMapSK_SichtFeldDefTagLayerNameFilter + ";" +
                                   My.Settings.HMapSK_SichtFeldDefNachtLayerNameFilter).ToUpper.Split(";"c)
                End Select
                If filters IsNot Nothing AndAlso Not filters.GetUpperBound(0) < 0 Then
                    For Each tmpobj As Entity In TmpCollection
                        ' Exact type comparison, so only plain Line entities become rays.
                        If tmpobj.GetType.Equals(GetType(Line)) Then
                            'nur Linien kommen in Frage
                            Dim filtermatch As Boolean = False
                            Dim tmplayername As String = tmpobj.Layer.ToUpper
                            For Each tmpFilter As String In filters
                                ' Filters with * or ? are matched with Like, others by equality;
                                ' both sides are upper-case, so matching ignores case.
                                If tmpFilter.IndexOfAny({"*"c, "?"c}) >= 0 Then
                                    If tmplayername Like tmpFilter Then filtermatch = True
                                Else
                                    If tmplayername = tmpFilter Then filtermatch = True
                                End If
                                If filtermatch Then Exit For
                            Next
                            If filtermatch Then
                                'Layer wird überprüft
                                getSichtFeldDefs.AddLine(CType(tmpobj, Line))
                            Else
                                ' Lines on other layers are not needed and are disposed at once.
                                tmpobj.Dispose()
                            End If
                        Else
                            tmpobj.Dispose()
                        End If
                    Next
                Else
                    'Filter konnten nicht gefunden werden
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Filtern der Sichtfelddefinitionslinien (LayerFilter)",
                         "TORTERIO.HMapSkNET.HMapSKSichtFeldLines.getSichtFeldDefs", Nothing,
                         TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                    If TmpCollection IsNot Nothing Then TmpCollection.Dispose()
                End If
            Else
                'nichts ist gekommen, was daran liegen kann, dass da nix ist
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Filtern der Sichtfelddefinitionslinien (BlockExplode)",
                                                 "TORTERIO.HMapSkNET.HMapSKSichtFeldLines.getSichtFeldDefs",
                                                 Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                If TmpCollection IsNot Nothing Then TmpCollection.Dispose()
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Filtern der Sichtfelddefinitionslinien",
                                             "TORTERIO.HMapSkNET.HMapSKSichtFeldLines.getSichtFeldDefs",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            If TmpCollection IsNot Nothing Then
                If TmpCollection.Count > 0 Then
                    For Each tmpobj As DBObject In TmpCollection
                        tmpobj.Dispose()
                    Next
                End If
                TmpCollection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Wraps the line in a new item, which then owns it; the list is created on first use.
    ''' </summary>
    Private Sub AddLine(ByRef LineObj As Line)
        If pSichtFeldLinienColl Is Nothing Then pSichtFeldLinienColl = New List(Of HMapSKSichtFeldLineItem)
        Dim TmpLine As New HMapSKSichtFeldLineItem(LineObj)
        pSichtFeldLinienColl.Add(TmpLine)
    End Sub

    ''' <summary>
    ''' Counts every stored item, including ones finalized by trimming.
    ''' </summary>
    Friend Function LineCount() As Integer
        LineCount = 0
        If pSichtFeldLinienColl IsNot Nothing Then
            LineCount = pSichtFeldLinienColl.Count
        End If
    End Function

End Class
