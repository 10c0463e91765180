' Stand-in for the CAD program's API (stubs/README.md): symbol tables and their records (blocks, layers, linetypes,
' text styles, registered applications, views).
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        ''' <summary>
        ''' Imitates the CAD program's symbol tables and their records, keeping each table's record
        ''' ids in this list in the order they were added.
        ''' </summary>
        Friend ReadOnly Records As New List(Of ObjectId)

        Friend Function Find(name As String) As ObjectId
            Dim erased As ObjectId = ObjectId.Null
            For Each oid In Records
                If String.Equals(CType(oid.Obj, SymbolTableRecord).Name, name, StringComparison.OrdinalIgnoreCase) Then
                    If Not oid.IsErased Then Return oid
                    erased = oid
                End If
            Next
            Return erased
        End Function
        Public Function Has(name As String) As Boolean
            Dim id = Find(name)
            Return Not id.IsNull AndAlso Not id.IsErased
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id = Find(name)
                If id.IsNull Then Throw New ArgumentException("eKeyNotFound: " & name)
                Return id
            End Get
        End Property
        Public Function Add(record As SymbolTableRecord) As ObjectId
            If record Is Nothing Then Throw New ArgumentNullException(NameOf(record))
            If Database Is Nothing Then Throw New InvalidOperationException("eNotInDatabase")
            Dim nm = record.Name
            If String.IsNullOrEmpty(nm) Then
                If TypeOf record Is BlockTableRecord Then
                    nm = CType(record, BlockTableRecord).NextAnonymousName(Database) : record.Name = nm
                Else
                    Throw New ArgumentException("eInvalidInput: empty name")
                End If
            End If
            If Has(nm) Then Throw New ArgumentException("eDuplicateRecordName: " & nm)
            NoteModify()
            Database.AddObject(record, ObjectId)
            Records.Add(record.ObjectId)
            Return record.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Records.Where(Function(i) Not i.IsErased).ToList().GetEnumerator()
        End Function
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("rec.n", Records.Count)
            For i = 0 To Records.Count - 1
                w.Write("rec." & i, Records(i))
            Next
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            Records.Clear()
            For i = 0 To r.ReadInt("rec.n") - 1
                Dim id = r.ReadObjectId("rec." & i)
                If Not id.IsNull AndAlso id.Database IsNot Nothing Then Records.Add(id)
            Next
        End Sub
    End Class

    Partial Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Private _name As String = ""
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If value Is Nothing OrElse value.IndexOfAny("<>/\"":;?,|=`".ToCharArray()) >= 0 Then Throw New ArgumentException("eInvalidInput: symbol name '" & value & "'")
                If value.StartsWith("*") AndAlso Not TypeOf Me Is BlockTableRecord Then Throw New ArgumentException("eInvalidInput: symbol name '" & value & "'")
                NoteModify()
                _name = value
            End Set
        End Property
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("name", _name)
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _name = r.ReadString("name")
        End Sub
    End Class

    Partial Public Class BlockTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class
    Partial Public Class LayerTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class
    Partial Public Class LinetypeTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class
    Partial Public Class TextStyleTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class
    Partial Public Class RegAppTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class

    Partial Public Class RegAppTableRecord
        Inherits SymbolTableRecord
    End Class

    Partial Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
    End Class

    Partial Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
    End Class

    ' a view: the editor hands out its current view as a record that is not in the database
    Partial Public Class ViewTableRecord
        Inherits SymbolTableRecord
        ''' <summary>
        ''' The real ViewTableRecord also carries Height, Width, ViewDirection, Target and more;
        ''' only CenterPoint exists in this stub.
        ''' </summary>
        Public Property CenterPoint As Point2d
    End Class

    Partial Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Private _color As Autodesk.AutoCAD.Colors.Color
        ''' <summary>
        ''' These auto-properties and the Color setter accept any value without NoteModify. The real
        ''' record's setters require it to be open for write and throw otherwise.
        ''' </summary>
        Public Property LineWeight As LineWeight = LineWeight.ByLineWeightDefault
        Public Property IsPlottable As Boolean = True
        Public Property IsFrozen As Boolean
        Public Property IsOff As Boolean
        Public Property IsLocked As Boolean
        Public Property Transparency As Autodesk.AutoCAD.Colors.Transparency
        Public Property Color As Autodesk.AutoCAD.Colors.Color
            Get
                If _color Is Nothing Then _color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, 7)
                Return _color
            End Get
            Set(value As Autodesk.AutoCAD.Colors.Color)
                _color = value
            End Set
        End Property
        Public Sub CopyFrom(other As LayerTableRecord)
            CopyFieldsFrom(other)
        End Sub
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            If _color IsNot Nothing Then w.Write("color", _color)
            w.Write("lineweight", CInt(LineWeight))
            w.Write("plottable", IsPlottable)
            w.Write("frozen", IsFrozen)
            w.Write("off", IsOff)
            w.Write("locked", IsLocked)
            If Transparency.IsByAlpha Then w.Write("transparency", CInt(Transparency.Alpha))
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _color = If(r.Has("color"), CType(r.Values("color"), Autodesk.AutoCAD.Colors.Color), Nothing)
            LineWeight = If(r.Has("lineweight"), CType(r.ReadInt("lineweight"), LineWeight), LineWeight.ByLineWeightDefault)
            IsPlottable = Not r.Has("plottable") OrElse r.ReadBool("plottable")
            IsFrozen = r.ReadBool("frozen")
            IsOff = r.ReadBool("off")
            IsLocked = r.ReadBool("locked")
            Transparency = If(r.Has("transparency"), New Autodesk.AutoCAD.Colors.Transparency(CByte(r.ReadInt("transparency"))), New Autodesk.AutoCAD.Colors.Transparency())
        End Sub
    End Class

End Namespace
