' Stand-in for the CAD program's API (stubs/README.md): DBObject and Entity (database-resident objects, open state,
' xdata, extension dictionaries, common entity properties).
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public MustInherit Class DBObject
        Implements IDisposable

        Private _db As Database
        Private _handle As Handle
        Private _ownerId As ObjectId
        Friend _erased As Boolean
        Friend _writeOpen As Boolean
        Friend _xdata As New List(Of TypedValue)
        Friend _xdict As ObjectId

        Friend Sub SetDb(db As Database, h As Handle, owner As ObjectId)
            _db = db : _handle = h : _ownerId = owner
        End Sub
        Friend Sub SetOwner(owner As ObjectId)
            _ownerId = owner
        End Sub

        Public ReadOnly Property Database As Database
            Get
                Return _db
            End Get
        End Property
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(_db Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return _handle
            End Get
        End Property
        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return _ownerId
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return _erased
            End Get
        End Property
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return _db Is Nothing OrElse _writeOpen
            End Get
        End Property
        Public ReadOnly Property IsNewObject As Boolean
            Get
                If _db Is Nothing Then Return True
                Dim tr = _db.TransactionManager.TopTransaction
                Return tr IsNot Nothing AndAlso tr.IsCreatedHere(Me)
            End Get
        End Property

        ' makes sure the current transaction can restore this object (called before any change)
        Friend Sub NoteModify()
            If _db Is Nothing Then Return
            Dim tr = _db.TransactionManager.TopTransaction
            If tr IsNot Nothing Then tr.MarkWrite(Me)
        End Sub

        Public Sub UpgradeOpen()
            If _db Is Nothing Then Return
            Dim tr = _db.TransactionManager.TopTransaction
            If tr Is Nothing Then Throw New InvalidOperationException("eNoActiveTransactions")
            tr.MarkWrite(Me)
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub
        ''' <summary>
        ''' No write-open check is made, unlike the real API, which throws eNotOpenForWrite when an
        ''' object opened for read is erased. This stub also throws InvalidOperationException where
        ''' the real API throws Autodesk.AutoCAD.Runtime.Exception.
        ''' </summary>
        Public Overridable Sub [Erase](eraseIt As Boolean)
            If _db Is Nothing Then Throw New InvalidOperationException("eNotInDatabase")
            If _erased = eraseIt Then Return
            NoteModify()
            _erased = eraseIt
        End Sub

        Public Property XData As ResultBuffer
            Get
                If _xdata.Count = 0 Then Return Nothing
                Return New ResultBuffer(_xdata.ToArray())
            End Get
            Set(value As ResultBuffer)
                ' The setter does not require the object to be open for write, while the real
                ' property throws eNotOpenForWrite on an object opened for read.
                If value Is Nothing Then Return
                For Each tv In value.AsArray()
                    If tv.TypeCode = CShort(DxfCode.ExtendedDataRegAppName) AndAlso _db IsNot Nothing AndAlso _db.FindRecordId(_db.RegAppTableId, CStr(tv.Value)).IsNull Then
                        Throw New InvalidOperationException("eRegappIdNotFound: " & CStr(tv.Value))
                    End If
                Next
                NoteModify()
                ' groups start with an application name; each given group replaces the stored one.
                ' A buffer without any application name replaces all xdata (the applications' groups are dropped).
                Dim arr = value.AsArray()
                If Not arr.Any(Function(t) t.TypeCode = CShort(DxfCode.ExtendedDataRegAppName)) Then
                    _xdata = arr.ToList()
                    Return
                End If
                Dim i = 0
                While i < arr.Length
                    If arr(i).TypeCode <> CShort(DxfCode.ExtendedDataRegAppName) Then i += 1 : Continue While
                    Dim app = CStr(arr(i).Value)
                    Dim j = i + 1
                    While j < arr.Length AndAlso arr(j).TypeCode <> CShort(DxfCode.ExtendedDataRegAppName)
                        j += 1
                    End While
                    RemoveXDataApp(app)
                    If j > i + 1 Then
                        For k = i To j - 1
                            _xdata.Add(arr(k))
                        Next
                    End If
                    i = j
                End While
            End Set
        End Property
        Private Sub RemoveXDataApp(app As String)
            Dim i = 0
            While i < _xdata.Count
                If _xdata(i).TypeCode = CShort(DxfCode.ExtendedDataRegAppName) AndAlso String.Equals(CStr(_xdata(i).Value), app, StringComparison.OrdinalIgnoreCase) Then
                    _xdata.RemoveAt(i)
                    While i < _xdata.Count AndAlso _xdata(i).TypeCode <> CShort(DxfCode.ExtendedDataRegAppName)
                        _xdata.RemoveAt(i)
                    End While
                Else
                    i += 1
                End If
            End While
        End Sub
        Public Function GetXDataForApplication(app As String) As ResultBuffer
            Dim res As New List(Of TypedValue)
            Dim inApp = False
            For Each tv In _xdata
                If tv.TypeCode = CShort(DxfCode.ExtendedDataRegAppName) Then inApp = String.Equals(CStr(tv.Value), app, StringComparison.OrdinalIgnoreCase)
                If inApp Then res.Add(tv)
            Next
            Return If(res.Count = 0, Nothing, New ResultBuffer(res.ToArray()))
        End Function

        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return _xdict
            End Get
        End Property
        Public Sub CreateExtensionDictionary()
            If Not _xdict.IsNull AndAlso Not _xdict.IsErased Then Return
            If _db Is Nothing Then Throw New InvalidOperationException("eNotInDatabase")
            NoteModify()
            Dim d As New DBDictionary()
            _db.AddObject(d, ObjectId)
            _xdict = d.ObjectId
        End Sub

        Public Overridable ReadOnly Property DxfName As String
            Get
                Return DxfNameOf(Me.GetType())
            End Get
        End Property
        Friend Shared Function DxfNameOf(t As Type) As String
            Select Case t.Name
                Case "Polyline" : Return "LWPOLYLINE"
                Case "Polyline2d", "Polyline3d" : Return "POLYLINE"
                Case "Vertex2d", "PolylineVertex3d" : Return "VERTEX"
                Case "BlockReference" : Return "INSERT"
                Case "DBText" : Return "TEXT"
                Case "AttributeReference" : Return "ATTRIB"
                Case "AttributeDefinition" : Return "ATTDEF"
                Case "BlockTableRecord" : Return "BLOCK_RECORD"
                Case "LayerTableRecord" : Return "LAYER"
                Case "LinetypeTableRecord" : Return "LTYPE"
                Case "TextStyleTableRecord" : Return "STYLE"
                Case "RegAppTableRecord" : Return "APPID"
                Case "DBDictionary" : Return "DICTIONARY"
                Case "DBPoint" : Return "POINT"
                Case Else : Return t.Name.ToUpperInvariant()
            End Select
        End Function
        Public Function GetRXClass() As Autodesk.AutoCAD.Runtime.RXClass
            ' The class name is built from the .NET type name, so DBText gives AcDbDBText and
            ' DBPoint gives AcDbDBPoint, where the real classes are named AcDbText and AcDbPoint.
            Return New Autodesk.AutoCAD.Runtime.RXClass("AcDb" & Me.GetType().Name, DxfName)
        End Function

        ' a copy of this object that is not in any database
        Public Overridable Function Clone() As Object
            Dim c = CType(Activator.CreateInstance(Me.GetType(), True), DBObject)
            c.CopyFieldsFrom(Me)
            Return c
        End Function
        ' takes over the fields of other, but not its erased flag and extension dictionary
        Friend Sub CopyFieldsFrom(other As DBObject)
            Dim f As New DwgFiler()
            other.DwgOutFields(f)
            f.Values.Remove("xdict")
            f.Values.Remove("erased")
            DwgInFields(f)
        End Sub

        Protected Friend Overridable Sub DwgOutFields(w As DwgFiler)
            If _erased Then w.Write("erased", True)
            If _xdata.Count > 0 Then
                w.Write("xdata.n", _xdata.Count)
                For i = 0 To _xdata.Count - 1
                    w.Write("xdata." & i & ".code", CInt(_xdata(i).TypeCode))
                    w.Write("xdata." & i, _xdata(i).Value)
                Next
            End If
            If Not _xdict.IsNull Then w.Write("xdict", _xdict)
        End Sub
        Protected Friend Overridable Sub DwgInFields(r As DwgFiler)
            _erased = r.ReadBool("erased")
            _xdata.Clear()
            For i = 0 To r.ReadInt("xdata.n") - 1
                _xdata.Add(New TypedValue(r.ReadInt("xdata." & i & ".code"), r.Values("xdata." & i)))
            Next
            _xdict = r.ReadObjectId("xdict")
        End Sub

        ' a copy outside any database is gone after Dispose; for objects of a drawing Dispose only closes the wrapper
        Private _disposed As Boolean
        Public Sub Dispose() Implements IDisposable.Dispose
            If _db Is Nothing Then _disposed = True
        End Sub
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property
        Public ReadOnly Property IsTransactionResident As Boolean
            Get
                ' Any active transaction in the database makes this True, even for an object not
                ' opened through one, whereas the real property is True only for objects obtained
                ' from a transaction.
                Return _db IsNot Nothing AndAlso _db.TransactionManager.NumberOfActiveTransactions > 0
            End Get
        End Property
    End Class

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
    End Enum

    Partial Public MustInherit Class Entity
        Inherits DBObject

        Private _layer As String = "0"
        Private _color As Autodesk.AutoCAD.Colors.Color
        Private _linetype As String = "ByLayer"
        Private _lineWeight As LineWeight = LineWeight.ByLayer
        Private _visible As Boolean = True

        Public Property Layer As String
            Get
                Return _layer
            End Get
            Set(value As String)
                If Database IsNot Nothing AndAlso Not Database.LayerExists(value) Then Throw New ArgumentException("eKeyNotFound: layer " & value)
                _layer = value
            End Set
        End Property
        Public Property LayerId As ObjectId
            Get
                Dim db = If(Database, HostApplicationServices.WorkingDatabase)
                If db Is Nothing Then Return ObjectId.Null
                Return db.FindRecordId(db.LayerTableId, _layer)
            End Get
            Set(value As ObjectId)
                If value.IsNull Then Throw New ArgumentException("eNullObjectId")
                _layer = CType(value.Obj, SymbolTableRecord).Name
            End Set
        End Property
        Public Property Color As Autodesk.AutoCAD.Colors.Color
            Get
                If _color Is Nothing Then _color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 256)
                Return _color
            End Get
            Set(value As Autodesk.AutoCAD.Colors.Color)
                _color = value
            End Set
        End Property
        Public Property ColorIndex As Integer
            Get
                Return Color.ColorIndex
            End Get
            Set(value As Integer)
                Dim m = If(value = 256, Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, If(value = 0, Autodesk.AutoCAD.Colors.ColorMethod.ByBlock, Autodesk.AutoCAD.Colors.ColorMethod.ByAci))
                _color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(m, CShort(value))
            End Set
        End Property
        Public Property Linetype As String
            Get
                Return _linetype
            End Get
            Set(value As String)
                ' Any name is accepted, unlike the real setter, which throws eKeyNotFound for a
                ' linetype not in the database's linetype table.
                _linetype = value
            End Set
        End Property
        Public Property LineWeight As LineWeight
            Get
                Return _lineWeight
            End Get
            Set(value As LineWeight)
                _lineWeight = value
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
            End Set
        End Property
        Public Sub SetDatabaseDefaults()
            SetDatabaseDefaults(If(Database, HostApplicationServices.WorkingDatabase))
        End Sub
        Public Sub SetDatabaseDefaults(db As Database)
            ' Color, linetype and lineweight are reset to ByLayer whatever the database holds, and
            ' only the layer comes from the database here, while the real method takes all of them
            ' from the database's current-entity settings.
            _layer = If(db Is Nothing, "0", db.Clayer_Name)
            _color = Nothing
            _linetype = "ByLayer"
            _lineWeight = LineWeight.ByLayer
        End Sub
        Public Sub SetPropertiesFrom(entity As Entity)
            _layer = entity._layer
            _color = entity._color
            _linetype = entity._linetype
            _lineWeight = entity._lineWeight
            _visible = entity._visible
        End Sub
        ' the stand-in has no drawing view: there is nothing to redraw
        Public Sub Draw()
        End Sub

        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("layer", _layer)
            If _color IsNot Nothing Then w.Write("color", _color)
            w.Write("linetype", _linetype)
            w.Write("lineweight", CInt(_lineWeight))
            If Not _visible Then w.Write("visible", False)
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _layer = If(r.Has("layer"), r.ReadString("layer"), "0")
            _color = If(r.Has("color"), CType(r.Values("color"), Autodesk.AutoCAD.Colors.Color), Nothing)
            _linetype = If(r.Has("linetype"), r.ReadString("linetype"), "ByLayer")
            _lineWeight = If(r.Has("lineweight"), CType(r.ReadInt("lineweight"), LineWeight), LineWeight.ByLayer)
            _visible = Not r.Has("visible") OrElse r.ReadBool("visible")
        End Sub
    End Class

End Namespace
