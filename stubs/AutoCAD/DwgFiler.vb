' Stand-in for the CAD program's API (stubs/README.md): the key/value record that entities write their fields
' to, used for drawing files (Database.SaveAs / ReadDwgFile, format in DwgFile.vb), for transaction rollback
' snapshots and for DBObject.Clone.
' Contract: each class overrides Protected Friend DwgOutFields(w As DwgFiler) / DwgInFields(r As DwgFiler), calls MyBase
' first, writes every field it owns and on reading sets every field (a missing key gives the default), because a
' rollback restores the object from the snapshot alone.
' API: Write(key, value) for Double, Integer, Long, Short, Boolean, String, Point3d, Point2d, Vector3d, ObjectId,
' Colors.Color (files store these types; other types only survive snapshots and clones);
' ReadDouble/ReadInt/ReadBool/ReadString/ReadPoint3d/ReadPoint2d/ReadVector3d/ReadObjectId(key); Has(key);
' Values(key) for the raw value. Lists: Write(key & ".n", count) and the items under key & "." & i.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class DwgFiler
        Public ReadOnly Values As New Dictionary(Of String, Object)
        Public Database As Database

        Public Sub Write(key As String, value As Object)
            Values(key) = value
        End Sub
        Public Function Has(key As String) As Boolean
            Return Values.ContainsKey(key)
        End Function
        Private Function GetV(key As String) As Object
            Dim v As Object = Nothing
            Values.TryGetValue(key, v)
            Return v
        End Function
        Public Function ReadDouble(key As String) As Double
            Dim v = GetV(key) : Return If(v Is Nothing, 0.0, CDbl(v))
        End Function
        Public Function ReadInt(key As String) As Integer
            Dim v = GetV(key) : Return If(v Is Nothing, 0, CInt(v))
        End Function
        Public Function ReadBool(key As String) As Boolean
            Dim v = GetV(key) : Return If(v Is Nothing, False, CBool(v))
        End Function
        Public Function ReadString(key As String) As String
            Dim v = GetV(key) : Return If(v Is Nothing, "", CStr(v))
        End Function
        Public Function ReadPoint3d(key As String) As Point3d
            Dim v = GetV(key) : Return If(v Is Nothing, Point3d.Origin, CType(v, Point3d))
        End Function
        Public Function ReadPoint2d(key As String) As Point2d
            Dim v = GetV(key) : Return If(v Is Nothing, Point2d.Origin, CType(v, Point2d))
        End Function
        Public Function ReadVector3d(key As String) As Vector3d
            Dim v = GetV(key) : Return If(v Is Nothing, Vector3d.ZAxis, CType(v, Vector3d))
        End Function
        Public Function ReadObjectId(key As String) As ObjectId
            Dim v = GetV(key) : Return If(v Is Nothing, ObjectId.Null, CType(v, ObjectId))
        End Function
    End Class

End Namespace
