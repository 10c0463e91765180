Imports TORTERIO.TORTERIOTools

''' <summary>
''' Reads the AutoCAD serial number, version, licensee and product name into a TORTERIOAcadInfo,
''' shows them in this dialog and checks an authorization code against the serial number.
''' getAcadInfos is called first; its result goes to myShow, which keeps it in the Tag of
''' TXT_AutoCADInfo so that the OK handler can check a typed code and save it to the settings. The
''' outer isCodeValid accepts everything before a fixed cutoff date. After that it needs a non-empty
''' code whose stored date has the current year, and then hands the digit check to the inner class.
''' The shared isMissing holds the inverse of the last outer result.
''' </summary>
Public Class F_AuthCode

    'AutoCAD-Infos:
    '   - Ringel AutoCAD-Directory: Software\Autodesk\AutoCAD
    '   - Als erstes AutoCAD-Directory mit "R" + links(AutoCAD.Version,4) + "*" matchen
    '   - Darunter als erstes Ringel dessen Name ':' beinhaltet -> entspricht aktiver AutoCAD-Kennung (auch bei mehreren gleichzeitig installierten/aktiven Kennungen)
    '   - Darin die Werte:
    '      -> "SerialNumber" - AcadSerNr-Check, wenn nicht gegeben: Meldung "Seriennummer von AutoCAD stimmt nicht mit Registry überein"
    '      -> "Organization" + "/" + "LastName" + "/" + "FirstName"; wenn leer: "ProductID"
    '      -> "ProductName"

    Public Shared isMissing As Boolean = True
    ''' <summary>
    ''' Carries the AutoCAD data filled in by getAcadInfos and does the digit check of a code
    ''' against AcadSerNr.
    ''' </summary>
    Public Class TORTERIOAcadInfo
        Friend AcadSerNr As String
        Friend AcadVer As String
        Friend AcadLicCompany As String
        Friend AcadProdName As String

        ''' <summary>
        ''' Returns True only when the code's even-position characters match the digits of a
        ''' checksum of AcadSerNr, read from the right; any exception gives False and a message.
        ''' </summary>
        Friend Function isCodeValid(Optional ByVal Code As String = "") As Boolean
            isCodeValid = False
            Try
                Dim FndError As Boolean = False
                Dim AuthCode As String = My.Settings.HMapSK_AuthCode
                ' An explicit code overrides the stored one; with the default empty string the
                ' saved setting is checked.
                If Code.Length > 0 Then AuthCode = Code

                Dim i As Integer
                Dim wert As Integer
                ' Sums each character's Asc value plus 2; e.g. "AB" gives (65+2)+(66+2)=135.
                For i = 1 To Len(AcadSerNr)
                    'Code basiert auf AutocadRegelistenwert der SerNr
                    wert = wert + Asc(Mid(AcadSerNr, i, 1)) + 2
                Next i
                ' Continuing the example, 135+3 gives LTest "138"; an empty serial gives "3".
                Dim LTest As String = (wert + 3).ToString

                ' The code must be at least as long as the checksum string, so an empty or Nothing
                ' code always fails here.
                If Len(LTest) <= Len(AuthCode) Then
                    For i = 1 To Len(LTest)
                        ' Digit i from the right of LTest is compared with code position 2*i; for
                        ' "138", '8' must be at position 2, '3' at 4 and '1' at 6. Positions past
                        ' the code's end are not checked.
                        If Len(AuthCode) >= i * 2 Then
                            If Mid(LTest, Len(LTest) - i + 1, 1) <> Mid(AuthCode, 2 * i, 1) Then FndError = True
                        End If
                    Next i
                Else
                    FndError = True
                End If

                isCodeValid = Not FndError
            Catch ex As Exception
                ' The exception is logged and the function keeps its initial False.
                Call TORTERIOMessaging.MessageAdd("Could not initialize HMapSK (missing 'tAcadInfo')", "TORTERIO.TORTERIOAcadInfo.isCodeValid", ex, 255, False, Nothing)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Does nothing when AcadInfo is Nothing; otherwise it fills the text box and opens the dialog
    ''' modally. The Tag is the only way the OK handler gets the info.
    ''' </summary>
    Public Sub myShow(ByRef AcadInfo As TORTERIOAcadInfo)
        If Not AcadInfo Is Nothing Then
            TXT_AutoCADInfo.Text = "AcadProd:  " & AcadInfo.AcadProdName
            TXT_AutoCADInfo.Text &= ControlChars.NewLine & "AcadSerNr: " & AcadInfo.AcadSerNr & " " & AcadInfo.AcadVer
            TXT_AutoCADInfo.Text &= ControlChars.NewLine & "AcadLic:   " & AcadInfo.AcadLicCompany
            TXT_AutoCADInfo.Tag = AcadInfo
            Me.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Validates the trimmed entered code through the outer isCodeValid, which passes the code
    ''' explicitly, so the stored date cannot block it. Only on success are the code and date saved.
    ''' </summary>
    Private Sub CMD_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_OK.Click
        Dim isValid As Boolean = False
        Dim iCode As String = TXT_AuthCode.Text.Trim
        If Not iCode Is Nothing AndAlso iCode.Length > 0 Then
            If Not TXT_AutoCADInfo.Tag Is Nothing Then
                Try
                    Dim iAcadInfo As TORTERIOAcadInfo = CType(TXT_AutoCADInfo.Tag, TORTERIOAcadInfo)
                    If isCodeValid(iAcadInfo, iCode) Then
                        'gültiger Code
                        My.Settings.HMapSK_AuthDate = Format(Now, "yyyy-mm-dd")
                        ' The settings are saved right away so later checks without an explicit
                        ' code find this code.
                        My.Settings.HMapSK_AuthCode = iCode
                        My.Settings.Save()
                        isValid = True
                    End If
                Catch ex As Exception
                    'nothing
                End Try
            End If
        End If
        If Not isValid Then
            ' Any failure, including an empty entry or a missing Tag, ends here; the dialog stays
            ' open and a random number is added to the message.
            MsgBox("Schutzeinrichtung spricht nicht an, senden Sie bitte diese Meldung (Screenshot) bitte an" & vbCrLf & "hotline@vendor.example" & vbCrLf & Rnd.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing unless a matching registry subkey is found. The serial comes from the _PKSER
    ''' system variable and the version from the running application.
    ''' </summary>
    Public Function getAcadInfos() As TORTERIOAcadInfo
        getAcadInfos = Nothing
        Try
            Dim Info As New TORTERIOAcadInfo
            Info.AcadSerNr = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("_PKSER").ToString
            Info.AcadVer = Autodesk.AutoCAD.ApplicationServices.Core.Application.Version.ToString
            Dim LocalMachine As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine
            Dim AcadInfosExt As Microsoft.Win32.RegistryKey = LocalMachine.OpenSubKey("Software\Autodesk\AutoCAD", False)
            For Each SKey As String In AcadInfosExt.GetSubKeyNames
                ' Only version keys whose name is "R" plus the first four characters of the
                ' version are searched; e.g. version "19.1.x" matches "R19.1" and anything after
                ' it.
                If SKey Like "R" & Microsoft.VisualBasic.Left(Info.AcadVer, 4) & "*" Then
                    Dim InfoCompany As String = ""
                    Dim InfoProduct As String = ""
                    Try
                        Dim rKeyAct As Microsoft.Win32.RegistryKey = AcadInfosExt.OpenSubKey(SKey, False)
                        For Each cKey As String In rKeyAct.GetSubKeyNames
                            Dim cRKeyAct As Microsoft.Win32.RegistryKey = rKeyAct.OpenSubKey(cKey, False)
                            Try
                                ' First pass: the first child key whose full name contains ':' and
                                ' whose SerialNumber equals the running serial is taken.
                                If cRKeyAct.Name.Contains(":") Then
                                    If cRKeyAct.GetValue("SerialNumber").ToString = Info.AcadSerNr Then
                                        Try
                                            ' GetValue returns Nothing for an absent value, so a
                                            ' missing Organization, LastName or FirstName throws
                                            ' here and ProductID is used instead.
                                            Info.AcadLicCompany = cRKeyAct.GetValue("Organization").ToString & "/" & cRKeyAct.GetValue("LastName").ToString & "/" & cRKeyAct.GetValue("FirstName").ToString
                                        Catch ex As Exception
                                            Info.AcadLicCompany = cRKeyAct.GetValue("ProductID").ToString
                                        End Try
                                        Info.AcadProdName = cRKeyAct.GetValue("ProductName").ToString
                                        getAcadInfos = Info
                                        ' Exit For leaves only this child loop; later matching
                                        ' version keys are still scanned and can overwrite the
                                        ' fields of the same Info.
                                        Exit For
                                    End If
                                End If
                            Catch
                                'nothing
                            End Try
                        Next
                        ' Second pass, only when no serial matched in any key so far: the first
                        ' child with ':' in its name is used, and a serial mismatch is logged.
                        If getAcadInfos Is Nothing Then
                            For Each cKey As String In rKeyAct.GetSubKeyNames
                                Try
                                    If cKey.Contains(":") Then
                                        Dim cRKeyAct As Microsoft.Win32.RegistryKey = rKeyAct.OpenSubKey(cKey, False)
                                        Try
                                            Info.AcadLicCompany = cRKeyAct.GetValue("Organization").ToString & "/" & cRKeyAct.GetValue("LastName").ToString & "/" & cRKeyAct.GetValue("FirstName").ToString
                                        Catch ex As Exception
                                            Info.AcadLicCompany = cRKeyAct.GetValue("ProductID").ToString
                                        End Try
                                        Info.AcadProdName = cRKeyAct.GetValue("ProductName").ToString
                                        getAcadInfos = Info

                                        Call TORTERIOMessaging.MessageAdd("Seriennummer von AutoCAD stimmt nicht mit Registry überein", "TORTERIO.HMapSkNET.F_AuthCode.getAcadInfos", Nothing, 160, False, Nothing)

                                        Exit For
                                    End If
                                Catch
                                    'nothing
                                End Try
                            Next
                        End If
                    Catch ex As Exception
                        ' Failures inside one version key are logged and the scan goes on with the
                        ' next key.
                        Call TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf AutoCAD", "missing (3)", ex, 255, False, Nothing)
                    End Try
                End If
            Next
        Catch ex As Exception
            ' Also reached when the AutoCAD key is absent, because AcadInfosExt is then Nothing.
            Call TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf AutoCAD", "missing (2)", ex, 255, False, Nothing)
            getAcadInfos = Nothing
        End Try
    End Function

    Public Function isCodeValid(ByRef AcadInfo As TORTERIOAcadInfo, Optional ByVal Code As String = "") As Boolean
        isCodeValid = False
        Try
            ' Before the cutoff date every call is valid without any code.
            If Now < New Date(2013, 6, 1) Then
                isCodeValid = Now < New Date(2013, 6, 2)
            Else
                Dim AuthCode As String = My.Settings.HMapSK_AuthCode
                Dim AuthDate As String = My.Settings.HMapSK_AuthDate
                ' An explicit code counts as authorized today, so the year test below passes for
                ' it.
                If Code.Length > 0 Then
                    AuthCode = Code
                    AuthDate = Format(Now(), "yyyy-mm-dd")
                End If
                ' A stored code is only accepted in the calendar year of its stored date; a code
                ' saved in one year fails from January 1 of the next.
                If Not AuthCode Is Nothing AndAlso AuthCode.Length > 0 AndAlso Format(Now, "yyyy") = Microsoft.VisualBasic.Left(AuthDate, 4) Then
                    isCodeValid = AcadInfo.isCodeValid(AuthCode)
                End If
            End If
        Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf AutoCAD", "missing (2)", ex, 255, False, Nothing)
            isCodeValid = False
        End Try
        ' Also runs after an exception, so isMissing is True whenever the result is False.
        isMissing = Not isCodeValid
    End Function
End Class
