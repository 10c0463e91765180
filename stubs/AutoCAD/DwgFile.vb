' Stand-in for the CAD program's API (stubs/README.md): the drawing file reader and writer.
'
' Drawing file format (plain text, UTF-8, one object per block of lines; read by Database.ReadDwgFile, written by
' Database.SaveAs):
'   line 1            ACADSTUB-DRAWING 1
'   OBJECT <Class> <handle-hex> owner=<handle-hex>      starts an object; <Class> is the class name in
'                                                       Autodesk.AutoCAD.DatabaseServices (Line, BlockReference ...),
'                                                       owner=0 for the root objects (tables, named objects dictionary)
'   <key>=<type>:<value>                                the fields the class writes in DwgOutFields
'   END                                                 ends the object
' Types: d: double (invariant culture), i: integer, l: long, h: short, b: True/False, s: string (\n, \r, \\ escaped),
'   p3: x,y,z  p2: x,y  v3: x,y,z  id: handle-hex of another object (0 = none)  c: colour (BYLAYER, BYBLOCK, index or r,g,b)
'   n: (nothing).  Lines that are empty or start with # are ignored.
' Lists are written as <key>.n=i:<count> and <key>.0 ... <key>.<count-1>.
' Common keys: DBObject: erased, xdata.n/xdata.<i>.code/xdata.<i>, xdict. Entity: layer, color, linetype, lineweight,
'   visible. Tables: rec.n/rec.<i> (records), record: name. BlockTableRecord: origin, ent.n/ent.<i>, dynamic
'   parameters dyn.n, dyn.<i>.kind (Polar|Visibility), dyn.<i>.name, and for Polar dyn.<i>.angle, dyn.<i>.origin (property
'   names), dyn.<i>.base (p3), dyn.<i>.dist, dyn.<i>.ang (defaults), dyn.<i>.tags (attribute tags moved, comma list);
'   for Visibility dyn.<i>.states (comma list), dyn.<i>.default, dyn.<i>.hidden.<state>.n/.<j> (ids hidden in that state).
'   BlockReference: block (id), position, rotation, scale (p3), normal, att.n/att.<i>, dyn.n/dyn.<i>.name/dyn.<i> (values).
'   DBText/AttributeDefinition/AttributeReference: text, position, alignment, height, rotation, hmode, vmode,
'   tag, invisible, constant. DBDictionary: entry.n/entry.<i>.key/entry.<i>.
'   Xrecord: data.n/data.<i>.code/data.<i>. Curves and other entities: see their DwgOutFields.
' A file read as a block (Database.Insert) gives its *Model_Space, including its dynamic parameters, to the new block.
' Erased objects are not written. The first root BlockTable, LayerTable, ... and DBDictionary are the drawing's tables.
Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend NotInheritable Class DwgFile
        Private Const Header As String = "ACADSTUB-DRAWING 1"
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Friend Shared Function Write(db As Database) As List(Of String)
            Dim res As New List(Of String) From {Header}
            For Each o In db.Objects.Values.OrderBy(Function(x) x.Handle.Value)
                If o.IsErased Then Continue For
                Dim f As New DwgFiler With {.Database = db}
                o.DwgOutFields(f)
                res.Add("OBJECT " & o.GetType().Name & " " & o.Handle.ToString() & " owner=" & If(o.OwnerId.IsNull, "0", o.OwnerId.Handle.ToString()))
                For Each kv In f.Values
                    res.Add(kv.Key & "=" & Encode(kv.Value))
                Next
                res.Add("END")
            Next
            Return res
        End Function

        Private Shared Function D(x As Double) As String
            Return x.ToString("R", Inv)
        End Function

        Private Shared Function Encode(v As Object) As String
            If v Is Nothing Then Return "n:"
            If TypeOf v Is Double OrElse TypeOf v Is Single Then Return "d:" & D(CDbl(v))
            If TypeOf v Is Integer Then Return "i:" & CInt(v).ToString(Inv)
            If TypeOf v Is Long Then Return "l:" & CLng(v).ToString(Inv)
            If TypeOf v Is Short OrElse TypeOf v Is Byte Then Return "h:" & CShort(v).ToString(Inv)
            If TypeOf v Is Boolean Then Return "b:" & If(CBool(v), "True", "False")
            If TypeOf v Is String Then Return "s:" & CStr(v).Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n")
            If TypeOf v Is Point3d Then Dim p = CType(v, Point3d) : Return "p3:" & D(p.X) & "," & D(p.Y) & "," & D(p.Z)
            If TypeOf v Is Point2d Then Dim p = CType(v, Point2d) : Return "p2:" & D(p.X) & "," & D(p.Y)
            If TypeOf v Is Vector3d Then Dim p = CType(v, Vector3d) : Return "v3:" & D(p.X) & "," & D(p.Y) & "," & D(p.Z)
            If TypeOf v Is ObjectId Then
                Dim id = CType(v, ObjectId)
                Return "id:" & If(id.IsNull OrElse id.IsErased, "0", id.Handle.ToString())
            End If
            If TypeOf v Is Autodesk.AutoCAD.Colors.Color Then Return "c:" & v.ToString()
            Throw New InvalidOperationException("DwgFile: cannot write a value of type " & v.GetType().Name)
        End Function

        Private Class Rec
            Public Obj As DBObject
            Public Owner As Long
            Public Fields As New List(Of KeyValuePair(Of String, String))
        End Class

        Friend Shared Sub Read(db As Database, lines As String())
            If lines.Length = 0 OrElse lines(0).Trim() <> Header Then Throw New IO.InvalidDataException("not a drawing file of the stand-in (first line must be '" & Header & "')")
            Dim recs As New List(Of Rec)
            Dim cur As Rec = Nothing
            Dim asm = GetType(DwgFile).Assembly
            For n = 1 To lines.Length - 1
                Dim line = lines(n).TrimEnd(ChrW(13))
                If line.Trim() = "" OrElse line.TrimStart().StartsWith("#") Then Continue For
                If line.StartsWith("OBJECT ") Then
                    Dim parts = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If parts.Length < 3 Then Throw New IO.InvalidDataException("line " & (n + 1) & ": OBJECT <Class> <handle> owner=<handle>")
                    Dim t = asm.GetType("Autodesk.AutoCAD.DatabaseServices." & parts(1), False, True)
                    If t Is Nothing OrElse Not GetType(DBObject).IsAssignableFrom(t) OrElse t.IsAbstract Then Throw New IO.InvalidDataException("line " & (n + 1) & ": unknown class " & parts(1))
                    cur = New Rec With {.Obj = CType(Activator.CreateInstance(t, True), DBObject)}
                    If parts.Length > 3 AndAlso parts(3).StartsWith("owner=") Then cur.Owner = Convert.ToInt64(parts(3).Substring(6), 16)
                    db.AddObject(cur.Obj, ObjectId.Null, Convert.ToInt64(parts(2), 16))
                    recs.Add(cur)
                ElseIf line.Trim() = "END" Then
                    cur = Nothing
                Else
                    Dim eq = line.IndexOf("="c)
                    If cur Is Nothing OrElse eq <= 0 Then Throw New IO.InvalidDataException("line " & (n + 1) & ": key=value outside an object")
                    cur.Fields.Add(New KeyValuePair(Of String, String)(line.Substring(0, eq).Trim(), line.Substring(eq + 1)))
                End If
            Next
            For Each r In recs
                Dim ownerObj As DBObject = Nothing
                If r.Owner <> 0 AndAlso db.Objects.TryGetValue(r.Owner, ownerObj) Then r.Obj.SetOwner(ownerObj.ObjectId)
            Next
            For Each r In recs
                Dim f As New DwgFiler With {.Database = db}
                For Each kv In r.Fields
                    f.Values(kv.Key) = Decode(db, kv.Value)
                Next
                r.Obj.DwgInFields(f)
            Next
            db.FindRoots()
        End Sub

        Private Shared Function Nums(s As String) As Double()
            Return s.Split(","c).Select(Function(x) Double.Parse(x.Trim(), Inv)).ToArray()
        End Function

        Private Shared Function Decode(db As Database, s As String) As Object
            Dim c = s.IndexOf(":"c)
            If c < 0 Then Throw New IO.InvalidDataException("value without type: " & s)
            Dim t = s.Substring(0, c).Trim()
            Dim v = s.Substring(c + 1)
            Select Case t
                Case "n" : Return Nothing
                Case "d" : Return Double.Parse(v.Trim(), Inv)
                Case "i" : Return Integer.Parse(v.Trim(), Inv)
                Case "l" : Return Long.Parse(v.Trim(), Inv)
                Case "h" : Return Short.Parse(v.Trim(), Inv)
                Case "b" : Return Boolean.Parse(v.Trim())
                Case "s"
                    Dim sb As New Text.StringBuilder()
                    Dim i = 0
                    While i < v.Length
                        If v(i) = "\"c AndAlso i + 1 < v.Length Then
                            i += 1
                            sb.Append(If(v(i) = "n"c, vbLf, If(v(i) = "r"c, vbCr, v(i).ToString())))
                        Else
                            sb.Append(v(i))
                        End If
                        i += 1
                    End While
                    Return sb.ToString()
                Case "p3" : Dim a = Nums(v) : Return New Point3d(a(0), a(1), If(a.Length > 2, a(2), 0))
                Case "p2" : Dim a = Nums(v) : Return New Point2d(a(0), a(1))
                Case "v3" : Dim a = Nums(v) : Return New Vector3d(a(0), a(1), If(a.Length > 2, a(2), 0))
                Case "id"
                    Dim h = Convert.ToInt64(v.Trim(), 16)
                    Dim o As DBObject = Nothing
                    If h <> 0 AndAlso db.Objects.TryGetValue(h, o) Then Return o.ObjectId
                    Return ObjectId.Null
                Case "c" : Return Autodesk.AutoCAD.Colors.Color.Parse(v)
                Case Else : Throw New IO.InvalidDataException("unknown value type '" & t & "' in " & s)
            End Select
        End Function
    End Class

End Namespace
