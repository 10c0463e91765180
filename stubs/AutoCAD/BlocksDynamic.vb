' Stand-in for the CAD program's API (stubs/README.md): dynamic blocks. A block definition carries a list of
' DynamicBlockParameter (stored with the definition in the drawing file); a reference exposes them as
' DynamicBlockReferenceProperty values. Changing a value moves the linked attributes and gives the reference an
' anonymous block "*U<n>" (xdata AcDbBlockRepBTag -> the dynamic definition) showing the changed geometry.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices


    ' The definition data of one parameter (the stand-in's own type).
    ' Kind "Visibility": one property PropertyName (string) with the values States; Hidden(state) lists the
    '   definition's entities that are not shown in that state.
    ' Kind "Polar": three properties in this order: PropertyName (distance), AngleName (angle, radians) and
    '   OriginName (read-only Point3d BasePoint, block coordinates). The end point BasePoint + distance along
    '   the angle drags the attributes whose tags are in Tags (the definition places them for DefaultDistance
    '   and DefaultAngle).
    Public Class DynamicBlockParameter
        Public Kind As String = "Polar"
        Public PropertyName As String = ""
        Public AngleName As String = ""
        Public OriginName As String = "Origin"
        Public BasePoint As Point3d
        Public DefaultDistance As Double
        Public DefaultAngle As Double
        Public Tags As New List(Of String)
        Public States As New List(Of String)
        Public DefaultState As String = ""
        Public Hidden As New Dictionary(Of String, List(Of ObjectId))(StringComparer.OrdinalIgnoreCase)

        Public Function EndPoint(dist As Double, ang As Double) As Point3d
            Return New Point3d(BasePoint.X + dist * Math.Cos(ang), BasePoint.Y + dist * Math.Sin(ang), BasePoint.Z)
        End Function
    End Class

    Partial Public Class BlockTableRecord
        Public ReadOnly DynamicParameters As New List(Of DynamicBlockParameter)

        Private Sub DynOutFields(w As DwgFiler)
            If DynamicParameters.Count = 0 Then Return
            w.Write("dyn.n", DynamicParameters.Count)
            For i = 0 To DynamicParameters.Count - 1
                Dim p = DynamicParameters(i)
                Dim k = "dyn." & i & "."
                w.Write(k & "kind", p.Kind)
                w.Write(k & "name", p.PropertyName)
                If p.Kind = "Polar" Then
                    w.Write(k & "angle", p.AngleName)
                    w.Write(k & "origin", p.OriginName)
                    w.Write(k & "base", p.BasePoint)
                    w.Write(k & "dist", p.DefaultDistance)
                    w.Write(k & "ang", p.DefaultAngle)
                    w.Write(k & "tags", String.Join(",", p.Tags))
                Else
                    w.Write(k & "states", String.Join(",", p.States))
                    w.Write(k & "default", p.DefaultState)
                    For Each st In p.States
                        If Not p.Hidden.ContainsKey(st) Then Continue For
                        Dim l = p.Hidden(st)
                        w.Write(k & "hidden." & st & ".n", l.Count)
                        For j = 0 To l.Count - 1
                            w.Write(k & "hidden." & st & "." & j, l(j))
                        Next
                    Next
                End If
            Next
        End Sub
        Private Sub DynInFields(r As DwgFiler)
            DynamicParameters.Clear()
            For i = 0 To r.ReadInt("dyn.n") - 1
                Dim k = "dyn." & i & "."
                Dim p As New DynamicBlockParameter With {.Kind = r.ReadString(k & "kind"), .PropertyName = r.ReadString(k & "name")}
                If p.Kind = "Polar" Then
                    p.AngleName = r.ReadString(k & "angle")
                    p.OriginName = r.ReadString(k & "origin")
                    p.BasePoint = r.ReadPoint3d(k & "base")
                    p.DefaultDistance = r.ReadDouble(k & "dist")
                    p.DefaultAngle = r.ReadDouble(k & "ang")
                    p.Tags = SplitList(r.ReadString(k & "tags")).Select(Function(t) t.ToUpperInvariant()).ToList()
                Else
                    p.States = SplitList(r.ReadString(k & "states"))
                    p.DefaultState = r.ReadString(k & "default")
                    If p.DefaultState = "" AndAlso p.States.Count > 0 Then p.DefaultState = p.States(0)
                    For Each st In p.States
                        Dim l As New List(Of ObjectId)
                        For j = 0 To r.ReadInt(k & "hidden." & st & ".n") - 1
                            Dim id = r.ReadObjectId(k & "hidden." & st & "." & j)
                            If Not id.IsNull Then l.Add(id)
                        Next
                        If l.Count > 0 Then p.Hidden(st) = l
                    Next
                End If
                DynamicParameters.Add(p)
            Next
        End Sub
        Private Shared Function SplitList(s As String) As List(Of String)
            Return s.Split(","c).Select(Function(x) x.Trim()).Where(Function(x) x <> "").ToList()
        End Function
    End Class

    Partial Public Class BlockReference
        ' values of the dynamic properties that differ from the definition's defaults (by property name)
        Friend ReadOnly DynValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Dim b = TryCast(BlockTableRecord.Obj, BlockTableRecord)
                If b IsNot Nothing AndAlso b.IsAnonymous Then
                    Dim m = b.DynamicMasterId
                    If Not m.IsNull Then Return m
                End If
                Return BlockTableRecord
            End Get
        End Property
        Friend ReadOnly Property DynamicMaster As BlockTableRecord
            Get
                Return TryCast(DynamicBlockTableRecord.Obj, BlockTableRecord)
            End Get
        End Property
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Dim m = DynamicMaster
                Return m IsNot Nothing AndAlso m.IsDynamicBlock
            End Get
        End Property
        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                Dim c As New DynamicBlockReferencePropertyCollection()
                Dim m = DynamicMaster
                If m Is Nothing Then Return c
                For Each p In m.DynamicParameters
                    If p.Kind = "Polar" Then
                        c.Items.Add(New DynamicBlockReferenceProperty(Me, p, 0))
                        c.Items.Add(New DynamicBlockReferenceProperty(Me, p, 1))
                        c.Items.Add(New DynamicBlockReferenceProperty(Me, p, 2))
                    Else
                        c.Items.Add(New DynamicBlockReferenceProperty(Me, p, 3))
                    End If
                Next
                Return c
            End Get
        End Property

        Friend Function GetDyn(name As String, def As Object) As Object
            Dim v As Object = Nothing
            Return If(DynValues.TryGetValue(name, v), v, def)
        End Function

        ' a property changed: move the dragged attributes and show the changed geometry in the anonymous block
        Friend Sub ApplyDynamic(p As DynamicBlockParameter, oldEnd As Point3d)
            If p.Kind = "Polar" Then
                Dim newEnd = p.EndPoint(CDbl(GetDyn(p.PropertyName, p.DefaultDistance)), CDbl(GetDyn(p.AngleName, p.DefaultAngle)))
                Dim dv = oldEnd.GetVectorTo(newEnd).TransformBy(BlockTransform)
                If Not dv.IsZeroLength() Then
                    Dim m = Matrix3d.Displacement(dv)
                    For Each oid In AttIds
                        Dim a = TryCast(oid.Obj, AttributeReference)
                        If a IsNot Nothing AndAlso Not a.IsErased AndAlso p.Tags.Contains(a.Tag.ToUpperInvariant()) Then
                            a.NoteModify()
                            a.TransformBy(m)
                        End If
                    Next
                End If
            End If
            RebuildAnonymous()
        End Sub

        Private Sub RebuildAnonymous()
            Dim db = Database
            Dim master = DynamicMaster
            If db Is Nothing OrElse master Is Nothing Then Return
            Dim anon = TryCast(BlockTableRecord.Obj, BlockTableRecord)
            If anon Is master Then
                Dim bt = CType(db.BlockTableId.Obj, BlockTable)
                Dim ra = CType(db.RegAppTableId.Obj, RegAppTable)
                If Not ra.Has(RepTagApp) Then ra.Add(New RegAppTableRecord With {.Name = RepTagApp})
                anon = New BlockTableRecord With {.Name = master.NextAnonymousName(db)}
                bt.Add(anon)
                anon.Origin = master.Origin
                anon.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, RepTagApp),
                                              New TypedValue(DxfCode.ExtendedDataInteger16, CShort(1)),
                                              New TypedValue(DxfCode.ExtendedDataHandle, master.Handle.Value.ToString("X")))
                BlockTableRecord = anon.ObjectId
            Else
                anon.NoteModify()
                For Each oid In anon.Entities
                    If Not oid.IsErased Then oid.Obj.Erase(True)
                Next
                anon.Entities.Clear()
            End If
            Dim hidden As New List(Of ObjectId)
            Dim shifts As New Dictionary(Of String, Vector3d)
            For Each p In master.DynamicParameters
                If p.Kind = "Polar" Then
                    Dim e0 = p.EndPoint(p.DefaultDistance, p.DefaultAngle)
                    Dim e1 = p.EndPoint(CDbl(GetDyn(p.PropertyName, p.DefaultDistance)), CDbl(GetDyn(p.AngleName, p.DefaultAngle)))
                    For Each t In p.Tags
                        shifts(t) = e0.GetVectorTo(e1)
                    Next
                Else
                    Dim st = CStr(GetDyn(p.PropertyName, p.DefaultState))
                    If p.Hidden.ContainsKey(st) Then hidden.AddRange(p.Hidden(st))
                End If
            Next
            For Each oid In master.Entities
                If oid.IsErased Then Continue For
                Dim c = CType(CType(oid.Obj, Entity).Clone(), Entity)
                Dim ad = TryCast(c, AttributeDefinition)
                If ad IsNot Nothing AndAlso shifts.ContainsKey(ad.Tag) Then ad.TransformBy(Matrix3d.Displacement(shifts(ad.Tag)))
                If hidden.Contains(oid) Then c.Visible = False
                anon.AppendEntity(c)
            Next
        End Sub

        Private Sub DynOutFields(w As DwgFiler)
            If DynValues.Count = 0 Then Return
            w.Write("dyn.n", DynValues.Count)
            Dim i = 0
            For Each kv In DynValues
                w.Write("dyn." & i & ".name", kv.Key)
                w.Write("dyn." & i, kv.Value)
                i += 1
            Next
        End Sub
        Private Sub DynInFields(r As DwgFiler)
            DynValues.Clear()
            For i = 0 To r.ReadInt("dyn.n") - 1
                DynValues(r.ReadString("dyn." & i & ".name")) = r.Values("dyn." & i)
            Next
        End Sub
    End Class

    Partial Public Class DynamicBlockReferencePropertyCollection
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of DynamicBlockReferenceProperty)
        Friend Sub New()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As DynamicBlockReferenceProperty
            Get
                Return Items(index)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Partial Public Class DynamicBlockReferenceProperty
        Private ReadOnly _ref As BlockReference
        Private ReadOnly _p As DynamicBlockParameter
        Private ReadOnly _part As Integer   ' 0 distance, 1 angle, 2 origin, 3 visibility

        Friend Sub New(ref As BlockReference, p As DynamicBlockParameter, part As Integer)
            _ref = ref : _p = p : _part = part
        End Sub
        ''' <summary>
        ''' The real DynamicBlockReferenceProperty also has members such as Description,
        ''' PropertyTypeCode, UnitsType and GetAllowedValues. This stub offers only the name, the
        ''' read-only flag and the value, so caller code that uses the other members will not
        ''' compile against it.
        ''' </summary>
        Public ReadOnly Property PropertyName As String
            Get
                Select Case _part
                    Case 1 : Return _p.AngleName
                    Case 2 : Return _p.OriginName
                    Case Else : Return _p.PropertyName
                End Select
            End Get
        End Property
        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return _part = 2
            End Get
        End Property
        Public Property Value As Object
            Get
                Select Case _part
                    Case 0 : Return CDbl(_ref.GetDyn(_p.PropertyName, _p.DefaultDistance))
                    Case 1 : Return CDbl(_ref.GetDyn(_p.AngleName, _p.DefaultAngle))
                    Case 2 : Return _p.BasePoint
                    Case Else : Return CStr(_ref.GetDyn(_p.PropertyName, _p.DefaultState))
                End Select
            End Get
            Set(value As Object)
                ' Real AutoCAD reports a read-only property or an unknown visibility state as an
                ' Autodesk.AutoCAD.Runtime.Exception carrying an ErrorStatus. This stub throws
                ' InvalidOperationException here and ArgumentException below instead, with the
                ' status name only in the message text, so a handler that catches
                ' Runtime.Exception will not catch them.
                If _part = 2 Then Throw New InvalidOperationException("eNotApplicable: property '" & PropertyName & "' is read-only")
                If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
                Dim v As Object
                If _part = 3 Then
                    Dim s = value.ToString()
                    Dim st = _p.States.FirstOrDefault(Function(x) String.Equals(x, s, StringComparison.OrdinalIgnoreCase))
                    If st Is Nothing Then Throw New ArgumentException("eInvalidInput: '" & s & "' is not a state of " & PropertyName)
                    v = st
                Else
                    v = Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture)
                End If
                Dim oldEnd = Point3d.Origin
                If _p.Kind = "Polar" Then oldEnd = _p.EndPoint(CDbl(_ref.GetDyn(_p.PropertyName, _p.DefaultDistance)), CDbl(_ref.GetDyn(_p.AngleName, _p.DefaultAngle)))
                _ref.NoteModify()
                _ref.DynValues(PropertyName) = v
                _ref.ApplyDynamic(_p, oldEnd)
            End Set
        End Property
    End Class

End Namespace
