' Stand-in for the vendor library TORTERIOTools (stubs/README.md): the process-wide message log and the
' string helpers that the plug-in calls, written from its callers.
Namespace TORTERIO.TORTERIOTools

    Public Class TORTERIOMessaging

        <Flags>
        Public Enum MsgTypes
            Standard = 1
            Warning = 2
            ErrorMessage = 4
            Exception = 8
            Log = 16
            Err = 32
            DebugInfo = 64
            ShowMSgBox = 128
            All = 255
            All_ExceptDebugInfo = All And Not DebugInfo
        End Enum

        Public Class Message
            Public ID As Long
            Public Text As String
            Public Source As String
            Public Ex As Object
            Public MsgType As MsgTypes
        End Class

        Public Shared ReadOnly Messages As New List(Of Message)
        Private Const ErrorTypes As MsgTypes = MsgTypes.ErrorMessage Or MsgTypes.Exception Or MsgTypes.Err

        Public Shared Function MessageAdd(Text As String, Source As String, Optional Ex As Object = Nothing, Optional MsgType As MsgTypes = MsgTypes.ErrorMessage,
                                          Optional ShowNow As Boolean = False, Optional Owner As Object = Nothing) As Long
            SyncLock Messages
                Dim m As New Message With {.ID = Messages.Count + 1, .Text = Text, .Source = Source, .Ex = Ex, .MsgType = MsgType}
                Messages.Add(m)
                If ShowNow Then MessagesShow(m.ID - 1)
                Return m.ID
            End SyncLock
        End Function

        Public Shared Function MessageAdd2(Text As String, Optional Ex As Object = Nothing, Optional MsgType As MsgTypes = MsgTypes.ErrorMessage,
                                           Optional ShowNow As Boolean = False, Optional Owner As Object = Nothing) As Long
            Dim Source As String = ""
            Dim caller = New StackTrace().GetFrame(1)?.GetMethod()
            If caller IsNot Nothing Then Source = caller.DeclaringType?.FullName & "." & caller.Name
            Return MessageAdd(Text, Source, Ex, MsgType, ShowNow, Owner)
        End Function

        Public Shared Function MessagesLastID(Optional MsgType As MsgTypes = MsgTypes.All) As Long
            SyncLock Messages
                Dim last = Messages.LastOrDefault(Function(m) (m.MsgType And MsgType) <> 0)
                Return If(last Is Nothing, 0L, last.ID)
            End SyncLock
        End Function

        ''' True when a message of an error type or with an exception came after SinceID.
        Public Shared Function MessagesErrOccured(SinceID As Long) As Boolean
            SyncLock Messages
                Return Messages.Any(Function(m) m.ID > SinceID AndAlso ((m.MsgType And ErrorTypes) <> 0 OrElse m.Ex IsNot Nothing))
            End SyncLock
        End Function

        ''' Prints the messages after FromID of the given types to the host's command line.
        Public Shared Sub MessagesShow(FromID As Long, Optional MsgType As MsgTypes = MsgTypes.All, Optional Owner As Object = Nothing,
                                       Optional AsMsgBox As Boolean = False, Optional WithSource As Boolean = False, Optional WithDetails As Boolean = False)
            Dim lines As New List(Of String)
            SyncLock Messages
                For Each m In Messages.Where(Function(x) x.ID > FromID AndAlso (x.MsgType And MsgType) <> 0)
                    Dim s = "[" & m.ID & "] " & m.Text
                    If WithSource AndAlso m.Source <> "" Then s &= " (" & m.Source & ")"
                    If m.Ex IsNot Nothing AndAlso TypeOf m.Ex Is System.Exception Then s &= ": " & DirectCast(m.Ex, System.Exception).Message
                    lines.Add(s)
                Next
            End SyncLock
            Dim doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            For Each s In lines
                If doc IsNot Nothing Then doc.Editor.WriteMessage(vbLf & s) Else Console.WriteLine(s)
            Next
        End Sub
    End Class

    Public Class TORTERIOString

        ''' The Index-th field (0-based, -1 = last) of Text split at Separator; "" when out of range.
        Public Shared Function TORTERIO_StringPart(Text As String, Index As Integer, Separator As String) As String
            Dim parts = If(Text, "").Split(New String() {Separator}, StringSplitOptions.None)
            If Index < 0 Then Index = parts.Length + Index
            If Index < 0 OrElse Index >= parts.Length Then Return ""
            Return parts(Index)
        End Function

        ''' The Index-th text between OpenChar and CloseChar: "50km/h (85m)" gives "85m" for Index 0.
        Public Shared Function TORTERIO_StringPart2(Text As String, Index As Integer, Optional OpenChar As String = "(", Optional CloseChar As String = ")") As String
            Dim pos As Integer = 0
            For i As Integer = 0 To Index
                Dim s = If(Text, "").IndexOf(OpenChar, pos, StringComparison.Ordinal)
                If s < 0 Then Return ""
                Dim e = Text.IndexOf(CloseChar, s + OpenChar.Length, StringComparison.Ordinal)
                If e < 0 Then Return ""
                If i = Index Then Return Text.Substring(s + OpenChar.Length, e - s - OpenChar.Length)
                pos = e + CloseChar.Length
            Next
            Return ""
        End Function
    End Class

End Namespace
