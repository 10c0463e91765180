' Stand-in for the CAD program's API (stubs/README.md): DBObjectCollection, ObjectIdCollection, IdMapping,
' DuplicateRecordCloning, FileOpenMode, HostApplicationServices.

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Sub New(ids As ObjectId())
            For Each id In ids
                Add(id)
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Enum DuplicateRecordCloning
        NotApplicable = 0
        Ignore = 1
        Replace = 2
        MangleName = 3
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndReadShare = 1
        OpenForReadAndWriteNoShare = 2
        OpenForReadAndAllShare = 3
        OpenTryForReadShare = 4
    End Enum

    Partial Public Structure IdPair
        Private ReadOnly _k As ObjectId
        Private ReadOnly _v As ObjectId
        Public Sub New(key As ObjectId, value As ObjectId, isCloned As Boolean, isPrimary As Boolean, isOwnerXlated As Boolean)
            _k = key : _v = value
        End Sub
        Public ReadOnly Property Key As ObjectId
            Get
                Return _k
            End Get
        End Property
        Public ReadOnly Property Value As ObjectId
            Get
                Return _v
            End Get
        End Property
    End Structure

    ' source object -> its copy, filled by WblockCloneObjects and Insert
    Partial Public Class IdMapping
        Implements IEnumerable, IDisposable
        Friend ReadOnly Map As New Dictionary(Of ObjectId, ObjectId)
        Public Sub New()
        End Sub
        Default Public ReadOnly Property Item(key As ObjectId) As IdPair
            Get
                Return New IdPair(key, Map(key), True, True, True)
            End Get
        End Property
        Public Function Contains(key As ObjectId) As Boolean
            Return Map.ContainsKey(key)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Map.Select(Function(kv) New IdPair(kv.Key, kv.Value, True, True, True)).ToList().GetEnumerator()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class HostApplicationServices
        Private Shared _current As New HostApplicationServices()
        Public Shared Property WorkingDatabase As Database
        Public Shared ReadOnly Property Current As HostApplicationServices
            Get
                Return _current
            End Get
        End Property
        ' the registry key of the host product (the stand-in host has no registry entry of its own)
        Public ReadOnly Property MachineRegistryProductRootKey As String
            Get
                Return "SOFTWARE\Autodesk\AutoCAD\R24.0\ACAD-5101:409"
            End Get
        End Property
        Public ReadOnly Property UserRegistryProductRootKey As String
            Get
                Return MachineRegistryProductRootKey
            End Get
        End Property
    End Class

End Namespace
