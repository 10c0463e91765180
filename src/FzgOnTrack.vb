' Finds vehicle block references and curves in the drawing by position, and turns the vehicles'
' definition geometry into sight-field and approach-sight drawings. AlignmentTools locates the
' curve that starts at a given point and samples it at the project's segment distance into a
' station-keyed point list, which cAlignment caches. FzgTools recognises vehicle blocks by an
' FZGNR attribute, reads the marker blocks nested in their definitions into cPM objects and
' derives front and rear points from hatch extents. The current project in
' HMapSkProject.HMapSkProjectCurrentShared supplies the segment distance and receives object ids,
' and the shared view fields need saveViewCoordsBeforeDraw to run before setViewCoordsAfterDraw.
' HMapSK_SichtfeldDraw drives HMapSKSichtFeldLines in the order getSichtFeldDefs,
' getCuttingCurves, trimSichtFeldLinien, groupSichtFeldLinien, drawSichtFeldHatches,
' drawSichtFeldLinien, and calls myFinalize in a Finally block to release the temporary entities.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools
Imports AcGe = Autodesk.AutoCAD.Geometry
Imports AcDb = Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Container for the nested tool classes; it holds no state of its own.
''' </summary>
Public Class HMapSkTools

    ''' <summary>
    ''' Helpers for a dynamic project info block: writing a point-reference parameter pair and
    ''' resolving the block name from the settings.
    ''' </summary>
    Public Class ProjInfoBlockTools

        ''' <summary>
        ''' Sets a distance/angle parameter pair of a dynamic block so that it points from the
        ''' block's reference point to Pos. It relies on a fixed property layout: the matched
        ''' property takes the distance, the one after it takes the angle, and the one two places
        ''' after it supplies the reference point in block coordinates. Returns True only when the
        ''' name was found and both values were written. A missing name gives False without a
        ''' message, and any exception is reported and also gives False.
        ''' </summary>
        Friend Shared Function setVerweisPos(ByVal BlRef As BlockReference, ByVal Pos As Point3d, ByVal ParameterName As String) As Boolean
            Dim bRet As Boolean = False
            Try
                ' Writing dynamic property values needs the reference open for write; the check
                ' skips the upgrade when the object is already write-enabled.
                If BlRef.IsWriteEnabled = False Then BlRef.UpgradeOpen()
                Dim DynProps As DynamicBlockReferencePropertyCollection = BlRef.DynamicBlockReferencePropertyCollection

                'Index des Parameters suchen
                Dim PropIdx As Integer = 0
                ' -1 marks "not found". The index is counted by hand because the collection is
                ' walked with For Each, and the first property whose name matches, ignoring case,
                ' wins.
                Dim FoundIdx As Integer = -1
                For Each DynProp As DynamicBlockReferenceProperty In DynProps
                    If DynProp.PropertyName.ToUpper = ParameterName.ToUpper Then
                        FoundIdx = PropIdx
                        Exit For
                    End If
                    PropIdx += 1
                Next

                If FoundIdx >= 0 Then
                    ' If fewer than two properties follow the match, this index is out of range;
                    ' the exception is caught below and the function returns False.
                    Dim RefPnt As Point3d = DynProps(FoundIdx + 2).Value
                    ' The reference point is mapped to world coordinates so it can be compared
                    ' with Pos. The resulting vector is then mapped back through the inverse
                    ' transform, so distance and angle are measured in the block's own frame.
                    ' Example: a reference rotated by PI/2, with its reference point at world
                    ' (10,0) and Pos at (10,5), gives the world vector (0,5). That vector becomes
                    ' (5,0) in block space, so the angle written is 0 rather than PI/2.
                    Dim RefPntWcs As Point3d = RefPnt.TransformBy(BlRef.BlockTransform)
                    Dim VecWcs As Vector3d = RefPntWcs.GetVectorTo(Pos)
                    Dim VecBlock As Vector3d = VecWcs.TransformBy(BlRef.BlockTransform.Inverse)

                    ' The length stays in block units, as the reference's scale already applies
                    ' to it. Example: for an unrotated, unscaled reference whose reference point
                    ' maps to (10,0) and Pos (10,5), the vector is (0,5), the distance 5 and the
                    ' angle PI/2.
                    DynProps(FoundIdx).Value = VecBlock.Length
                    ' When TORTERIOAcTools2.Application.VersionMain is 16, the stored angle is
                    ' turned by PI. For any other value, the angle of the block-space vector from
                    ' the X axis of the default plane is stored unchanged. Example: a vector angle
                    ' of PI/2 is stored as 3*PI/2 when the value is 16.
                    If TORTERIOAcTools2.Application.VersionMain = 16 Then
                        DynProps(FoundIdx + 1).Value = VecBlock.AngleOnPlane(New Plane) + Math.PI
                    Else
                        DynProps(FoundIdx + 1).Value = VecBlock.AngleOnPlane(New Plane)
                    End If
                    bRet = True
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei Verweis festlegen", ex)
            End Try
            Return bRet
        End Function

        ''' <summary>
        ''' Returns the block name from HMapSK_ProjInfoBlockName with a trailing ".dwg" removed in
        ''' any letter case, so a setting that names a drawing file still yields a block name.
        ''' Example: "ProjInfo.DWG" becomes "ProjInfo", and "ProjInfo" is returned unchanged.
        ''' </summary>
        Friend Shared Function getProjInfoBlockName() As String
            Dim BlName As String = My.Settings.HMapSK_ProjInfoBlockName
            If BlName.ToUpper.EndsWith(".DWG") Then BlName = Left(BlName, BlName.Length - 4)
            Return BlName
        End Function
    End Class

    ''' <summary>
    ''' Looks up and samples the curve a vehicle travels along.
    ''' </summary>
    Public Class AlignmentTools

        ''' <summary>
        ''' Overload that locates the curve from a block attribute: the attribute's text position
        ''' point becomes the search position for the point-based overload. Returns Nothing when the
        ''' transaction is missing, the block id is invalid or erased, AttName is empty, or the
        ''' attribute is not found.
        ''' </summary>
        Friend Shared Function getAlignmentbyPos(ByVal TrAct As Transaction,
                                                 ByVal AcadDoc As Document,
                                                 ByVal BlRefID As ObjectId,
                                                 ByVal AttName As String) As cAlignment
            Dim retAlignment As cAlignment = Nothing
            If TrAct IsNot Nothing AndAlso BlRefID.IsValid = True AndAlso BlRefID.IsErased = False AndAlso String.IsNullOrEmpty(AttName) = False Then
                Dim AttRef As AttributeReference = TORTERIOAcTools2.Blocks.BlockRefGetAttRef(TrAct, BlRefID, AttName, OpenMode.ForRead)
                If AttRef IsNot Nothing Then
                    Dim AttPos As Point3d = TORTERIOAcTools2.Text.getTextPositionPoint(AttRef)
                    retAlignment = getAlignmentbyPos(TrAct, AcadDoc, AttPos)
                End If
            End If
            Return retAlignment
        End Function

        Friend Shared Function getAlignmentbyPos(ByVal TrAct As Transaction,
                                                 ByVal AcadDoc As Document,
                                                 ByVal Pos As Point3d) As cAlignment
            Dim retAlignment As cAlignment = Nothing
            ' Both selection patterns go to the shared selection helper, and "*" as the layer
            ' argument admits every layer. Only a non-empty selection is scanned.
            Dim CrvSelSet As SelectionSet = TORTERIOAcTools2.Selection.getSelectionSet_ByObjectType(AcadDoc.Editor, "*LINE*,*ALIGNMENT", "*")
            If CrvSelSet IsNot Nothing AndAlso CrvSelSet.GetObjectIds.Length > 0 Then
                Try
                    For Each EntSel As SelectedObject In CrvSelSet
                        If EntSel.ObjectId.IsValid = True AndAlso EntSel.ObjectId.IsErased = False Then
                            Dim Crv As Curve = TryCast(TrAct.GetObject(EntSel.ObjectId, OpenMode.ForRead), Curve)
                            ' A curve matches only by its start point, within 0.0001 drawing
                            ' units, so a curve whose end point lies at Pos is not found. When
                            ' several curves start there, selection order decides, and the first
                            ' one that yields a valid cAlignment is returned.
                            If Crv IsNot Nothing AndAlso Crv.StartPoint.DistanceTo(Pos) < 0.0001 Then
                                Dim NewAlignment As New cAlignment(TrAct, Crv.ObjectId)
                                ' isValidA is only True when the constructor could compute points,
                                ' which needs a current project with a positive segment distance.
                                ' Without one, every candidate is rejected and Nothing is
                                ' returned.
                                If NewAlignment.isValidA = True Then
                                    retAlignment = NewAlignment
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Unknown Error", ex, TORTERIOMessaging.MsgTypes.Warning)
                End Try
            End If
            Return retAlignment
        End Function

        ''' <summary>
        ''' Snapshot of one curve used as an alignment: its id, end points and length, plus a
        ''' station-sorted point list. The list is cached together with the length and segment
        ''' distance it was built from. pISModified starts True, so an instance counts as invalid
        ''' until a point list has been computed at least once.
        ''' </summary>
        Public Class cAlignment
            Friend ObjID As ObjectId
            Friend StartPnt As Point3d = Nothing
            Friend EndPnt As Point3d = Nothing
            Friend Length As Double = -1.0
            Private pISModified As Boolean = True
            ''' <summary>
            ''' Cache of the last computed points. It is reused only while pCachedCurveLength and
            ''' pCachedCurveSegDist equal the current values; -1 means nothing has been cached yet.
            ''' </summary>
            Private pCachedPntList As SortedList(Of Double, AlignmentPnt) = Nothing
            Private pCachedCurveLength As Double = -1.0
            Private pCachedCurveSegDist As Double = -1.0

            ''' <summary>
            ''' Reads the curve inside the caller's transaction. For an invalid, erased or non-curve
            ''' id every field keeps its default, Length stays -1 and isValidA returns False.
            ''' </summary>
            Public Sub New(ByVal TrAct As Transaction, ByVal CurveID As ObjectId)
                If TrAct IsNot Nothing AndAlso CurveID.IsValid = True AndAlso CurveID.IsErased = False Then
                    Dim Crv As Curve = TryCast(TrAct.GetObject(CurveID, OpenMode.ForRead), Curve)
                    If Crv IsNot Nothing Then
                        ObjID = CurveID
                        ' The curve id is handed to the current project's addObjIDs only when a
                        ' project exists; the construction itself does not depend on it.
                        If HMapSkProject.HMapSkProjectCurrentShared IsNot Nothing Then HMapSkProject.HMapSkProjectCurrentShared.addObjIDs(CurveID)
                        StartPnt = Crv.StartPoint
                        EndPnt = Crv.EndPoint
                        ' The distance at the end parameter is the full curve length, e.g. 125.0
                        ' for a curve 125 units long.
                        Length = Crv.GetDistanceAtParameter(Crv.EndParam)
                        ' Computing the point list here fills the cache and clears isModified,
                        ' which isValidA requires.
                        getAlignmentPoints(Crv)
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Requires a live curve id, a positive length and a point list computed since
            ''' isModified was last set to True.
            ''' </summary>
            Public Function isValidA() As Boolean
                Return ObjID.IsValid AndAlso Not ObjID.IsErased AndAlso Length > 0.0 AndAlso Not isModified
            End Function

            ''' <summary>
            ''' Setting True makes the public getAlignmentPoints skip its own cache test. The
            ''' private overload still returns the cached list when length and segment distance are
            ''' unchanged, so the list is rebuilt only when one of those differs.
            ''' </summary>
            Public Property isModified() As Boolean
                Get
                    Return pISModified
                End Get
                Set(ByVal value As Boolean)
                    pISModified = value
                End Set
            End Property

            ''' <summary>
            ''' Returns the station-sorted points of the curve, reusing the cache when nothing has
            ''' changed. When TrAct is Nothing it starts its own transaction on the curve's database
            ''' and disposes it in Finally; a caller's transaction is left open. Returns Nothing for
            ''' an invalid id, a non-positive segment distance (with a warning), any exception (a
            ''' warning without details) or an empty list.
            ''' </summary>
            Public Function getAlignmentPoints(ByVal TrAct As Transaction) As SortedList(Of Double, AlignmentPnt)
                Dim retPnts As SortedList(Of Double, AlignmentPnt) = Nothing
                Dim TrUsed As Transaction = Nothing
                Try
                    Dim bOK As Boolean = True
                    If bOK Then bOK = ObjID.IsValid AndAlso Not ObjID.IsErased
                    Dim SegDist As Double = -1.0
                    If bOK Then
                        ' Without a current project SegDist keeps -1, so the warning below is
                        ' raised and Nothing is returned.
                        If HMapSkProject.HMapSkProjectCurrentShared IsNot Nothing Then SegDist = HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist
                        If SegDist <= 0.0 Then
                            bOK = False
                            TORTERIOMessaging.MessageAdd2("Alignment SegDist muss > 0.0 sein", Nothing, TORTERIOMessaging.MsgTypes.Warning)
                        End If
                    End If

                    If bOK AndAlso retPnts Is Nothing Then
                        If TrAct Is Nothing Then
                            TrUsed = ObjID.Database.TransactionManager.StartTransaction
                        Else
                            TrUsed = TrAct
                        End If
                    End If

                    If bOK AndAlso retPnts Is Nothing Then
                        If TrUsed IsNot Nothing Then
                            ' The id is cast directly to Curve. An id of another type raises an
                            ' exception, which the Catch turns into a warning and a Nothing
                            ' result.
                            Dim Crv As Curve = TrUsed.GetObject(ObjID, OpenMode.ForRead)
                            ' Length is measured again on each call, so a curve edited since
                            ' construction is compared with the cache by its new length.
                            Length = Crv.GetDistanceAtParameter(Crv.EndParam)
                            ' A cache hit needs the same length, the same segment distance and
                            ' isModified False. Otherwise the private overload runs and its result
                            ' is marked current.
                            If pCachedPntList IsNot Nothing AndAlso pCachedCurveLength = Length AndAlso pCachedCurveSegDist = SegDist AndAlso Not isModified Then
                                retPnts = pCachedPntList
                            Else
                                retPnts = getAlignmentPoints(Crv)
                                isModified = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Fehler bei Alignment-Punktauswertung", Nothing, TORTERIOMessaging.MsgTypes.Warning)
                Finally
                    ' Only a transaction started here is disposed; the curve was only read, so
                    ' nothing is committed.
                    If TrAct Is Nothing AndAlso TrUsed IsNot Nothing Then
                        TrUsed.Dispose()
                        TrUsed = Nothing
                    End If
                End Try

                ' An empty list becomes Nothing, so callers test a single case.
                If retPnts IsNot Nothing AndAlso retPnts.Count = 0 Then retPnts = Nothing
                Return retPnts
            End Function

            ''' <summary>
            ''' Samples the curve from station 0 in steps of the project's segment distance while
            ''' the station stays below the length, so the end point itself is never sampled.
            ''' Example: length 25 with step 10 gives stations 0, 10 and 20, and length 20 gives 0
            ''' and 10. Each entry holds the point and its tangent direction and is keyed by
            ''' station, so the SortedList runs along the curve.
            ''' </summary>
            Private Function getAlignmentPoints(ByVal Curve As Curve) As SortedList(Of Double, AlignmentPnt)
                Dim retPnts As New SortedList(Of Double, AlignmentPnt)
                ' Without a current project nothing is computed. The cache and isModified are left
                ' as they were, and Nothing is returned.
                If HMapSkProject.HMapSkProjectCurrentShared IsNot Nothing Then
                    Dim SegDist As Double = HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist
                    If SegDist > 0.0 Then
                        Length = Curve.GetDistanceAtParameter(Curve.EndParam)
                        ' Unlike the public overload, this cache test ignores isModified.
                        If pCachedPntList IsNot Nothing AndAlso pCachedCurveLength = Length AndAlso pCachedCurveSegDist = SegDist Then
                            retPnts = pCachedPntList
                        Else
                            Dim Station As Double = 0.0
                            While Station < Length
                                Dim CrvPnt As Point3d = Curve.GetPointAtDist(Station)
                                ' The direction is the angle of the first derivative at the
                                ' sampled point, measured in TORTERIOAcTools2.XYPlane, in radians.
                                Dim CrvDir As Double = Curve.GetFirstDerivative(CrvPnt).AngleOnPlane(TORTERIOAcTools2.XYPlane)
                                Dim APnt As New AlignmentPnt
                                APnt.Station = Station
                                APnt.X = CrvPnt.X
                                APnt.Y = CrvPnt.Y
                                APnt.Z = CrvPnt.Z
                                APnt.Direction = CrvDir
                                retPnts.Add(Station, APnt)
                                ' Stations grow by repeated addition, so they are strictly
                                ' increasing and never collide as keys.
                                Station += SegDist
                            End While
                            ' The cache keys are stored with the list so a later call can tell
                            ' whether the curve length or the step has changed.
                            pCachedPntList = retPnts
                            pCachedCurveLength = Length
                            pCachedCurveSegDist = SegDist
                            isModified = False
                        End If
                    Else
                        ' A non-positive step clears the cache so an old list is not served later.
                        TORTERIOMessaging.MessageAdd2("Segmentierungsabstand muss > 0.0 sein.")
                        pCachedPntList = Nothing
                    End If
                End If

                If retPnts IsNot Nothing AndAlso retPnts.Count = 0 Then retPnts = Nothing
                Return retPnts
            End Function

            ''' <summary>
            ''' One sample: Station is the distance along the curve from its start, X/Y/Z is the
            ''' point on the curve and Direction is the tangent angle in radians.
            ''' </summary>
            Public Structure AlignmentPnt
                Public Station As Double
                Public X As Double
                Public Y As Double
                Public Z As Double
                Public Direction As Double
            End Structure
        End Class
    End Class

    ''' <summary>
    ''' Recognises vehicle block references and reads the marker blocks nested in their definitions.
    ''' </summary>
    Public Class FzgTools
        ''' <summary>
        ''' ToleranceDist is the distance limit used by cFZG.isEqual. Nested block names are
        ''' uppercased before they are compared with PM_BlName, so that constant has to stay in
        ''' upper case.
        ''' </summary>
        Friend Const ToleranceDist As Double = 0.001
        Friend Const PM_BlName As String = "SK_FZ_PM"
        Friend Const PM_AttName_ID As String = "ID"
        Friend Const PM_AttName_BEZ As String = "BEZ"

        ''' <summary>
        ''' Overload that takes the search position from an attribute's text position on another
        ''' block and passes HandlesNotToInclude on unchanged. Returns Nothing when the transaction
        ''' is missing, the block id is invalid or erased, AttName is empty or the attribute is not
        ''' found.
        ''' </summary>
        Friend Shared Function getFzgbyPos(ByVal TrAct As Transaction,
                                           ByVal AcadDoc As Document,
                                           ByVal BlRefID As ObjectId,
                                           ByVal AttName As String,
                                           ByVal HandlesNotToInclude As String) As cFZG
            Dim retFzg As cFZG = Nothing
            If TrAct IsNot Nothing AndAlso BlRefID.IsValid = True AndAlso BlRefID.IsErased = False AndAlso String.IsNullOrEmpty(AttName) = False Then
                Dim AttRef As AttributeReference = TORTERIOAcTools2.Blocks.BlockRefGetAttRef(TrAct, BlRefID, AttName, OpenMode.ForRead)
                If AttRef IsNot Nothing Then
                    Dim AttPos As Point3d = TORTERIOAcTools2.Text.getTextPositionPoint(AttRef)
                    retFzg = getFzgbyPos(TrAct, AcadDoc, AttPos, HandlesNotToInclude)
                End If
            End If
            Return retFzg
        End Function

        ''' <summary>
        ''' Returns the first vehicle reference whose insertion point lies within 0.0001 of Pos and
        ''' that yields a valid cFZG, skipping references whose handles are listed. Exceptions are
        ''' reported as warnings and give Nothing.
        ''' </summary>
        Friend Shared Function getFzgbyPos(ByVal TrAct As Transaction,
                                           ByVal AcadDoc As Document,
                                           ByVal Pos As Point3d,
                                           ByVal HandlesNotToInclude As String) As cFZG
            Dim retFzg As cFZG = Nothing
            Dim InsSelSet As SelectionSet = TORTERIOAcTools2.Selection.getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT", "*")
            If InsSelSet IsNot Nothing AndAlso InsSelSet.GetObjectIds.Length > 0 Then
                ' The exclusion list is semicolon separated, and wrapping it in semicolons lets
                ' each handle match only as a whole token. Example: "1A;2F" becomes ";1A;2F;", so
                ' handle 1A is skipped while handle 1 (";1;") is not. Hex writes no leading zeros,
                ' so listed handles must not have them either.
                Dim HandlesExcluded As String = (";" & HandlesNotToInclude & ";").ToUpper
                Try
                    For Each EntSel As SelectedObject In InsSelSet
                        If EntSel.ObjectId.IsValid = True AndAlso EntSel.ObjectId.IsErased = False Then
                            Dim HandleStr As String = Hex(EntSel.ObjectId.Handle.Value).ToUpper
                            If HandlesExcluded.IndexOf(";" & HandleStr & ";") < 0 Then
                                Dim BlRef As BlockReference = TrAct.GetObject(EntSel.ObjectId, OpenMode.ForRead)
                                ' isFzg is checked before the distance. The 0.0001 limit used here
                                ' is tighter than ToleranceDist.
                                If isFzg(TrAct, BlRef) AndAlso BlRef.Position.DistanceTo(Pos) < 0.0001 Then
                                    Dim NewFzg As New cFZG(TrAct, BlRef)
                                    If NewFzg.isValid = True Then
                                        retFzg = NewFzg
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Unknown Error", ex, TORTERIOMessaging.MsgTypes.Warning)
                End Try
            End If
            Return retFzg
        End Function

        ''' <summary>
        ''' A block reference counts as a vehicle when it has at least one attribute and one of them
        ''' is named FZGNR; the attribute's value is not checked.
        ''' </summary>
        Friend Shared Function isFzg(ByVal TrAct As Transaction, ByVal BlRef As BlockReference) As Boolean
            Dim bRet As Boolean = False
            If TrAct IsNot Nothing AndAlso BlRef IsNot Nothing AndAlso BlRef.AttributeCollection IsNot Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
                If TORTERIOAcTools2.Blocks.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "FZGNR", OpenMode.ForRead) IsNot Nothing Then bRet = True
            End If
            Return bRet
        End Function

        ''' <summary>
        ''' Collects a cPM for every nested block reference named PM_BlName (in any letter case) in
        ''' the vehicle's block definition. Because the definition is scanned rather than the
        ''' reference, positions are in definition coordinates and ignore the reference's insertion
        ''' point, rotation and scale. Returns Nothing rather than an empty list when no marker is
        ''' found.
        ''' </summary>
        Friend Shared Function getFzgPoints(ByVal TrAct As Transaction, ByVal FzgBlRef As BlockReference) As List(Of cPM)
            Dim retPnts As New List(Of cPM)
            If TrAct IsNot Nothing AndAlso FzgBlRef IsNot Nothing Then
                Dim FzgBTR As BlockTableRecord = TryCast(TrAct.GetObject(FzgBlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                If FzgBTR IsNot Nothing Then
                    For Each BTRObjID As ObjectId In FzgBTR
                        ' The DXF class name is checked on the id, so only block references are
                        ' opened.
                        If BTRObjID.ObjectClass.DxfName = "INSERT" Then
                            Dim PMBlRef As BlockReference = TrAct.GetObject(BTRObjID, OpenMode.ForRead)
                            If PMBlRef.Name.ToUpper = PM_BlName Then retPnts.Add(New cPM(TrAct, PMBlRef))
                        End If
                    Next
                End If
            End If
            If retPnts.Count = 0 Then retPnts = Nothing
            Return retPnts
        End Function

        ''' <summary>
        ''' Reads the markers of the definition and returns the first whose BEZ equals PM_Name
        ''' ignoring case, or Nothing.
        ''' </summary>
        Friend Shared Function getFzgPointFirst(ByVal TrAct As Transaction, ByVal FzgBlRef As BlockReference, ByVal PM_Name As String) As cPM
            Dim retPnt As cPM = Nothing
            Dim FzgPnts As List(Of cPM) = getFzgPoints(TrAct, FzgBlRef)
            If FzgPnts IsNot Nothing Then retPnt = getFzgPointFirst(FzgPnts, PM_Name)
            Return retPnt
        End Function

        ''' <summary>
        ''' The first match in definition order wins. Both sides are uppercased, so "front" matches
        ''' "FRONT".
        ''' </summary>
        Friend Shared Function getFzgPointFirst(ByVal Pnts As List(Of cPM), ByVal PntBEZ As String) As cPM
            Dim retPnt As cPM = Nothing
            For Each Pnt As cPM In Pnts
                If Pnt.Bez.ToUpper = PntBEZ.ToUpper Then
                    retPnt = Pnt
                    Exit For
                End If
            Next
            Return retPnt
        End Function

        ''' <summary>
        ''' Returns every vehicle reference in the drawing that builds a valid cFZG. Unlike the
        ''' other lookups, it returns an empty list rather than Nothing when none are found, and it
        ''' has no Catch, so errors reach the caller. Each cFZG constructor passes its id to the
        ''' current project, which therefore has to exist.
        ''' </summary>
        Friend Shared Function getFzgBlRefsInDwg(ByVal TrAct As Transaction, ByVal AcadDoc As Document) As List(Of cFZG)
            Dim retFzgs As New List(Of cFZG)
            Dim InsSelSet As SelectionSet = TORTERIOAcTools2.Selection.getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT", "*")
            If InsSelSet IsNot Nothing AndAlso InsSelSet.GetObjectIds.Length > 0 Then
                For Each EntSel As SelectedObject In InsSelSet
                    If EntSel.ObjectId.IsValid = True AndAlso EntSel.ObjectId.IsErased = False Then
                        Dim BlRef As BlockReference = TrAct.GetObject(EntSel.ObjectId, OpenMode.ForRead)
                        If isFzg(TrAct, BlRef) Then
                            Dim NewFzg As New cFZG(TrAct, BlRef)
                            If NewFzg.isValid = True Then retFzgs.Add(NewFzg)
                        End If
                        BlRef = Nothing
                    End If
                Next
            End If
            Return retFzgs
        End Function

        ''' <summary>
        ''' Explodes the reference into new entities outside the database and keeps the curves whose
        ''' layer matches HMapSK_SichtFeldGrenzenLayerNameFilter; all other entities are disposed at
        ''' once. The caller owns the returned entities. Filter entries are semicolon separated and
        ''' compared in upper case: entries containing * or ? use Like, and the others need exact
        ''' equality. Example: the filter "GRENZ*;WAND" accepts the layers "GRENZE_1" and "wand" but
        ''' not "WAND2".
        ''' </summary>
        Friend Shared Function getSichtFeldGrenzen(ByVal TrAct As Transaction, ByVal BlRef As BlockReference) As DBObjectCollection
            Dim retColl As New DBObjectCollection
            Dim TempExplodeColl As New DBObjectCollection
            Try
                ' Explode returns copies already transformed by the reference's block transform,
                ' so the boundaries lie where the vehicle appears in the drawing.
                BlRef.Explode(TempExplodeColl)

                If TempExplodeColl IsNot Nothing AndAlso TempExplodeColl.Count > 0 Then
                    Dim GrenzLayer() As String = My.Settings.HMapSK_SichtFeldGrenzenLayerNameFilter.ToUpper.Split(";"c)

                    If GrenzLayer IsNot Nothing AndAlso GrenzLayer.GetUpperBound(0) >= 0 Then
                        For Each TempObj As Entity In TempExplodeColl
                            Dim bIsGrenze As Boolean = False
                            If TypeOf TempObj Is Curve Then
                                Dim CheckLayerName As String = TempObj.Layer.ToUpper
                                For Each LayerFilterName As String In GrenzLayer
                                    If LayerFilterName.IndexOfAny("*?".ToCharArray) >= 0 Then
                                        If CheckLayerName Like LayerFilterName Then
                                            bIsGrenze = True
                                        End If
                                    Else
                                        If CheckLayerName = LayerFilterName Then
                                            bIsGrenze = True
                                        End If
                                    End If

                                    If bIsGrenze = True Then
                                        Exit For
                                    End If
                                Next
                            End If

                            If bIsGrenze = True Then
                                retColl.Add(TempObj)
                            Else
                                ' Rejected entities were never added to the database, so they are
                                ' disposed here.
                                TempObj.Dispose()
                            End If
                        Next
                    Else
                        TORTERIOMessaging.MessageAdd2("Fehler bei Filtern der Sichtfeldgrenzen (LayerFilter)")
                        If TempExplodeColl IsNot Nothing Then TempExplodeColl.Dispose()
                    End If
                Else
                    TORTERIOMessaging.MessageAdd2("Fehler bei Filtern der Sichtfeldgrenzen (BlockExplode)")
                    If TempExplodeColl IsNot Nothing Then TempExplodeColl.Dispose()
                End If

            Catch ex As Exception
                ' On failure every exploded entity is disposed and the collection is released.
                TORTERIOMessaging.MessageAdd2("Fehler bei Filtern der Sichtfeldgrenzen", ex)
                If TempExplodeColl IsNot Nothing Then
                    If TempExplodeColl.Count > 0 Then
                        For Each TempObj As DBObject In TempExplodeColl
                            TempObj.Dispose()
                        Next
                    End If
                    TempExplodeColl.Dispose()
                End If
            End Try

            Return retColl
        End Function

        ''' <summary>
        ''' Returns the world point on the vehicle's local X axis at the smallest X of all hatches
        ''' in its definition. A temporary reference at the origin, without rotation or scale, is
        ''' exploded so the hatch extents come out in definition coordinates. (MinX,0,0) is then
        ''' mapped through the real reference's transform. Example: hatches spanning x -4.5 to 0.5
        ''' and a reference at (100,50) rotated by PI/2 give (100,45.5). Without any hatch the world
        ''' origin is returned.
        ''' </summary>
        Friend Shared Function getFrontPoint(ByVal BlRef As BlockReference) As Point3d
            Dim retPnt As Point3d = Point3d.Origin
            If BlRef IsNot Nothing Then
                ' The temporary reference is never added to the database; it is disposed below
                ' together with every exploded entity.
                Dim TempBlRef As New BlockReference(Point3d.Origin, BlRef.BlockTableRecord)
                If TempBlRef IsNot Nothing Then
                    Dim TempExplodeColl As New DBObjectCollection
                    Dim MinX As Double = Double.MaxValue
                    TempBlRef.Explode(TempExplodeColl)
                    If TempExplodeColl IsNot Nothing AndAlso TempExplodeColl.Count > 0 Then
                        For Each TempObj As Entity In TempExplodeColl
                            If TypeOf TempObj Is Hatch Then
                                Dim Ext As Extents3d = TempObj.GeometricExtents
                                If Ext.MinPoint.X < MinX Then MinX = Ext.MinPoint.X
                            End If
                            TempObj.Dispose()
                        Next
                    End If
                    If TempExplodeColl IsNot Nothing Then TempExplodeColl.Dispose()
                    TempBlRef.Dispose()
                    If MinX < Double.MaxValue Then retPnt = New Point3d(MinX, 0.0, 0.0).TransformBy(BlRef.BlockTransform)
                End If
            End If
            Return retPnt
        End Function

        ''' <summary>
        ''' Mirror of getFrontPoint that uses the largest hatch X. With the same example the rear
        ''' point is local (0.5,0,0), which maps to world (100,50.5).
        ''' </summary>
        Friend Shared Function getRearPoint(ByVal BlRef As BlockReference) As Point3d
            Dim retPnt As Point3d = Point3d.Origin
            If BlRef IsNot Nothing Then
                Dim TempBlRef As New BlockReference(Point3d.Origin, BlRef.BlockTableRecord)
                If TempBlRef IsNot Nothing Then
                    Dim TempExplodeColl As New DBObjectCollection
                    Dim MaxX As Double = Double.MinValue
                    TempBlRef.Explode(TempExplodeColl)
                    If TempExplodeColl IsNot Nothing AndAlso TempExplodeColl.Count > 0 Then
                        For Each TempObj As Entity In TempExplodeColl
                            If TypeOf TempObj Is Hatch Then
                                Dim Ext As Extents3d = TempObj.GeometricExtents
                                If Ext.MaxPoint.X > MaxX Then MaxX = Ext.MaxPoint.X
                            End If
                            TempObj.Dispose()
                        Next
                    End If
                    If TempExplodeColl IsNot Nothing Then TempExplodeColl.Dispose()
                    TempBlRef.Dispose()
                    If MaxX > Double.MinValue Then retPnt = New Point3d(MaxX, 0.0, 0.0).TransformBy(BlRef.BlockTransform)
                End If
            End If
            Return retPnt
        End Function

        ''' <summary>
        ''' Marker read from a nested block reference: the values of its ID and BEZ attributes, its
        ''' layer and its insertion point. When built by getFzgPoints, the position is in the parent
        ''' block definition's coordinates.
        ''' </summary>
        Public Class cPM
            Friend ID As String
            Friend Bez As String
            Friend Layer As String
            Friend Pos As Point3d

            ''' <summary>
            ''' Empty constructor for Clone, which fills the fields itself.
            ''' </summary>
            Public Sub New()
            End Sub

            Public Sub New(ByVal TrAct As Transaction, ByVal BlRef As BlockReference)
                ID = TORTERIOAcTools2.Blocks.BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, PM_AttName_ID)
                Bez = TORTERIOAcTools2.Blocks.BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, PM_AttName_BEZ)
                Layer = BlRef.Layer
                Pos = BlRef.Position
            End Sub

            Public Function X() As Double
                Return Pos.X
            End Function

            Public Function Y() As Double
                Return Pos.Y
            End Function

            Public Function Z() As Double
                Return Pos.Z
            End Function

            ''' <summary>
            ''' Lookup key built from the trimmed BEZ and ID in upper case. Example: Bez " Front "
            ''' and ID "7" give "FRONT..(7)".
            ''' </summary>
            Public Function Key() As String
                Return (Bez.Trim & "..(" & ID.Trim & ")").ToUpper
            End Function

            ''' <summary>
            ''' A marker needs an ID and a layer; BEZ may be empty.
            ''' </summary>
            Public Function isValid() As Boolean
                Return Not String.IsNullOrEmpty(ID) AndAlso Not String.IsNullOrEmpty(Layer)
            End Function

            ''' <summary>
            ''' Field-by-field copy. Pos is a Point3d structure, so the copy holds its own value.
            ''' </summary>
            Public Function Clone() As cPM
                Dim retPM As New cPM
                retPM.ID = ID
                retPM.Bez = Bez
                retPM.Layer = Layer
                retPM.Pos = Pos
                Return retPM
            End Function
        End Class

        ''' <summary>
        ''' Snapshot of a vehicle reference taken at construction: object id, definition id, number,
        ''' designation, insertion point, rotation, transform and the marker list of its definition.
        ''' The fields are not refreshed if the reference is edited later.
        ''' </summary>
        Public Class cFZG
            Friend ObjID As ObjectId
            Friend BlockTabRecID As ObjectId
            Friend Nr As Integer = -1
            Friend Bez As String = ""
            Friend InsPnt As Point3d
            Friend InsRot As Double
            Friend InsMat As Matrix3d
            Friend PMsDef As List(Of cPM) = Nothing
            Private pPMBlDefAH As cPM = Nothing
            Private pPMBlDefAH_evaluated As Boolean = False
            Private pPMBlDefAP As cPM = Nothing
            Private pPMBlDefAP_evaluated As Boolean = False
            Private pPMBlDefLP As cPM = Nothing
            Private pPMBlDefLP_evaluated As Boolean = False

            Public Sub New(ByVal TrAct As Transaction, ByVal BlRef As BlockReference)
                ObjID = BlRef.ObjectId
                ' The current project is used here without a check, so a cFZG can only be built
                ' while HMapSkProjectCurrentShared is set.
                HMapSkProject.HMapSkProjectCurrentShared.addObjIDs(ObjID)
                BlockTabRecID = BlRef.BlockTableRecord
                ' Val reads the leading number of the FZGNR text and CInt rounds it. "12" and
                ' "12a" both give 12, "2.5" gives 2 under banker's rounding, and text without a
                ' number gives 0.
                Nr = CInt(Val(TORTERIOAcTools2.Blocks.BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, "FZGNR")))
                Bez = TORTERIOAcTools2.Blocks.BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, "FZGBEZ")
                InsPnt = BlRef.Position
                InsRot = BlRef.Rotation
                InsMat = BlRef.BlockTransform
                PMsDef = FzgTools.getFzgPoints(TrAct, BlRef)
            End Sub

            ''' <summary>
            ''' A reference whose definition holds no marker blocks is never valid, so the lookups
            ''' above skip it.
            ''' </summary>
            Public Function isValid() As Boolean
                Return ObjID.IsValid AndAlso Not ObjID.IsErased AndAlso PMsDef IsNot Nothing AndAlso PMsDef.Count > 0
            End Function

            ''' <summary>
            ''' Returns the first marker whose uppercased ID equals IDStr as passed in; the property
            ''' getters below pass upper-case literals.
            ''' </summary>
            Friend Function getPMBlDef_byID(ByVal IDStr As String) As cPM
                Dim retPM As cPM = Nothing
                If PMsDef IsNot Nothing Then
                    For Each PM As cPM In PMsDef
                        If PM.ID.ToUpper = IDStr Then
                            retPM = PM
                            Exit For
                        End If
                    Next
                End If
                Return retPM
            End Function

            ''' <summary>
            ''' The evaluated flag is kept separate from the value, so a missing marker (stored as
            ''' Nothing) is searched for only once. PMBlDefAP and PMBlDefLP follow the same pattern.
            ''' </summary>
            Public ReadOnly Property PMBlDefAH() As cPM
                Get
                    If pPMBlDefAH_evaluated = False Then
                        pPMBlDefAH = getPMBlDef_byID("AH")
                        pPMBlDefAH_evaluated = True
                    End If
                    Return pPMBlDefAH
                End Get
            End Property

            Public ReadOnly Property PMBlDefAP() As cPM
                Get
                    If pPMBlDefAP_evaluated = False Then
                        pPMBlDefAP = getPMBlDef_byID("AP")
                        pPMBlDefAP_evaluated = True
                    End If
                    Return pPMBlDefAP
                End Get
            End Property

            Public ReadOnly Property PMBlDefLP() As cPM
                Get
                    If pPMBlDefLP_evaluated = False Then
                        pPMBlDefLP = getPMBlDef_byID("LP")
                        pPMBlDefLP_evaluated = True
                    End If
                    Return pPMBlDefLP
                End Get
            End Property

            ''' <summary>
            ''' Two snapshots are equal when they have the same handle value and insertion points
            ''' within ToleranceDist. They also need the same marker count, with matching ID, BEZ
            ''' and position (within the tolerance) at each index. Markers are compared by index, so
            ''' the same markers in another order count as different, and ID and BEZ are compared
            ''' case-sensitively.
            ''' </summary>
            Public Function isEqual(ByVal Fzg2 As cFZG) As Boolean
                Dim bRet As Boolean = True
                If bRet Then bRet = (ObjID.Handle.Value = Fzg2.ObjID.Handle.Value)
                If bRet Then bRet = (InsPnt.DistanceTo(Fzg2.InsPnt) <= ToleranceDist)
                If bRet Then bRet = (PMsDef IsNot Nothing AndAlso Fzg2.PMsDef IsNot Nothing)
                If bRet Then bRet = (PMsDef.Count = Fzg2.PMsDef.Count)
                If bRet Then
                    For PIdx As Integer = 0 To PMsDef.Count - 1
                        If bRet Then bRet = (PMsDef(PIdx).ID = Fzg2.PMsDef(PIdx).ID)
                        If bRet Then bRet = (PMsDef(PIdx).Bez = Fzg2.PMsDef(PIdx).Bez)
                        If bRet Then bRet = (PMsDef(PIdx).Pos.DistanceTo(Fzg2.PMsDef(PIdx).Pos) < ToleranceDist)
                        If bRet = False Then
                            Exit For
                        End If
                    Next
                End If
                Return bRet
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Draws and erases quick-draw, sight-field and approach-sight geometry, and pans the view
    ''' along the current alignment.
    ''' </summary>
    Public Class FzgOnTrack
        ''' <summary>
        ''' Selection pattern for boundary curves and for erasing approach-sight geometry; "*LINE*"
        ''' also admits the polyline types.
        ''' </summary>
        Friend Const SichtFeldLinienObjectTypeFilter As String = "*LINE*,CIRCLE,ARC"

        ''' <summary>
        ''' View center and alignment station saved before a move. -1 means no station has been
        ''' saved yet.
        ''' </summary>
        Private Shared pViewCenPnt As Point2d = Nothing
        Private Shared pViewCenLastDistOnPoly As Double = -1.0

        ''' <summary>
        ''' Erases quick-draw objects in two passes. The first pass takes everything on layers whose
        ''' name ends with HMapSK_QuickDrawLayerSuffix, limited to block references when BlocksOnly
        ''' is True. The second pass takes every object found by the extended-data application name
        ''' passed below, whatever BlocksOnly says. Does nothing without an active document or a
        ''' transaction.
        ''' </summary>
        Friend Shared Sub eraseQDObjects(ByVal TrAct As Transaction, ByVal BlocksOnly As Boolean)

            If AppLoad.AppInitialize.DocumentActive Is Nothing Then Exit Sub
            If TrAct Is Nothing Then Exit Sub

            ' Example: the suffix "_QD" gives the layer pattern "*_QD".
            Dim LayerFilter As String = "*" & My.Settings.HMapSK_QuickDrawLayerSuffix
            Dim ObjectTypeFilter As String = "*"
            If BlocksOnly = True Then ObjectTypeFilter = "INSERT"
            Dim QDObjSelSet As SelectionSet = TORTERIOAcTools2.Selection.getSelectionSet_ByObjectType(AppLoad.AppInitialize.DocumentActive.Editor, ObjectTypeFilter, LayerFilter)
            If QDObjSelSet IsNot Nothing AndAlso QDObjSelSet.GetObjectIds IsNot Nothing Then
                For Each QDObj As ObjectId In QDObjSelSet.GetObjectIds
                    ' Objects are opened for write in the caller's transaction, so the erase only
                    ' becomes permanent when that transaction is committed.
                    Dim Obj As DBObject = TrAct.GetObject(QDObj, OpenMode.ForWrite)
                    Obj.Erase()
                Next
            End If

            Dim QDEEDObjSelSet As SelectionSet = TORTERIOAcTools2.Selection.getSelectionSet_ByEEDAppName(AppLoad.AppInitialize.DocumentActive.Editor, "ISHXHMapSK_QD2")
            If QDEEDObjSelSet IsNot Nothing AndAlso QDEEDObjSelSet.GetObjectIds IsNot Nothing Then
                For Each QDObj As ObjectId In QDEEDObjSelSet.GetObjectIds
                    Dim Obj As DBObject = TrAct.GetObject(QDObj, OpenMode.ForWrite)
                    Obj.Erase()
                Next
            End If
        End Sub


        ''' <summary>
        ''' Zeichnen der Sichtliniengeometrie
        ''' </summary>
        Public Shared Sub HMapSK_SichtfeldDraw(ByVal AcadDoc As Document,
                                               ByVal TrAct As Transaction,
                                               ByVal ModSp As BlockTableRecord,
                                               ByVal FzgInsertedObjIDs As ObjectIdCollection)

            ' The temporary sight-field object is declared outside the Try so the Finally block
            ' can release it whatever happened.
            Dim SichtFeldSettings As HMapSKSichtFeldLines = Nothing
            Dim KantenColl As DBObjectCollection = Nothing
            Try
                Dim FzgBlRef As BlockReference = Nothing
                ' Only the first id supplies the sight-line definitions; getCuttingCurves
                ' additionally reads the boundary curves of the ids from index 1 on.
                If FzgInsertedObjIDs IsNot Nothing AndAlso FzgInsertedObjIDs.Count > 0 Then
                    FzgBlRef = TrAct.GetObject(FzgInsertedObjIDs(0), OpenMode.ForRead)
                End If

                If FzgBlRef IsNot Nothing Then

                    ' With no result-layer suffix, every result goes to the single
                    ' HMapSK_SichtFeldErgLayerName layer. With a suffix this id stays Null, and
                    ' drawSichtFeldLinien and drawSichtFeldHatches create suffixed copies of each
                    ' line's layer instead.
                    Dim SichtFeldHatchLayerID As ObjectId = ObjectId.Null

                    'Layer fuer Ergebnis bereitstellen
                    If My.Settings.HMapSK_SichtFeldErgLayerSuffix Is Nothing _
                        OrElse My.Settings.HMapSK_SichtFeldErgLayerSuffix.Length = 0 Then
                        SichtFeldHatchLayerID = TORTERIOAcTools2.General.createLayer(TrAct, AcadDoc.Database, My.Settings.HMapSK_SichtFeldErgLayerName)
                    End If

                    'Linien definieren
                    SichtFeldSettings = HMapSKSichtFeldLines.getSichtFeldDefs(TrAct, FzgBlRef, AppLoad.HMapSkMainUI.COMB_SichtFeldType.Text)
                    If SichtFeldSettings IsNot Nothing AndAlso SichtFeldSettings.LineCount > 0 Then

                        'Grenzkurven bestimmen 
                        If SichtFeldSettings.getCuttingCurves(AcadDoc, TrAct, FzgInsertedObjIDs) Then

                            If My.Settings.HMapSK_SichtFeldDrawOnline = False Then
                                'nur anzeigen, wenn nicht GetSelection Online
                                If KantenColl IsNot Nothing Then
                                    TORTERIOAcTools2.CommandLine.AcSendMessage(KantenColl.Count.ToString & " CutEnts / " & SichtFeldSettings.LineCount.ToString & " SichtEnts selektiert")
                                End If
                            End If

                            Dim PGrenzSel As New DBObjectCollection
                            Dim FzgPos As AcGe.Point3d = FzgBlRef.Position
                            If SichtFeldSettings.trimSichtFeldLinien(FzgPos) Then

                                If AppLoad.HMapSkMainUI.CHK_QuckDrawSichtfeldschraffur.Checked = True Then
                                    ' AngDistMax (radians) and PntDistMin split groups in
                                    ' groupSichtFeldLinien. The hatch step receives AngDistMax /
                                    ' 1000 = 0.00012 as its limit, so almost any angular gap
                                    ' between neighbouring lines leads to inserted in-between
                                    ' lines.
                                    Dim AngDistMax As Double = 0.12
                                    Dim PntDistMin As Double = 0.75 'm
                                    If SichtFeldSettings.groupSichtFeldLinien(AngDistMax, PntDistMin) Then
                                        ' Hatching runs before the lines are drawn. Items that
                                        ' drawSichtFeldHatches finalizes are then skipped by
                                        ' drawSichtFeldLinien.
                                        SichtFeldSettings.drawSichtFeldHatches(TrAct, ModSp, SichtFeldHatchLayerID, AngDistMax / 1000, PntDistMin)
                                    End If
                                End If
                            End If
                        Else
                            'keine grenzen gewählt
                            'nur anzeigen, wenn nicht GetSelection Online
                            If My.Settings.HMapSK_SichtFeldDrawOnline = False Then TORTERIOAcTools2.CommandLine.AcSendMessage(vbCr & "keine Grenzeelemente fuer Sichtfeld gewaehlt!")
                        End If

                        'Sicht-Linien zeichnen
                        If SichtFeldSettings.drawSichtFeldLinien(AcadDoc, TrAct, ModSp, SichtFeldHatchLayerID) Then
                        End If
                    Else
                        'nur anzeigen, wenn nicht GetSelection Online
                        'keine Linieninfos lieferbar
                        If My.Settings.HMapSK_SichtFeldDrawOnline = False Then TORTERIOAcTools2.CommandLine.AcSendMessage(vbCr & "Aus gezeigter Fahrzeugblockreferenz konnten keine SichtFeld-Definitionslinien erkannt werden")
                    End If

                End If
            Catch ex As Exception
                ' Errors are reported here; the Finally block still disposes the temporary lines
                ' and boundary copies that were not added to the database.
                TORTERIOMessaging.MessageAdd2("Fehler bei Erstellen von Sichtbereich-Ergebnis", ex)
            Finally
                Try
                    If SichtFeldSettings IsNot Nothing Then
                        SichtFeldSettings.myFinalize()
                        SichtFeldSettings = Nothing
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Fehler bei Lösen von temporaerem Sichtbereich-Ergebnis", ex)
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Labels a wheel block with the difference between FzgWinkel and the wheel's rotation, in
        ''' degrees with two decimals, centred on the wheel and rotated with it. It only runs when
        ''' HMapSK_FzgDrawAngleAsText is on and isQuickDraw is True; otherwise, and after an
        ''' exception, ObjectId.Null is returned. An existing, non-erased text is updated in place;
        ''' otherwise a new one is added to ModSp.
        ''' </summary>
        Public Shared Function drawFzg_RadWinkelText(ByVal TrAct As Transaction,
                                               ByVal ModSp As BlockTableRecord,
                                               ByVal LayerID As ObjectId,
                                               ByVal FzgWinkel As Double,
                                               ByVal RadBlRefID As ObjectId,
                                               ByVal ExistingRadTextID As ObjectId,
                                               ByVal isQuickDraw As Boolean) As ObjectId
            Dim ExistingOrCreatedTextID As ObjectId

            If My.Settings.HMapSK_FzgDrawAngleAsText = True AndAlso isQuickDraw = True Then
                Try
                    Dim FzgBR As BlockReference
                    FzgBR = TrAct.GetObject(RadBlRefID, OpenMode.ForRead)

                    'Winkeldifferenz Fzg zu Rad
                    Dim dAng As Double = TORTERIOAcTools2.TORTERIOMath.getAngleDiff(FzgWinkel, FzgBR.Rotation)

                    Dim TxtObj As DBText
                    If ExistingRadTextID.IsValid = True AndAlso ExistingRadTextID.IsErased = False Then
                        TxtObj = TrAct.GetObject(ExistingRadTextID, OpenMode.ForWrite)
                    Else
                        TxtObj = New DBText
                    End If
                    ' Example: a difference of 0.0523599 radians is written as "3.00".
                    TxtObj.TextString = Format(dAng / Math.PI * 180.0, "0.00")
                    TxtObj.Position = FzgBR.Position
                    ' With centred horizontal and middle vertical modes, the text is placed by
                    ' AlignmentPoint, so both points are set to the wheel position.
                    TxtObj.HorizontalMode = TextHorizontalMode.TextCenter
                    TxtObj.VerticalMode = TextVerticalMode.TextVerticalMid
                    TxtObj.AlignmentPoint = FzgBR.Position
                    TxtObj.Rotation = FzgBR.Rotation
                    TxtObj.Height = 0.2
                    If LayerID.IsValid = True Then TxtObj.LayerId = LayerID

                    ' A reused text is already in the database; only a new one is appended and
                    ' registered with the transaction.
                    If ExistingRadTextID.IsValid = False OrElse ExistingRadTextID.IsErased = True Then
                        ModSp.AppendEntity(TxtObj)
                        TrAct.AddNewlyCreatedDBObject(TxtObj, True)
                    End If

                    ' Draw asks the entity to display itself right away, before the transaction
                    ' ends.
                    TxtObj.Draw()

                    ExistingOrCreatedTextID = TxtObj.ObjectId
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Fehler bei Beschriftung des Radwinkels", ex)
                End Try
            End If

            Return ExistingOrCreatedTextID
        End Function

        ''' <summary>
        ''' Löschen der Sichtliniengeometrie
        ''' </summary>
        Public Shared Sub HMapSK_SichtfeldErase(ByVal AcadDoc As Document, ByVal TrAct As Transaction)
            ' Erases every entity on the sight-field result layers, chosen the same way
            ' HMapSK_SichtfeldDraw chooses them: the single result layer when no suffix is set,
            ' otherwise every layer whose name ends with the suffix. An error is reported and ends
            ' the loop.
            Try
                Dim SinsSelSet As SelectionSet = Nothing
                If My.Settings.HMapSK_SichtFeldErgLayerSuffix Is Nothing _
                    OrElse My.Settings.HMapSK_SichtFeldErgLayerSuffix.Length = 0 Then
                    SinsSelSet = TORTERIOAcTools2.Selection.getSelectionSet_ByObjectType(AcadDoc.Editor, "*", My.Settings.HMapSK_SichtFeldErgLayerName)
                Else
                    SinsSelSet = TORTERIOAcTools2.Selection.getSelectionSet_ByObjectType(AcadDoc.Editor, "*",
                                                                        "*" & My.Settings.HMapSK_SichtFeldErgLayerSuffix)
                End If
                If SinsSelSet IsNot Nothing AndAlso SinsSelSet.GetObjectIds.Length > 0 Then
                    For Each EntSel As SelectedObject In SinsSelSet
                        If EntSel.ObjectId.IsValid = True AndAlso EntSel.ObjectId.IsErased = False Then
                            TrAct.GetObject(EntSel.ObjectId, OpenMode.ForWrite).Erase(True)
                        End If
                    Next

                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei Löschen der Elemente von Sichtbereich-Ergebnis-Layer", ex)
            Finally
            End Try
        End Sub

        ''' <summary>
        ''' Zeichnen der Anfahrtssicht-Geometrie
        ''' </summary>
        Public Shared Sub HMapSK_SichtAnfahrtDraw(ByVal AcadDoc As Document,
                                                  ByVal TrAct As Transaction,
                                                  ByVal ModSp As BlockTableRecord,
                                                  ByVal FzgInsertedObjIDs As ObjectIdCollection)


            ' Draws the approach-sight area around the vehicle chain. The front point comes from
            ' the first reference and the rear point from the last non-axle reference, each with a
            ' radius read from the UI.
            Try
                If TrAct IsNot Nothing AndAlso ModSp IsNot Nothing Then
                    ' ModSp has to be open for write before entities are appended.
                    If ModSp.IsWriteEnabled = False Then ModSp.UpgradeOpen()
                    Dim FrontFzgBlRef As BlockReference = Nothing
                    Dim RearFzgBlRef As BlockReference = Nothing
                    If FzgInsertedObjIDs IsNot Nothing AndAlso FzgInsertedObjIDs.Count > 0 Then
                        FrontFzgBlRef = TrAct.GetObject(FzgInsertedObjIDs(0), OpenMode.ForRead)

                        ' Walks backwards to find the last reference whose block name does not
                        ' start with "SK_FZ_ACHSE". If every entry is such a block, the loop ends
                        ' on the entry at index 0, so the front reference also serves as the rear.
                        For AttIndex As Integer = FzgInsertedObjIDs.Count - 1 To 0 Step -1
                            RearFzgBlRef = TryCast(TrAct.GetObject(FzgInsertedObjIDs(AttIndex), OpenMode.ForRead), BlockReference)
                            If RearFzgBlRef IsNot Nothing AndAlso
                                TORTERIOAcTools2.Blocks.getBlockName(TrAct, RearFzgBlRef).ToUpper.StartsWith("SK_FZ_ACHSE") = False Then
                                Exit For
                            End If
                        Next

                        If FrontFzgBlRef IsNot Nothing AndAlso RearFzgBlRef IsNot Nothing Then
                            ' getFrontPoint and getRearPoint return the world origin when a block
                            ' holds no hatch, and the geometry is then built around that point.
                            Dim FzgFrontPnt As AcGe.Point3d = FzgTools.getFrontPoint(FrontFzgBlRef)
                            Dim FzgRearPnt As AcGe.Point3d = FzgTools.getRearPoint(RearFzgBlRef)
                            Dim VorneMeter As String = AppLoad.HMapSkMainUI.COMB_AnfahrtSichtVorne.Text
                            Dim HintenMeter As String = AppLoad.HMapSkMainUI.COMB_AnfahrtSichtHinten.Text
                            Dim VorneSicht As Double = 0
                            Dim HintenSicht As Double = 0
                            ' Val reads the leading number, so "30 m" gives 30 and text without a
                            ' number gives 0. When the text contains "(", the part that
                            ' TORTERIO_StringPart2 takes between "(" and ")" goes to Val instead.
                            If VorneMeter.IndexOf("("c) < 0 Then
                                VorneSicht = Val(VorneMeter)
                            Else
                                VorneSicht = Val(TORTERIOString.TORTERIO_StringPart2(VorneMeter, 0, "(", ")"))
                            End If
                            If HintenMeter.IndexOf("("c) < 0 Then
                                HintenSicht = Val(HintenMeter)
                            Else
                                HintenSicht = Val(TORTERIOString.TORTERIO_StringPart2(HintenMeter, 0, "(", ")"))
                            End If

                            ' Nothing is drawn when both distances are zero or negative.
                            If VorneSicht > 0 OrElse HintenSicht > 0 Then
                                'Layer erzeugen
                                Dim AnfahrtSichtLayerID As ObjectId = Nothing
                                AnfahrtSichtLayerID = TORTERIOAcTools2.General.createLayer(TrAct, AcadDoc.Database,
                                                                                My.Settings.HMapSK_SichtAnfahrtLayerName,
                                                                                My.Settings.HMapSK_SichtAnfahrtLayerColorIndex,
                                                                                -1,
                                                                                0.0,
                                                                                My.Settings.HMapSK_SichtAnfahrtLayerLineType,
                                                                                True, True)

                                Dim FzgVorneCircle As Circle = Nothing
                                Dim FzgHintenCircle As Circle = Nothing
                                If VorneSicht > 0 Then FzgVorneCircle = New Circle(FzgFrontPnt, New Vector3d(0, 0, 1), VorneSicht)
                                If HintenSicht > 0 Then FzgHintenCircle = New Circle(FzgRearPnt, New Vector3d(0, 0, 1), HintenSicht)

                                ' With both distances, a closed outline is drawn. Each vertex is
                                ' inserted at index 0, so the final order is rear(-PI/2),
                                ' rear(+PI/2), front(+PI/2), front(-PI/2). A bulge of 1 is a half
                                ' circle, so the segment between the two rear points and the one
                                ' between the two front points are half circles; the other two
                                ' segments are straight sides.
                                If FzgVorneCircle IsNot Nothing AndAlso FzgHintenCircle IsNot Nothing Then
                                    'Pgon erzeugen
                                    Dim PgonAnfahrtSicht As New Polyline
                                    PgonAnfahrtSicht.AddVertexAt(0, TORTERIOAcTools2.TORTERIOMath.getPolarPoint(FzgFrontPnt, VorneSicht, FrontFzgBlRef.Rotation - Math.PI / 2.0).Convert2d(New Plane), 0, 0, 0)
                                    PgonAnfahrtSicht.AddVertexAt(0, TORTERIOAcTools2.TORTERIOMath.getPolarPoint(FzgFrontPnt, VorneSicht, FrontFzgBlRef.Rotation + Math.PI / 2.0).Convert2d(New Plane), 1, 0, 0)
                                    PgonAnfahrtSicht.AddVertexAt(0, TORTERIOAcTools2.TORTERIOMath.getPolarPoint(FzgRearPnt, HintenSicht, RearFzgBlRef.Rotation + Math.PI / 2.0).Convert2d(New Plane), 0, 0, 0)
                                    PgonAnfahrtSicht.AddVertexAt(0, TORTERIOAcTools2.TORTERIOMath.getPolarPoint(FzgRearPnt, HintenSicht, RearFzgBlRef.Rotation - Math.PI / 2.0).Convert2d(New Plane), 1, 0, 0)
                                    PgonAnfahrtSicht.Closed = True
                                    PgonAnfahrtSicht.LayerId = AnfahrtSichtLayerID
                                    ModSp.AppendEntity(PgonAnfahrtSicht)
                                    TrAct.AddNewlyCreatedDBObject(PgonAnfahrtSicht, True)

                                    'Circles 2 dispose
                                    FzgVorneCircle.Dispose()
                                    ' In this branch the circles only served as flags. They were
                                    ' never added to the database, so they are disposed.
                                    FzgVorneCircle = Nothing
                                    FzgHintenCircle.Dispose()
                                    FzgHintenCircle = Nothing
                                ElseIf FzgVorneCircle IsNot Nothing Then
                                    FzgVorneCircle.LayerId = AnfahrtSichtLayerID
                                    ModSp.AppendEntity(FzgVorneCircle)
                                    TrAct.AddNewlyCreatedDBObject(FzgVorneCircle, True)
                                ElseIf FzgHintenCircle IsNot Nothing Then
                                    FzgHintenCircle.LayerId = AnfahrtSichtLayerID
                                    ModSp.AppendEntity(FzgHintenCircle)
                                    TrAct.AddNewlyCreatedDBObject(FzgHintenCircle, True)
                                End If

                            End If
                        Else
                            TORTERIOMessaging.MessageAdd2("Keine Fahrzeuge in Schnellansicht positioniert (1)")
                        End If
                    Else
                        TORTERIOMessaging.MessageAdd2("Keine Fahrzeuge in Schnellansicht positioniert (2)")
                    End If
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Anfahrtssicht-Geometrie", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Löschen der Anfahrtssicht-Geometrie
        ''' </summary>
        Public Shared Sub HMapSK_SichtAnfahrtErase(ByVal AcadDoc As Document, ByVal TrAct As Transaction)
            ' Erases lines, polylines, circles and arcs on HMapSK_SichtAnfahrtLayerName, which
            ' takes in the outline and circles from HMapSK_SichtAnfahrtDraw. Nothing is erased
            ' when the layer setting is empty.
            Try
                Dim SinsSelSet As SelectionSet = Nothing
                If My.Settings.HMapSK_SichtAnfahrtLayerName IsNot Nothing _
                    AndAlso My.Settings.HMapSK_SichtAnfahrtLayerName.Length > 0 Then
                    SinsSelSet = TORTERIOAcTools2.Selection.getSelectionSet_ByObjectType(AcadDoc.Editor, SichtFeldLinienObjectTypeFilter, My.Settings.HMapSK_SichtAnfahrtLayerName)
                End If
                If SinsSelSet IsNot Nothing AndAlso SinsSelSet.GetObjectIds.Length > 0 Then
                    For Each EntSel As SelectedObject In SinsSelSet
                        If EntSel.ObjectId.IsValid = True AndAlso EntSel.ObjectId.IsErased = False Then
                            TrAct.GetObject(EntSel.ObjectId, OpenMode.ForWrite).Erase(True)
                        End If
                    Next

                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei Löschen der Elemente von SichtAnfahrts-Layer", ex)
            Finally
            End Try
        End Sub

        ''' <summary>
        ''' Erstellen einer neuen Blockdefinition, die nur Objekte des angegebenen Typs (Schraffuren oder Regionen) aus 1 Blockdefinition enthaelt
        ''' </summary>
        ''' <remarks>Besteht die Zielblockdefinition bereits, wird deren Name zurückgegeben.</remarks>
        Friend Shared Function createReducedBlockDef(ByVal Tract As Transaction,
                                                         ByVal AcadDoc As Document,
                                                         ByVal FromBlockName As String,
                                                         ByVal ReduceType As Type) As String
            ' Returns the name of the reduced block definition. Returns "" when the source has no
            ' object of the requested type (and, for regions, no usable closed outline) or when an
            ' error occurs.
            Dim retBlName As String = ""
            Try
                ' The target name gets no "*": for example "*U12" becomes "UNNAMED_U12" before the
                ' suffix is added. The unaltered FromBlockName is still used to open the source
                ' definition.
                Dim FromBlName As String = FromBlockName.Replace("*", "UNNAMED_")
                Dim ToBlName As String = ""

                If ReduceType.Equals(GetType(Hatch)) Then
                    ToBlName = FromBlName & My.Settings.HMapSK_FzgHatchOnlySuffix
                ElseIf ReduceType.Equals(GetType(Region)) Then
                    ToBlName = FromBlName & My.Settings.HMapSK_FzgRegionOnlySuffix
                Else
                    ToBlName = FromBlName & "_unknown"
                End If

                ' The block table is opened for write because a new definition may be added.
                Dim AcBT As BlockTable = Tract.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForWrite)

                If AcBT.Has(ToBlName) = True Then
                    retBlName = ToBlName

                Else
                    'vorhandene Blockdefinition ohne Beachtung der Gross-/Kleinschreibung suchen
                    For Each Obj As ObjectId In AcBT
                        ' When Has finds no record, every record is compared in upper case, and a
                        ' match returns the spelling stored in the table.
                        Dim BTR As BlockTableRecord = Tract.GetObject(Obj, OpenMode.ForRead)

                        If BTR.Name.ToUpper = ToBlName.ToUpper Then
                            retBlName = BTR.Name
                            Exit For
                        End If
                    Next

                    If retBlName = "" Then

                        'neue Blockdefintion erstellen
                        Dim DestColl As New DBObjectCollection
                        Dim FromBTR As BlockTableRecord = Tract.GetObject(AcBT(FromBlockName), OpenMode.ForRead)

                        'Si-Objekte zusammenstellen
                        For Each BTROBJ As ObjectId In FromBTR
                            Dim Obj As DBObject = Tract.GetObject(BTROBJ, OpenMode.ForRead)
                            ' Only objects of exactly ReduceType are copied; subclasses are not.
                            If Obj.GetType.Equals(ReduceType) Then
                                DestColl.Add(Obj)
                            End If
                        Next

                        'wenn keine Regions gefunden wurden, dann selber aus Huellkurvenpolylinie erstellen
                        If ReduceType = GetType(Region) AndAlso DestColl.Count = 0 Then

                            ' Region fallback: closed lightweight polylines on layers matching the
                            ' boundary filter (comma or semicolon separated) are turned into
                            ' regions. Every entry is applied with Like, so an entry without
                            ' wildcards matches only its exact name.
                            Dim FzgHuellkurvenLayerNamesFilterSplitted() As String = My.Settings.HMapSK_SichtFeldGrenzenLayerNameFilter.Replace(",", ";").ToUpper.Split(";"c)

                            'Sichtfeld-LInienthemen
                            For Each BTR_Obj As ObjectId In FromBTR
                                If BTR_Obj.ObjectClass.DxfName.ToUpper = "LWPOLYLINE" Then
                                    Dim ObjPLine As Polyline = Tract.GetObject(BTR_Obj, OpenMode.ForRead)
                                    If ObjPLine.Closed = True Then
                                        Dim bIsHuellkurve As Boolean = False
                                        For Each FzgHuellkurvenLayer As String In FzgHuellkurvenLayerNamesFilterSplitted
                                            If ObjPLine.Layer.ToUpper Like FzgHuellkurvenLayer Then
                                                bIsHuellkurve = True
                                                Exit For
                                            End If
                                        Next

                                        If bIsHuellkurve = True Then

                                            'Region Erstellen
                                            Dim RegionSrcColl As New DBObjectCollection
                                            RegionSrcColl.Add(ObjPLine)

                                            ' CreateFromCurves returns new regions that are not
                                            ' yet in the database.
                                            Dim RegionsColl As DBObjectCollection = Region.CreateFromCurves(RegionSrcColl)

                                            If RegionsColl IsNot Nothing AndAlso RegionsColl.Count > 0 Then
                                                For Each RegionObjs As Region In RegionsColl
                                                    ' Each region goes onto the
                                                    ' HMapSK_FzgHuellkurveLayerName layer when a valid
                                                    ' layer id comes back; otherwise it keeps its
                                                    ' default layer.
                                                    Dim FzgHuellkurveLayerID As ObjectId = TORTERIOAcTools2.General.createLayer(Tract, ObjPLine.Database,
                                                                                        My.Settings.HMapSK_FzgHuellkurveLayerName,
                                                                                        My.Settings.HMapSK_FzgHuellkurveLayerColorIndex,
                                                                                        -1, 0.0)
                                                    'Objekte auf HüLaCLayer
                                                    If FzgHuellkurveLayerID.IsValid = True Then
                                                        RegionObjs.LayerId = FzgHuellkurveLayerID
                                                    End If

                                                    DestColl.Add(RegionObjs)
                                                Next
                                            End If

                                        End If
                                    End If
                                End If
                            Next
                        End If

                        ' A new definition is only created when something was collected; otherwise
                        ' retBlName stays "".
                        If DestColl.Count > 0 Then


                            Dim ToBTR As New BlockTableRecord
                            ToBTR.Name = ToBlName
                            AcBT.Add(ToBTR)
                            Tract.AddNewlyCreatedDBObject(ToBTR, True)

                            'Add Geometrie to ToBlkDef
                            For Each SiObj As Entity In DestColl
                                ' Clones are added to the new definition. Originals read from the
                                ' source definition stay where they are, while the fallback
                                ' regions, which never received an id, are disposed after cloning.
                                Dim attObj As Entity = SiObj.Clone
                                ToBTR.AppendEntity(attObj)
                                Tract.AddNewlyCreatedDBObject(attObj, True)
                                If SiObj.ObjectId.IsNull Then SiObj.Dispose()
                            Next

                            retBlName = ToBlName
                        End If
                    End If

                End If

            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei SchraffurBlockDefintion", ex)
            End Try

            Return retBlName
        End Function

        ''' <summary>
        ''' Stores the current view center and the station on the alignment before a move, for use
        ''' by setViewCoordsAfterDraw. Does nothing unless HMapSK_QuickDrawAutoPAN is on.
        ''' </summary>
        Friend Shared Sub saveViewCoordsBeforeDraw(ByVal AcadDoc As Document,
                                                    ByVal Tract As Transaction,
                                                    ByVal CurrentDistOnPoly As Double)
            'Basis - Punkt erzeugen für Viewcoord onTrack
            If My.Settings.HMapSK_QuickDrawAutoPAN = True Then
                pViewCenPnt = AcadDoc.Editor.GetCurrentView.CenterPoint
                pViewCenLastDistOnPoly = CurrentDistOnPoly

            End If
        End Sub

        ''' <summary>
        ''' Pans the view by the distance the alignment point moved between the saved station and
        ''' CurrentDistOnPoly, starting from the saved center rather than the current one. Example:
        ''' saved center (40,30) and saved station 10 at (10,0), with current station 25 at (25,0),
        ''' give the vector (15,0) and the new center (55,30).
        ''' </summary>
        Friend Shared Sub setViewCoordsAfterDraw(ByVal AcadDoc As Document,
                                                    ByVal Tract As Transaction,
                                                    ByVal CurrentDistOnPoly As Double)
            If My.Settings.HMapSK_QuickDrawAutoPAN = True Then
                Select Case CurrentDistOnPoly
                    ' Same station as saved: the view is left alone.
                    Case pViewCenLastDistOnPoly
                    Case Else
                        Try
                            ' If no station was saved it is still -1, so GetPointAtDist fails and
                            ' the empty Catch leaves the view unchanged. A missing current
                            ' alignment ends the same way.
                            Dim PolyCurve As Curve = Tract.GetObject(HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent.ObjID, OpenMode.ForRead)


                            If PolyCurve IsNot Nothing Then
                                Dim PolyPntLast As Point3d = PolyCurve.GetPointAtDist(pViewCenLastDistOnPoly)
                                Dim PolyPntCurrent As Point3d = PolyCurve.GetPointAtDist(CurrentDistOnPoly)
                                Dim PntVec As Vector3d = PolyPntLast.GetVectorTo(PolyPntCurrent)

                                Dim NewView As ViewTableRecord = AcadDoc.Editor.GetCurrentView
                                NewView.CenterPoint = New Point2d(pViewCenPnt.X + PntVec.X, pViewCenPnt.Y + PntVec.Y)
                                AcadDoc.Editor.SetCurrentView(NewView)

                            End If

                        Catch ex As Exception

                        End Try

                End Select
            End If
        End Sub

        ''' <summary>
        ''' Holds the sight-line items taken from one exploded vehicle and the boundary curves they
        ''' are trimmed against. Many of these entities live outside the database, so myFinalize has
        ''' to run after use.
        ''' </summary>
        Public Class HMapSKSichtFeldLines

            Private pSichtFeldLinienColl As List(Of HMapSKSichtFeldLineItem)
            Private pCuttingCurves As DBObjectCollection
            Sub New()
                pSichtFeldLinienColl = Nothing
                pCuttingCurves = Nothing
            End Sub

            ''' <summary>
            ''' Releases everything held: each item's non-database lines and every boundary curve
            ''' that is not transaction resident. Curves selected from the drawing belong to the
            ''' transaction and are left alone, while exploded copies are disposed.
            ''' </summary>
            Public Sub myFinalize()
                If pSichtFeldLinienColl IsNot Nothing Then
                    For Each SFLI As HMapSKSichtFeldLineItem In pSichtFeldLinienColl
                        SFLI.myFinalize()
                    Next

                    pSichtFeldLinienColl.Clear()
                    pSichtFeldLinienColl = Nothing
                End If

                If pCuttingCurves IsNot Nothing Then
                    For Each Kante As Entity In pCuttingCurves
                        If Kante.IsDisposed = False AndAlso Kante.IsTransactionResident = False Then
                            Kante.Dispose()
                        End If
                    Next
                    pCuttingCurves.Dispose()
                    pCuttingCurves = Nothing
                End If
            End Sub

            ''' <summary>
            ''' Gathers boundary curves into pCuttingCurves from three sources: drawing objects on
            ''' the boundary layers, the exploded boundary curves of any selected block reference,
            ''' and those of the vehicle chain's own references from index 1 on. Returns True when
            ''' at least one curve was found; otherwise the collection is released and set to
            ''' Nothing.
            ''' </summary>
            Public Function getCuttingCurves(ByVal AcadDoc As Document,
                                             ByVal TrAct As Transaction,
                                             ByVal QDObjIDs As ObjectIdCollection) As Boolean

                ' Only the previous collection object is released here, not the entities in it.
                If pCuttingCurves IsNot Nothing Then pCuttingCurves.Dispose()

                pCuttingCurves = New DBObjectCollection

                ' The setting lists layers separated by semicolons; they are turned into commas
                ' for the selection pattern.
                Dim KantenSelSet As SelectionSet = TORTERIOAcTools2.Selection.getSelectionSet_ByObjectType(AcadDoc.Editor,
                                                                                          FzgOnTrack.SichtFeldLinienObjectTypeFilter,
                                                                                          My.Settings.HMapSK_SichtFeldGrenzenLayerNameFilter.Replace(";", ","))

                If KantenSelSet IsNot Nothing AndAlso KantenSelSet.GetObjectIds.Length > 0 Then
                    For Each EntSel As SelectedObject In KantenSelSet
                        If EntSel.ObjectId.IsValid = True AndAlso EntSel.ObjectId.IsErased = False Then
                            Dim SinsObj As DBObject = TrAct.GetObject(EntSel.ObjectId, OpenMode.ForRead)
                            ' Types are compared by full name, so only these exact classes are
                            ' taken and anything else selected is ignored.
                            Dim DxfCheck As String = SinsObj.GetType.ToString
                            Dim xBool As Boolean = (DxfCheck = GetType(Line).ToString)
                            If xBool = True Then
                                pCuttingCurves.Add(SinsObj)
                            Else
                                xBool = (DxfCheck = GetType(Arc).ToString)
                                If xBool = True Then
                                    pCuttingCurves.Add(SinsObj)
                                Else
                                    xBool = (DxfCheck = GetType(Circle).ToString)
                                    If xBool = True Then
                                        pCuttingCurves.Add(SinsObj)
                                    Else
                                        xBool = (DxfCheck = GetType(Polyline).ToString)
                                        If xBool = True Then
                                            pCuttingCurves.Add(SinsObj)
                                        Else
                                            xBool = (DxfCheck = GetType(Polyline2d).ToString)
                                            If xBool = True Then
                                                pCuttingCurves.Add(SinsObj)
                                            Else
                                                xBool = (DxfCheck = GetType(Region).ToString)
                                                If xBool = True Then
                                                    pCuttingCurves.Add(SinsObj)
                                                Else
                                                    xBool = (DxfCheck = GetType(BlockReference).ToString)
                                                    If xBool = True Then
                                                        ' A block reference contributes the boundary curves
                                                        ' of its exploded copy, which this object then owns.
                                                        Dim FzgSichtfeldGrenzen As DBObjectCollection = FzgTools.getSichtFeldGrenzen(TrAct, SinsObj)
                                                        If FzgSichtfeldGrenzen IsNot Nothing AndAlso FzgSichtfeldGrenzen.Count > 0 Then
                                                            For Each SichtFeldGrenzeObj As DBObject In FzgSichtfeldGrenzen
                                                                pCuttingCurves.Add(SichtFeldGrenzeObj)
                                                            Next

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

                'Remaining Sichtfeldgrenzen im Fahrzeug selber
                If QDObjIDs IsNot Nothing AndAlso QDObjIDs.Count > 1 Then
                    ' In HMapSK_SichtfeldDraw, index 0 is the vehicle whose sight lines are
                    ' trimmed, and its own boundaries are not added.
                    For SIndex As Integer = 1 To QDObjIDs.Count - 1
                        Dim FzgBR As BlockReference = TryCast(TrAct.GetObject(QDObjIDs(SIndex), OpenMode.ForRead), BlockReference)
                        If FzgBR IsNot Nothing Then
                            Dim FzgSichtfeldGrenzen As DBObjectCollection = FzgTools.getSichtFeldGrenzen(TrAct, FzgBR)
                            If FzgSichtfeldGrenzen IsNot Nothing AndAlso FzgSichtfeldGrenzen.Count > 0 Then
                                For Each SichtFeldGrenzeObj As DBObject In FzgSichtfeldGrenzen
                                    ' Visible = False marks these curves as parts of the vehicle
                                    ' chain, and trimSichtFeldLinien treats such curves
                                    ' differently. They are not in the database, so the flag never
                                    ' shows in the drawing.
                                    CType(SichtFeldGrenzeObj, Entity).Visible = False

                                    pCuttingCurves.Add(SichtFeldGrenzeObj)
                                Next

                            End If
                        End If
                    Next
                End If

                If pCuttingCurves.Count = 0 Then
                    pCuttingCurves.Dispose()
                    pCuttingCurves = Nothing
                End If

                Return pCuttingCurves IsNot Nothing AndAlso pCuttingCurves.Count > 0
            End Function

            ''' <summary>
            ''' Collects the quick-draw object ids of the current project's FP entries whose Typ
            ''' starts with "BP", for vehicles 1 to the upper bound of Fzg and point slots 100 to
            ''' 150. Index 0 of both arrays is skipped, so each array needs an upper bound of at
            ''' least 1, and FP's second dimension has to reach 150. Only valid, non-erased ids are
            ''' returned, and the result is empty rather than Nothing.
            ''' </summary>
            Public Shared Function getFzgQD_ObjIDs() As ObjectIdCollection
                Dim retObjIDs As New ObjectIdCollection

                If HMapSkProject.HMapSkProjectCurrentShared.Fzg IsNot Nothing AndAlso HMapSkProject.HMapSkProjectCurrentShared.Fzg.GetUpperBound(0) > 0 AndAlso
                    HMapSkProject.HMapSkProjectCurrentShared.FP IsNot Nothing AndAlso HMapSkProject.HMapSkProjectCurrentShared.FP.GetUpperBound(0) > 0 Then
                    For FzgIdx As Integer = 1 To HMapSkProject.HMapSkProjectCurrentShared.Fzg.GetUpperBound(0)
                        For FPPntIdx As Integer = 100 To 150
                            If Left(HMapSkProject.HMapSkProjectCurrentShared.FP(FzgIdx, FPPntIdx).Typ, 2) = "BP" AndAlso HMapSkProject.HMapSkProjectCurrentShared.FP(FzgIdx, FPPntIdx).QuickDrawObjID.IsValid = True AndAlso HMapSkProject.HMapSkProjectCurrentShared.FP(FzgIdx, FPPntIdx).QuickDrawObjID.IsErased = False Then
                                retObjIDs.Add(HMapSkProject.HMapSkProjectCurrentShared.FP(FzgIdx, FPPntIdx).QuickDrawObjID)

                            End If
                        Next
                    Next
                End If

                Return retObjIDs
            End Function

            ''' <summary>
            ''' Trims each sight line against all boundary curves. CutLine runs from the line's
            ''' original start to BlRefInsPnt. If it crosses a boundary, the sight line is collapsed
            ''' to zero length, with one exception for hidden vehicle curves. Otherwise the clone is
            ''' shortened to its nearest crossing with any boundary, and that curve is stored as
            ''' trimCurve. Returns False only when there are no lines or no boundaries.
            ''' </summary>
            Public Function trimSichtFeldLinien(ByVal BlRefInsPnt As AcGe.Point3d) As Boolean
                Dim bRet As Boolean = True
                If pSichtFeldLinienColl IsNot Nothing AndAlso pCuttingCurves IsNot Nothing Then
                    For Each SFLineItem As HMapSKSichtFeldLineItem In pSichtFeldLinienColl
                        Dim CrvPnt1 As AcGe.Point3d = SFLineItem.OrigLine.StartPoint
                        Dim CutLine As New Line(CrvPnt1, BlRefInsPnt)
                        For Each KantObj As Curve In pCuttingCurves
                            Dim Pl3dColl As AcGe.Point3dCollection = TORTERIOAcTools2.TORTERIOMath.getIntersectPoints(CutLine, KantObj, Intersect.OnBothOperands)
                            If Pl3dColl IsNot Nothing Then

                                ' A hidden vehicle curve crossed exactly twice by CutLine
                                ' collapses the line only when the clone, intersected with
                                ' Intersect.ExtendThis, also meets that curve. With one crossing,
                                ' or three or more, the general rule below applies.
                                If Pl3dColl.Count = 2 AndAlso KantObj.Visible = False Then
                                    'Check ob Kreuzungen im orig Sichtfeld

                                    Dim Pl3dCollOrig As AcGe.Point3dCollection = TORTERIOAcTools2.TORTERIOMath.getIntersectPoints(SFLineItem.CloneLine, KantObj, Intersect.ExtendThis)
                                    If Pl3dCollOrig IsNot Nothing AndAlso Pl3dCollOrig.Count > 0 Then
                                        'Sichtlinie ist verdeckt
                                        SFLineItem.CloneStartPoint = SFLineItem.CloneEndPoint
                                        ' The first collapse ends the checks against further
                                        ' curves for this line.
                                        Exit For
                                    End If
                                Else
                                    ' Any crossing between the line's origin and the vehicle
                                    ' collapses the line by moving its start onto its end.
                                    If Pl3dColl.Count > 0 Then
                                        SFLineItem.CloneStartPoint = SFLineItem.CloneEndPoint
                                        Exit For
                                    Else

                                        'Check OrigLine - Kreuzung vielleicht erst in der Verlängerung
                                        Dim Pl3dCollOrig As AcGe.Point3dCollection = TORTERIOAcTools2.TORTERIOMath.getIntersectPoints(SFLineItem.CloneLine, KantObj, Intersect.OnBothOperands)
                                        If Pl3dCollOrig IsNot Nothing AndAlso Pl3dCollOrig.Count > 0 Then
                                            'Sichtlinie endet an der KantObj in richtiger länge
                                            'müssen aber trotzdem weiter gedreht werden
                                            Dim NearPnt As AcGe.Point3d = SFLineItem.CloneEndPoint
                                            ' NearDist starts at the current end, so each curve
                                            ' can only shorten the line further, and the end
                                            ' settles on the nearest crossing overall. Example: a
                                            ' line from (0,0) to (10,0), crossed by one curve at
                                            ' x=7 and another at x=4, ends at (4,0) with the
                                            ' second curve as trimCurve, in either order.
                                            Dim NearDist As Double = CrvPnt1.DistanceTo(NearPnt)

                                            For Each Pl3dPnt3d As AcGe.Point3d In Pl3dCollOrig
                                                Dim CurrentDist As Double = CrvPnt1.DistanceTo(Pl3dPnt3d)
                                                If CurrentDist < NearDist Then
                                                    NearDist = CurrentDist
                                                    NearPnt = Pl3dPnt3d
                                                    SFLineItem.trimCurve = KantObj
                                                End If
                                            Next
                                            SFLineItem.CloneEndPoint = NearPnt
                                        End If
                                    End If
                                End If
                            End If

                        Next

                        ' A collapsed item releases its lines here. isValid is False from then on,
                        ' and its clone-based members can no longer be read.
                        If SFLineItem.getCloneLineLength <= 0.0 Then
                            SFLineItem.myFinalize()
                        End If

                        If CutLine IsNot Nothing Then CutLine.Dispose()
                    Next
                Else
                    'Keine Kanten gefunden
                    bRet = False
                End If
                Return bRet
            End Function

            ''' <summary>
            ''' Appends each valid clone to Space. Without a result-layer suffix all lines go on
            ''' LayerID; with a suffix each line goes to a layer named after its own layer plus the
            ''' suffix, made with createLayerCopy. Items already finalized by drawSichtFeldHatches
            ''' fail isValid and are skipped. Always returns True.
            ''' </summary>
            Public Function drawSichtFeldLinien(ByVal AcadDoc As Document,
                                                ByVal TrAct As Transaction,
                                                ByVal Space As BlockTableRecord,
                                                ByVal LayerID As ObjectId) As Boolean
                Dim bRet As Boolean = True

                If pSichtFeldLinienColl IsNot Nothing Then
                    For Each SFLineItem As HMapSKSichtFeldLineItem In pSichtFeldLinienColl
                        If SFLineItem.isValid = True Then
                            'Erst newLayerID erzeugen
                            If My.Settings.HMapSK_SichtFeldErgLayerSuffix Is Nothing OrElse My.Settings.HMapSK_SichtFeldErgLayerSuffix.Length = 0 Then
                                SFLineItem.CloneLayerID = LayerID
                            Else
                                ' Example: a line on "SICHT_T" with the suffix "_ERG" goes to
                                ' "SICHT_T_ERG".
                                SFLineItem.CloneLayerID = TORTERIOAcTools2.General.createLayerCopy(TrAct, AcadDoc.Database, SFLineItem.CloneLayerName & My.Settings.HMapSK_SichtFeldErgLayerSuffix, SFLineItem.CloneLayerID)
                            End If
                            ' Once appended, the clone is transaction resident, so myFinalize
                            ' leaves it to the transaction.
                            Space.AppendEntity(SFLineItem.CloneLine)
                            TrAct.AddNewlyCreatedDBObject(SFLineItem.CloneLine, True)
                        End If
                    Next
                End If

                Return bRet
            End Function

            ''' <summary>
            ''' Assigns group indices in four passes. First, duplicates of layer and angle are
            ''' dropped. Next, groups split at layer changes and at angle jumps above AngDistMax.
            ''' Then groups that start just above 0 radians move past 2*PI, so they join lines just
            ''' below 2*PI, and everything is regrouped. Finally, groups are renumbered from 1001,
            ''' with a new group wherever neighbouring start points are more than PntDistMax apart.
            ''' Returns False only when no lines exist.
            ''' </summary>
            Public Function groupSichtFeldLinien(ByVal AngDistMax As Double, ByVal PntDistMax As Double) As Boolean
                Dim bRet As Boolean = True
                If pSichtFeldLinienColl IsNot Nothing AndAlso pSichtFeldLinienColl.Count > 0 Then
                    'Doppelte Einträge für selben ungefähre Startkoordinate löschen
                    Dim GroupCheckColl0 As New SortedList(Of String, HMapSKSichtFeldLineItem)
                    ' getGroupKey1 is the layer plus a fixed-width angle. Of several lines with
                    ' the same key, the one with the longest clone is kept.
                    For Each siLineItem As HMapSKSichtFeldLineItem In pSichtFeldLinienColl
                        If siLineItem.isValid = True Then
                            'wgn Nachitem check sortieren
                            Dim CheckKey0 As String = siLineItem.getGroupKey1
                            If GroupCheckColl0.ContainsKey(CheckKey0) = True Then
                                Dim itemDuplikate As HMapSKSichtFeldLineItem = GroupCheckColl0(CheckKey0)
                                If itemDuplikate.getCloneLineLength < siLineItem.getCloneLineLength Then
                                    'Längenvergelich wegen trimm durch wandverjüngung
                                    GroupCheckColl0(CheckKey0) = siLineItem
                                End If
                            Else
                                GroupCheckColl0.Add(CheckKey0, siLineItem)
                            End If
                        End If
                    Next

                    'Gruppierung erzeugen
                    ''nach layername und winkel
                    Dim GroupCheckColl As New SortedList(Of String, HMapSKSichtFeldLineItem)

                    ' The SortedList orders by layer and then by angle text, so consecutive items
                    ' are angle neighbours on the same layer. A new group starts at a layer change
                    ' or when the angle difference exceeds MaxAngDiff.
                    Dim MaxAngDiff As Double = Math.Abs(AngDistMax)
                    Dim LastAngle As Double = Double.MinValue
                    Dim LastLayerName As String = ""
                    Dim GroupIndex As Integer = 0
                    For Each siLineItem As KeyValuePair(Of String, HMapSKSichtFeldLineItem) In GroupCheckColl0
                        Dim CheckAngle As Double = siLineItem.Value.Angle
                        If LastLayerName <> siLineItem.Value.OrigLayerName OrElse Math.Abs(TORTERIOAcTools2.TORTERIOMath.getAngleDiff(LastAngle, CheckAngle)) > MaxAngDiff Then
                            GroupIndex += 1

                        End If
                        siLineItem.Value.GroupIndex = GroupIndex
                        LastAngle = siLineItem.Value.Angle
                        LastLayerName = siLineItem.Value.OrigLayerName
                        Dim CheckKey2 As String = siLineItem.Value.getGroupKey2
                        GroupCheckColl.Add(CheckKey2, siLineItem.Value)
                    Next


                    'Zweiter Gruppierungscheck über Winkel -> 2*PI
                    Dim GroupCheckCollToPI As New SortedList(Of String, HMapSKSichtFeldLineItem)
                    ' Walks the groups in index order. At the first item of a group, whose angle
                    ' is the smallest in it, the whole group is shifted by 2*PI when that angle is
                    ' at most MaxAngDiff. Example with MaxAngDiff 0.12: a group spanning 0.02 to
                    ' 0.30 becomes about 6.30 to 6.58, which places it after lines near 6.20 on
                    ' the same layer.
                    Dim GroupsColl As IEnumerator(Of KeyValuePair(Of String, HMapSKSichtFeldLineItem)) = GroupCheckColl.GetEnumerator
                    Dim groupIndexBefore As Integer = -1
                    Dim currentGroupIndex As Integer = -1
                    While GroupsColl.MoveNext
                        With GroupsColl.Current
                            If groupIndexBefore = .Value.GroupIndex Then
                                'gleiche Gruppe
                            Else
                                If .Value.Angle <= MaxAngDiff Then
                                    currentGroupIndex = .Value.GroupIndex
                                Else
                                    currentGroupIndex = -1
                                End If
                            End If
                            'Gruppe um 2*PI verschieben
                            If currentGroupIndex <> -1 Then
                                .Value.GroupIndex = currentGroupIndex
                                .Value.Angle += Math.PI * 2
                            End If

                            'Werte zurückschreiben
                            groupIndexBefore = .Value.GroupIndex
                            ' Re-keyed by layer and the new angle, so the next pass sees the
                            ' shifted group in its final place. Keys stay unique because shifted
                            ' angles are at least 2*PI, while unshifted ones lie below it.
                            GroupCheckCollToPI.Add(.Value.getGroupKey1, .Value)
                        End With
                    End While

                    '3. Item mergen -> zum Schluss wieder sortieren
                    Dim GroupCheckCollResult As New SortedList(Of String, HMapSKSichtFeldLineItem)
                    ' Same grouping rule as the first grouping pass, now applied across the 0/2*PI
                    ' seam.
                    LastAngle = Double.MinValue
                    LastLayerName = ""
                    GroupIndex = 0
                    For Each siLineItem As KeyValuePair(Of String, HMapSKSichtFeldLineItem) In GroupCheckCollToPI
                        Dim CheckAngle As Double = siLineItem.Value.Angle
                        If LastLayerName <> siLineItem.Value.OrigLayerName OrElse Math.Abs(TORTERIOAcTools2.TORTERIOMath.getAngleDiff(LastAngle, CheckAngle)) > MaxAngDiff Then
                            GroupIndex += 1
                        End If
                        siLineItem.Value.GroupIndex = GroupIndex
                        LastAngle = siLineItem.Value.Angle
                        LastLayerName = siLineItem.Value.OrigLayerName
                        GroupCheckCollResult.Add(siLineItem.Value.getGroupKey2, siLineItem.Value)
                    Next

                    'letzter Durchlauf - Gruppenindex neu hochzählen
                    'Gruppiert Items müssen untereinander Ähnlichkeiten haben
                    Dim LastGroupIndex As Integer = -1
                    ' Group counter that starts at 1000, so the first group gets 1001 and every
                    ' index assigned in this pass is above 1000.
                    Dim MaxPntDiff As Integer = 1000
                    Dim LastPntCheck As AcGe.Point3d

                    'Nach G und PntAbstand prüfen
                    For Each SLKeyVal As HMapSKSichtFeldLineItem In GroupCheckCollResult.Values

                        'neue Gruppe bei Gruppenwechsel oder Punktabstand > PntDistMax
                        If LastGroupIndex <> SLKeyVal.GroupIndex Then
                            MaxPntDiff += 1
                        Else
                            If SLKeyVal.CloneStartPoint.DistanceTo(LastPntCheck) > PntDistMax Then
                                MaxPntDiff += 1
                            End If
                        End If
                        LastGroupIndex = SLKeyVal.GroupIndex
                        LastPntCheck = SLKeyVal.CloneStartPoint

                        SLKeyVal.GroupIndex = MaxPntDiff
                    Next
                Else
                    bRet = False
                End If

                Return bRet
            End Function

            ''' <summary>
            ''' Builds one solid hatch per group. Valid grouped items are deduplicated by group key,
            ''' and gaps next to trimmed lines are filled by insertLine. For each group, a polyline
            ''' is formed from the start points in reverse and the end points in order, then hatched
            ''' by createHatch. All items that took part are finalized at the end. Returns False
            ''' only when there are no lines.
            ''' </summary>
            Public Function drawSichtFeldHatches(ByVal TrAct As Transaction,
                                                 ByVal Space As BlockTableRecord,
                                                 ByVal LayerID As ObjectId,
                                                 ByVal MaxAngDiff As Double, ByVal MaxLineLengthDiff As Double) As Boolean
                Dim bRet As Boolean = True
                If pSichtFeldLinienColl IsNot Nothing AndAlso pSichtFeldLinienColl.Count > 0 Then

                    Dim NearGrenzeInCurrentGroup As New SortedList(Of String, HMapSKSichtFeldLineItem)
                    For Each siLineItem As HMapSKSichtFeldLineItem In pSichtFeldLinienColl
                        ' GroupIndex > 0 leaves out valid lines that lost the duplicate check in
                        ' groupSichtFeldLinien and so kept -1.
                        If siLineItem.isValid = True AndAlso siLineItem.GroupIndex > 0 Then
                            'wgn Nachitem check sortieren
                            Dim CheckKey1 As String = siLineItem.getGroupKey2
                            If NearGrenzeInCurrentGroup.ContainsKey(CheckKey1) = True Then
                                Dim itemDuplikate As HMapSKSichtFeldLineItem = NearGrenzeInCurrentGroup(CheckKey1)
                                If itemDuplikate.getCloneLineLength < siLineItem.getCloneLineLength Then
                                    'Längenvergelich wegen trimm durch wandverjüngung
                                    NearGrenzeInCurrentGroup(CheckKey1) = siLineItem
                                End If
                            Else
                                NearGrenzeInCurrentGroup.Add(CheckKey1, siLineItem)
                            End If

                        End If
                    Next

                    'Kopie fuer Ergaenzungslinien erstellen
                    Dim GroupCheckColl As New SortedList(Of String, HMapSKSichtFeldLineItem)
                    ' A second list is needed because insertLine adds items while
                    ' NearGrenzeInCurrentGroup is being enumerated, and changing an enumerated
                    ' SortedList raises an exception.
                    For Each siLineItem As KeyValuePair(Of String, HMapSKSichtFeldLineItem) In NearGrenzeInCurrentGroup
                        'wgn Nachitem check sortieren
                        Dim CheckKey2 As String = siLineItem.Value.getGroupKey2
                        GroupCheckColl.Add(CheckKey2, siLineItem.Value)
                    Next

                    'Verlängerungslinie in der Gruppe einpassen
                    Dim needCut As Boolean = False
                    ' Once an item with a trim curve is met, needCut stays True, so that item and
                    ' every later one is paired with its predecessor. getPrevItem searches
                    ' NearGrenzeInCurrentGroup, so inserted lines never become partners here.
                    For Each siLineItem As HMapSKSichtFeldLineItem In NearGrenzeInCurrentGroup.Values
                        If siLineItem.trimCurve IsNot Nothing OrElse needCut = True Then
                            'Insert Line
                            Dim PrevItem As HMapSKSichtFeldLineItem = siLineItem.getPrevItem(NearGrenzeInCurrentGroup)
                            If PrevItem IsNot Nothing Then
                                ' Only neighbours in the same group are bridged.
                                If PrevItem.GroupIndex = siLineItem.GroupIndex Then
                                    'Linie ergänzen
                                    HMapSKSichtFeldLineItem.insertLine(PrevItem, siLineItem, MaxAngDiff, GroupCheckColl)

                                End If
                            End If
                            needCut = True

                        Else
                            needCut = False
                        End If

                    Next


                    Dim TestGroupIndex As Integer = -1
                    Dim GroupLayerID As ObjectId = LayerID
                    ' The first createHatch call receives this empty polyline, and createHatch
                    ' disposes it.
                    Dim PLine As New Polyline
                    For Each siLineItem As HMapSKSichtFeldLineItem In GroupCheckColl.Values
                        ' createHatch for the finished group runs before GroupLayerID is updated,
                        ' so each hatch takes the layer chosen for its own group.
                        If TestGroupIndex <> siLineItem.GroupIndex Then
                            'hatch erstellen
                            createHatch(TrAct, Space, GroupLayerID, PLine)
                            TestGroupIndex = siLineItem.GroupIndex
                            PLine = New Polyline
                            ' With a layer suffix LayerID is Null: the hatch goes on the suffixed
                            ' copy of the group's layer, as drawSichtFeldLinien does with the lines.
                            If Not LayerID.IsValid Then GroupLayerID = TORTERIOAcTools2.General.createLayerCopy(TrAct, Space.Database, siLineItem.CloneLayerName & My.Settings.HMapSK_SichtFeldErgLayerSuffix, siLineItem.CloneLayerID)

                        End If

                        ' Start points are inserted at the front and end points appended, forming
                        ' a ring. Example with items A, B, C: after A the vertices are a1,a2;
                        ' after B they are b1,a1,a2,b2; after C they are c1,b1,a1,a2,b2,c2,
                        ' closing from c2 back to c1.
                        PLine.AddVertexAt(0, New Point2d(siLineItem.CloneStartPoint.X, siLineItem.CloneStartPoint.Y), 0, 0, 0)
                        PLine.AddVertexAt(PLine.NumberOfVertices, New Point2d(siLineItem.CloneEndPoint.X, siLineItem.CloneEndPoint.Y), 0, 0, 0)

                    Next

                    'letzte Gruppe
                    createHatch(TrAct, Space, GroupLayerID, PLine)

                    ' Original and inserted items are all finalized here, so their non-database
                    ' lines are released and drawSichtFeldLinien skips them.
                    For Each siLineItem As HMapSKSichtFeldLineItem In GroupCheckColl.Values
                        siLineItem.myFinalize()
                    Next

                    GroupCheckColl.Clear()
                    GroupCheckColl = Nothing
                Else
                    bRet = False
                End If
                Return bRet
            End Function

            ''' <summary>
            ''' Hatches a group outline that has more than two vertices. The polyline is closed and
            ''' appended so its id can form the hatch loop, a solid hatch is added on LayerID, and
            ''' the outline is erased again, leaving only the hatch. Smaller polylines are disposed.
            ''' Errors are reported, and the function always returns True.
            ''' </summary>
            Private Function createHatch(ByVal TrAct As Transaction,
                                         ByVal Space As BlockTableRecord,
                                         ByVal LayerID As ObjectId,
                                         ByVal PLine As Polyline) As Boolean
                Dim bRet As Boolean = True
                If PLine IsNot Nothing Then
                    If PLine.NumberOfVertices > 2 Then

                        Try
                            PLine.Closed = True

                            Space.AppendEntity(PLine)
                            TrAct.AddNewlyCreatedDBObject(PLine, True)

                            Dim pOids As New AcDb.ObjectIdCollection
                            pOids.Add(PLine.ObjectId)

                            Dim pHat As New AcDb.Hatch
                            pHat.HatchStyle = AcDb.HatchStyle.Normal
                            pHat.HatchObjectType = AcDb.HatchObjectType.HatchObject
                            ' The hatch keeps no link to its boundary, which is erased right
                            ' after.
                            pHat.Associative = False

                            pHat.AppendLoop(AcDb.HatchLoopTypes.Outermost,
                                             pOids)
                            pHat.SetHatchPattern(AcDb.HatchPatternType.PreDefined,
                                                  "SOLID")

                            ' EvaluateHatch computes the hatch geometry from the loop before the
                            ' hatch is added.
                            pHat.EvaluateHatch(False)

                            pHat.LayerId = LayerID

                            Space.AppendEntity(pHat)
                            TrAct.AddNewlyCreatedDBObject(pHat, True)

                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Fehler beim Erstellen der Sichtfeld-Schraffur", ex)
                        Finally
                            Try
                                ' The outline is erased even when hatching failed, and an erase
                                ' error is ignored.
                                PLine.Erase()
                            Catch ex As Exception

                            End Try
                        End Try

                    Else
                        PLine.Dispose()
                    End If
                    ' This clears only the local parameter; the caller replaces its own variable
                    ' with a new polyline.
                    PLine = Nothing
                End If
                Return bRet
            End Function

            ''' <summary>
            ''' One sight line: the exploded original, a clone that is trimmed and drawn, its angle
            ''' (which grouping may shift by 2*PI), its group index and the boundary curve that last
            ''' shortened it.
            ''' </summary>
            Private Class HMapSKSichtFeldLineItem

                Private pOrigLineObj As Line
                Private pCloneLineObj As Line
                Private pGroupIndex As Integer
                Private pAngle As Double
                Private pTrimCurve As Curve

                Friend Sub New(ByVal LineObj As Line)
                    pOrigLineObj = Nothing
                    pCloneLineObj = Nothing
                    pGroupIndex = -1
                    pAngle = 0.0
                    pTrimCurve = Nothing
                    pOrigLineObj = LineObj
                    ' The clone is a non-database copy and the only line that gets trimmed. The
                    ' original keeps its full length for CutLine and for the midpoints in
                    ' insertLine.
                    pCloneLineObj = pOrigLineObj.Clone

                    ' Line.Angle is measured in the XY plane from the X axis, in radians from 0 to
                    ' just under 2*PI.
                    pAngle = LineObj.Angle

                End Sub

                ''' <summary>
                ''' Disposes each line unless it was added to the database. Afterwards isValid is
                ''' False and the clone-based members can no longer be used.
                ''' </summary>
                Friend Sub myFinalize()
                    pTrimCurve = Nothing

                    If pOrigLineObj IsNot Nothing Then
                        If pOrigLineObj.IsTransactionResident = False AndAlso pOrigLineObj.IsDisposed = False Then
                            pOrigLineObj.Dispose()
                        End If
                        pOrigLineObj = Nothing

                    End If

                    If pCloneLineObj IsNot Nothing Then
                        If pCloneLineObj.IsTransactionResident = False AndAlso pCloneLineObj.IsDisposed = False Then
                            pCloneLineObj.Dispose()
                        End If
                        pCloneLineObj = Nothing

                    End If

                End Sub

                ''' <summary>
                ''' Setting the start to the end collapses the clone to zero length, which
                ''' trimSichtFeldLinien uses to hide a line.
                ''' </summary>
                Friend Property CloneStartPoint() As AcGe.Point3d
                    Get
                        Return pCloneLineObj.StartPoint
                    End Get
                    Set(ByVal value As AcGe.Point3d)
                        pCloneLineObj.StartPoint = value
                    End Set
                End Property
                Friend Property CloneEndPoint() As AcGe.Point3d
                    Get
                        Return pCloneLineObj.EndPoint
                    End Get
                    Set(ByVal value As AcGe.Point3d)
                        pCloneLineObj.EndPoint = value
                    End Set
                End Property


                Friend Property CloneLayerID() As ObjectId
                    Get
                        Return pCloneLineObj.LayerId
                    End Get
                    Set(ByVal value As ObjectId)
                        pCloneLineObj.LayerId = value
                    End Set
                End Property

                Friend ReadOnly Property CloneLayerName() As String
                    Get
                        Return pCloneLineObj.Layer
                    End Get
                End Property

                Friend ReadOnly Property OrigLayerName() As String
                    Get
                        Return pOrigLineObj.Layer
                    End Get
                End Property


                Friend Function getCloneLineLength() As Double
                    Return pCloneLineObj.Length
                End Function
                Friend ReadOnly Property OrigLine() As Line
                    Get
                        Return pOrigLineObj
                    End Get
                End Property

                Friend ReadOnly Property CloneLine() As Line
                    Get
                        Return pCloneLineObj
                    End Get
                End Property
                Friend Property Angle() As Double
                    Get
                        Return pAngle
                    End Get
                    Set(ByVal value As Double)
                        pAngle = value
                    End Set
                End Property

                ''' <summary>
                ''' Valid means a live clone with positive length, so collapsed and finalized items
                ''' both fail.
                ''' </summary>
                Friend Function isValid() As Boolean
                    Return (pCloneLineObj IsNot Nothing AndAlso pCloneLineObj.IsDisposed = False AndAlso pCloneLineObj.Length > 0.0)
                End Function

                Friend Property GroupIndex() As Integer
                    Get
                        Return pGroupIndex
                    End Get
                    Set(ByVal value As Integer)
                        pGroupIndex = value
                    End Set
                End Property


                ''' <summary>
                ''' Layer of the original plus the angle with six decimals, at fixed width so text
                ''' order matches numeric order. Example: layer "SL" at 1.5 rad gives
                ''' "SL|||001.500000".
                ''' </summary>
                Friend Function getGroupKey1() As String
                    Return pOrigLineObj.Layer & "|||" & Format(Me.Angle, "000.000000")
                End Function
                ''' <summary>
                ''' The group index comes first, padded to seven digits, so sorting runs by group,
                ''' then layer, then angle. Example: group 1003 gives "0001003|||SL|||001.500000".
                ''' </summary>
                Friend Function getGroupKey2() As String
                    Return Format(pGroupIndex, "0000000") & "|||" & pOrigLineObj.Layer & "|||" & Format(Me.Angle, "000.000000")
                End Function

                ''' <summary>
                ''' Boundary curve that set this clone's end; insertLine uses it to trim lines
                ''' inserted next to this one.
                ''' </summary>
                Friend Property trimCurve() As Curve
                    Get
                        Return pTrimCurve

                    End Get
                    Set(ByVal value As Curve)
                        pTrimCurve = value
                    End Set
                End Property

                ''' <summary>
                ''' IndexOfValue compares by reference here. The first item, or an item not in the
                ''' list, yields Nothing.
                ''' </summary>
                Friend Function getPrevItem(ByVal Items As SortedList(Of String, HMapSKSichtFeldLineItem)) As HMapSKSichtFeldLineItem
                    Dim retItem As HMapSKSichtFeldLineItem = Nothing
                    Dim idx As Integer = Items.IndexOfValue(Me)
                    If idx > 0 Then
                        retItem = Items.Values(idx - 1)
                    End If
                    Return retItem
                End Function
                ''' <summary>
                ''' An item missing from Items gives index -1, which passes the test, so the first
                ''' entry is returned when Items is not empty. The last item yields Nothing.
                ''' </summary>
                Friend Function getNextItem(ByVal Items As SortedList(Of String, HMapSKSichtFeldLineItem)) As HMapSKSichtFeldLineItem
                    Dim retItem As HMapSKSichtFeldLineItem = Nothing
                    Dim idx As Integer = Items.IndexOfValue(Me)
                    If idx <= Items.Count - 2 Then
                        retItem = Items.Values(idx + 1)
                    End If
                    Return retItem
                End Function

                ''' <summary>
                ''' Fills the angular gap between two neighbouring lines recursively. A new line
                ''' midway between the two originals is trimmed at the nearer crossing with either
                ''' item's trim curve. It is kept only if its end leaves the chord between the two
                ''' ends; it is then added to DestItems, and each half-gap is handled the same way.
                ''' Nothing happens when the gap is within MaxAngDiff or when neither item has a
                ''' trim curve.
                ''' </summary>
                Friend Shared Sub insertLine(ByVal Item1 As HMapSKSichtFeldLineItem, ByVal Item2 As HMapSKSichtFeldLineItem, ByVal MaxAngDiff As Double, ByVal DestItems As SortedList(Of String, HMapSKSichtFeldLineItem))
                    Dim dAng As Double = Math.Abs(TORTERIOAcTools2.TORTERIOMath.getAngleDiff(Item1.Angle, Item2.Angle))
                    If dAng > MaxAngDiff Then
                        If Item1.trimCurve Is Nothing _
                            AndAlso Item2.trimCurve Is Nothing Then
                            'kein Item mit trimCUrve gefunden'
                        Else
                            'neue Linie mittig zwischen Item1 und Item2 erzeugen
                            'und an der naechsten Trimmkurve kuerzen

                            Dim newCloneLine As Line = Item1.OrigLine.Clone

                            ' Adding the second point as a vector and dividing by 2 gives the
                            ' midpoint. Example: starts (0,0) and (2,4) give (1,2).
                            newCloneLine.StartPoint = Item1.OrigLine.StartPoint.Add(Item2.OrigLine.StartPoint.GetAsVector()) / 2
                            newCloneLine.EndPoint = Item1.OrigLine.EndPoint.Add(Item2.OrigLine.EndPoint.GetAsVector()) / 2

                            Dim TrimCount1 As Integer = 0
                            Dim TrimCount2 As Integer = 0
                            Dim Trim1LineInters As New AcGe.Point3d
                            Dim Trim2LineInters As New AcGe.Point3d
                            Dim Trim1LineInters_Dist As Double = Double.MaxValue
                            Dim Trim2LineInters_Dist As Double = Double.MaxValue
                            If Item1.trimCurve IsNot Nothing Then
                                'Check ob line innerhalb neuer länge noch cuttingcurve schneidet
                                Dim pl3dColl As AcGe.Point3dCollection = TORTERIOAcTools2.TORTERIOMath.getIntersectPoints(newCloneLine, Item1.trimCurve, Intersect.OnBothOperands)
                                ' Both crossings are measured from the new start, and the nearer
                                ' one decides which trim curve is used.
                                TrimCount1 = pl3dColl.Count
                                Trim1LineInters = TORTERIOAcTools2.TORTERIOMath.getNearestPointInCollection(newCloneLine.StartPoint, pl3dColl)
                                Trim1LineInters_Dist = newCloneLine.StartPoint.DistanceTo(Trim1LineInters)
                            End If

                            If Item2.trimCurve IsNot Nothing Then
                                Dim pl3dColl As AcGe.Point3dCollection = TORTERIOAcTools2.TORTERIOMath.getIntersectPoints(newCloneLine, Item2.trimCurve, Intersect.OnBothOperands)
                                TrimCount2 = pl3dColl.Count
                                Trim2LineInters = TORTERIOAcTools2.TORTERIOMath.getNearestPointInCollection(newCloneLine.StartPoint, pl3dColl)
                                Trim2LineInters_Dist = newCloneLine.StartPoint.DistanceTo(Trim2LineInters)
                            End If

                            'Trimmed Item erzeugen
                            Dim tItem As New HMapSKSichtFeldLineItem(newCloneLine)

                            'set new endpoint
                            If Trim1LineInters_Dist < Trim2LineInters_Dist Then
                                tItem.trimCurve = Item1.trimCurve
                                If TrimCount1 > 0 Then
                                    tItem.CloneEndPoint = Trim1LineInters
                                End If
                            Else
                                tItem.trimCurve = Item2.trimCurve
                                If TrimCount2 > 0 Then
                                    tItem.CloneEndPoint = Trim2LineInters
                                End If
                            End If

                            'TrimCalculations
                            'case 1 - natürliche Trimmung
                            'case 2 - Cutline ragt in bereich hinein
                            Dim h3Angle1 As Double = Item1.CloneEndPoint.GetVectorTo(Item2.CloneEndPoint).AngleOnPlane(New AcGe.Plane)
                            Dim h3Angle2 As Double = Item1.CloneEndPoint.GetVectorTo(tItem.CloneEndPoint).AngleOnPlane(New AcGe.Plane)
                            Dim h3Dist1 As Double = Item1.CloneEndPoint.DistanceTo(tItem.CloneEndPoint)
                            Dim h3Dist2 As Double = Item2.CloneEndPoint.DistanceTo(tItem.CloneEndPoint)

                            ' The new line must bend the outline: its end must differ in direction
                            ' from the chord Item1→Item2 by more than 0.01 rad and lie more than
                            ' 0.15 from both neighbouring ends. Example: with ends (0,10) and
                            ' (10,10), a new end at (5,8) passes, while a new end at (5,10) on the
                            ' chord is dropped.
                            If Math.Abs(h3Angle1 - h3Angle2) > 0.01 AndAlso h3Dist1 > 0.15 AndAlso h3Dist2 > 0.15 Then
                                ' The new item takes the mean angle, Item1's layer and Item1's
                                ' group, so its key sorts between the two neighbours.
                                tItem.Angle = (Item1.Angle + Item2.Angle) / 2

                                tItem.GroupIndex = Item1.GroupIndex
                                DestItems.Add(tItem.getGroupKey2, tItem)

                                'Recall
                                insertLine(Item1, tItem, MaxAngDiff, DestItems)
                                ' Each level halves the angle gap. If getAngleDiff returns the
                                ' plain difference, then with the 0.00012 limit passed by
                                ' HMapSK_SichtfeldDraw, a gap of 0.1 rad takes about ten levels
                                ' unless the distance test stops earlier.
                                insertLine(tItem, Item2, MaxAngDiff, DestItems)

                            Else
                                ' A rejected line never entered the database and is disposed.
                                tItem.myFinalize()
                            End If
                        End If
                    End If
                End Sub



            End Class

            ''' <summary>
            ''' Builds the sight-field object from an exploded copy of the vehicle reference. Lines
            ''' of exact type Line on layers matching the filter chosen by SichtFeldType become
            ''' items, and everything else is disposed. The first three letters decide, ignoring
            ''' case: "TAG" uses the Tag filter, "NAC" the Nacht filter and "ALL" both; any other
            ''' text reports a filter error and yields no lines. An object is always returned, so
            ''' callers check LineCount.
            ''' </summary>
            Public Shared Function getSichtFeldDefs(ByVal TrAct As Transaction, ByVal BlRef As BlockReference, ByVal SichtFeldType As String) As HMapSKSichtFeldLines
                Dim retSiDef As New HMapSKSichtFeldLines
                Dim TempExplodeColl As New DBObjectCollection
                Try
                    'Kopie erzeugen 
                    BlRef.Explode(TempExplodeColl)

                    If TempExplodeColl IsNot Nothing AndAlso TempExplodeColl.Count > 0 Then
                        Dim SiLayer() As String = Nothing

                        ' Example: "Nacht" gives "NAC" and "alle" gives "ALL".
                        Select Case Left(SichtFeldType, 3).ToUpper
                            Case "TAG"
                                SiLayer = My.Settings.HMapSK_SichtFeldDefTagLayerNameFilter.ToUpper.Split(";"c)
                            Case "NAC"
                                SiLayer = My.Settings.HMapSK_SichtFeldDefNachtLayerNameFilter.ToUpper.Split(";"c)
                            Case "ALL"
                                SiLayer = (My.Settings.HMapSK_SichtFeldDefTagLayerNameFilter & ";" & My.Settings.HMapSK_SichtFeldDefNachtLayerNameFilter).ToUpper.Split(";"c)

                        End Select


                        If SiLayer IsNot Nothing AndAlso SiLayer.GetUpperBound(0) >= 0 Then

                            For Each TempObj As Entity In TempExplodeColl
                                ' The exact type match leaves out other line-like entities such as
                                ' polylines.
                                If TempObj.GetType.Equals(GetType(Line)) Then
                                    Dim bIsSLayer As Boolean = False
                                    Dim CheckLayerName As String = TempObj.Layer.ToUpper
                                    For Each SLyaerFilterName As String In SiLayer
                                        ' Same matching rule as getSichtFeldGrenzen: Like for
                                        ' entries containing * or ?, exact equality otherwise, all
                                        ' in upper case.
                                        If SLyaerFilterName.IndexOfAny("*?".ToCharArray) >= 0 Then
                                            If CheckLayerName Like SLyaerFilterName Then
                                                bIsSLayer = True
                                            End If
                                        Else
                                            If CheckLayerName = SLyaerFilterName Then
                                                bIsSLayer = True
                                            End If
                                        End If

                                        If bIsSLayer = True Then
                                            Exit For
                                        End If
                                    Next

                                    If bIsSLayer = True Then
                                        ' The kept line is handed to a new item, which disposes it
                                        ' in myFinalize unless it was added to the database.
                                        retSiDef.AddLine(CType(TempObj, Line))
                                    Else
                                        TempObj.Dispose()
                                    End If
                                Else
                                    TempObj.Dispose()
                                End If
                            Next
                        Else
                            TORTERIOMessaging.MessageAdd2("Fehler bei Filtern der Sichtfelddefinitionslinien (LayerFilter)")
                            If TempExplodeColl IsNot Nothing Then TempExplodeColl.Dispose()
                        End If
                    Else
                        TORTERIOMessaging.MessageAdd2("Fehler bei Filtern der Sichtfelddefinitionslinien (BlockExplode)")
                        If TempExplodeColl IsNot Nothing Then TempExplodeColl.Dispose()
                    End If

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Fehler bei Filtern der Sichtfelddefinitionslinien", ex)
                    If TempExplodeColl IsNot Nothing Then
                        If TempExplodeColl.Count > 0 Then
                            For Each TempObj As DBObject In TempExplodeColl
                                TempObj.Dispose()
                            Next
                        End If
                        TempExplodeColl.Dispose()
                    End If
                End Try

                Return retSiDef
            End Function

            ''' <summary>
            ''' Creates the list on first use, so LineCount reports 0 until a line has been added.
            ''' </summary>
            Private Sub AddLine(ByVal LineObj As Line)
                If pSichtFeldLinienColl Is Nothing Then pSichtFeldLinienColl = New List(Of HMapSKSichtFeldLineItem)
                Dim NewLineItem As New HMapSKSichtFeldLineItem(LineObj)
                pSichtFeldLinienColl.Add(NewLineItem)
            End Sub

            Friend Function LineCount() As Integer
                Dim iRet As Integer = 0
                If pSichtFeldLinienColl IsNot Nothing Then
                    iRet = pSichtFeldLinienColl.Count
                End If
                Return iRet
            End Function
        End Class
    End Class

End Class
