' Static helpers for AutoCAD drawing databases, grouped into nested classes: block insertion and
' attribute access, text positions, command-line output, interactive and filtered selection,
' application info, layer and handle lookup, and plane geometry. Most database helpers take the
' caller's Transaction and either work inside it or, when given Nothing, start their own and
' dispose it before returning. Block insertion first resolves a definition by name through
' BlockRecTableID and imports it from a drawing file only when it is missing. It then appends a
' BlockReference to the target space and turns the definition's attribute definitions into
' attribute references. Failures mostly go to TORTERIOTools.TORTERIOMessaging.MessageAdd2 or are
' swallowed, and surface as ObjectId.Null, Nothing, False or an empty string.
#Region "Imports"

Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

#End Region

''' <summary>
''' Outer container with no instance members: callers reach everything through the shared members of
''' its nested classes and the one shared field.
''' </summary>
Public Class TORTERIOAcTools2

    ''' <summary>
    ''' Built once, by Plane's parameterless constructor, when the class is first used. As a public
    ''' shared mutable field, one instance is seen and can be replaced by every caller.
    ''' </summary>
    Public Shared XYPlane As New Autodesk.AutoCAD.Geometry.Plane

    ''' <summary>
    ''' Block definition and block reference helpers. The insert overloads look up an existing
    ''' definition through BlockRecTableID before touching any file, so a definition already in the
    ''' drawing is reused rather than reloaded from disk.
    ''' </summary>
    Public Class Blocks

        ''' <summary>
        ''' Document-level insert. It can own its transaction and document lock when TrAct is
        ''' Nothing, and it tries two ways to load a missing definition: Database.Insert from a side
        ''' database, then a COM InsertBlock. On success it returns the new reference's id,
        ''' otherwise ObjectId.Null. It commits only a transaction it started itself; with a caller
        ''' transaction the new objects stay uncommitted until the caller commits.
        ''' </summary>
        Public Shared Function BlockRefInsert(ByVal TrAct As Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal Space As BlockTableRecord, ByVal FullFileName As String, ByVal InsPnt As Point3d, ByVal LayerObjID As ObjectId, ByVal ScaleXYZ As Scale3d, ByVal Rotation As Double, Optional ByVal IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIOTools.TORTERIOMessaging.MsgTypes.all) As ObjectId

            'Fügt Blockreference an der angegebenen Position in den angegebenen Layer ein

            Dim NewBRefID As ObjectId = Nothing
            ' The block name is the file name after the last backslash; with no backslash
            ' LastIndexOf gives -1, so the whole string is kept. Example: "C:\Lib\Pump.dwg" gives
            ' "Pump.dwg", and the next line makes it "Pump".
            Dim BlockName As String = FullFileName.Substring(FullFileName.LastIndexOf("\"c) + 1)
            ' Both extension checks compare upper-case, so ".dwg", ".Dwg" and ".DWG" are all cut
            ' by four characters; a name with neither extension is left as is.
            If BlockName.ToUpper.EndsWith(".DWG") Then BlockName = BlockName.Substring(0, BlockName.Length - 4)
            If BlockName.ToUpper.EndsWith(".DWT") Then BlockName = BlockName.Substring(0, BlockName.Length - 4)
            Dim AcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim TransAct As Transaction = Nothing
            ' A document lock is taken only when the database has no active transaction; when one
            ' is already running, a nested transaction is started without locking. In both cases
            ' the method owns TransAct and must dispose it.
            If TrAct Is Nothing Then
                If AcadDoc.Database.TransactionManager.NumberOfActiveTransactions = 0 Then AcDocLock = AcadDoc.LockDocument()
                TransAct = AcadDoc.Database.TransactionManager.StartTransaction
            Else
                TransAct = TrAct
            End If
            ' TransAct is Nothing only if the caller passed Nothing and StartTransaction returned
            ' Nothing, which is reported through the message at the end instead of throwing.
            If Not TransAct Is Nothing Then
                Try
                    ' The block table is kept open because the COM fallback below reads the new
                    ' definition's id from it by name.
                    Dim BlockTable As BlockTable = CType(TransAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead, False, True), BlockTable)
                    ' An invalid id here means no usable definition with this name exists yet, so
                    ' the file must be read.
                    Dim BlTabRecID As ObjectId = BlockRecTableID(TransAct, AcadDoc.Database, BlockName)
                    If Not BlTabRecID.IsValid Then
                        ' Versuch, Block in die Blocktable einzufügen:
                        If My.Computer.FileSystem.FileExists(FullFileName) Then
                            ' Side database with no default drawing content and no document, used
                            ' only as the source for Database.Insert.
                            Dim TmpDb As Database = New Database(False, True)
                            Try
                                ' The file is opened for read with sharing allowed, code-page
                                ' conversion enabled and an empty password.
                                TmpDb.ReadDwgFile(FullFileName, FileOpenMode.OpenForReadAndAllShare, True, "")
                                ' Database.Insert builds a block definition named BlockName from
                                ' the whole source drawing and returns its id. On any exception
                                ' the id stays invalid and the COM fallback below is tried.
                                BlTabRecID = AcadDoc.Database.Insert(BlockName, TmpDb, False)
                            Catch ex As System.Exception
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & FullFileName & "')", ex)
                            End Try
                            ' The side database is closed and disposed whether or not the insert
                            ' worked, so the file is not held open after this point.
                            If Not TmpDb Is Nothing Then
                                TmpDb.CloseInput(True)
                                TmpDb.Dispose()
                                TmpDb = Nothing
                            End If
                            ' COM fallback: insert the file as a block at the origin with unit
                            ' scale and no rotation, take the definition it created, then delete
                            ' that temporary reference so only the definition remains.
                            If Not BlTabRecID.IsValid Then
                                'Zusätzlicher Vesuch, Block über AcadDocCOM.InsertBlock zu öffnen und zu importieren
                                'Anschliessend wieder löschen, daher optisch kaum erkennbar
                                Dim AcApp As Autodesk.AutoCAD.Interop.AcadDocument = Nothing
                                Dim BRef As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = Nothing
                                Try
                                    AcApp = CType(AcadDoc.GetAcadDocument, Autodesk.AutoCAD.Interop.AcadDocument)
                                    ' A three-element Double array left at zeros, which is the
                                    ' origin point COM InsertBlock expects.
                                    Dim InsPntVal(0 To 2) As Double
                                    BRef = AcApp.Database.ModelSpace.InsertBlock(InsPntVal, FullFileName, 1, 1, 1, 0, Reflection.Missing.Value)
                                Catch ex As System.Exception
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & FullFileName & "') into AcadDocCOM", ex, CriticalErrMsgType)
                                End Try
                                If Not BRef Is Nothing Then
                                    ' Read the definition by name from the block table opened
                                    ' earlier. If that id is erased, the definition is taken
                                    ' instead from the temporary reference, found again through
                                    ' its hex handle string.
                                    BlTabRecID = BlockTable(BlockName)
                                    If BlTabRecID.IsErased Then
                                        BlTabRecID = CType(General.getObjectByHandle(TransAct, AcadDoc.Database, BRef.Handle, OpenMode.ForRead), BlockReference).BlockTableRecord
                                    End If
                                    ' The temporary reference is deleted, but the definition it
                                    ' created stays in the block table for the insert below.
                                    BRef.Delete()
                                End If
                            End If
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("File does not exist ('" & FullFileName & "')", , CriticalErrMsgType)
                        End If
                    End If
                    ' Only a valid, non-erased definition id leads to an insert. Otherwise
                    ' NewBRefID keeps its initial Nothing, which for ObjectId is ObjectId.Null.
                    If BlTabRecID.IsValid AndAlso Not BlTabRecID.IsErased Then
                        Dim BlRef As New BlockReference(InsPnt, BlTabRecID)
                        BlRef.ScaleFactors = ScaleXYZ
                        BlRef.Rotation = Rotation
                        ' An invalid or erased layer id falls back to the database's current layer
                        ' (Clayer), so the reference always gets an explicit layer in this
                        ' overload.
                        If LayerObjID.IsValid AndAlso Not LayerObjID.IsErased Then
                            BlRef.LayerId = LayerObjID
                        Else
                            BlRef.LayerId = AcadDoc.Database.Clayer
                        End If
                        ' With no target space given, model space is opened for write inside the
                        ' same transaction.
                        If Space Is Nothing Then Space = getModelSpace(TransAct, AcadDoc.Database, OpenMode.ForWrite)
                        'Block in Modelspace einfügen:
                        NewBRefID = Space.AppendEntity(BlRef)
                        If IncludeAttRefs Then
                            'hier auch AttRefs einfügen (aus Attdefs uebernehmen):
                            Dim BlTabRec As BlockTableRecord = CType(TransAct.GetObject(BlTabRecID, OpenMode.ForRead, True, True), BlockTableRecord)
                            ' Every entity of the definition is opened, including erased ones, and
                            ' only objects whose runtime type is exactly AttributeDefinition are
                            ' copied; their flags are not checked.
                            For Each vObjId As ObjectId In BlTabRec
                                Dim vObj As Entity = CType(TransAct.GetObject(vObjId, OpenMode.ForRead, True, True), Entity)
                                If (vObj.GetType.ToString = GetType(AttributeDefinition).ToString) Then
                                    Dim vAttDef As AttributeDefinition = CType(vObj, AttributeDefinition)
                                    Dim vAttRef As New AttributeReference
                                    ' SetAttributeFromBlock places the attribute using the
                                    ' reference's BlockTransform, so the attribute follows the
                                    ' insert point, scale and rotation set above.
                                    vAttRef.SetAttributeFromBlock(vAttDef, BlRef.BlockTransform)
                                    BlRef.AttributeCollection.AppendAttribute(vAttRef)
                                    TransAct.AddNewlyCreatedDBObject(vAttRef, True)
                                End If
                            Next
                        End If
                        ' The reference is registered with the transaction after its attributes.
                        ' Without this call the transaction would not manage the new entity on
                        ' commit or abort.
                        TransAct.AddNewlyCreatedDBObject(BlRef, True)
                        ' Commit happens only for a self-started transaction; with a caller
                        ' transaction, committing stays the caller's job.
                        If TrAct Is Nothing Then
                            TransAct.Commit()
                        End If
                    End If
                Finally
                    ' An owned transaction is disposed even when nothing was inserted or the
                    ' insert threw. Disposing without a commit aborts it, so a failed insert leaves
                    ' no partial objects.
                    If TrAct Is Nothing AndAlso Not TransAct Is Nothing Then
                        TransAct.Dispose()
                        TransAct = Nothing
                    End If
                    ' The lock is released after the owned transaction is disposed, so the
                    ' document stays locked for the whole life of that transaction.
                    If Not AcDocLock Is Nothing Then
                        AcDocLock.Dispose()
                        AcDocLock = Nothing
                    End If
                End Try
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not initiate TransAction", , CriticalErrMsgType)
            End If

            Return NewBRefID

        End Function

        ''' <summary>
        ''' Uniform-scale convenience overload: a single factor, for example 2.5, becomes
        ''' Scale3d(2.5, 2.5, 2.5) before calling the document-level insert.
        ''' </summary>
        Public Shared Function BlockRefInsert(ByVal TrAct As Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal Space As BlockTableRecord, ByVal FullFileName As String, ByVal InsPnt As Point3d, ByVal LayerObjID As ObjectId, ByVal ScaleXYZ As Double, ByVal Rotation As Double, Optional ByVal IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIOTools.TORTERIOMessaging.MsgTypes.all) As ObjectId

            Dim Scale3d As New Scale3d(ScaleXYZ, ScaleXYZ, ScaleXYZ)
            Return BlockRefInsert(TrAct, AcadDoc, Space, FullFileName, InsPnt, LayerObjID, Scale3d, Rotation, IncludeAttRefs, CriticalErrMsgType)

        End Function

        ''' <summary>
        ''' DebuggerHidden keeps the debugger from stepping into this method. This overload needs a
        ''' caller transaction and a target space, works on Space.Database, has no lock, no COM
        ''' fallback and no commit, strips only ".DWG", and returns ObjectId.Null when parameters
        ''' are missing or any exception occurs.
        ''' </summary>
        <System.Diagnostics.DebuggerHidden()> _
        Public Shared Function BlockRefInsert(ByVal TrAct As Transaction, ByVal Space As BlockTableRecord, ByVal FullFileName As String, ByVal InsPnt As Point3d, ByVal LayerObjID As ObjectId, ByVal ScaleXYZ As Scale3d, ByVal Rotation As Double, Optional ByVal IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIOTools.TORTERIOMessaging.MsgTypes.all) As ObjectId

            'Fügt Blockreference an der angegebenen Position in den angegebenen Layer ein

            Dim NewBRefID As ObjectId = ObjectId.Null
            ' Preconditions: a transaction, a target space and a non-empty file name. Any of them
            ' missing gives a message and ObjectId.Null.
            If Not TrAct Is Nothing AndAlso Not Space Is Nothing AndAlso _
                    Not FullFileName Is Nothing AndAlso FullFileName.Length > 0 Then
                ' The target database comes from the space record, so the definition and the
                ' reference always land in the same database as Space.
                Dim AcadDocDB As Database = Space.Database
                Try
                    Dim BlockName As String = FullFileName.Substring(FullFileName.LastIndexOf("\"c) + 1)
                    If BlockName.ToUpper.EndsWith(".DWG") Then BlockName = BlockName.Substring(0, BlockName.Length - 4)
                    Dim BlockTable As BlockTable = CType(TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead, False, True), BlockTable)
                    Dim BlTabRecID As ObjectId = BlockRecTableID(TrAct, AcadDocDB, BlockName)
                    If Not BlTabRecID.IsValid Then
                        If My.Computer.FileSystem.FileExists(FullFileName) Then
                            Dim TmpDb As Database = New Database(False, True)
                            Try
                                ' Unlike the document-level overload, the source file is read with
                                ' FileShare.None while the side database reads it.
                                TmpDb.ReadDwgFile(FullFileName, System.IO.FileShare.None, True, "")
                                BlTabRecID = AcadDocDB.Insert(BlockName, TmpDb, False)
                            Catch ex As System.Exception
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & FullFileName & "')", ex)
                            End Try
                            If Not TmpDb Is Nothing Then
                                TmpDb.CloseInput(True)
                                TmpDb.Dispose()
                                TmpDb = Nothing
                            End If
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("File does not exist ('" & FullFileName & "')", , CriticalErrMsgType)
                        End If
                    End If
                    If BlTabRecID.IsValid AndAlso Not BlTabRecID.IsErased Then
                        Dim BlRef As New BlockReference(InsPnt, BlTabRecID)
                        BlRef.ScaleFactors = ScaleXYZ
                        BlRef.Rotation = Rotation
                        ' An invalid layer id leaves the layer unassigned here; this overload has
                        ' no current-layer fallback.
                        If LayerObjID.IsValid AndAlso Not LayerObjID.IsErased Then
                            BlRef.LayerId = LayerObjID
                        End If
                        Dim SpaceW As BlockTableRecord = Space
                        ' A space passed in open for read is reopened for write through the same
                        ' transaction before AppendEntity, so callers may pass it in either mode.
                        If Not SpaceW.IsWriteEnabled Then
                            SpaceW = CType(TrAct.GetObject(Space.ObjectId, OpenMode.ForWrite), BlockTableRecord)
                        End If
                        'Block in Modelspace einfügen
                        NewBRefID = SpaceW.AppendEntity(BlRef)
                        If IncludeAttRefs Then
                            'hier auch AttRefs einfügen (aus Attdefs uebernehmen):
                            Dim BlTabRecW As BlockTableRecord = CType(TrAct.GetObject(BlTabRecID, OpenMode.ForRead, True, True), BlockTableRecord)
                            For Each vObjId As ObjectId In BlTabRecW
                                Dim vObj As Entity = CType(TrAct.GetObject(vObjId, OpenMode.ForRead, True, True), Entity)
                                If (vObj.GetType.ToString = GetType(AttributeDefinition).ToString) Then
                                    Dim vAttDef As AttributeDefinition = CType(vObj, AttributeDefinition)
                                    Dim vAttRef As New AttributeReference
                                    vAttRef.SetAttributeFromBlock(vAttDef, BlRef.BlockTransform)
                                    BlRef.AttributeCollection.AppendAttribute(vAttRef)
                                    TrAct.AddNewlyCreatedDBObject(vAttRef, True)
                                End If
                            Next
                        End If
                        TrAct.AddNewlyCreatedDBObject(BlRef, True)
                    End If
                Catch ex As System.Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error inserting BlockReference", ex)
                    NewBRefID = ObjectId.Null
                End Try

            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error inserting BlockReference (parameters invalid)")
            End If

            Return NewBRefID

        End Function

        ''' <summary>
        ''' Insert by block name, where FileName is a drawing that contains a definition called
        ''' Blockname rather than being the block itself. A missing definition is copied out of that
        ''' file's block table with WblockCloneObjects, then the reference and attributes are built
        ''' as in the other overloads.
        ''' </summary>
        Public Shared Function BlockRefInsert(ByVal TrAct As Transaction, ByVal Space As BlockTableRecord, ByVal Blockname As String, ByVal FileName As String, ByVal InsPnt As Point3d, ByVal LayerObjID As ObjectId, ByVal ScaleXYZ As Scale3d, ByVal Rotation As Double, Optional ByVal IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIOTools.TORTERIOMessaging.MsgTypes.all) As ObjectId

            'Fügt Blockreference an der angegebenen Position in den angegebenen Layer ein

            Dim NewBRefID As ObjectId = ObjectId.Null
            If Not TrAct Is Nothing AndAlso Not Space Is Nothing AndAlso _
                    Not Blockname Is Nothing AndAlso Blockname.Length > 0 Then
                Dim AcadDocDB As Database = Space.Database
                Try
                    Dim BlockTable As BlockTable = CType(TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead, False, True), BlockTable)
                    Dim BlTabRecID As ObjectId = BlockRecTableID(TrAct, AcadDocDB, Blockname)
                    If Not BlTabRecID.IsValid Then
                        'Versuch, Blockdefinition anhand des blocknamens zu erstellen

                        If My.Computer.FileSystem.FileExists(FileName) Then
                            Dim TmpDb As Database = New Database(False, True)
                            Try
                                TmpDb.ReadDwgFile(FileName, System.IO.FileShare.None, True, "")
                                Dim IDs As New ObjectIdCollection
                                ' The side database gets its own transaction, separate from TrAct,
                                ' because its objects belong to another database.
                                Dim TransAct As Transaction = TmpDb.TransactionManager.StartTransaction
                                With TransAct
                                    Dim TmpBlocktable As BlockTable = CType(.GetObject(TmpDb.BlockTableId, OpenMode.ForRead), BlockTable)
                                    ' Only a definition with exactly this name in the source
                                    ' file's block table is cloned; if none exists, BlTabRecID
                                    ' stays invalid and nothing is inserted.
                                    If TmpBlocktable.Has(Blockname) Then
                                        IDs.Add(TmpBlocktable(Blockname))
                                        Dim IdMap As New IdMapping
                                        ' WblockCloneObjects copies the definition into the target
                                        ' block table. DuplicateRecordCloning.Ignore keeps any
                                        ' record of the same name already in the target instead of
                                        ' overwriting it.
                                        TmpDb.WblockCloneObjects(IDs, AcadDocDB.BlockTableId, IdMap, DuplicateRecordCloning.Ignore, False)
                                        If Not IdMap Is Nothing Then
                                            IdMap.Dispose()
                                            IdMap = Nothing
                                        End If
                                        ' The clone's new id is not read from IdMap; the name is
                                        ' resolved again in the target database through the
                                        ' caller's transaction.
                                        BlTabRecID = BlockRecTableID(TrAct, AcadDocDB, Blockname)
                                        .Dispose()
                                    End If
                                End With
                                TmpDb.CloseInput(True)
                            Catch ex As System.Exception
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & FileName & "')", ex)
                            End Try
                            If Not TmpDb Is Nothing Then
                                TmpDb.CloseInput(True)
                                TmpDb.Dispose()
                                TmpDb = Nothing
                            End If
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("File does not exist ('" & FileName & "')", , CriticalErrMsgType)
                        End If
                    End If
                    If BlTabRecID.IsValid AndAlso Not BlTabRecID.IsErased Then
                        Dim BlRef As New BlockReference(InsPnt, BlTabRecID)
                        BlRef.ScaleFactors = ScaleXYZ
                        BlRef.Rotation = Rotation
                        If LayerObjID.IsValid AndAlso Not LayerObjID.IsErased Then
                            BlRef.LayerId = LayerObjID
                        End If
                        Dim SpaceW As BlockTableRecord = Space
                        If Not SpaceW.IsWriteEnabled Then
                            SpaceW = CType(TrAct.GetObject(Space.ObjectId, OpenMode.ForWrite), BlockTableRecord)
                        End If
                        'Block in Modelspace einfügen
                        NewBRefID = SpaceW.AppendEntity(BlRef)
                        If IncludeAttRefs Then
                            'hier auch AttRefs einfügen (aus Attdefs uebernehmen):
                            Dim BlTabRec As BlockTableRecord = CType(TrAct.GetObject(BlTabRecID, OpenMode.ForRead, True, True), BlockTableRecord)
                            For Each vObjId As ObjectId In BlTabRec
                                Dim vObj As Entity = CType(TrAct.GetObject(vObjId, OpenMode.ForRead, True, True), Entity)
                                If (vObj.GetType.ToString = GetType(AttributeDefinition).ToString) Then
                                    Dim vAttDef As AttributeDefinition = CType(vObj, AttributeDefinition)
                                    Dim vAttRef As New AttributeReference
                                    vAttRef.SetAttributeFromBlock(vAttDef, BlRef.BlockTransform)
                                    BlRef.AttributeCollection.AppendAttribute(vAttRef)
                                    TrAct.AddNewlyCreatedDBObject(vAttRef, True)
                                End If
                            Next
                        End If
                        TrAct.AddNewlyCreatedDBObject(BlRef, True)
                    End If
                Catch ex As System.Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error inserting BlockReference", ex)
                    NewBRefID = ObjectId.Null
                End Try

            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error inserting BlockReference (parameters invalid)")
            End If

            Return NewBRefID

        End Function

        ''' <summary>
        ''' Returns the id of a usable definition named BlockName, or ObjectId.Null when the table
        ''' has no such name or an error occurs. When the direct lookup yields an erased record, all
        ''' non-erased records are scanned for a case-insensitive name match and the first one wins.
        ''' </summary>
        Public Shared Function BlockRecTableID(ByVal TrAct As Transaction, ByVal AcadDocDB As Database, ByVal BlockName As String) As ObjectId
            'gibt die BlockTableRecord-ID zum Blocknamen zurueck, wenn dieser existiert

            Dim BlTabID As ObjectId = ObjectId.Null
            Try
                Dim BlockTable As BlockTable = CType(TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead, False, True), BlockTable)
                Dim BlkID As ObjectId = ObjectId.Null
                If BlockTable.Has(BlockName) Then
                    BlkID = BlockTable(BlockName)
                    If BlkID.IsValid AndAlso Not BlkID.IsErased Then
                        BlTabID = BlkID
                    Else
                        'Case Variant deklaration (font further)
                        For Each vID As ObjectId In BlockTable
                            If vID.IsValid AndAlso Not vID.IsErased Then
                                Dim vBlockTableRec As BlockTableRecord = CType(TrAct.GetObject(vID, OpenMode.ForRead), BlockTableRecord)
                                If Not vBlockTableRec Is Nothing Then
                                    ' String.Compare with ignoreCase True returns 0 for "pump"
                                    ' versus "PUMP", which counts as a match.
                                    If String.Compare(vBlockTableRec.Name, BlockName, True) = 0 Then
                                        BlTabID = vBlockTableRec.ObjectId
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der Blockliste, Abfrage nach gültiger Blockdefinition", ex)
            End Try

            Return BlTabID

        End Function

        ''' <summary>
        ''' Index-based attribute lookup by reference id: opens the reference for read and delegates
        ''' to the AttributeCollection overload. Any exception, or an invalid or erased id, returns
        ''' Nothing.
        ''' </summary>
        Public Shared Function BlockRefGetAttRef(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal BlRefObjID As ObjectId, ByVal AttIndex As Integer, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference
            'liefert die Attributereferenz auf dem angegebenen Index zurück

            Dim AttRef As AttributeReference = Nothing
            If Not TrAct Is Nothing AndAlso BlRefObjID.IsValid AndAlso Not BlRefObjID.IsErased Then
                Try
                    Dim BRef As BlockReference = CType(TrAct.GetObject(BlRefObjID, OpenMode.ForRead), BlockReference)
                    If Not BRef.AttributeCollection Is Nothing Then
                        AttRef = BlockRefGetAttRef(TrAct, BRef.AttributeCollection, AttIndex, OpenMode)
                    End If
                Catch ex As System.Exception
                End Try
            End If
            Return AttRef

        End Function

        ''' <summary>
        ''' Tag-based lookup by reference id. A tag that is blank after trimming returns Nothing
        ''' without opening the reference, and exceptions are swallowed to Nothing.
        ''' </summary>
        Public Shared Function BlockRefGetAttRef(ByVal TrAct As Transaction, ByVal BlRefObjID As ObjectId, ByVal TagString As String, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference

            'liefert die Attributereferenz auf dem über den Tagwert angegebenen Index zurück

            Dim AttRef As AttributeReference = Nothing
            If Not TrAct Is Nothing AndAlso BlRefObjID.IsValid AndAlso Not BlRefObjID.IsErased Then
                If TagString.Trim.Length > 0 Then
                    Try
                        Dim BRef As BlockReference = CType(TrAct.GetObject(BlRefObjID, OpenMode.ForRead), BlockReference)
                        If Not BRef.AttributeCollection Is Nothing Then
                            Return BlockRefGetAttRef(TrAct, BRef.AttributeCollection, TagString, OpenMode)
                        End If
                    Catch ex As System.Exception
                    End Try
                End If
            End If
            Return AttRef

        End Function

        ''' <summary>
        ''' Zero-based index into the attribute collection. On Error Resume Next turns a failing
        ''' indexer into an unchanged Null id, so the result is Nothing instead of an exception.
        ''' Example: with 3 attributes, index 2 gives the third one and index 3 fails the Count
        ''' check and returns Nothing.
        ''' </summary>
        Public Shared Function BlockRefGetAttRef(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AttColl As AttributeCollection, ByVal AttIndex As Integer, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference

            'liefert die Attributereferenz-Id auf dem angegebenen Index zurück

            'It may happen, that the AttributeCount does not match the
            'array bounds due to the way ObjectARX recaclulates the array when
            'resizeing the attribute array.  The only way to get around this
            'is to catch the exception when the number of attributes change
            'suddenly and we attempt to get data over the new bounds accidentally.
            On Error Resume Next
            If Not TrAct Is Nothing AndAlso Not AttColl Is Nothing Then
                If AttColl.Count > AttIndex Then
                    Dim aid As New ObjectId
                    aid = AttColl(AttIndex)
                    If aid.IsValid Then
                        ' The attribute is opened even if erased or on a locked layer, in the mode
                        ' the caller asked for.
                        Dim aRef As AttributeReference = CType(TrAct.GetObject(aid, OpenMode, True, True), AttributeReference)
                        If Not aRef Is Nothing Then
                            Return aRef
                        End If
                    End If
                End If
            End If
            Return Nothing
            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Returns the first attribute whose tag equals TagString after trimming both and
        ''' upper-casing, so " part_no " matches tag "PART_NO". An empty collection or a blank tag
        ''' gives Nothing; later attributes with the same tag are never reached.
        ''' </summary>
        Public Shared Function BlockRefGetAttRef(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AttColl As AttributeCollection, ByVal TagString As String, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference

            'liefert die Attributereferenz auf dem über den Tagwert angegebenen Index zurück

            On Error Resume Next
            Dim TempUpperString As String = TagString.Trim.ToUpper

            'It may happen, that the AttributeCount does not match the
            'array bounds due to the way ObjectARX recaclulates the array when
            'resizeing the attribute array.  The only way to get around this
            'is to catch the exception when the number of attributes change
            'suddenly and we attempt to get data over the new bounds accidentally.
            If Not TrAct Is Nothing AndAlso Not AttColl Is Nothing AndAlso AttColl.Count > 0 Then
                If TagString.Trim.Length > 0 Then

                    ' The loop stops at the first match, so when a reference carries duplicate
                    ' tags the earliest attribute in the collection is returned.
                    For Each ObjId As ObjectId In AttColl
                        If ObjId.IsValid Then
                            Dim aRef As AttributeReference = CType(TrAct.GetObject(ObjId, OpenMode, True, True), AttributeReference)
                            If Not aRef Is Nothing Then
                                If aRef.Tag.Trim.ToUpper = TempUpperString Then
                                    Return aRef
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            Return Nothing
            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Pattern variant of the tag lookup by reference id; opens the reference for read and
        ''' delegates to the collection overload, with exceptions swallowed to Nothing.
        ''' </summary>
        Public Shared Function BlockRefGetAttRefLike(ByVal TrAct As Transaction, ByVal BlRefObjID As ObjectId, ByVal TagString As String, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference

            'liefert die Attributereferenz-Id auf dem angegebenen Index zurück('LIKE')
            Dim AttRef As AttributeReference = Nothing
            If Not TrAct Is Nothing AndAlso BlRefObjID.IsValid AndAlso Not BlRefObjID.IsErased Then
                Try
                    Dim BRef As BlockReference = CType(TrAct.GetObject(BlRefObjID, OpenMode.ForRead), BlockReference)
                    If Not BRef.AttributeCollection Is Nothing Then
                        AttRef = BlockRefGetAttRefLike(TrAct, BRef.AttributeCollection, TagString, OpenMode)
                    End If
                Catch ex As System.Exception
                End Try
            End If
            Return AttRef

        End Function

        ''' <summary>
        ''' Matches tags with the VB Like operator, using the trimmed upper-cased TagString as
        ''' pattern, so "POS*" finds tag "POS_1" and "P?" finds "PA". Because the pattern is
        ''' upper-cased too, bracketed character ranges in it must be written for upper-case
        ''' letters.
        ''' </summary>
        Public Shared Function BlockRefGetAttRefLike(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AttColl As AttributeCollection, ByVal TagString As String, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference

            'liefert die Attributereferenz-Id auf dem angegebenen Index zurück ('LIKE')

            On Error Resume Next
            Dim TempUpperString As String = TagString.Trim.ToUpper

            'It may happen, that the AttributeCount does not match the
            'array bounds due to the way ObjectARX recaclulates the array when
            'resizeing the attribute array.  The only way to get around this
            'is to catch the exception when the number of attributes change
            'suddenly and we attempt to get data over the new bounds accidentally.
            If Not TrAct Is Nothing AndAlso Not AttColl Is Nothing AndAlso AttColl.Count > 0 Then
                If TagString.Trim.Length > 0 Then
                    For Each ObjId As ObjectId In AttColl
                        If ObjId.IsValid Then
                            Dim aRef As AttributeReference = CType(TrAct.GetObject(ObjId, OpenMode, True, True), AttributeReference)
                            If Not aRef Is Nothing Then
                                If aRef.Tag.Trim.ToUpper Like TempUpperString Then
                                    Return aRef
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            Return Nothing
            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Reads an attribute's text by tag through the case-insensitive exact lookup; when no
        ''' attribute matches, the result is the empty string, so an empty result cannot tell a
        ''' missing tag from an empty value.
        ''' </summary>
        Public Shared Function BlockRefGetAttValue(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AttColl As AttributeCollection, ByVal TagString As String) As String

            'liefert den Wert des Attributes mit dem Tag 'TagString' eines Blocks
            BlockRefGetAttValue = ""
            Dim TempUpperString As String = TagString.Trim.ToUpper

            Dim aRef As AttributeReference = BlockRefGetAttRef(TrAct, AttColl, TagString)
            If Not aRef Is Nothing Then
                BlockRefGetAttValue = aRef.TextString
            End If
            Return BlockRefGetAttValue

        End Function

        ''' <summary>
        ''' Writes NewValue into the first attribute whose tag matches case-insensitively; the
        ''' transaction must allow opening it for write. The return value is the empty string
        ''' whether or not a tag was found.
        ''' </summary>
        Public Shared Function BlockRefSetAttValue(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AttColl As AttributeCollection, ByVal TagString As String, ByVal NewValue As String) As String

            'setzt den Wert des Attributes mit dem Tag 'TagString' eines Blocks

            BlockRefSetAttValue = ""
            Dim TempUpperString As String = TagString.Trim.ToUpper

            Dim aRef As AttributeReference = BlockRefGetAttRef(TrAct, AttColl, TagString, OpenMode.ForWrite)
            If Not aRef Is Nothing Then
                aRef.TextString = NewValue
            End If
            Return BlockRefSetAttValue

        End Function

        ''' <summary>
        ''' Resolves a block argument to something insertable. If a definition with the bare name
        ''' already exists in the drawing, that bare name is returned. Otherwise the search paths
        ''' are scanned for "&lt;name&gt;.dwg" and the first full path found is returned, or "" when
        ''' nothing matches. Example: "Sub\Pump.dwg" becomes "SUB\PUMP"; with no definition, each
        ''' path is searched under "\SUB" for a file ending in "\PUMP.DWG".
        ''' </summary>
        Public Shared Function BlockNameToFullName(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal BlockName As String, ByVal Paths() As String, ByVal SearchSubDirs As Boolean) As String

            'Überprüft, ob ein blockfile datei existiert. falls nicht wird in den paths gesucht.
            'falls gefunden, wird pfad vom blockfile zurückgegeben

            BlockNameToFullName = ""
            If BlockName.Length > 0 Then
                Dim BName As String = BlockName.ToUpper
                If BName.ToUpper.EndsWith(".DWG") Then BName = Left(BName, BName.Length - 4)
                Dim BlockRest As String = BName

                ' Only a name containing a backslash is passed to TORTERIO_StringPart, with index
                ' -1 and a backslash separator, to get the part checked against the drawing's
                ' block table.
                If Not BlockRest.IndexOf("\"c) < 0 Then
                    BlockRest = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(BName, -1, "\")
                End If

                'zunaechst wird eine blockdefinition mit dem blocknamen gesucht und
                'eine neue erzeugt, schlaegt dies fehl, so suche weiter in den paths

                If BlockExistsInDocument(TrAct, AcadDoc, BlockRest) Then
                    BlockNameToFullName = BlockRest
                    Exit Function
                End If

                'existiert kein block mit demselben namen in zeichnungsdatenbank, 
                'so wird in den angegebenen pfaden nach dem blockfile gesucht

                BName = (BName & ".dwg").ToUpper

                ' A relative folder in the name moves into MiddlePath and is appended to every
                ' search path; BName keeps only the file name.
                Dim MiddlePath As String = ""
                If Not BName.IndexOf("\"c) < 0 Then
                    MiddlePath = "\" & Left(BName, BName.LastIndexOf("\"c))
                    BName = BName.Substring(BName.LastIndexOf("\"c) + 1)
                End If
                If Not Paths Is Nothing AndAlso Paths.GetLength(0) > 0 Then
                    For i As Integer = 0 To Paths.GetUpperBound(0)
                        Try
                            Dim BlFileList As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
                            If SearchSubDirs Then
                                BlFileList = My.Computer.FileSystem.GetFiles(Paths(i) & MiddlePath, FileIO.SearchOption.SearchAllSubDirectories)
                            Else
                                BlFileList = My.Computer.FileSystem.GetFiles(Paths(i) & MiddlePath, FileIO.SearchOption.SearchTopLevelOnly)
                            End If
                            If Not BlFileList Is Nothing AndAlso BlFileList.Count > 0 Then
                                For Each TmpStr As String In BlFileList
                                    ' Forward slashes are normalised and a leading backslash is
                                    ' added so the match needs a whole file-name segment:
                                    ' "\LIB\PUMP.DWG" matches, "\LIB\XPUMP.DWG" does not.
                                    If ("\" & TmpStr.Replace("/", "\")).ToUpper.EndsWith("\" & BName) Then
                                        BlockNameToFullName = TmpStr
                                        Exit For
                                    End If
                                Next
                            End If
                        Catch ex As System.Exception
                        End Try
                        ' Paths are tried in array order and the first hit ends the search, so
                        ' earlier paths take priority.
                        If BlockNameToFullName.Length > 0 Then Exit For
                    Next
                End If
            End If   'If BlockName <> ""
        End Function

        ''' <summary>
        ''' Checks whether the block table has an entry for the name after cutting a ".DWG"
        ''' extension. A self-started transaction is only read from and is disposed without commit;
        ''' any exception leaves the result False.
        ''' </summary>
        Public Shared Function BlockExistsInDocument(ByVal TrAct As Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal BlockName As String) As Boolean

            'prüft ob ein Block sich bereits in einer Zeichnungsdatenbank befindet

            BlockExistsInDocument = False
            Dim myTransact As Transaction = Nothing
            Try
                Dim BName As String = BlockName.ToUpper
                If BName.ToUpper.EndsWith(".DWG") Then BName = Left(BName, BName.Length - 4)
                If TrAct Is Nothing Then
                    myTransact = AcadDoc.Database.TransactionManager.StartTransaction
                Else
                    myTransact = TrAct
                End If
                Dim BlkTable As BlockTable = CType(myTransact.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
                If BlkTable.Has(BName) Then
                    BlockExistsInDocument = True
                End If
            Catch ex As System.Exception
            Finally
                If TrAct Is Nothing AndAlso Not myTransact Is Nothing Then
                    myTransact.Dispose()
                    myTransact = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns the definition name of a reference, or "" on missing input or error. With
        ''' EvalDynamicMaster, a dynamic block reference reports the name of its dynamic block
        ''' definition, not of the record it currently points to.
        ''' </summary>
        Public Shared Function getBlockName(ByVal TrAct As Transaction, ByVal BlRef As BlockReference, Optional ByVal EvalDynamicMaster As Boolean = True) As String

            getBlockName = ""
            If Not TrAct Is Nothing AndAlso Not BlRef Is Nothing Then
                Try
                    Dim BlTabRec As BlockTableRecord = BlockDefget(TrAct, BlRef, OpenMode.ForRead, EvalDynamicMaster)
                    If Not BlTabRec Is Nothing Then
                        getBlockName = BlTabRec.Name
                    End If
                Catch ex As System.Exception
                    getBlockName = ""
                End Try
            End If
            Return getBlockName

        End Function

        ''' <summary>
        ''' Opens the definition of a reference in the requested mode, erased records included. For
        ''' a dynamic block with EvalDynamicMaster it opens DynamicBlockTableRecord, otherwise
        ''' BlockTableRecord; exceptions return Nothing.
        ''' </summary>
        Public Shared Function BlockDefget(ByVal TrAct As Transaction, ByVal BlRef As BlockReference, ByVal OpenMode As OpenMode, Optional ByVal EvalDynamicMaster As Boolean = True) As BlockTableRecord

            BlockDefget = Nothing
            If Not TrAct Is Nothing AndAlso Not BlRef Is Nothing Then
                Try
                    Dim BlTabRec As BlockTableRecord = Nothing
                    If EvalDynamicMaster AndAlso BlRef.IsDynamicBlock Then
                        BlTabRec = CType(TrAct.GetObject(BlRef.DynamicBlockTableRecord, OpenMode, True), BlockTableRecord)
                    Else
                        BlTabRec = CType(TrAct.GetObject(BlRef.BlockTableRecord, OpenMode, True), BlockTableRecord)
                    End If
                    If Not BlTabRec Is Nothing Then
                        Return BlTabRec
                    End If
                Catch ex As System.Exception
                    BlockDefget = Nothing
                End Try
            End If
            Return BlockDefget


        End Function

        ''' <summary>
        ''' Get-or-create for a block definition: the block table is opened for write. An existing
        ''' record of that name is returned open for write, otherwise a new empty record is added
        ''' and registered with the transaction. Any exception logs a message and returns Nothing.
        ''' </summary>
        Public Shared Function BlockDefCreate(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal BlockDefName As String) As BlockTableRecord

            ' definiert einen neuen blocktablerecord
            Try
                Dim BlTab As BlockTable = CType(TrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForWrite), BlockTable)
                Dim pRec As New BlockTableRecord
                pRec.Name = BlockDefName
                If BlTab.Has(BlockDefName) Then
                    'Alter Block, muss nicht neu angelegt werden, bereits vorhanden
                    pRec = CType(TrAct.GetObject(BlTab(BlockDefName), OpenMode.ForWrite), BlockTableRecord)
                Else
                    'Neuen Block anlegen
                    BlTab.Add(pRec)
                    TrAct.AddNewlyCreatedDBObject(pRec, True)
                End If
                Return pRec

            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creatung block definition", ex)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns the value of the first dynamic property whose name matches case-insensitively,
        ''' or Nothing when the reference has no dynamic properties or no match; errors are logged.
        ''' </summary>
        Public Shared Function BlockRefGetDynamicPropValue(ByVal BlRef As BlockReference, ByVal PropName As String) As Object

            'Holt einen DynamicProperty-Wert eines DynBlock (bzw. Blockparameter) der Blockreferenz an einem Eintrag an

            BlockRefGetDynamicPropValue = Nothing
            Try
                Dim TempUpperPropName As String = PropName.ToUpper
                Dim DBPrPtColl As DynamicBlockReferencePropertyCollection = BlRef.DynamicBlockReferencePropertyCollection
                If Not DBPrPtColl Is Nothing AndAlso DBPrPtColl.Count > 0 Then
                    For Each PropItem As DynamicBlockReferenceProperty In DBPrPtColl
                        If PropItem.PropertyName.ToUpper = TempUpperPropName Then
                            Return PropItem.Value
                        End If
                    Next
                End If
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Lesen der Dynamischen Blockeigenschaft '" & PropName & "'",
                                                  ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            End Try


        End Function

        ''' <summary>
        ''' Returns True only when a matching, writable dynamic property exists; a read-only match
        ''' stops the search and returns False. With createTransAction the reference is reopened for
        ''' write in a new transaction that this method commits; otherwise BlRef must already be
        ''' open for write and the caller commits.
        ''' </summary>
        Public Shared Function BlockRefSetDynamicPropValue(ByVal BlRef As BlockReference, ByVal PropName As String, ByVal PropValue As Object, Optional ByVal createTransAction As Boolean = False) As Boolean

            'Setzt einen DynamicProperty-Wert eines DynBlock (bzw. Blockparameter) der Blockreferenz auf einen Eintrag an
            'der Eigenschaftswert wird gesetzt, Returnwert gibt an, ob die Eigenschaft überhaupt auf diesem Dyn. Block vorhanden ist
            'Update der Transaktion muss manuell erfolgen (Commit!)

            BlockRefSetDynamicPropValue = False
            Dim TrAct As Transaction = Nothing
            Try
                Dim TempUpperPropName As String = PropName.ToUpper
                Dim DBPrPtColl As DynamicBlockReferencePropertyCollection = BlRef.DynamicBlockReferencePropertyCollection
                If Not DBPrPtColl Is Nothing AndAlso DBPrPtColl.Count > 0 Then
                    Dim BlRefDyb As BlockReference = BlRef
                    If createTransAction Then
                        Try
                            TrAct = BlRef.Database.TransactionManager.StartTransaction
                            BlRefDyb = CType(TrAct.GetObject(BlRef.ObjectId, OpenMode.ForWrite), BlockReference)
                        Catch ex As System.Exception
                            If Not TrAct Is Nothing Then TrAct.Dispose()
                        End Try
                    End If
                    DBPrPtColl = BlRefDyb.DynamicBlockReferencePropertyCollection
                    For Each PropItem As DynamicBlockReferenceProperty In DBPrPtColl
                        If PropItem.PropertyName.ToUpper = TempUpperPropName Then
                            If Not PropItem.ReadOnly Then
                                ' Values are compared by their string forms and written only when
                                ' they differ: a current 10.0 and a new 10 both give "10", so no
                                ' write happens.
                                If PropItem.Value.ToString <> PropValue.ToString Then
                                    PropItem.Value = PropValue
                                End If
                                BlockRefSetDynamicPropValue = True
                            End If
                            Exit For
                        End If
                    Next
                    ' Only a transaction started here is committed and disposed; the Finally block
                    ' also disposes it if an exception skipped this point.
                    If Not TrAct Is Nothing Then
                        TrAct.Commit()
                        TrAct.Dispose()
                        TrAct = Nothing
                    End If
                End If
                Exit Function
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen der Dynamischen Blockeigenschaft '" & PropName & "'",
                                                  ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Finally
                If Not TrAct Is Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' Moves a reference and its attribute references together. Changing Position moves only
        ''' the reference itself, so each attribute is displaced by the same vector, opened for
        ''' write. Example: from (10,5,0) to (12,8,0) the vector is (2,3,0). BlRef must already be
        ''' open for write.
        ''' </summary>
        Public Shared Function BlockRefMove(ByVal TrAct As Transaction, ByVal BlRef As BlockReference, ByVal NewInsPnt As Point3d) As Boolean

            'verschiebt die übergebene blockreference und alle attributereferenzen

            BlockRefMove = False
            If Not TrAct Is Nothing AndAlso Not BlRef Is Nothing Then
                Dim LastPnt As Point3d = BlRef.Position
                Dim Vct As New Vector3d(NewInsPnt.X - LastPnt.X, NewInsPnt.Y - LastPnt.Y, NewInsPnt.Z - LastPnt.Z)
                BlRef.Position = NewInsPnt
                If Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
                    Dim TrMat As Matrix3d = Geometry.Matrix3d.Displacement(Vct)
                    For Each AttId As ObjectId In BlRef.AttributeCollection
                        Dim vAtt As Entity = CType(TrAct.GetObject(AttId, OpenMode.ForWrite), Entity)
                        vAtt.TransformBy(TrMat)
                    Next
                End If
            End If
        End Function

        ''' <summary>
        ''' Rotates a reference and its attributes. Attributes get only the change in angle, about
        ''' the reference's insert point and the Z axis. Example: from 0.5 to 1.2 rad every
        ''' attribute turns by 0.7 rad. BlRef must be open for write.
        ''' </summary>
        Public Shared Function BlockRefRotation(ByVal TrAct As Transaction, ByVal BlRef As BlockReference, ByVal NewRotation As Double) As Boolean
            'verdreht die übergebene blockreference und alle attributereferenzen

            BlockRefRotation = False
            If Not TrAct Is Nothing AndAlso Not BlRef Is Nothing Then
                Dim LastRotation As Double = BlRef.Rotation
                BlRef.Rotation = NewRotation
                If Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
                    Dim TrMat As Matrix3d = Geometry.Matrix3d.Rotation(NewRotation - LastRotation, New Vector3d(0, 0, 1), BlRef.Position)
                    For Each AttId As ObjectId In BlRef.AttributeCollection
                        Dim vAtt As Entity = CType(TrAct.GetObject(AttId, OpenMode.ForWrite), Entity)
                        vAtt.TransformBy(TrMat)
                    Next
                End If
            End If

        End Function

        ''' <summary>
        ''' Opens the model-space record through its standard block-table key in the requested mode;
        ''' any failure returns Nothing.
        ''' </summary>
        Public Shared Function getModelSpace(ByVal TrAct As Transaction, ByVal AcadDocDB As Database, ByVal OpenMode As OpenMode) As BlockTableRecord
            Try
                Dim BlTab As BlockTable = CType(TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead, False), BlockTable)
                Return CType(TrAct.GetObject(BlTab(BlockTableRecord.ModelSpace), OpenMode, False), BlockTableRecord)
            Catch ex As System.Exception
            End Try
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Text position helpers built on one rule: baseline text justified left, aligned or fit is
    ''' placed by Position, every other justification by AlignmentPoint. Read and write therefore
    ''' always use the same point for a given justification.
    ''' </summary>
    Public Class Text

        ''' <summary>
        ''' Dispatches on the exact runtime type name and returns True only for DBText or
        ''' AttributeReference, with the point in RetPoint. Other entities, including attribute
        ''' definitions, return False and leave RetPoint unchanged; exceptions also give False.
        ''' </summary>
        Public Shared Function getTextPositionPoint(ByVal TrAct As Transaction, ByVal ObjID As ObjectId, ByRef RetPoint As Point3d) As Boolean
            'gibt den textposition-punkt eines Textobjektes zurück. funktioniert auch bei attributreferenzen

            getTextPositionPoint = False
            If Not TrAct Is Nothing AndAlso ObjID.IsValid AndAlso Not ObjID.IsErased Then
                Try
                    Dim vEnt As Entity = CType(TrAct.GetObject(ObjID, OpenMode.ForRead), Entity)
                    Dim vEntType As String = vEnt.GetType.Name
                    If vEntType = GetType(Autodesk.AutoCAD.DatabaseServices.DBText).Name Then
                        RetPoint = getTextPositionPoint(CType(vEnt, DBText))
                        getTextPositionPoint = True
                    ElseIf vEntType = GetType(Autodesk.AutoCAD.DatabaseServices.AttributeReference).Name Then
                        RetPoint = getTextPositionPoint(CType(vEnt, AttributeReference))
                        getTextPositionPoint = True
                    End If
                Catch ex As System.Exception
                End Try
            End If
            Return getTextPositionPoint

        End Function

        Public Shared Function getTextPositionPoint(ByVal Obj As DBText) As Geometry.Point3d
            'gibt die textposition eines dbtextobjektes zurück

            getTextPositionPoint = Nothing
            If Not Obj Is Nothing Then
                ' Example: baseline-left text reports Position, while middle-centre text (vertical
                ' mode not TextBase) reports AlignmentPoint.
                If Obj.VerticalMode = TextVerticalMode.TextBase AndAlso _
                   (Obj.HorizontalMode = TextHorizontalMode.TextLeft OrElse _
                    Obj.HorizontalMode = TextHorizontalMode.TextAlign OrElse _
                    Obj.HorizontalMode = TextHorizontalMode.TextFit) Then
                    getTextPositionPoint = Obj.Position
                Else
                    getTextPositionPoint = Obj.AlignmentPoint
                End If
            End If

        End Function

        ''' <summary>
        ''' Same justification rule applied through the DBText base type of an attribute reference;
        ''' Nothing input returns the default point (0,0,0).
        ''' </summary>
        Public Shared Function getTextPositionPoint(ByVal Obj As AttributeReference) As Geometry.Point3d

            'gibt die textposition einer attributrefences zurück
            getTextPositionPoint = Nothing
            If Not Obj Is Nothing Then
                If CType(Obj, DBText).VerticalMode = TextVerticalMode.TextBase AndAlso _
                   (CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextLeft OrElse _
                    CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextAlign OrElse _
                    CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextFit) Then
                    getTextPositionPoint = CType(Obj, DBText).Position
                Else
                    getTextPositionPoint = CType(Obj, DBText).AlignmentPoint
                End If
            End If

        End Function

        ''' <summary>
        ''' Same rule for an attribute definition; Nothing input returns the default point (0,0,0).
        ''' </summary>
        Public Shared Function getTextPositionPoint(ByVal Obj As AttributeDefinition) As Geometry.Point3d
            'gibt die textposition einer Attributdefinition zurück
            getTextPositionPoint = Nothing
            If Not Obj Is Nothing Then
                If CType(Obj, DBText).VerticalMode = TextVerticalMode.TextBase AndAlso _
                   (CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextLeft OrElse _
                    CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextAlign OrElse _
                    CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextFit) Then
                    getTextPositionPoint = CType(Obj, DBText).Position
                Else
                    getTextPositionPoint = CType(Obj, DBText).AlignmentPoint
                End If
            End If

        End Function

        ''' <summary>
        ''' Dimensions keep their text location in TextPosition regardless of justification; Nothing
        ''' input returns (0,0,0).
        ''' </summary>
        Public Shared Function getTextPositionPoint(ByVal Obj As Dimension) As Geometry.Point3d
            'gibt die textposition einer Bemaßung zurück
            getTextPositionPoint = Nothing
            If Not Obj Is Nothing Then
                getTextPositionPoint = Obj.TextPosition
            End If

        End Function

        ''' <summary>
        ''' Writes through the same justification rule used when reading, so a point read by
        ''' getTextPositionPoint can be written back unchanged. The text must be open for write.
        ''' </summary>
        Public Shared Sub setTextPositionPoint(ByVal Obj As DBText, ByVal Pnt As Geometry.Point3d)
            'setzt die textposition eines dbtextobjektes

            If Not Obj Is Nothing Then
                If Obj.VerticalMode = TextVerticalMode.TextBase AndAlso _
                   (Obj.HorizontalMode = TextHorizontalMode.TextLeft OrElse _
                    Obj.HorizontalMode = TextHorizontalMode.TextAlign OrElse _
                    Obj.HorizontalMode = TextHorizontalMode.TextFit) Then
                    Obj.Position = Pnt
                Else
                    Obj.AlignmentPoint = Pnt
                End If
            End If
        End Sub

        ''' <summary>
        ''' Attribute-definition setter using the same rule through the DBText base type; the object
        ''' must be open for write.
        ''' </summary>
        Public Shared Sub setTextPositionPoint(ByVal Obj As AttributeDefinition, ByVal Pnt As Geometry.Point3d)
            'setzt die textposition einer Attributdefinition 

            If Not Obj Is Nothing Then
                If CType(Obj, DBText).VerticalMode = TextVerticalMode.TextBase AndAlso _
                   (CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextLeft OrElse _
                    CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextAlign OrElse _
                    CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextFit) Then
                    CType(Obj, DBText).Position = Pnt
                Else
                    CType(Obj, DBText).AlignmentPoint = Pnt
                End If
            End If

        End Sub

        ''' <summary>
        ''' Attribute-reference setter using the same rule through the DBText base type; the object
        ''' must be open for write.
        ''' </summary>
        Public Shared Sub setTextPositionPoint(ByVal Obj As AttributeReference, ByVal Pnt As Geometry.Point3d)
            'setztdie textposition einer Attributereferenz 

            If Not Obj Is Nothing Then
                If CType(Obj, DBText).VerticalMode = TextVerticalMode.TextBase AndAlso _
                   (CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextLeft OrElse _
                    CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextAlign OrElse _
                    CType(Obj, DBText).HorizontalMode = TextHorizontalMode.TextFit) Then
                    CType(Obj, DBText).Position = Pnt
                Else
                    CType(Obj, DBText).AlignmentPoint = Pnt
                End If
            End If


        End Sub

    End Class

    ''' <summary>
    ''' Editor and command-line helpers for the active document: focus, messages, sending commands
    ''' and debug tracing.
    ''' </summary>
    Public Class CommandLine

        ''' <summary>
        ''' Constant switch read by sendDebugPositionMessage; set to False, that method prints
        ''' nothing.
        ''' </summary>
        Private Const debugPrintEnable As Boolean = True
        Private Const debugPrintEnableExtended As Boolean = False

        ''' <summary>
        ''' Win32 SetFocus from user32, which gives keyboard focus to the window with the given
        ''' handle.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetFocus")>
        Private Shared Function SetFocus(ByVal hwnd As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' Gives keyboard focus to the active document window so the following prompts receive
        ''' typed input; with no active document nothing happens and errors are ignored.
        ''' </summary>
        Public Shared Sub AcSetFocus()
            Try
                If Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument IsNot Nothing Then
                    SetFocus(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Window.Handle)
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Writes to the active editor, optionally ending with a line break and pumping Windows
        ''' messages. With no active document, reading Editor fails and On Error Resume Next leaves
        ''' ed Nothing, so the text goes to a message box instead. The text can also be logged with
        ''' a "MsgToAcad: " prefix.
        ''' </summary>
        Public Shared Sub AcSendMessage(ByVal Message As String, Optional ByVal SendCrLf As Boolean = True, Optional ByVal RundDoEvents As Boolean = False, Optional ByVal SendToMessaging As Boolean = True)

            On Error Resume Next
            Dim CurrentDocument As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim ed As Autodesk.AutoCAD.EditorInput.Editor = CurrentDocument.Editor
            If Not ed Is Nothing Then
                ' IIf returns Object, so ToString turns the chosen line ending into text before it
                ' is joined to the message.
                ed.WriteMessage(Message & IIf(SendCrLf, vbCrLf, "").ToString)
                If RundDoEvents Then System.Windows.Forms.Application.DoEvents()
            Else
                MsgBox(Message)
            End If
            If SendToMessaging Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("MsgToAcad: " & Message, , TORTERIOTools.TORTERIOMessaging.MsgTypes.Log)
            End If
            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Sends a command string to the active document through its COM SendCommand; nothing is
        ''' sent when no document or editor is active, and errors are swallowed.
        ''' </summary>
        Public Shared Sub AcSendCommand(ByVal CommandStr As String)

            If Not Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument Is Nothing AndAlso
                    Not Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor Is Nothing Then
                Try
                    Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                    Dim AcadDocCOM As Autodesk.AutoCAD.Interop.AcadDocument = CType(AcadDoc.GetAcadDocument, Autodesk.AutoCAD.Interop.AcadDocument)
                    AcadDocCOM.SendCommand(CommandStr)
                Catch ex As System.Exception
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Asks AutoCAD to show a fresh command prompt, through a member of the
        ''' Autodesk.AutoCAD.Internal namespace; any error is ignored.
        ''' </summary>
        Public Shared Sub AcSendCommandPrompt()
            'sendet nach einem befehl ein commandprompt-zeichen (mit dieser funktion scheint es normal zu gehen)


            On Error Resume Next
            Autodesk.AutoCAD.Internal.Utils.PostCommandPrompt()
            On Error GoTo 0

        End Sub

        ''' <summary>
        ''' Prints the name of the method two frames up, plus Str. Frame 0 is this method and frame
        ''' 1 its caller, so if A calls B and B calls this, "A" is printed. Debug.Print output
        ''' appears only in debug builds.
        ''' </summary>
        Friend Shared Sub sendDebugPositionMessage(Optional ByVal Str As String = "")
            If debugPrintEnable Then
                Try
                    Dim vMethodBase As System.Reflection.MethodBase = New StackTrace().GetFrame(2).GetMethod
                    Debug.Print(vMethodBase.Name & " " & Str)
                Catch ex As System.Exception
                    Debug.Print("Debug.Print Error: " & ex.Message)
                End Try
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Selection helpers: filtered selection sets and single-entity prompts that reject the wrong
    ''' type or name and, in most overloads, prompt again.
    ''' </summary>
    Public Class Selection
        ''' <summary>
        ''' Builds a selection filter from the optional parts: layout name "Model" (DXF group 410),
        ''' the object type name (DXF 0, for example "INSERT") and the layer name. All given parts
        ''' must match. Without SelectManual it selects the whole drawing, otherwise it prompts. The
        ''' set is returned only on status OK, else Nothing; exceptions also give Nothing.
        ''' </summary>
        Public Shared Function getSelectionSet_ByObjectType(ByVal Editor As Autodesk.AutoCAD.EditorInput.Editor, ByVal ObjectName As String, ByVal LayerName As String, Optional ByVal ModelSpaceOnly As Boolean = True, Optional ByVal SelectManual As Boolean = False, Optional ByVal MsgText As String = "") As Autodesk.AutoCAD.EditorInput.SelectionSet

            getSelectionSet_ByObjectType = Nothing
            Try
                Dim Prompt As Autodesk.AutoCAD.EditorInput.PromptSelectionResult
                Dim filList As New ResultBuffer
                If ModelSpaceOnly Then
                    filList.Add(New TypedValue(410, "Model"))
                End If
                If Not ObjectName Is Nothing AndAlso ObjectName.Trim.Length > 0 Then
                    filList.Add(New TypedValue(DxfCode.Start, ObjectName))
                End If
                If Not LayerName Is Nothing AndAlso LayerName.Trim.Length > 0 Then
                    filList.Add(New TypedValue(DxfCode.LayerName, LayerName))
                End If
                Dim Opt As New Autodesk.AutoCAD.EditorInput.PromptSelectionOptions
                If Not MsgText Is Nothing AndAlso MsgText.Length > 0 Then
                    Opt.MessageForAdding = MsgText
                End If
                ' With no filter parts at all, the unfiltered SelectAll or GetSelection is used
                ' instead of building an empty SelectionFilter.
                If filList.AsArray.GetLength(0) > 0 Then
                    Dim selList As New Autodesk.AutoCAD.EditorInput.SelectionFilter(filList.AsArray)
                    If Not SelectManual Then
                        Prompt = Editor.SelectAll(selList)
                    Else
                        Prompt = Editor.GetSelection(Opt, selList)
                    End If
                Else
                    If Not SelectManual Then
                        Prompt = Editor.SelectAll()
                    Else
                        Prompt = Editor.GetSelection(Opt)
                    End If
                End If
                If Not Prompt Is Nothing Then
                    If Prompt.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                        getSelectionSet_ByObjectType = Prompt.Value
                    End If
                End If

            Catch ex As System.Exception
            End Try
        End Function

        ''' <summary>
        ''' Prompts for one block reference until its block name fits BlockName or the user cancels.
        ''' Names are compared through getBlockName, so dynamic references are judged by their
        ''' dynamic definition name. A wrong pick prints a message and prompts again; cancel or an
        ''' exception returns ObjectId.Null.
        ''' </summary>
        Public Shared Function selectSingle_byBlockName(ByVal TrAct As Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal BlockName As String, ByVal MsgText As String) As ObjectId
            ' waehlt eine Blockreference mit dem angegebenen Blocknamen

            selectSingle_byBlockName = ObjectId.Null
            Try
                Dim ariStr As String = "BlockReferenz wählen: "
                If Not MsgText Is Nothing AndAlso MsgText.Length > 0 Then
                    ariStr = MsgText
                End If
                Dim ariOpt As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(vbCrLf & ariStr)
                ariOpt.SetRejectMessage("falscher ElementTyp gewählt")
                ariOpt.AddAllowedClass(GetType(BlockReference), True)
                ariOpt.AllowObjectOnLockedLayer = False
                Dim ariRes As Autodesk.AutoCAD.EditorInput.PromptEntityResult
                Do
                    ariRes = AcadDoc.Editor.GetEntity(ariOpt)
                    If ariRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                        Dim ariBlRef As BlockReference = CType(TrAct.GetObject(ariRes.ObjectId, OpenMode.ForRead), BlockReference)
                        Dim BlNam As String = Blocks.getBlockName(TrAct, ariBlRef).ToUpper
                        ' Without "*" or "?" the names must be equal ignoring case; with them VB
                        ' Like is used, so "PUMP*" accepts "PUMP_A".
                        If BlockName.IndexOf("*"c) < 0 AndAlso BlockName.IndexOf("?"c) < 0 Then
                            If BlNam = BlockName.ToUpper Then
                                selectSingle_byBlockName = ariRes.ObjectId
                                Exit Do
                            Else
                                CommandLine.AcSendMessage("Falscher Blockname ausgewählt (sollte '" & BlockName & "' sein)")
                            End If
                        Else
                            If BlNam Like BlockName.ToUpper Then
                                selectSingle_byBlockName = ariRes.ObjectId
                                Exit Do
                            End If
                            CommandLine.AcSendMessage("Falscher Blockname ausgewählt (sollte wie '" & BlockName & "' sein)")
                        End If

                    ElseIf ariRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.Cancel Then
                        Exit Do
                    End If
                Loop
            Catch ex As System.Exception
                Debug.Print("Fehler beim Selektieren einer BlockReferenz")
                Exit Function
            End Try
        End Function

        ''' <summary>
        ''' Collects ids of references to a named definition via GetBlockReferenceIds(True, True).
        ''' For a dynamic definition it also adds references to anonymous records whose xdata under
        ''' the application name "AcDbBlockRepBTag" points back to the definition's handle. An
        ''' unknown name or any error returns an empty collection.
        ''' </summary>
        Public Shared Function getBlockRefsByName(ByVal TrAct As Transaction, ByVal AcadDocDB As Database, ByVal BlName As String) As ObjectIdCollection
            ' ermittelt referenzen eines blocknamens. 
            ' es werden keine anonymen blöcke zur referenzvergleichsliste übernommen

            getBlockRefsByName = New ObjectIdCollection
            Dim BName As String = BlName.Trim
            Try
                If BName.ToUpper.EndsWith(".DWG") Then
                    BName = Left(BName, BName.Length - 4)
                End If
                Dim BlTab As BlockTable = CType(TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead, False, True), BlockTable)
                If BlTab.Has(BName) Then
                    Dim BlTabRec As BlockTableRecord
                    BlTabRec = CType(TrAct.GetObject(BlTab(BName), OpenMode.ForWrite), BlockTableRecord)
                    getBlockRefsByName = BlTabRec.GetBlockReferenceIds(True, True)
                    'falls dynamischer block, werden auch die anonymen dynblöcke in vergleich aufgenommen,
                    If BlTabRec.IsDynamicBlock Then
                        For Each TmpBlTblRecId As ObjectId In BlTab
                            Dim TmpBlTblRec As BlockTableRecord = CType(TrAct.GetObject(TmpBlTblRecId, OpenMode.ForWrite), BlockTableRecord)
                            ' Only anonymous records that carry xdata are checked; all others are
                            ' skipped without reading their xdata.
                            If TmpBlTblRec.IsAnonymous AndAlso Not TmpBlTblRec.XData Is Nothing Then
                                Dim TmpTypedValueArr() As TypedValue = TmpBlTblRec.XData.AsArray
                                Dim k As Integer = TmpTypedValueArr.GetUpperBound(0)
                                For i As Integer = 0 To k
                                    If TmpTypedValueArr(i).TypeCode = DxfCode.ExtendedDataRegAppName Then
                                        If TmpTypedValueArr(i).Value.ToString = "AcDbBlockRepBTag" Then
                                            ' The code expects the handle entry two positions
                                            ' after the application-name entry and compares it
                                            ' with the definition handle written as hex. Example:
                                            ' handle value 419 gives Hex "1A3".
                                            If TmpTypedValueArr(i + 2).TypeCode = DxfCode.ExtendedDataHandle AndAlso Hex(BlTabRec.Handle.Value) = TmpTypedValueArr(i + 2).Value.ToString Then
                                                Dim TmpIds As ObjectIdCollection = TmpBlTblRec.GetBlockReferenceIds(True, True)
                                                If Not TmpIds Is Nothing AndAlso TmpIds.Count > 0 Then
                                                    For Each TmpId As ObjectId In TmpIds
                                                        getBlockRefsByName.Add(TmpId)
                                                    Next
                                                End If
                                                TmpIds.Dispose()
                                                TmpIds = Nothing
                                            End If
                                            ' After the first "AcDbBlockRepBTag" entry the xdata
                                            ' scan for this record stops, whether or not the
                                            ' handle matched.
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If

                        Next

                    End If
                End If
            Catch ex As System.Exception
                Debug.Print("fehler bei der listenerstellung von verwendeten blockreferences aus dem blocknamen")
            End Try

        End Function

        ''' <summary>
        ''' Prompts until the user picks a Curve, closed if CheckClosed, or ends the prompt any
        ''' other way, which returns Nothing. Non-curves and open curves print a message and prompt
        ''' again. When TrAct is Nothing, a transaction is started for the picks and disposed before
        ''' returning.
        ''' </summary>
        Public Shared Function selectSingleCurve(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal MsgText As String, ByVal OpenMode As Autodesk.AutoCAD.DatabaseServices.OpenMode, ByVal CheckClosed As Boolean) As Curve
            'waehlt ein dbobjekt jeglicher art aus und retourniert dieses. falls das falsch ausgewählte objekt nicht dem Typename entspricht, wird die auswahl als ungueltig abgewiesen

            selectSingleCurve = Nothing
            Dim myTransact As Transaction = Nothing
            If TrAct Is Nothing Then
                myTransact = AcadDoc.Database.TransactionManager.StartTransaction
            Else
                myTransact = TrAct
            End If
            Do
                CommandLine.AcSetFocus()
                Dim Opt As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(vbCrLf & MsgText)
                Opt.AllowObjectOnLockedLayer = True
                Dim Res As Autodesk.AutoCAD.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(Opt)
                If Res.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                    ' TryCast gives Nothing for a picked entity that is not a Curve, which leads
                    ' to the wrong-type message below.
                    selectSingleCurve = TryCast(myTransact.GetObject(Res.ObjectId, OpenMode), Curve)
                    If Not selectSingleCurve Is Nothing Then
                        If CheckClosed Then
                            If selectSingleCurve.Closed Then
                                Exit Do
                            Else
                                selectSingleCurve = Nothing
                                CommandLine.AcSendMessage(vbCr & "gewähltes Element ist nicht geschlossen")
                            End If
                        Else
                            Exit Do
                        End If
                    Else
                        CommandLine.AcSendMessage(vbCr & "Falscher Elementtyp ausgewählt")
                        selectSingleCurve = Nothing
                    End If
                Else
                    selectSingleCurve = Nothing
                    Exit Do
                End If
            Loop
            If TrAct Is Nothing AndAlso Not myTransact Is Nothing Then
                myTransact.Dispose()
                myTransact = Nothing
            End If
        End Function

        ''' <summary>
        ''' Prompts until the picked object's type name equals TypeString, either short ("Line") or
        ''' full ("Autodesk.AutoCAD.DatabaseServices.Line"). A wrong pick prints the expected short
        ''' name and prompts again; any non-OK prompt status returns Nothing.
        ''' </summary>
        Public Shared Function selectSingle_byGeomName(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                       ByVal MsgText As String, ByVal TypeString As String, ByVal OpenMode As Autodesk.AutoCAD.DatabaseServices.OpenMode) As Autodesk.AutoCAD.DatabaseServices.DBObject

            'waehlt ein dbobjekt jeglicher art aus und retourniert dieses
            'falls das falsch ausgewählte objekt nicht dem Typename entspricht, wird die auswahl als ungueltig abgewiesen
            On Error Resume Next

            Dim res As DBObject = Nothing
            Dim myTransact As Transaction = Nothing
            If TrAct Is Nothing Then
                myTransact = AcadDoc.Database.TransactionManager.StartTransaction
            Else
                myTransact = TrAct
            End If
            Do
                CommandLine.AcSetFocus()
                Dim Opt As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(vbCrLf & MsgText)
                Opt.AllowObjectOnLockedLayer = True
                Dim Res0 As Autodesk.AutoCAD.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(Opt)
                If Res0.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                    res = myTransact.GetObject(Res0.ObjectId, OpenMode)
                    If Not res Is Nothing AndAlso (CType(res, Object).GetType.Name = TypeString OrElse CType(res, Object).GetType.FullName = TypeString) Then
                        Exit Do
                    Else
                        ' The message shows only the text after the last dot, so a full type name
                        ' is reported as its short name.
                        CommandLine.AcSendMessage("Falscher Elementtyp ausgewählt (sollte '" & TypeString.Substring(TypeString.ToString.LastIndexOf(".") + 1) & "' sein)")
                        res = Nothing
                    End If
                Else
                    res = Nothing
                    Exit Do
                End If
            Loop
            If TrAct Is Nothing AndAlso Not myTransact Is Nothing Then
                myTransact.Dispose()
                myTransact = Nothing
            End If
            Return res
            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Single-attempt variant with a list of allowed full type names. The unconditional Exit Do
        ''' means the user is prompted once: a wrong type prints a message and returns Nothing, and
        ''' a cancelled or empty prompt also returns Nothing.
        ''' </summary>
        Public Shared Function selectSingle_byGeomName(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                       ByVal MsgText As String, ByVal TypeString() As String, ByVal OpenMode As Autodesk.AutoCAD.DatabaseServices.OpenMode) As Autodesk.AutoCAD.DatabaseServices.DBObject
            ' waehlt ein dbobjekt jeglicher art aus und retourniert dieses
            ' falls das falsch ausgewählte objekt nicht dem Typename oder den Typnames entspricht, wird die auswahl als ungueltig abgewiesen

            Dim myTransact As Transaction = Nothing
            If TrAct Is Nothing Then
                myTransact = AcadDoc.Database.TransactionManager.StartTransaction
            Else
                myTransact = TrAct
            End If
            Do
                Try
                    Dim ariEnt As DBObject = Nothing
                    Dim ariOpt As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(vbCrLf & MsgText)
                    ariOpt.AllowNone = False
                    Dim ariRes As Autodesk.AutoCAD.EditorInput.PromptEntityResult = Nothing
                    Try
                        ariRes = AcadDoc.Editor.GetEntity(ariOpt)
                        If Not ariRes Is Nothing AndAlso ariRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                            ariEnt = CType(myTransact.GetObject(ariRes.ObjectId, OpenMode), DBObject)
                        End If
                    Catch ex As System.Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Objektselektion", ex)
                    End Try
                    ' Array.IndexOf needs an exact, case-sensitive match of the full type name,
                    ' for example "Autodesk.AutoCAD.DatabaseServices.Circle".
                    If Not ariEnt Is Nothing AndAlso Array.IndexOf(TypeString, ariEnt.GetType.ToString) >= 0 Then
                        selectSingle_byGeomName = ariEnt
                        Exit Do
                    ElseIf Not ariEnt Is Nothing Then
                        CommandLine.AcSendMessage("Falscher Elementtyp ausgewählt")
                        Exit Do
                    End If
                Catch CSEX As System.Runtime.InteropServices.COMException
                    'ESC
                    selectSingle_byGeomName = Nothing
                Catch ex As System.Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Objektselektion", ex)
                    selectSingle_byGeomName = Nothing
                End Try
                Exit Do
            Loop
            If TrAct Is Nothing AndAlso Not myTransact Is Nothing Then
                myTransact.Dispose()
                myTransact = Nothing
            End If
        End Function

        ''' <summary>
        ''' Variant that can set the running object snap mode (OSMODE) for the prompt and returns
        ''' the picked point through RetPoint. It matches only the full type name and prompts again
        ''' after a wrong pick. SnapMode -1 leaves OSMODE untouched.
        ''' </summary>
        Public Shared Function selectSingle_byGeomName(ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                       ByVal MsgText As String, ByVal TypeString As String, ByVal OpenMode As Autodesk.AutoCAD.DatabaseServices.OpenMode,
                                                       ByVal SnapMode As Integer, ByRef RetPoint As Geometry.Point3d) As Autodesk.AutoCAD.DatabaseServices.DBObject
            ' waehlt ein dbobjekt jeglicher art aus und retourniert dieses
            ' falls das falsch ausgewählte objekt nicht dem Typename entspricht, wird die auswahl als ungueltig abgewiesen

            selectSingle_byGeomName = Nothing
            ' The current OSMODE is saved before any change so the Finally block can restore it
            ' even when the prompt throws.
            Dim SnapModeOld As Integer = CType(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("OSMODE"), Integer)
            Dim myTransact As Transaction = Nothing
            Try
                If TrAct Is Nothing Then
                    myTransact = AcadDoc.Database.TransactionManager.StartTransaction
                Else
                    myTransact = TrAct
                End If
                If SnapMode <> -1 Then
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", SnapMode)
                End If
                Do
                    Dim Res As Autodesk.AutoCAD.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(vbCrLf & MsgText)
                    If Res.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                        selectSingle_byGeomName = myTransact.GetObject(Res.ObjectId, OpenMode)
                        If Not selectSingle_byGeomName Is Nothing AndAlso selectSingle_byGeomName.GetType.ToString = TypeString Then
                            RetPoint = Res.PickedPoint
                            Exit Do
                        Else
                            CommandLine.AcSendMessage("Falscher Elementtyp ausgewählt (sollte '" & TypeString.Substring(TypeString.ToString.LastIndexOf(".") + 1) & "' sein)")
                            selectSingle_byGeomName = Nothing
                        End If
                    Else
                        selectSingle_byGeomName = Nothing
                        Exit Do
                    End If
                Loop
            Catch ex As System.Exception
            Finally
                If TrAct Is Nothing AndAlso Not myTransact Is Nothing Then
                    myTransact.Dispose()
                    myTransact = Nothing
                End If
                ' The snap mode is restored only when it was changed, mirroring the SnapMode <> -1
                ' check above.
                If SnapMode <> -1 Then
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", SnapModeOld)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Selects entities carrying extended data registered under EEDAppName (DXF 1001),
        ''' optionally only in model space via layout group 410. It returns the set only when the
        ''' status is OK and at least one id was found, otherwise Nothing; errors are logged.
        ''' </summary>
        Public Shared Function getSelectionSet_ByEEDAppName(ByVal AcadDocED As Autodesk.AutoCAD.EditorInput.Editor, ByVal EEDAppName As String, Optional ByVal SelectManual As Boolean = False, Optional ByVal MsgText As String = "", Optional ByVal ModelSpaceOnly As Boolean = True) As Autodesk.AutoCAD.EditorInput.SelectionSet

            getSelectionSet_ByEEDAppName = Nothing
            Try
                ' filList starts as an empty array (upper bound -1) and each ReDim Preserve grows
                ' it by one, so it holds one or two filter entries.
                Dim filList(-1) As TypedValue
                If ModelSpaceOnly Then
                    ReDim Preserve filList(filList.GetUpperBound(0) + 1)
                    filList(filList.GetUpperBound(0)) = New TypedValue(410, "Model")
                End If
                ReDim Preserve filList(filList.GetUpperBound(0) + 1)
                filList(filList.GetUpperBound(0)) = New TypedValue(DxfCode.ExtendedDataRegAppName, EEDAppName)

                Dim selList As New Autodesk.AutoCAD.EditorInput.SelectionFilter(filList)
                Dim Prompt As Autodesk.AutoCAD.EditorInput.PromptSelectionResult = Nothing
                If SelectManual Then
                    CommandLine.AcSetFocus()
                    Dim Opt As New Autodesk.AutoCAD.EditorInput.PromptSelectionOptions
                    If Not MsgText Is Nothing AndAlso MsgText.Length > 0 Then
                        Opt.MessageForAdding = MsgText
                    End If
                    Prompt = AcadDocED.GetSelection(Opt, selList)
                Else
                    Prompt = AcadDocED.SelectAll(selList)
                End If

                If Not Prompt Is Nothing AndAlso Prompt.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso Prompt.Value.GetObjectIds.Length > 0 Then
                    getSelectionSet_ByEEDAppName = Prompt.Value
                    Exit Function
                End If
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error while selecting objects", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Host application information and window geometry.
    ''' </summary>
    Public Class Application

        Public Shared Function VersionMain() As Double
            ' Interaction.Val('11.0.0.0') -> 11
            VersionMain = Val(Autodesk.AutoCAD.ApplicationServices.Core.Application.Version.Major)
        End Function

        ''' <summary>
        ''' Minor version of the running AutoCAD, passed through Val as a Double.
        ''' </summary>
        Public Shared Function VersionMinor() As Double
            VersionMinor = Val(Autodesk.AutoCAD.ApplicationServices.Core.Application.Version.Minor)
        End Function

        ''' <summary>
        ''' Converts the window's device-independent location to a System.Drawing.Point. CInt rounds
        ''' to the nearest integer with ties to even, so 100.5 becomes 100 and 101.5 becomes 102.
        ''' </summary>
        Public Shared Function getAppWindowLocation(ByRef AcadWindow As Autodesk.AutoCAD.Windows.Window) As System.Drawing.Point
            'Gibt die Bildschirmkoordinaten des TopLeft Punktes eines AutoCAD-Fensters zurück
            Dim WNDLocation As System.Windows.Point = AcadWindow.DeviceIndependentLocation
            Return New System.Drawing.Point(CInt(WNDLocation.X), CInt(WNDLocation.Y))

        End Function
    End Class

    ''' <summary>
    ''' Layer and handle helpers working on a given database through a transaction.
    ''' </summary>
    Public Class General

        ''' <summary>
        ''' Returns the id of an existing layer (with a case-insensitive fallback when the direct
        ''' lookup is erased) or creates one. TrueColor &gt;= 0 wins over ColorIndex, and ColorIndex
        ''' 0 or less leaves the default color. With no caller transaction, the method commits its
        ''' own transaction only when the result id is valid. A blank name returns ObjectId.Null.
        ''' </summary>
        Public Shared Function createLayer(ByVal TrAct As Transaction, ByVal AcadDocDB As Database, ByVal LayerName As String,
                                           Optional ByVal ColorIndex As Short = 7, Optional ByVal TrueColor As Integer = -1,
                                           Optional ByVal LineWidth As Double = 0, Optional ByVal LineType As String = "", Optional ByVal Plotable As Boolean = True,
                                           Optional ByVal createIfNotExists As Boolean = True, Optional ByVal Transparency As Short = 0) As ObjectId

            ' create a layer (depends on parameters, standard params are build a linetype with object color)

            On Error Resume Next
            Dim TransAct As Transaction = TrAct            'aktuelle Transaktion
            Dim NewLayerId As ObjectId
            If Not LayerName Is Nothing AndAlso LayerName.Trim.Length > 0 Then

                If TransAct Is Nothing Then
                    TransAct = AcadDocDB.TransactionManager.StartTransaction()
                End If

                'neuen layer anlegen
                Dim LayerTable As LayerTable = CType(TransAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForWrite, False), LayerTable)
                If Not LayerTable Is Nothing Then
                    If Not LayerTable.Has(LayerName) Then  'create Layer
                        'Layer does not exist
                        NewLayerId = ObjectId.Null
                    Else
                        Dim vLayerID As ObjectId = LayerTable(LayerName)
                        If vLayerID.IsValid AndAlso Not vLayerID.IsErased Then
                            NewLayerId = vLayerID
                        Else
                            'Case Variant deklaration (font further)
                            For Each vID As ObjectId In LayerTable
                                If vID.IsValid AndAlso Not vID.IsErased Then
                                    Dim acLyerTblRec As LayerTableRecord = CType(TransAct.GetObject(vID, OpenMode.ForRead), LayerTableRecord)
                                    If Not acLyerTblRec Is Nothing Then
                                        If acLyerTblRec.Name.ToUpper = LayerName.ToUpper Then
                                            NewLayerId = acLyerTblRec.ObjectId
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If

                    If Not NewLayerId.IsValid Then
                        If createIfNotExists Then
                            'Neuen Layer anlegen
                            Dim LayerTableRec As New LayerTableRecord
                            LayerTableRec.Name = LayerName
                            If TrueColor >= 0 Then
                                Dim rc As Byte, gc As Byte, bc As Byte
                                ' TrueColor is read as 0xRRGGBB. Example: &HFF8040 gives red 255,
                                ' green 32768/256 = 128 and blue 64.
                                rc = CByte((TrueColor And &HFF0000) / 256 / 256)
                                gc = CByte((TrueColor And &HFF00) / 256)
                                bc = CByte(TrueColor And &HFF)
                                LayerTableRec.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(rc, gc, bc)
                            ElseIf ColorIndex > 0 Then
                                LayerTableRec.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, ColorIndex)
                            End If
                            ' LineWidth is cast straight to the LineWeight enum, whose values are
                            ' hundredths of a millimetre, so 25 means 0.25 mm and the default 0
                            ' means weight zero.
                            LayerTableRec.LineWeight = CType(LineWidth, LineWeight)
                            LayerTableRec.IsPlottable = Plotable
                            NewLayerId = LayerTable.Add(LayerTableRec)
                            TransAct.AddNewlyCreatedDBObject(LayerTableRec, True)
                            ' Transparency is a percentage from 0 to 90 turned into an alpha byte:
                            ' 30 gives 255*70/100 = 178.5, which rounds to 178; 0 gives 255, fully
                            ' opaque. Values outside the range leave the layer's default
                            ' transparency.
                            If Transparency >= 0 AndAlso Transparency <= 90 Then
                                Dim vByteTransp As Byte = CType((255 * (100 - Transparency) / 100), Byte)
                                LayerTableRec.Transparency = New Colors.Transparency(vByteTransp)
                            End If
                            LayerTableRec.IsFrozen = False
                        Else
                            NewLayerId = ObjectId.Null
                        End If

                    End If
                    LayerTable = Nothing
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Open of Layertable failed", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                End If
            Else
                NewLayerId = ObjectId.Null
            End If
            ' Only a self-started transaction is committed and disposed here; with a caller
            ' transaction, the new layer stays uncommitted until the caller commits.
            If TrAct Is Nothing AndAlso Not TransAct Is Nothing Then
                'Aktuellen Layer setzen, Commit Trans, Freigabe Temp-Objekt,
                If NewLayerId.IsValid Then
                    TransAct.Commit()
                End If
                TransAct.Dispose()
                TransAct = Nothing
            End If
            createLayer = NewLayerId
            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Returns an existing layer by name (same case-insensitive fallback as createLayer) or
        ''' creates one whose properties are copied from SourceLayerID and renamed. With
        ''' EnsureVisible the copy is thawed and turned on. A caller transaction is required and
        ''' never committed here.
        ''' </summary>
        Public Shared Function createLayerCopy(ByVal TrAct As Transaction, ByVal AcadDocDB As Database, ByVal LayerName As String, ByVal SourceLayerID As ObjectId, Optional ByVal EnsureVisible As Boolean = True) As ObjectId

            On Error Resume Next
            Dim NewLayerId As ObjectId
            If Not TrAct Is Nothing Then
                'neuen layer anlegen
                Dim LayerTable As LayerTable = CType(TrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForWrite, False), LayerTable)
                If Not LayerTable Is Nothing Then
                    If Not LayerTable.Has(LayerName) Then  'create Layer
                        'Layer does not exist
                        NewLayerId = ObjectId.Null
                    Else
                        Dim vLayerID As ObjectId = LayerTable(LayerName)
                        If vLayerID.IsValid AndAlso Not vLayerID.IsErased Then
                            NewLayerId = vLayerID
                        Else
                            'Case Variant deklaration (font further)
                            For Each vID As ObjectId In LayerTable
                                If vID.IsValid AndAlso Not vID.IsErased Then
                                    Dim acLyerTblRec As LayerTableRecord = CType(TrAct.GetObject(vID, OpenMode.ForRead), LayerTableRecord)
                                    If Not acLyerTblRec Is Nothing Then
                                        If acLyerTblRec.Name.ToUpper = LayerName.ToUpper Then
                                            NewLayerId = acLyerTblRec.ObjectId
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If

                    If Not NewLayerId.IsValid Then

                        Dim vLaOrig As LayerTableRecord = CType(TrAct.GetObject(SourceLayerID, OpenMode.ForRead), LayerTableRecord)

                        Dim vLayerTableRec As New LayerTableRecord
                        ' CopyFrom copies the source layer's properties into the new record, and
                        ' the name is set afterwards so the copy gets LayerName.
                        vLayerTableRec.CopyFrom(vLaOrig)
                        vLayerTableRec.Name = LayerName
                        If EnsureVisible Then
                            If vLayerTableRec.IsFrozen Then
                                vLayerTableRec.IsFrozen = False
                            End If
                            If vLayerTableRec.IsOff Then
                                vLayerTableRec.IsOff = False
                            End If
                        End If
                        NewLayerId = LayerTable.Add(vLayerTableRec)
                        TrAct.AddNewlyCreatedDBObject(vLayerTableRec, True)
                    End If
                    LayerTable = Nothing
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Open of Layertable failed", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Open of TransAction for creating LayerTableRecord failed", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            End If
            createLayerCopy = NewLayerId
            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Resolves a handle written as plain hex text, such as "320F", to an open object. "&amp;h"
        ''' is prepended and CLng parses it, so "320F" becomes 12815. Invalid, erased or unparsable
        ''' handles return Nothing.
        ''' </summary>
        Public Shared Function getObjectByHandle(ByVal TrAct As Transaction, ByVal AcadDocDB As Database, ByVal HandleHexStr As String, ByVal OpenMode As OpenMode) As DBObject
            'holt den Handleparam mit dem Handle als Text (Hex) auf, d.h. '320F' und nicht '&&H320F' MUSS VORHER KONVERTIERT WERDEN!!!!

            getObjectByHandle = Nothing
            Try
                Dim LongHandle As Long = CLng("&h" & HandleHexStr)
                Dim vDbHand As New Handle(LongHandle)

                ' createIfNotFound False means an unknown handle gives an invalid id instead of a
                ' new one.
                Dim vID As ObjectId = AcadDocDB.GetObjectId(False, vDbHand, 0)
                If vID.IsValid AndAlso Not vID.IsErased Then
                    Return TrAct.GetObject(vID, OpenMode)
                End If
            Catch ex As System.Exception
                Return Nothing
            Finally
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Plane geometry helpers: direction angles, angle normalisation and differences, polar points,
    ''' line intersection and nearest point.
    ''' </summary>
    Public Class TORTERIOMath
        ''' <summary>
        ''' A two-element array on either side selects the 2D overload, which reads only X and Y of
        ''' both points; otherwise both arrays must hold three values.
        ''' </summary>
        Public Shared Function getAngle(ByVal Pnt1() As Double, ByVal Pnt2() As Double) As Double
            'errechnet den winkel zwischen zwei punkten
            getAngle = 0.0
            If Pnt1.GetUpperBound(0) = 1 OrElse Pnt2.GetUpperBound(0) = 1 Then
                getAngle = getAngle(New Geometry.Point2d(Pnt1(0), Pnt1(1)), New Geometry.Point2d(Pnt2(0), Pnt2(1)))
            Else
                getAngle = getAngle(New Geometry.Point3d(Pnt1(0), Pnt1(1), Pnt1(2)), New Geometry.Point3d(Pnt2(0), Pnt2(1), Pnt2(2)))
            End If

        End Function

        ''' <summary>
        ''' Direction angle from Pnt1 to Pnt2, built from the quadrant by hand and normalised to
        ''' 0..2π. Example: (0,0) to (-1,-1) gives atan(1) = π/4, then π - π/4 = 3π/4, negated to
        ''' -3π/4 and shifted to 5π/4. Identical points give 0.
        ''' </summary>
        Public Shared Function getAngle(ByVal Pnt1 As Geometry.Point2d, ByVal Pnt2 As Geometry.Point2d) As Double

            'errechnet den winkel zwischen zwei punkten(Double)
            getAngle = 0.0
            Dim DifX As Double = Pnt2.X - Pnt1.X
            Dim DifY As Double = Pnt2.Y - Pnt1.Y
            If DifY <> 0.0 Then
                If DifX = 0.0 Then
                    getAngle = Math.Sign(DifY) * Math.PI / 2
                Else
                    getAngle = Math.Atan(Math.Abs(DifY / DifX))
                    If DifX < 0.0 Then
                        getAngle = Math.PI - getAngle
                    End If
                    If DifY < 0.0 Then
                        getAngle = -getAngle
                    End If
                End If
            Else
                If DifX < 0.0 Then
                    getAngle = Math.PI
                End If
            End If
            ' Normalisation loops bring the angle into 0..2π; only the negative case from the
            ' quadrant step can actually occur here.
            While getAngle < 0.0
                getAngle += (2 * Math.PI)
            End While
            While getAngle > (2 * Math.PI)
                getAngle -= (2 * Math.PI)
            End While

        End Function

        ''' <summary>
        ''' Same quadrant logic as the 2D overload; Z is ignored, so the angle is the direction of
        ''' the projection onto the XY plane.
        ''' </summary>
        Public Shared Function getAngle(ByVal Pnt1 As Geometry.Point3d, ByVal Pnt2 As Geometry.Point3d) As Double

            'errechnet den winkel zwischen zwei punkten(Double)
            getAngle = 0.0
            Dim DifX As Double = Pnt2.X - Pnt1.X
            Dim DifY As Double = Pnt2.Y - Pnt1.Y
            If DifY <> 0.0 Then
                If DifX = 0.0 Then
                    getAngle = Math.Sign(DifY) * Math.PI / 2
                Else
                    getAngle = Math.Atan(Math.Abs(DifY / DifX))
                    If DifX < 0.0 Then
                        getAngle = Math.PI - getAngle
                    End If
                    If DifY < 0.0 Then
                        getAngle = -getAngle
                    End If
                End If
            Else
                If DifX < 0.0 Then
                    getAngle = Math.PI
                End If
            End If
            While getAngle < 0.0
                getAngle += (2 * Math.PI)
            End While
            While getAngle > (2 * Math.PI)
                getAngle -= (2 * Math.PI)
            End While

        End Function

        ''' <summary>
        ''' Signed smallest difference from Ang1 to Ang2, in -π..π. Example: Ang1 = 350° (6.109 rad)
        ''' and Ang2 = 10° (0.175 rad) give -5.934, below -π, so 2π is added for +0.349 rad (20°).
        ''' </summary>
        Public Shared Function getAngleDiff(ByVal Ang1 As Double, ByVal Ang2 As Double) As Double

            'errechnet die differenz zwischen zwei Winkeln, der unterschied liegt bei +-PI
            getAngleDiff = 0.0

            Dim MaxDif As Double = (2 * Math.PI)
            While Ang1 < 0.0
                Ang1 += MaxDif
            End While
            While Ang1 > MaxDif
                Ang1 -= MaxDif
            End While
            While Ang2 < 0.0
                Ang2 += MaxDif
            End While
            While Ang2 > MaxDif
                Ang2 -= MaxDif
            End While
            getAngleDiff = Ang2 - Ang1
            If getAngleDiff < (-Math.PI) Then
                getAngleDiff += MaxDif
            End If
            If getAngleDiff > Math.PI Then
                getAngleDiff -= MaxDif
            End If

        End Function

        ''' <summary>
        ''' Point at Dist along Angle (radians from the X axis) from Pnt, with Z carried over
        ''' unchanged.
        ''' </summary>
        Public Shared Function getPolarPoint(ByVal Pnt As Geometry.Point3d, ByVal Dist As Double, ByVal Angle As Double) As Geometry.Point3d
            'returns polarpoints

            Dim Pnt3d As Autodesk.AutoCAD.Geometry.Point3d =
                New Autodesk.AutoCAD.Geometry.Point3d(Pnt.X + Math.Cos(Angle) * Dist, Pnt.Y + Math.Sin(Angle) * Dist, Pnt.Z)

            Return Pnt3d
        End Function

        ''' <summary>
        ''' Array form: the result always has three elements, and Z stays 0 when the input has only
        ''' X and Y.
        ''' </summary>
        Public Shared Function getPolarPoint(ByVal Pnt() As Double, ByVal Dist As Double, ByVal Angle As Double) As Double()
            ' returns polarpoints

            Dim vResult As Double() = New Double(2) {}
            ' The return value is set to the array before it is filled; because the array is
            ' shared by reference, the filled values are what the caller gets.
            getPolarPoint = vResult
            vResult(0) = Pnt(0) + Math.Cos(Angle) * Dist
            vResult(1) = Pnt(1) + Math.Sin(Angle) * Dist
            If Pnt.GetUpperBound(0) > 1 Then
                vResult(2) = Pnt(2)
            End If

        End Function

        ''' <summary>
        ''' Intersects the infinite lines P1-P2 and P3-P4 in XY. SN/SD is the parameter t along
        ''' P1-P2. Example: P1(0,0), P2(2,2), P3(0,2), P4(2,0) give SN = -4 and SD = -8, so t = 0.5
        ''' and the point is (1,1). Z of the result is always 0.
        ''' </summary>
        Public Shared Function getIntersectionPoint2D(ByVal P1() As Double, ByVal P2() As Double, ByVal P3() As Double, ByVal P4() As Double) As Double()
            ' calculates the intersectionpoint between two lines, given by four points

            Dim vResult As Double() = New Double(2) {}
            getIntersectionPoint2D = vResult
            Dim SN As Double = (P4(0) - P3(0)) * (P1(1) - P3(1)) - (P4(1) - P3(1)) * (P1(0) - P3(0))
            Dim SD As Double = (P4(1) - P3(1)) * (P2(0) - P1(0)) - (P4(0) - P3(0)) * (P2(1) - P1(1))
            If SD <> 0.0 Then
                SN = SN / SD
                vResult(0) = P1(0) + SN * (P2(0) - P1(0))
                vResult(1) = P1(1) + SN * (P2(1) - P1(1))
            Else
                ' When SD is 0 the lines are parallel, and the geometry library's Line2d
                ' intersection with a 0.00001 tolerance decides. No intersection returns Nothing.
                Dim vLine1 As New Autodesk.AutoCAD.Geometry.Line2d(New Autodesk.AutoCAD.Geometry.Point2d(P1(0), P1(1)), New Autodesk.AutoCAD.Geometry.Point2d(P2(0), P2(1)))
                Dim vLine2 As New Autodesk.AutoCAD.Geometry.Line2d(New Autodesk.AutoCAD.Geometry.Point2d(P3(0), P3(1)), New Autodesk.AutoCAD.Geometry.Point2d(P4(0), P4(1)))

                Dim vIntCol As Autodesk.AutoCAD.Geometry.Point2d() = Nothing
                vIntCol = vLine1.GetLine.IntersectWith(vLine2.GetLine(), New Autodesk.AutoCAD.Geometry.Tolerance(0.00001,
                                                                                                                0.00001))
                If Not vIntCol Is Nothing AndAlso vIntCol.Length > 0 Then
                    vResult(0) = vIntCol(0).X
                    vResult(1) = vIntCol(0).Y
                Else
                    getIntersectionPoint2D = Nothing
                End If
            End If

        End Function

        ''' <summary>
        ''' Folds an angle into -π..π by whole turns: 4 rad becomes 4 - 2π = -2.283, and -4 becomes
        ''' 2.283.
        ''' </summary>
        Public Shared Function AngKorr(ByVal Ang As Double) As Double
            ' corrects the angle to be bigger than -PI and smaller than PI

            AngKorr = Ang
            While AngKorr > Math.PI
                AngKorr = AngKorr - 2 * Math.PI
            End While
            While AngKorr < -Math.PI
                AngKorr = AngKorr + 2 * Math.PI
            End While

        End Function

        ''' <summary>
        ''' Intersection points of two entities, with extension governed by ExtendType; errors are
        ''' logged and leave the collection empty or partly filled.
        ''' </summary>
        Public Shared Function getIntersectPoints(ByVal Curve As Entity, ByVal IntersectWithCurve As Entity, ByVal ExtendType As Autodesk.AutoCAD.DatabaseServices.Intersect) As Geometry.Point3dCollection
            'ermittlung aller schnittpunkte

            Dim IntersectPnts As New Geometry.Point3dCollection
            Try
                Curve.IntersectWith(IntersectWithCurve, ExtendType, IntersectPnts, IntPtr.Zero, IntPtr.Zero)
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error during Intersection-Calculation", ex)
            End Try
            Return IntersectPnts

        End Function

        ''' <summary>
        ''' Returns the point in PntColl closest to Pnt; on equal distances the earlier point wins.
        ''' Nothing or an empty collection gives the default point (0,0,0).
        ''' </summary>
        Public Shared Function getNearestPointInCollection(ByVal Pnt As Geometry.Point3d, ByVal PntColl As Geometry.Point3dCollection) As Geometry.Point3d
            'ermittelt aus einer point3dcollection jenen punkt, der zur punktkoordinate punktparameter den geringsten abstand aufweist

            getNearestPointInCollection = Nothing
            Dim FirstRun As Boolean = True
            Dim SmallestDist As Double = -1.0
            If Not PntColl Is Nothing AndAlso PntColl.Count > 0 Then
                Try
                    For Each vPt As Geometry.Point3d In PntColl
                        If FirstRun Then
                            getNearestPointInCollection = vPt
                            SmallestDist = Pnt.DistanceTo(vPt)
                            FirstRun = False
                        Else
                            Dim vDist As Double = Pnt.DistanceTo(vPt)
                            If vDist < SmallestDist Then
                                getNearestPointInCollection = vPt
                                SmallestDist = vDist
                            End If
                        End If
                    Next
                Catch ex As System.Exception
                End Try
            End If

        End Function

    End Class

End Class
