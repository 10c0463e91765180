' Stand-in for the CAD program's API (stubs/README.md): DBObjectCollection, ObjectIdCollection, IdMapping,
' DuplicateRecordCloning, FileOpenMode, HostApplicationServices.

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Enum DuplicateRecordCloning
        Ignore = 1
        Replace = 2
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndAllShare = 3
    End Enum


    ' source object -> its copy, filled by WblockCloneObjects and Insert
    Partial Public Class IdMapping
        Implements IDisposable
        Friend ReadOnly Map As New Dictionary(Of ObjectId, ObjectId)
        Public Sub New()
        End Sub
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
    End Class

End Namespace
