' Stand-in for the CAD program's API (stubs/README.md): TransactionManager and Transaction (nesting, commit with
' database events, abort/dispose rolls back via DwgOutFields/DwgInFields snapshots).

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class TransactionManager
        Private ReadOnly _db As Database
        Friend ReadOnly Stack As New List(Of Transaction)

        Friend Sub New(db As Database)
            _db = db
        End Sub
        Public ReadOnly Property Database As Database
            Get
                Return _db
            End Get
        End Property
        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            Stack.Add(t)
            Return t
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(Stack.Count = 0, Nothing, Stack(Stack.Count - 1))
            End Get
        End Property
        Public ReadOnly Property NumberOfActiveTransactions As Integer
            Get
                Return Stack.Count
            End Get
        End Property
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            Dim t = TopTransaction
            If t Is Nothing Then Throw New InvalidOperationException("eNoActiveTransactions")
            t.AddNewlyCreatedDBObject(obj, add)
        End Sub
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False, Optional forceOpenOnLockedLayer As Boolean = False) As DBObject
            Dim t = TopTransaction
            If t Is Nothing Then Throw New InvalidOperationException("eNoActiveTransactions")
            Return t.GetObject(id, mode, openErased, forceOpenOnLockedLayer)
        End Function
        ' no drawing view in the stand-in: nothing is queued for display, so there is nothing to flush
        Public Sub FlushGraphics()
        End Sub
    End Class

    Partial Public Class Transaction
        Implements IDisposable

        Private ReadOnly _tm As TransactionManager
        Friend ReadOnly Snapshots As New Dictionary(Of DBObject, DwgFiler)
        Friend ReadOnly Order As New List(Of DBObject)
        Friend ReadOnly Created As New List(Of DBObject)
        Private _done As Boolean

        Friend Sub New(tm As TransactionManager)
            _tm = tm
        End Sub
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _tm
            End Get
        End Property

        Friend Function IsCreatedHere(o As DBObject) As Boolean
            For Each t In _tm.Stack
                If t.Created.Contains(o) Then Return True
            Next
            Return False
        End Function
        Friend Sub NoteCreated(o As DBObject)
            If Not Created.Contains(o) Then Created.Add(o)
            o._writeOpen = True
        End Sub
        Friend Sub MarkWrite(o As DBObject)
            o._writeOpen = True
            If Created.Contains(o) OrElse Snapshots.ContainsKey(o) Then Return
            Dim f As New DwgFiler With {.Database = _tm.Database}
            o.DwgOutFields(f)
            Snapshots(o) = f
            Order.Add(o)
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False, Optional forceOpenOnLockedLayer As Boolean = False) As DBObject
            CheckActive()
            If id.IsNull Then Throw New ArgumentException("eNullObjectId")
            Dim o = id.Obj
            If o.Database Is Nothing Then Throw New InvalidOperationException("eWasErased: object is no longer in a database")
            If o.IsErased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased")
            ' Locked layers are never checked, so forceOpenOnLockedLayer changes nothing, whereas
            ' AutoCAD refuses to open an entity on a locked layer for write unless that flag is
            ' set.
            If mode = OpenMode.ForWrite Then MarkWrite(o)
            Return o
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            CheckActive()
            If add Then
                NoteCreated(obj)
            Else
                Created.Remove(obj)
            End If
        End Sub

        Private Sub CheckActive()
            If _done Then Throw New InvalidOperationException("eTransactionNotActive")
        End Sub

        Private Sub Finish()
            _done = True
            _tm.Stack.Remove(Me)
        End Sub

        Public Sub Commit()
            CheckActive()
            ' inner transactions still open are committed with this one
            While _tm.TopTransaction IsNot Me
                _tm.TopTransaction.Commit()
            End While
            Finish()
            Dim outer = _tm.TopTransaction
            If outer IsNot Nothing Then
                For Each o In Created
                    If Not outer.Created.Contains(o) Then outer.Created.Add(o)
                Next
                For Each o In Order
                    If Not outer.Created.Contains(o) AndAlso Not outer.Snapshots.ContainsKey(o) Then
                        outer.Snapshots(o) = Snapshots(o)
                        outer.Order.Add(o)
                    End If
                Next
                Return
            End If
            Dim db = _tm.Database
            For Each o In Order
                o._writeOpen = False
            Next
            For Each o In Created
                o._writeOpen = False
            Next
            For Each o In Created.ToArray()
                If o.Database Is db AndAlso Not o.IsErased Then db.RaiseAppended(o)
            Next
            For Each o In Order.ToArray()
                If o.Database IsNot db Then Continue For
                Dim wasErased = Snapshots(o).ReadBool("erased")
                If wasErased <> o.IsErased Then
                    db.RaiseErased(o, o.IsErased)
                Else
                    db.RaiseModified(o)
                End If
            Next
        End Sub

        Public Sub Abort()
            CheckActive()
            While _tm.TopTransaction IsNot Me
                _tm.TopTransaction.Abort()
            End While
            Finish()
            For i = Order.Count - 1 To 0 Step -1
                Dim o = Order(i)
                o.DwgInFields(Snapshots(o))
                o._writeOpen = False
            Next
            For i = Created.Count - 1 To 0 Step -1
                Dim o = Created(i)
                If o.Database IsNot Nothing Then o.Database.RemoveObject(o)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _done Then Abort()
        End Sub
    End Class

End Namespace
