Imports TORTERIO.HMapSkNET
Imports TORTERIO.TORTERIOTools

' The plug-in's code that rests on the vendor libraries' stand-ins (TORTERIOMessaging, TORTERIOString).
Public Class VendorLibraryTests

    <Fact>
    Public Sub ShowErrMsgsButtonPrintsTheRecordedMessages()
        HostSession.Start()
        TORTERIOMessaging.MessageAdd2("Meldung für die Anzeige", Nothing, TORTERIOMessaging.MsgTypes.Warning)
        Dim output = HostSession.Capture(Sub() HostSession.Click(AppLoad.HMapSkMainUI.CMD_ShowErrMsgs))
        Assert.Contains("Meldung für die Anzeige", output)
    End Sub

    <Fact>
    Public Sub DriveKeysFromTheSettingGiveOneKeySetPerAxle()
        ' Entries are split per axle at "|||"; the right-key value lacks a trailing separator, yet
        ' the third axle still ends up with an empty key.
        HostSession.Settings.HMapSK_DriveKeyLeft = "A|||J|||"
        HostSession.Settings.HMapSK_DriveKeyRight = "D|||L"
        Using uc As New UC_HMapSKDrivePerKey
            ' myInit reads these settings into the three axle controls, so they are set first.
            uc.myInit()
            Assert.Equal({"A", "J", ""}, {uc.UC_HMapSKLWStrg_01.TXT_KeyLeft.Text, uc.UC_HMapSKLWStrg_02.TXT_KeyLeft.Text, uc.UC_HMapSKLWStrg_03.TXT_KeyLeft.Text})
            Assert.Equal({"D", "L", ""}, {uc.UC_HMapSKLWStrg_01.TXT_KeyRight.Text, uc.UC_HMapSKLWStrg_02.TXT_KeyRight.Text, uc.UC_HMapSKLWStrg_03.TXT_KeyRight.Text})
        End Using
    End Sub
End Class
