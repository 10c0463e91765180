' Stand-in for the vendor library RegUpdate (stubs/README.md): the licence server, which always refuses here,
' and the update server, of which there is none here, so nothing is updated.
Namespace RegUpdate.Registration
    Public Class Registration
        Public Shared Function TORTERIO_isregistered(AppNameEDV As String, AppID As String, FileVersion As String, FileDate As String,
                                                     ShowDialog As Boolean, Silent As Boolean, HostVersion As String, Force As Boolean) As Boolean
            Return False
        End Function
    End Class
End Namespace

Namespace RegUpdate.Update
    Public Class Update
        Public Shared Function DoUpdate_TORTERIOAcadAppsBaseNET(TargetFolder As String, AppAssembly As System.Reflection.Assembly, Pattern As String,
                                                                ShowDialog As Boolean, Silent As Boolean, AppID As String, AppNameEDV As String,
                                                                FileVersion As String, Options As String) As Boolean
            Return False
        End Function
    End Class
End Namespace
