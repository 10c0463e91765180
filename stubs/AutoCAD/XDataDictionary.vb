' Stand-in for the CAD program's API (stubs/README.md): DBDictionary (named objects, extension dictionaries) and Xrecord.

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class DBDictionary
        Inherits DBObject

        Friend ReadOnly Entries As New List(Of KeyValuePair(Of String, ObjectId))

        Public Sub New()
        End Sub

        Private Function IndexOf(key As String) As Integer
            For i = 0 To Entries.Count - 1
                If String.Equals(Entries(i).Key, key, StringComparison.OrdinalIgnoreCase) AndAlso Not Entries(i).Value.IsErased Then Return i
            Next
            Return -1
        End Function
        Public Function Contains(key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function
        Public Function GetAt(key As String) As ObjectId
            Dim i = IndexOf(key)
            ' Failures here and in SetAt and Remove throw .NET exceptions whose message names the
            ' status, where the CAD program throws Autodesk.AutoCAD.Runtime.Exception with that
            ' ErrorStatus.
            If i < 0 Then Throw New ArgumentException("eKeyNotFound: " & key)
            Return Entries(i).Value
        End Function
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            If Database Is Nothing Then Throw New InvalidOperationException("eNotInDatabase")
            If String.IsNullOrEmpty(key) Then Throw New ArgumentException("eInvalidInput: empty key")
            NoteModify()
            Dim i = IndexOf(key)
            If i >= 0 Then
                If Entries(i).Value.Obj Is value Then Return value.ObjectId
                Entries(i).Value.Obj.Erase(True)
                Entries.RemoveAt(i)
            End If
            If value.Database Is Nothing Then
                Database.AddObject(value, ObjectId)
            Else
                value.SetOwner(ObjectId)
            End If
            Entries.Add(New KeyValuePair(Of String, ObjectId)(key, value.ObjectId))
            Return value.ObjectId
        End Function
        Public Sub Remove(key As String)
            Dim i = IndexOf(key)
            If i < 0 Then Throw New ArgumentException("eKeyNotFound: " & key)
            NoteModify()
            ' This stub's Remove returns nothing, unlike the CAD program's Remove(key), which
            ' returns the ObjectId of the removed entry.
            Entries.RemoveAt(i)
        End Sub

        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("entry.n", Entries.Count)
            For i = 0 To Entries.Count - 1
                w.Write("entry." & i & ".key", Entries(i).Key)
                w.Write("entry." & i, Entries(i).Value)
            Next
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            Entries.Clear()
            For i = 0 To r.ReadInt("entry.n") - 1
                Dim id = r.ReadObjectId("entry." & i)
                If Not id.IsNull AndAlso id.Database IsNot Nothing Then Entries.Add(New KeyValuePair(Of String, ObjectId)(r.ReadString("entry." & i & ".key"), id))
            Next
        End Sub
    End Class

    Partial Public Class Xrecord
        Inherits DBObject
        Private _data As New List(Of TypedValue)

        Public Sub New()
        End Sub
        Public Property Data As ResultBuffer
            Get
                Return If(_data.Count = 0, Nothing, New ResultBuffer(_data.ToArray()))
            End Get
            Set(value As ResultBuffer)
                NoteModify()
                _data = If(value Is Nothing, New List(Of TypedValue), value.AsArray().ToList())
            End Set
        End Property
        Protected Friend Overrides Sub DwgOutFields(w As DwgFiler)
            MyBase.DwgOutFields(w)
            w.Write("data.n", _data.Count)
            For i = 0 To _data.Count - 1
                w.Write("data." & i & ".code", CInt(_data(i).TypeCode))
                w.Write("data." & i, _data(i).Value)
            Next
        End Sub
        Protected Friend Overrides Sub DwgInFields(r As DwgFiler)
            MyBase.DwgInFields(r)
            _data = New List(Of TypedValue)
            For i = 0 To r.ReadInt("data.n") - 1
                _data.Add(New TypedValue(r.ReadInt("data." & i & ".code"), r.Values("data." & i)))
            Next
        End Sub
    End Class

End Namespace
