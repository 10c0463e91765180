' Stand-in for the CAD program's API (stubs/README.md): Autodesk.AutoCAD.Runtime (command attributes, command flags, the extension-application interface).
Namespace Autodesk.AutoCAD.Runtime

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        NoPerspective = 8
        NoMultiple = 16
        NoTileMode = 32
        NoPaperSpace = 64
        NoOem = 256
        Undefined = 512
        InProgress = 1024
        Defun = 2048
        NoNewStack = 65536
        NoInternalLock = 131072
        DocReadLock = 524288
        DocExclusiveLock = 1048576
        Session = 2097152
        Interruptible = 4194304
        NoHistory = 8388608
        NoUndoMarker = 16777216
        NoBlockEditor = 33554432
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Partial Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GroupName As String
        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property LocalizedNameId As String
        Public ReadOnly Property Flags As CommandFlags

        Public Sub New(globalName As String)
            Me.New(Nothing, globalName, Nothing, CommandFlags.Modal)
        End Sub
        Public Sub New(globalName As String, flags As CommandFlags)
            Me.New(Nothing, globalName, Nothing, flags)
        End Sub
        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.New(groupName, globalName, Nothing, flags)
        End Sub
        Public Sub New(groupName As String, globalName As String, localizedNameId As String, flags As CommandFlags)
            Me.GroupName = groupName
            Me.GlobalName = globalName
            Me.LocalizedNameId = localizedNameId
            Me.Flags = flags
        End Sub
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

End Namespace
