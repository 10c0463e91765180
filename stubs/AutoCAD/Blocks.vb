' Stand-in for the CAD program's API (stubs/README.md): BlockTableRecord, BlockReference and its AttributeCollection,
' DBText, AttributeDefinition, AttributeReference (data and drawing-file fields; their geometry is in EntityGeometry.vb).
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable

        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"

        Friend ReadOnly Entities As New List(Of ObjectId)
        Private _origin As Point3d

        Public Sub New()
        End Sub

        Public Property Origin As Point3d
            Get
                Return _origin
            End Get
            Set(value As Point3d)
                NoteModify()
                _origin = value
            End Set
        End Property

        Public Function AppendEntity(entity As Entity) As ObjectId
            If entity Is Nothing Then Throw New ArgumentNullException(NameOf(entity))
            If Database Is Nothing Then Throw New InvalidOperationException("eNotInDatabase")
            If entity.Database IsNot Nothing Then Throw New InvalidOperationException("eAlreadyInDb")
            NoteModify()
            Database.AddObject(entity, ObjectId)
            Entities.Add(entity.ObjectId)
            Return entity.ObjectId
        End Function


        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entities.Where(Function(i) Not i.IsErased).ToList().GetEnumerator()
        End Function

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name.StartsWith("*Model_Space", StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return DynamicParameters.Count > 0
            End Get
        End Property

        Friend Function NextAnonymousName(db As Database) As String
            Dim n = 1
            Dim bt = CType(db.BlockTableId.Obj, BlockTable)
            While bt.Find("*U" & n).IsValid
                n += 1
            End While
            Return "*U" & n
        End Function

        ''' <summary>
        ''' This stub ignores both arguments and returns only references that point straight at this
        ''' record, whereas in AutoCAD a directOnly of False also returns references nested inside
        ''' other blocks that use this one.
        ''' </summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim res As New ObjectIdCollection()
            If Database Is Nothing Then Return res
            For Each o In Database.Objects.Values.ToList()
                Dim br = TryCast(o, BlockReference)
                If br Is Nothing OrElse br.IsErased OrElse br.BlockTableRecord <> ObjectId Then Continue For
                ' only references that sit in a block (not temporary copies)
                If br.OwnerId.IsNull OrElse br.OwnerId.IsErased Then Continue For
                res.Add(br.ObjectId)
            Next
            Return res
        End Function


        ' the dynamic block this anonymous block represents (from its AcDbBlockRepBTag xdata), or Null
        Friend ReadOnly Property DynamicMasterId As ObjectId
            Get
                Dim rb = GetXDataForApplication(BlockReference.RepTagApp)
                If rb Is Nothing OrElse Database Is Nothing Then Return ObjectId.Null
                For Each tv In rb.AsArray()
                    If tv.TypeCode = CShort(DxfCode.ExtendedDataHandle) Then
                        Dim id As ObjectId
                        If Database.TryGetObjectId(New Handle(Convert.ToInt64(CStr(tv.Value), 16)), id) Then Return id
                    End If
                Next
                Return ObjectId.Null
            End Get
        End Property

        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("origin", _origin)
            w.Write("ent.n", Entities.Count)
            For i = 0 To Entities.Count - 1
                w.Write("ent." & i, Entities(i))
            Next
            DynOutFields(w)
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _origin = r.ReadPoint3d("origin")
            Entities.Clear()
            For i = 0 To r.ReadInt("ent.n") - 1
                Dim id = r.ReadObjectId("ent." & i)
                If Not id.IsNull AndAlso id.Database IsNot Nothing Then Entities.Add(id)
            Next
            DynInFields(r)
        End Sub
    End Class

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        ''' <summary>
        ''' This stub leaves out TextMid, which AutoCAD's enum has as value 4 between TextAlign and
        ''' TextFit, so a stored mode of 4 casts to an unnamed value here.
        ''' </summary>
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum


    Partial Public Class DBText
        Inherits Entity

        Private _text As String = ""
        Private _pos As Point3d
        Private _align As Point3d
        Private _height As Double = 0.2
        Private _rot As Double
        Private _h As TextHorizontalMode = TextHorizontalMode.TextLeft
        Private _v As TextVerticalMode = TextVerticalMode.TextBase

        Public Sub New()
        End Sub

        Public Property TextString As String
            Get
                Return _text
            End Get
            Set(value As String)
                NoteModify()
                _text = If(value, "")
            End Set
        End Property
        Public Property Position As Point3d
            Get
                Return _pos
            End Get
            Set(value As Point3d)
                NoteModify()
                _pos = value
            End Set
        End Property
        ' the point that places justified text; left/baseline text keeps it at Position
        Public Property AlignmentPoint As Point3d
            Get
                Return If(IsLeftBase, _pos, _align)
            End Get
            Set(value As Point3d)
                NoteModify()
                _align = value
            End Set
        End Property
        Private ReadOnly Property IsLeftBase As Boolean
            Get
                Return _h = TextHorizontalMode.TextLeft AndAlso _v = TextVerticalMode.TextBase
            End Get
        End Property
        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                If value <= 0 Then Throw New ArgumentException("eInvalidInput: text height")
                NoteModify()
                _height = value
            End Set
        End Property
        Public Property Rotation As Double
            Get
                Return _rot
            End Get
            Set(value As Double)
                NoteModify()
                _rot = value
            End Set
        End Property
        Public Property HorizontalMode As TextHorizontalMode
            Get
                Return _h
            End Get
            Set(value As TextHorizontalMode)
                NoteModify()
                If IsLeftBase Then _align = _pos
                _h = value
            End Set
        End Property
        Public Property VerticalMode As TextVerticalMode
            Get
                Return _v
            End Get
            Set(value As TextVerticalMode)
                NoteModify()
                If IsLeftBase Then _align = _pos
                _v = value
            End Set
        End Property

        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("text", _text)
            w.Write("position", _pos)
            w.Write("alignment", _align)
            w.Write("height", _height)
            w.Write("rotation", _rot)
            w.Write("hmode", CInt(_h))
            w.Write("vmode", CInt(_v))
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _text = r.ReadString("text")
            _pos = r.ReadPoint3d("position")
            _align = r.ReadPoint3d("alignment")
            _height = If(r.Has("height"), r.ReadDouble("height"), 0.2)
            _rot = r.ReadDouble("rotation")
            _h = CType(r.ReadInt("hmode"), TextHorizontalMode)
            _v = CType(r.ReadInt("vmode"), TextVerticalMode)
        End Sub
    End Class

    Partial Public MustInherit Class Dimension
        Inherits Entity
        Private _textPos As Point3d
        Public Property TextPosition As Point3d
            Get
                Return _textPos
            End Get
            Set(value As Point3d)
                NoteModify()
                _textPos = value
            End Set
        End Property
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("textposition", _textPos)
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _textPos = r.ReadPoint3d("textposition")
        End Sub
    End Class

    Partial Public Class AttributeDefinition
        Inherits DBText
        Private _tag As String = ""
        Public Property Invisible As Boolean
        Public Property Constant As Boolean

        Public Sub New()
        End Sub
        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) OrElse value.Contains(" ") Then Throw New ArgumentException("eInvalidInput: attribute tag '" & value & "'")
                NoteModify()
                _tag = value.ToUpperInvariant()
            End Set
        End Property
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("tag", _tag)
            w.Write("invisible", Invisible)
            w.Write("constant", Constant)
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _tag = r.ReadString("tag")
            Invisible = r.ReadBool("invisible")
            Constant = r.ReadBool("constant")
        End Sub
    End Class

    Partial Public Class AttributeReference
        Inherits DBText
        Private _tag As String = ""
        Public Property Invisible As Boolean
        Friend IsConstant As Boolean

        Public Sub New()
        End Sub
        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                NoteModify()
                _tag = If(value, "").ToUpperInvariant()
            End Set
        End Property
        ' takes over the definition's text, tag and flags and places it with the block's transform
        Public Sub SetAttributeFromBlock(attDef As AttributeDefinition, blockTransform As Matrix3d)
            CopyFieldsFrom(attDef)
            _tag = attDef.Tag
            Invisible = attDef.Invisible
            IsConstant = attDef.Constant
            TransformBy(blockTransform)
        End Sub
        Public Sub SetAttributeFromBlock(blockTransform As Matrix3d)
            TransformBy(blockTransform)
        End Sub
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("tag", _tag)
            w.Write("invisible", Invisible)
            w.Write("constant", IsConstant)
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _tag = r.ReadString("tag")
            Invisible = r.ReadBool("invisible")
            IsConstant = r.ReadBool("constant")
        End Sub
    End Class

    Partial Public Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly _owner As BlockReference
        Friend Sub New(owner As BlockReference)
            _owner = owner
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _owner.AttIds.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return _owner.AttIds(index)
            End Get
        End Property
        Public Function AppendAttribute(att As AttributeReference) As ObjectId
            If _owner.Database Is Nothing Then Throw New InvalidOperationException("eNotInDatabase: append the block reference first")
            If att.Database IsNot Nothing Then Throw New InvalidOperationException("eAlreadyInDb")
            _owner.NoteModify()
            _owner.Database.AddObject(att, _owner.ObjectId)
            _owner.AttIds.Add(att.ObjectId)
            Return att.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _owner.AttIds.ToList().GetEnumerator()
        End Function
    End Class

    Partial Public Class BlockReference
        Inherits Entity

        Friend Const RepTagApp As String = "AcDbBlockRepBTag"
        Private _pos As Point3d
        Private _rot As Double
        Private _scale As New Scale3d(1, 1, 1)
        Private _normal As Vector3d = Vector3d.ZAxis
        Private _btr As ObjectId
        Friend ReadOnly AttIds As New List(Of ObjectId)

        Friend Sub New()
        End Sub
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            _pos = position
            _btr = blockTableRecord
        End Sub

        Public Property Position As Point3d
            Get
                Return _pos
            End Get
            Set(value As Point3d)
                NoteModify()
                _pos = value
            End Set
        End Property
        Public Property Rotation As Double
            Get
                Return _rot
            End Get
            Set(value As Double)
                NoteModify()
                _rot = value
            End Set
        End Property
        Public Property ScaleFactors As Scale3d
            Get
                Return _scale
            End Get
            Set(value As Scale3d)
                NoteModify()
                _scale = value
            End Set
        End Property
        Public Property BlockTableRecord As ObjectId
            Get
                Return _btr
            End Get
            Set(value As ObjectId)
                NoteModify()
                _btr = value
            End Set
        End Property
        Public ReadOnly Property Name As String
            Get
                Dim b = TryCast(_btr.Obj, BlockTableRecord)
                Return If(b Is Nothing, "", b.Name)
            End Get
        End Property
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ' the copy refers to the same block; attributes stay with the original
        Public Overrides Function Clone() As Object
            Dim c = CType(MyBase.Clone(), BlockReference)
            c.AttIds.Clear()
            Return c
        End Function

        Public Overrides Sub [Erase](eraseIt As Boolean)
            MyBase.Erase(eraseIt)
            For Each oid In AttIds
                If oid.Obj IsNot Nothing AndAlso oid.Database IsNot Nothing Then oid.Obj.Erase(eraseIt)
            Next
        End Sub

        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("block", _btr)
            w.Write("position", _pos)
            w.Write("rotation", _rot)
            w.Write("scale", New Point3d(_scale.X, _scale.Y, _scale.Z))
            w.Write("normal", _normal)
            w.Write("att.n", AttIds.Count)
            For i = 0 To AttIds.Count - 1
                w.Write("att." & i, AttIds(i))
            Next
            DynOutFields(w)
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _btr = r.ReadObjectId("block")
            _pos = r.ReadPoint3d("position")
            _rot = r.ReadDouble("rotation")
            Dim s = If(r.Has("scale"), r.ReadPoint3d("scale"), New Point3d(1, 1, 1))
            _scale = New Scale3d(s.X, s.Y, s.Z)
            _normal = r.ReadVector3d("normal")
            AttIds.Clear()
            For i = 0 To r.ReadInt("att.n") - 1
                Dim id = r.ReadObjectId("att." & i)
                If Not id.IsNull AndAlso id.Database IsNot Nothing Then AttIds.Add(id)
            Next
            DynInFields(r)
        End Sub
    End Class

End Namespace
