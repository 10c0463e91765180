' Stand-in for the CAD program's API (stubs/README.md): Database, ObjectId, Handle, OpenMode, RXClass, database events.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Partial Public Structure Handle
        Private ReadOnly _v As Long
        Public Sub New(value As Long)
            _v = value
        End Sub
        Public ReadOnly Property Value As Long
            Get
                Return _v
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return _v.ToString("X")
        End Function
        Public Shared Operator =(a As Handle, b As Handle) As Boolean
            Return a._v = b._v
        End Operator
        Public Shared Operator <>(a As Handle, b As Handle) As Boolean
            Return a._v <> b._v
        End Operator
    End Structure

    Partial Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(o As DBObject)
            Obj = o
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId(Nothing)
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.Database IsNot Nothing AndAlso Not Obj.Database.IsDisposed
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return If(Obj Is Nothing, New Handle(0), Obj.Handle)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return If(Obj Is Nothing, Nothing, Obj.Database)
            End Get
        End Property
        Public ReadOnly Property ObjectClass As Autodesk.AutoCAD.Runtime.RXClass
            Get
                Return If(Obj Is Nothing, Nothing, Obj.GetRXClass())
            End Get
        End Property
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is ObjectId AndAlso CType(o, ObjectId).Obj Is Obj
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(Obj Is Nothing, 0, Global.System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Obj))
        End Function
        Public Overrides Function ToString() As String
            Return "(" & Handle.Value.ToString() & ")"
        End Function
    End Structure

    Public Class ObjectEventArgs
        Inherits EventArgs
        Private ReadOnly _o As DBObject
        Public Sub New(o As DBObject)
            _o = o
        End Sub
        Public ReadOnly Property DBObject As DBObject
            Get
                Return _o
            End Get
        End Property
    End Class

    Public Class ObjectErasedEventArgs
        Inherits ObjectEventArgs
        Private ReadOnly _erased As Boolean
        Public Sub New(o As DBObject, erased As Boolean)
            MyBase.New(o)
            _erased = erased
        End Sub
        Public ReadOnly Property Erased As Boolean
            Get
                Return _erased
            End Get
        End Property
    End Class

    Public Delegate Sub ObjectEventHandler(sender As Object, e As ObjectEventArgs)
    Public Delegate Sub ObjectErasedEventHandler(sender As Object, e As ObjectErasedEventArgs)

    Partial Public Class Database
        Implements IDisposable

        Friend ReadOnly Objects As New Dictionary(Of Long, DBObject)
        Friend NextHandle As Long = 1
        Friend IsDisposed As Boolean
        Private ReadOnly _tm As TransactionManager

        Public Event ObjectAppended As ObjectEventHandler
        Public Event ObjectModified As ObjectEventHandler
        Public Event ObjectErased As ObjectErasedEventHandler

        ''' <summary>
        ''' The noDocument argument is ignored here, while the real constructor uses it to decide
        ''' whether the new database is tied to the current document.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            _tm = New TransactionManager(Me)
            If buildDefaultDrawing Then BuildDefaults()
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _tm
            End Get
        End Property

        ' registers a new object in this database (no owner bookkeeping)
        Friend Function AddObject(o As DBObject, ownerId As ObjectId, Optional handleValue As Long = 0) As ObjectId
            If o.Database IsNot Nothing Then Throw New InvalidOperationException("eAlreadyInDb")
            If handleValue = 0 Then handleValue = NextHandle
            If handleValue >= NextHandle Then NextHandle = handleValue + 1
            o.SetDb(Me, New Handle(handleValue), ownerId)
            Objects(handleValue) = o
            Dim tr = _tm.TopTransaction
            If tr IsNot Nothing Then tr.NoteCreated(o)
            Return o.ObjectId
        End Function

        Friend Sub RemoveObject(o As DBObject)
            Objects.Remove(o.Handle.Value)
            o.SetDb(Nothing, New Handle(0), ObjectId.Null)
        End Sub

        ''' <summary>
        ''' If the handle is unknown and createIfNotFound is True, this stub returns ObjectId.Null,
        ''' whereas the real method creates and returns a new id for that handle. Otherwise the stub
        ''' throws ArgumentException, where the real API throws Autodesk.AutoCAD.Runtime.Exception
        ''' with eUnknownHandle.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, h As Handle, reserved As Integer) As ObjectId
            Dim o As DBObject = Nothing
            If Objects.TryGetValue(h.Value, o) Then Return o.ObjectId
            If createIfNotFound Then Return ObjectId.Null
            Throw New ArgumentException("eUnknownHandle")
        End Function
        Public Function TryGetObjectId(h As Handle, ByRef id As ObjectId) As Boolean
            Dim o As DBObject = Nothing
            If Objects.TryGetValue(h.Value, o) Then id = o.ObjectId : Return True
            id = ObjectId.Null
            Return False
        End Function

        Friend Sub RaiseAppended(o As DBObject)
            RaiseEvent ObjectAppended(Me, New ObjectEventArgs(o))
        End Sub
        Friend Sub RaiseModified(o As DBObject)
            RaiseEvent ObjectModified(Me, New ObjectEventArgs(o))
        End Sub
        Friend Sub RaiseErased(o As DBObject, erased As Boolean)
            RaiseEvent ObjectErased(Me, New ObjectErasedEventArgs(o, erased))
        End Sub

        ''' <summary>
        ''' Dispose only sets the flag that ObjectId.IsValid reads and leaves every object in
        ''' Objects, unlike the real Database, which releases the underlying drawing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            IsDisposed = True
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Runtime
    Partial Public Class RXClass
        Private ReadOnly _name As String
        Private ReadOnly _dxf As String
        Friend Sub New(name As String, dxfName As String)
            _name = name
            _dxf = dxfName
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property DxfName As String
            Get
                Return _dxf
            End Get
        End Property
    End Class
End Namespace
