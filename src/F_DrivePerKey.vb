Imports TORTERIO.TORTERIOTools

Public Class F_DrivePerKey
	Private pSKProj As HMapSkProject = Nothing		'Projekt, bei Fahrauftrag gesetzt, bei Ende Fahrauftrag nicht mehr gesetzt
	''' <summary>
	''' Formular per Systemsteuerung aufrufen
	''' </summary>
	''' <returns>true: ok, false: abgebrochen</returns>
	Public Function myShow(HMapSKProj As HMapSkProject) As Boolean
		Dim ret As Boolean = False

		If Not HMapSKProj Is Nothing Then
			Try
				pSKProj = HMapSKProj
				UC_HMapSKDrivePerKey.myInit()
				ret = (Me.ShowDialog() = Windows.Forms.DialogResult.OK)
				My.Settings.Save()
			Catch ex As Exception
				Call TORTERIOMessaging.MessageAdd2("Fehler in Fahrsteuerung", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
				ret = False    'Fehler -> abbrechen
			Finally
				pSKProj = Nothing
			End Try
		Else
			TORTERIOMessaging.MessageAdd("Kein Projekt aktiv", "TORTERIO.HMapSkNET.F_DrivePerKey.myShow", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
		End If

		Return ret
	End Function

	Private Sub F_DrivePerKey_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
		Dim sKey As String = ""

		' KeyData includes modifiers, so Shift, Ctrl or Alt combinations fall outside both ranges
		' and are ignored.
		If CInt(e.KeyData) >= Keys.NumPad0 AndAlso CInt(e.KeyData) <= Keys.NumPad9 Then
			' Number pad keys become digit characters, e.g. NumPad8 (104) - 96 + 48 = 56, i.e.
			' "8".
			sKey = Chr(CInt(e.KeyData) - Keys.NumPad0 + Keys.D0)
		ElseIf CInt(e.KeyData) >= Keys.A AndAlso CInt(e.KeyData) <= Keys.Z Then
			sKey = Chr(e.KeyValue)
		End If

		' Number pad 8 drives to the centre even when the panel rejects the key.
		If (sKey.Length > 0 AndAlso UC_HMapSKDrivePerKey.myKeyDown(sKey)) OrElse sKey = "8" Then
			Dim aDriveDir() As UC_HMapSKLWStrg2.DriveDir = UC_HMapSKDrivePerKey.getDriveDir()
			Dim bToCntr As Boolean = (sKey = "8")

			' Drive only when at least one direction is chosen.
			If Not aDriveDir Is Nothing AndAlso aDriveDir.GetUpperBound(0) >= 0 Then
				Call DoDrive(aDriveDir, bToCntr)
			End If

			e.Handled = True
			e.SuppressKeyPress = True
		End If
	End Sub

	''' <summary>
	''' Fahrauftrag ausführen: Achse 1 knickt die Zugachse an der aktuellen QuickDraw-Position und fährt
	''' vor/zurück (PLineDriveEdit), jede weitere Achse erhält ab dort eine Lenkwinkelkorrektur
	''' (setNewPosLW). Ziffernblock 8 (ToCntr) fährt ohne Lenkung geradeaus vor.
	''' </summary>
	Private Sub DoDrive(aDriveDir() As UC_HMapSKLWStrg2.DriveDir, ToCntr As Boolean)
		If pSKProj Is Nothing Then Exit Sub
		Dim Winkel As Double = UC_HMapSKDrivePerKey.LenkWinkelAenderung
		Dim Schritte As Integer = UC_HMapSKDrivePerKey.ForwardSteps
		' Position vor dem Fahren: alle Achsen lenken an derselben Station, an der Achse 1 knickt
		Dim Pos As Integer = AppLoad.HMapSkMainUI.HScroll_QuickDraw.Value
		If ToCntr Then
			pSKProj.PLineDriveEdit(New UC_HMapSKLWStrg2.DriveDir(False, False, True, False, 0, Nothing), Winkel, Schritte)
			Exit Sub
		End If
		For Each Drive As UC_HMapSKLWStrg2.DriveDir In aDriveDir
			If Drive Is Nothing OrElse Drive.Value = UC_HMapSKLWStrg2.DriveDir.DriveToInt.NoDrive Then Continue For
			If Drive.AchsID = 0 Then
				pSKProj.PLineDriveEdit(Drive, Winkel, Schritte)
			ElseIf (Drive.Value And (UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveLeft Or UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveRight)) <> 0 Then
				' links positiv, rechts negativ (wie PLineDriveEdit), Grad in Bogenmaß
				Dim DeltaLW As Double = Winkel / 180 * Math.PI
				If (Drive.Value And UC_HMapSKLWStrg2.DriveDir.DriveToInt.DriveLeft) = 0 Then DeltaLW = -DeltaLW
				If pSKProj.setNewPosLW(Drive.AchsID, Pos, DeltaLW, True) Then
					pSKProj.setUpdateNeeded_ALIGNMENT()
					pSKProj.setUpdateNeeded_QDFZG()
					pSKProj.updateProjectMain()
				End If
			End If
		Next
	End Sub

	Private Sub F_DrivePerKey_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
		UC_HMapSKDrivePerKey.myKeyUp()
	End Sub

	Private Sub UC_HMapSKDrivePerKey_myHeightChanged(PrevHeight As Integer, NewHeight As Integer) Handles UC_HMapSKDrivePerKey.myHeightChanged
		' Only the panel's height difference is applied, so the frame and caption keep their size.
		Me.Height = Me.Height - PrevHeight + NewHeight
	End Sub
End Class
