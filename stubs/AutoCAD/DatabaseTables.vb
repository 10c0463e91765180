' Stand-in for the CAD program's API (stubs/README.md): the Database's tables and header values, copying between
' databases (Insert, WblockCloneObjects) and drawing files (ReadDwgFile, SaveAs, CloseInput; format in DwgFile.vb).
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Only Current exists here and SaveAs ignores it, whereas AutoCAD's DwgVersion lists the
    ''' drawing file formats that a save can target.
    ''' </summary>
    Public Enum DwgVersion
        Current = 0
    End Enum

    Partial Public Class Database
        Friend _blockTable, _layerTable, _linetypeTable, _textStyleTable, _regAppTable, _nod As ObjectId
        Friend Clayer_Name As String = "0"
        Private _ucsx As Vector3d = Vector3d.XAxis

        Private Sub BuildDefaults()
            _blockTable = AddObject(New BlockTable(), ObjectId.Null)
            _layerTable = AddObject(New LayerTable(), ObjectId.Null)
            _linetypeTable = AddObject(New LinetypeTable(), ObjectId.Null)
            _textStyleTable = AddObject(New TextStyleTable(), ObjectId.Null)
            _regAppTable = AddObject(New RegAppTable(), ObjectId.Null)
            _nod = AddObject(New DBDictionary(), ObjectId.Null)
            Dim bt = CType(_blockTable.Obj, BlockTable)
            bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace})
            CType(_layerTable.Obj, LayerTable).Add(New LayerTableRecord With {.Name = "0"})
            For Each n In {"ByBlock", "ByLayer", "Continuous"}
                CType(_linetypeTable.Obj, LinetypeTable).Add(New LinetypeTableRecord With {.Name = n})
            Next
            CType(_textStyleTable.Obj, TextStyleTable).Add(New TextStyleTableRecord With {.Name = "Standard"})
            CType(_regAppTable.Obj, RegAppTable).Add(New RegAppTableRecord With {.Name = "ACAD"})
        End Sub

        ' after a drawing file was read: find the tables among the objects
        Friend Sub FindRoots()
            For Each o In Objects.Values.OrderBy(Function(x) x.Handle.Value)
                If Not o.OwnerId.IsNull Then Continue For
                If TypeOf o Is BlockTable AndAlso _blockTable.IsNull Then _blockTable = o.ObjectId
                If TypeOf o Is LayerTable AndAlso _layerTable.IsNull Then _layerTable = o.ObjectId
                If TypeOf o Is LinetypeTable AndAlso _linetypeTable.IsNull Then _linetypeTable = o.ObjectId
                If TypeOf o Is TextStyleTable AndAlso _textStyleTable.IsNull Then _textStyleTable = o.ObjectId
                If TypeOf o Is RegAppTable AndAlso _regAppTable.IsNull Then _regAppTable = o.ObjectId
                If TypeOf o Is DBDictionary AndAlso _nod.IsNull Then _nod = o.ObjectId
            Next
            ' a file without some table still gets an empty one
            If _blockTable.IsNull Then _blockTable = AddObject(New BlockTable(), ObjectId.Null)
            If _layerTable.IsNull Then _layerTable = AddObject(New LayerTable(), ObjectId.Null)
            If _linetypeTable.IsNull Then _linetypeTable = AddObject(New LinetypeTable(), ObjectId.Null)
            If _textStyleTable.IsNull Then _textStyleTable = AddObject(New TextStyleTable(), ObjectId.Null)
            If _regAppTable.IsNull Then _regAppTable = AddObject(New RegAppTable(), ObjectId.Null)
            If _nod.IsNull Then _nod = AddObject(New DBDictionary(), ObjectId.Null)
            Dim bt = CType(_blockTable.Obj, BlockTable)
            If Not bt.Has(BlockTableRecord.ModelSpace) Then bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            If Not bt.Has(BlockTableRecord.PaperSpace) Then bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace})
            Dim lt = CType(_layerTable.Obj, LayerTable)
            If Not lt.Has("0") Then lt.Add(New LayerTableRecord With {.Name = "0"})
            If Not LayerExists(Clayer_Name) Then Clayer_Name = "0"
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return _blockTable
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return _layerTable
            End Get
        End Property
        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return _regAppTable
            End Get
        End Property
        ''' <summary>
        ''' This always gives the model space record, even when paper space would be current,
        ''' whereas AutoCAD returns the paper space block while a layout is active.
        ''' </summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return FindRecordId(_blockTable, BlockTableRecord.ModelSpace)
            End Get
        End Property
        Public Property Clayer As ObjectId
            Get
                Return FindRecordId(_layerTable, Clayer_Name)
            End Get
            Set(value As ObjectId)
                Dim r = TryCast(value.Obj, LayerTableRecord)
                If r Is Nothing OrElse r.Database IsNot Me Then Throw New ArgumentException("eInvalidInput: not a layer of this drawing")
                Clayer_Name = r.Name
            End Set
        End Property
        Public Property Ucsxdir As Vector3d
            Get
                Return _ucsx
            End Get
            Set(value As Vector3d)
                _ucsx = value
            End Set
        End Property

        Friend Function FindRecordId(tableId As ObjectId, name As String) As ObjectId
            Dim t = TryCast(tableId.Obj, SymbolTable)
            If t Is Nothing Then Return ObjectId.Null
            Dim id = t.Find(name)
            Return If(id.IsErased, ObjectId.Null, id)
        End Function
        Friend Function LayerExists(name As String) As Boolean
            Return Not FindRecordId(_layerTable, name).IsNull
        End Function

        ' ---- drawing files ----
        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            ' mode, allowCPConversion and password are ignored and the file is read in DwgFile's
            ' text format, whereas AutoCAD reads binary DWG files and needs the password for
            ' encrypted ones.
            ReadDwgFile(fileName)
        End Sub
        ''' <summary>
        ''' share and the other arguments are ignored here as well.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, share As System.IO.FileShare, allowCPConversion As Boolean, password As String)
            ReadDwgFile(fileName)
        End Sub
        Private Sub ReadDwgFile(fileName As String)
            If _tm.NumberOfActiveTransactions > 0 Then Throw New InvalidOperationException("eInvalidContext: transactions are active")
            Dim lines = System.IO.File.ReadAllLines(fileName)
            Objects.Clear()
            NextHandle = 1
            _blockTable = ObjectId.Null : _layerTable = ObjectId.Null : _linetypeTable = ObjectId.Null
            _textStyleTable = ObjectId.Null : _regAppTable = ObjectId.Null : _nod = ObjectId.Null
            DwgFile.Read(Me, lines)
        End Sub
        ' the whole file is read at once, so there is no open file to release
        Public Sub CloseInput(closeFile As Boolean)
        End Sub
        ''' <summary>
        ''' version is ignored and DwgFile's text format is always written, whereas AutoCAD writes a
        ''' DWG file in the requested format.
        ''' </summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            System.IO.File.WriteAllLines(fileName, DwgFile.Write(Me))
        End Sub

        ' ---- copying between databases ----
        ' the model space of source becomes the block definition blockName in this database
        Public Function Insert(blockName As String, source As Database, preserveSourceDatabase As Boolean) As ObjectId
            ' preserveSourceDatabase is ignored: the source objects are always copied, so source
            ' is never altered, whereas in AutoCAD false allows the source database to be left
            ' changed.
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            Dim bt = CType(_blockTable.Obj, BlockTable)
            Dim srcMs = CType(source.FindRecordId(source.BlockTableId, BlockTableRecord.ModelSpace).Obj, BlockTableRecord)
            Dim map As New Dictionary(Of DBObject, DBObject)
            Dim target As BlockTableRecord
            Dim existing = FindRecordId(_blockTable, blockName)
            If existing.IsNull Then
                target = New BlockTableRecord With {.Name = blockName}
                bt.Add(target)
            Else
                target = CType(existing.Obj, BlockTableRecord)
                target.NoteModify()
                For Each id In target.Entities
                    If Not id.IsErased Then id.Obj.Erase(True)
                Next
            End If
            map(srcMs) = target
            Dim f = TranslateFields(srcMs, map)
            f.Values("name") = blockName
            f.Values.Remove("xdict")
            target.DwgInFields(f)
            Return target.ObjectId
        End Function

        ''' <summary>
        ''' deferTranslation is ignored and references are translated at once; any cloning value
        ''' other than Replace keeps an existing record of the same name, so the renaming that
        ''' AutoCAD does for MangleName never happens here.
        ''' </summary>
        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            Dim target = id.Database
            If target Is Nothing Then Throw New ArgumentException("eNullObjectId")
            Dim map As New Dictionary(Of DBObject, DBObject)
            For Each sid In identifiers
                Dim src = sid.Obj
                If src Is Nothing OrElse src.Database IsNot Me Then Continue For
                Dim copy As DBObject
                If TypeOf src Is SymbolTableRecord Then
                    Dim tbl = target.TableFor(src)
                    Dim ex = tbl.Find(CType(src, SymbolTableRecord).Name)
                    If Not ex.IsNull AndAlso Not ex.IsErased AndAlso cloning <> DuplicateRecordCloning.Replace Then
                        copy = ex.Obj
                        map(src) = copy
                    Else
                        If Not ex.IsNull AndAlso Not ex.IsErased Then ex.Obj.Erase(True)
                        copy = target.CopyObject(src, map, tbl)
                    End If
                Else
                    copy = target.CopyObject(src, map, id.Obj)
                End If
                If mapping IsNot Nothing Then mapping.Map(sid) = copy.ObjectId
            Next
            If mapping IsNot Nothing Then
                For Each kv In map
                    mapping.Map(kv.Key.ObjectId) = kv.Value.ObjectId
                Next
            End If
        End Sub

        Friend Function TableFor(o As DBObject) As SymbolTable
            Dim t As ObjectId
            If TypeOf o Is BlockTableRecord Then
                t = _blockTable
            ElseIf TypeOf o Is LayerTableRecord Then
                t = _layerTable
            ElseIf TypeOf o Is LinetypeTableRecord Then
                t = _linetypeTable
            ElseIf TypeOf o Is TextStyleTableRecord Then
                t = _textStyleTable
            ElseIf TypeOf o Is RegAppTableRecord Then
                t = _regAppTable
            Else
                Throw New ArgumentException("eWrongObjectType: " & o.GetType().Name & " has no table")
            End If
            Return CType(t.Obj, SymbolTable)
        End Function

        ' copies src (from another database) into this one under owner (a block, table or dictionary);
        ' objects it owns are copied with it, the blocks, layers and applications it uses are matched by name
        Friend Function CopyObject(src As DBObject, map As Dictionary(Of DBObject, DBObject), owner As DBObject, Optional addToOwner As Boolean = True) As DBObject
            Dim done As DBObject = Nothing
            If map.TryGetValue(src, done) Then Return done
            Dim c = CType(Activator.CreateInstance(src.GetType(), True), DBObject)
            map(src) = c
            If Not addToOwner Then
                AddObject(c, owner.ObjectId)
            ElseIf TypeOf owner Is SymbolTable Then
                owner.NoteModify()
                AddObject(c, owner.ObjectId)
                CType(owner, SymbolTable).Records.Add(c.ObjectId)
            ElseIf TypeOf owner Is BlockTableRecord Then
                owner.NoteModify()
                AddObject(c, owner.ObjectId)
                CType(owner, BlockTableRecord).Entities.Add(c.ObjectId)
            Else
                AddObject(c, If(owner Is Nothing, ObjectId.Null, owner.ObjectId))
            End If
            Dim f = TranslateFields(src, map)
            c.DwgInFields(f)
            c._erased = False
            Dim ent = TryCast(c, Entity)
            If ent IsNot Nothing AndAlso Not LayerExists(ent.Layer) Then
                Dim sl = src.Database.FindRecordId(src.Database.LayerTableId, ent.Layer)
                If sl.IsNull Then ent.Layer = "0" Else CopyObject(sl.Obj, map, CType(_layerTable.Obj, SymbolTable))
            End If
            For Each tv In c._xdata
                If tv.TypeCode = CShort(DxfCode.ExtendedDataRegAppName) AndAlso FindRecordId(_regAppTable, CStr(tv.Value)).IsNull Then
                    CType(_regAppTable.Obj, RegAppTable).Add(New RegAppTableRecord With {.Name = CStr(tv.Value)})
                End If
            Next
            Return c
        End Function

        ' the fields of src with every object reference turned into one of this database
        Private Function TranslateFields(src As DBObject, map As Dictionary(Of DBObject, DBObject)) As DwgFiler
            Dim f As New DwgFiler With {.Database = Me}
            src.DwgOutFields(f)
            Dim nf As New DwgFiler With {.Database = Me}
            Dim self As DBObject = Nothing
            map.TryGetValue(src, self)
            For Each kv In f.Values
                Dim v = kv.Value
                If TypeOf v Is ObjectId Then
                    Dim o = CType(v, ObjectId).Obj
                    If o Is Nothing OrElse o.IsErased Then
                        v = ObjectId.Null
                    Else
                        Dim m As DBObject = Nothing
                        If map.TryGetValue(o, m) Then
                            v = m.ObjectId
                        ElseIf o.OwnerId.Obj Is src Then
                            v = CopyObject(o, map, self, False).ObjectId
                        ElseIf TypeOf o Is SymbolTableRecord Then
                            Dim tbl = TableFor(o)
                            Dim ex = tbl.Find(CType(o, SymbolTableRecord).Name)
                            v = If(Not ex.IsNull AndAlso Not ex.IsErased, ex, CopyObject(o, map, tbl).ObjectId)
                        Else
                            v = ObjectId.Null
                        End If
                    End If
                End If
                nf.Values(kv.Key) = v
            Next
            Return nf
        End Function
    End Class

End Namespace
