' Stand-in for the CAD program's API (stubs/README.md): Autodesk.AutoCAD.Runtime (command attributes, command flags, the extension-application interface).
Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>
    ''' Imitates command registration types. The attribute's constructor drops groupName, which the
    ''' real attribute keeps as GroupName.
    ''' </summary>
    <Flags>
    Public Enum CommandFlags
        UsePickSet = 2
        Redraw = 4
        NoPaperSpace = 64
        Session = 2097152
        Interruptible = 4194304
        NoBlockEditor = 33554432
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Partial Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags

        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

End Namespace
