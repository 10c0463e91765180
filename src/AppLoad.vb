' Hosts an AutoCAD extension that checks the license on load, builds a palette set with a main
' control and a settings control, and registers the HMapSK commands that act on the shared project
' HMapSkProject.HMapSkProjectCurrentShared. Initialize runs when the assembly loads, HMapSKLoad
' shows the palette and hooks BeginQuit and DocumentBecameCurrent, and myFinalize undoes all of
' this. A document switch takes effect on the next Idle event, which also moves the database
' ObjectModified and ObjectErased handlers over through a WithEvents field. Those handlers only
' mark parts of the project as outdated and queue one update, which runs when the editor becomes
' quiescent.
Imports TORTERIO.HMapSkNET.HMapSkTools
Imports TORTERIO.HMapSkNET.HMapSkTools.FzgTools
Imports HMapSkNET_UC
Imports Autodesk.AutoCAD.EditorInput
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Linq
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports CommandMethod = Autodesk.AutoCAD.Runtime.CommandMethodAttribute
Imports CommandFlags = Autodesk.AutoCAD.Runtime.CommandFlags

''' <summary>
''' All state is held in shared fields: the palette set, its two controls, the cached block paths
''' and the two value arrays. One set of this state therefore serves the whole AutoCAD session,
''' whichever document is current.
''' </summary>
Public Class AppLoad

#Region "App-Daten"
	Friend Const TORTERIOAppNameEDV As String = "HMapSK"
	Friend Const TORTERIOAppNameDOC As String = "HMapSK-Schleppkurven"
	Friend Const TORTERIOAppID As String = "5008"
	Friend Const TORTERIOActivationEMail As String = "register@vendor.example"
	Private Const AutoLoad As Boolean = False
	Friend Const TORTERIOAppSplashScreen As Boolean = True
	''' <summary>
	''' Passed as version and date to activateModuleManually and updateModules. Initialize does not
	''' use these fields; it builds its own version and date strings from the assembly.
	''' </summary>
	Friend Shared TORTERIOAppFileVer As String = ""
	Friend Shared TORTERIOAppFileDate As String = ""
	Friend Const AutoStartUpdate As Boolean = False
	''' <summary>
	''' Set to True by HMapSKLoad once the palette is visible. myFinalize does not reset it.
	''' </summary>
	Friend Shared isInitializedUC As Boolean = False
	''' <summary>
	''' Starts as True so that the first Initialize runs the license check. Once it is False, later
	''' checks are skipped and HMapSKLoad only adds the license error message.
	''' </summary>
	Private Shared isRegistered As Boolean = True
	Private Shared pActivationRetries As Int32 = 0
#End Region

	''' <summary>
	''' Initcde for the  module
	''' </summary>
	Public Class AppInitialize
		Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

		''' <summary>
		''' One flag covers both the BeginQuit and the DocumentBecameCurrent handler, since the two
		''' are always added and removed together. It is Friend because AppCommands.AppLoad sets it.
		''' </summary>
		Friend Shared pEventHandlerActive_BeginQuit As Boolean = False
		''' <summary>
		''' True while the one-shot Idle handler NewDoc_EventHandler is attached. It prevents a
		''' second copy of the handler from being attached when several document switches arrive
		''' before the next Idle.
		''' </summary>
		Private Shared NewDoc_EventHandlerActive As Boolean = False
		''' <summary>
		''' Holds the document that becomes active on the next Idle. If another switch happens
		''' before that Idle, this field is overwritten, so only the last switched-to document is
		''' applied.
		''' </summary>
		Private Shared NewDoc As Document = Nothing

		''' <summary>
		''' Runs once when AutoCAD loads the assembly. It checks the license, sets the apps root
		''' path in the settings, and builds the palette UI. It does not attach the document
		''' handlers; HMapSKLoad does that later.
		''' </summary>
		Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
			' Messages with an ID above this snapshot count as new.
			' MessagesErrOccured(msgCountAtStart) therefore ignores errors from before this load,
			' and loading is not blocked by them.
			Dim msgCountAtStart As Int64 = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
			Dim fi As IO.FileInfo = New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly().Location)
			' Only the major version number is passed to the registration check, for example "3"
			' for assembly version 3.2.
			Dim Bv As String = My.Application.Info.Version.Major.ToString()
			' The assembly file's last write time, formatted as an eight-digit yyyyMMdd string,
			' serves as the build date for the registration check.
			Dim Dt As String = fi.LastWriteTime.ToString("yyyyMMdd")
			Dim acadAppKey As String = HostApplicationServices.Current.MachineRegistryProductRootKey
			' Reads ProductName under the host's machine registry root. If the value is missing,
			' GetValue returns the default "", and the combined string then starts with "$$".
			Dim acadProdName As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & acadAppKey, "ProductName", "").ToString()
			' Product name and host version are joined with "$$" into one string for the
			' registration call.
			Dim acadMapVersion As String = acadProdName & "$$" & Application.Version.ToString()


			If isRegistered Then
				' A machine name that matches the Like pattern counts as registered without
				' calling the check. OrElse short-circuits, so TORTERIO_isregistered runs only
				' when the name does not match.
				isRegistered = System.Environment.MachineName.ToUpper() Like "TORTERIO_LT_*" OrElse RegUpdate.Registration.Registration.TORTERIO_isregistered(TORTERIOAppNameEDV, TORTERIOAppID, Bv, Dt, False, True, acadMapVersion, False)
			End If


			If isRegistered Then
				Dim pNETAssemblyLocation As String, pBinFolder As String, pAppFolder As String, pProgRootFolder As String
				Dim AcadAppsInProjPath As Boolean = False
				pNETAssemblyLocation = System.Reflection.Assembly.GetExecutingAssembly().Location
				' The path is cut at the last backslash three times, going up one folder each
				' time. For example, C:\P\App\bin\x.dll gives bin folder C:\P\App\bin, app folder
				' C:\P\App and root C:\P, and the stored apps path becomes "C:\P\".
				pBinFolder = Left(pNETAssemblyLocation, pNETAssemblyLocation.LastIndexOf("\"))
				pAppFolder = Left(pBinFolder, pBinFolder.LastIndexOf("\"))
				pProgRootFolder = Left(pAppFolder, pAppFolder.LastIndexOf("\"))
				' The value stored here is what getConfigBlockPaths puts in place of
				' <TORTERIOAcadAppsPath>. The project info block lookup in
				' HMapSK_ProjInfoBlockInsert also searches this path.
				My.Settings.TORTERIOAcadAppsPath = pProgRootFolder & "\"

				' Each loading step runs only if no error was logged since the snapshot. A failure
				' in one step therefore skips the steps after it.
				If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgCountAtStart) Then
					TORTERIOAcTools2.CommandLine.AcSendMessage("Loading HMapSK-Schleppkurven-Modules:", True, False, True)
				End If

				If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgCountAtStart) Then
					InitializeValues_UserInterface()
				End If

			Else
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error activating the license for HMapSK-Schleppkurven." & vbCrLf & "Please contact Sample Vendor ==> register@vendor.example", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
				isRegistered = False
			End If

			' All collected messages are shown once, here: license failure, path setup and UI
			' building alike.
			If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgCountAtStart) Then
				TORTERIOTools.TORTERIOMessaging.MessagesShow(msgCountAtStart, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
			End If

			' Cleanup runs before the throw, so no palette or handler is left behind. The
			' exception reaches the host as a failed load of the extension.
			If Not isRegistered Then
				myFinalize()
				Throw New Exception("Error during activation of module HMapSK-Schleppkurven.")
			End If

		End Sub

		''' <summary>
		''' Called by AutoCAD on unload. It uses the same cleanup as HMapSKUnLoad and BeginQuit.
		''' </summary>
		Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
			myFinalize()
		End Sub

		''' <summary>
		''' Returns True when a debugger is attached (no update is tried) or when the update call
		''' succeeds. It returns False when noUpdate.txt exists, because UpdateOK keeps its initial
		''' False, and also when DoUpdate throws; the error is then logged.
		''' </summary>
		Private Shared Function updateModules() As Boolean
			Dim UpdateOK As Boolean = False
			If Not System.Diagnostics.Debugger.IsAttached Then
				Dim sFile As String = ""
				' The marker file is looked for two folders above the application directory. For
				' C:\P\App\bin that is C:\P\noUpdate.txt.
				sFile = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "..\..\noUpdate.txt")
				If Not My.Computer.FileSystem.FileExists(sFile) Then
					Try
						Dim UpdatePattern As String
						' Only files that match this wildcard are passed to the update routine.
						UpdatePattern = "*Interop*.*"

						RegUpdate.Update.Update.DoUpdate_TORTERIOAcadAppsBaseNET(My.Application.Info.DirectoryPath, Reflection.Assembly.GetExecutingAssembly(), _
																							 UpdatePattern, False, True, TORTERIOAppID, TORTERIOAppNameEDV, TORTERIOAppFileVer, "")

						UpdateOK = True
					Catch ex As Exception
						TORTERIOTools.TORTERIOMessaging.MessageAdd2("Update failed", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All_ExceptDebugInfo, False, Nothing)
						UpdateOK = False
					End Try
				End If
			Else
				UpdateOK = True
			End If
			Return UpdateOK

		End Function

		''' <summary>
		''' Runs the same registration check as Initialize, but with the stored file version and
		''' date and without the host version string. Any exception is swallowed, and the result is
		''' then False.
		''' </summary>
		Public Shared Function activateModuleManually() As Boolean
			Dim ActivationOK As Boolean = False
			Try
				ActivationOK = RegUpdate.Registration.Registration.TORTERIO_isregistered(TORTERIOAppNameEDV, TORTERIOAppID, TORTERIOAppFileVer, TORTERIOAppFileDate, False, False, "", False)
			Catch ex As Exception
			End Try
			Return ActivationOK
		End Function


		''' <summary>
		''' Mainroutine to Load the interface into the Paletteset
		''' </summary>
		Friend Shared Sub InitializeValues_UserInterface()
			Dim LastMsgID As Int64 = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

			Try
				' Both controls are created once and reused until myFinalize disposes them with the
				' palette set, which is built while pAppPaletteSet is Nothing.
				If pHMapSKMainUI Is Nothing OrElse pHMapSKMainUI.IsDisposed Then pHMapSKMainUI = New UC_HMapSKMainUI
				If pHMapSKConfigUI Is Nothing OrElse pHMapSKConfigUI.IsDisposed Then pHMapSKConfigUI = New UC_HMapSKConfig

				' The palette set is built only while the field is Nothing. On a repeated call the
				' existing set is kept, and only the controls are recreated if they were disposed.
				If pAppPaletteSet Is Nothing Then
					'---Init UI
					Try
						' A palette set with a fixed GUID lets AutoCAD keep its position, size and
						' dock state between sessions.
						pAppPaletteSet = New Autodesk.AutoCAD.Windows.PaletteSet("HMapSKMainUIPalSet", New System.Guid("4A2F82E2-34D8-408d-8BBC-451687483EF6"))
						pAppPaletteSet.Add("HMapSKMain", pHMapSKMainUI)
						pAppPaletteSet.Add("Einstellungen", pHMapSKConfigUI)
						pAppPaletteSet.Visible = True
						' This minimum, 30 pixels wider than the main control's, is only
						' temporary: it is replaced by the fixed 280 x 680 at the end of this
						' block. HMapSKLoad then sets it again.
						pAppPaletteSet.MinimumSize = New System.Drawing.Size(pHMapSKMainUI.MinimumSize.Width + 30, pHMapSKMainUI.MinimumSize.Height)

						' On the very first start the palette is undocked, and it is hidden and
						' shown again so that the undocked state takes effect. The flag is then
						' saved, so this happens only once.
						If My.Settings.UCMainFirstStart Then
							pAppPaletteSet.Dock = Autodesk.AutoCAD.Windows.DockSides.None
							pAppPaletteSet.Visible = False
							pAppPaletteSet.Visible = True

							My.Settings.UCMainFirstStart = False
							My.Settings.Save()
						End If

						' From here on the user may dock the palette only on the left or the right
						' side.
						pAppPaletteSet.DockEnabled = Autodesk.AutoCAD.Windows.DockSides.Left Or Autodesk.AutoCAD.Windows.DockSides.Right

						pAppPaletteSet.MinimumSize = New System.Drawing.Size(280, 680)

					Catch ex As Exception
						' Errors while building the palette are logged, but the "loaded" message
						' is still sent afterwards. Initialize's error check then shows them.
						TORTERIOTools.TORTERIOMessaging.MessageAdd2("HMapSK-Schleppkurven loading - Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
					End Try

					'---Message: Finished Loading
					TORTERIOAcTools2.CommandLine.AcSendMessage("HMapSK-Schleppkurven loaded", True, False, True)
				End If

			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("HMapSK-Schleppkurven loading - Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			End Try

		End Sub


		''' <summary>
		''' Handlers to be removed on module unload
		''' - will be called before cleanup of the modules resources
		''' </summary>
		Public Shared Sub myFinalize()

			' Every cleanup step is attempted even if an earlier one throws. For example, a
			' failing RemoveHandler does not stop the palette from being closed and disposed.
			On Error Resume Next

			' Settings are saved first, so that the first-start flag and other changed values
			' persist even if a later step fails.
			My.Settings.Save()

			'---detach event handlers
			If pEventHandlerActive_BeginQuit Then
				' The handlers are removed only when the flag says they were added, so a second
				' myFinalize call does nothing here.
				RemoveHandler Application.BeginQuit, AddressOf BeginQuit
				RemoveHandler Application.DocumentManager.DocumentBecameCurrent, AddressOf DocumentBecameCurrent
				pEventHandlerActive_BeginQuit = False
			End If
			If NewDoc_EventHandlerActive Then
				' Detaches a pending one-shot Idle handler, so a document switch queued before
				' unload is not applied afterwards.
				RemoveHandler Application.Idle, AddressOf NewDoc_EventHandler
				NewDoc_EventHandlerActive = False
			End If
			' The quiescent-state handler was added to pDocActive's editor, so it can be removed
			' only while that document is still known. This is why the step comes before
			' pDocActive is cleared below.
			If pEventHandlerActivated AndAlso pDocActive IsNot Nothing Then
				RemoveHandler pDocActive.Editor.EnteringQuiescentState, AddressOf pDocDbActive_ObjectsChanged
				pEventHandlerActivated = False
			End If

			'---Close PaletteSet
			If pAppPaletteSet IsNot Nothing AndAlso Not pAppPaletteSet.IsDisposed Then
				' After Close and Dispose the field is set to Nothing. HMapSKLoad treats Nothing
				' as the sign to rebuild the UI.
				pAppPaletteSet.Close()
				' The palette set is disposed and the field is cleared, so the next load
				' builds it again.
				pAppPaletteSet.Dispose()
				pAppPaletteSet = Nothing
			End If

			'---clean-up UI
			If pHMapSKConfigUI IsNot Nothing AndAlso Not pHMapSKConfigUI.IsDisposed Then
				' Each control runs its own cleanup. The field is then cleared, so
				' InitializeValues_UserInterface creates a new control on the next load.
				pHMapSKConfigUI.myFinalize()
				pHMapSKConfigUI = Nothing
			End If

			If pHMapSKMainUI IsNot Nothing AndAlso Not pHMapSKMainUI.IsDisposed Then
				pHMapSKMainUI.myFinalize()
				pHMapSKMainUI = Nothing
			End If

			'---forget the active document and its project, so the next HMapSKLoad loads them anew
			pDocActive = Nothing
			' Setting the WithEvents field to Nothing detaches the ObjectModified and ObjectErased
			' handlers from the old database. The fields are cleared directly because the
			' DocumentActive setter reads .Database and would fail on Nothing.
			pDocDbActive = Nothing
			HMapSkProject.HMapSkProjectCurrentShared = Nothing

			On Error GoTo 0

		End Sub


		''' <summary>
		''' Runs the unload command when AutoCAD begins to quit, so settings are saved and the
		''' palette is disposed before exit.
		''' </summary>
		Public Shared Sub BeginQuit(sender As Object, e As EventArgs)
			AppCommands.AppUnLoad()
		End Sub

		''' <summary>
		''' Finds the document that just became current and, if it differs from the active one,
		''' defers the switch to the next Idle event. HMapSKLoad also calls it directly with Nothing
		''' arguments to pick up the current document.
		''' </summary>
		Public Shared Sub DocumentBecameCurrent(sender As Object, e As EventArgs)

			' This local variable hides the shared NewDoc field, which is why the field is written
			' below through its full name.
			Dim NewDoc As Document = Nothing
			' TryCast of Nothing gives Nothing. The direct call from HMapSKLoad therefore falls
			' back to MdiActiveDocument.
			Dim docCollArgs As DocumentCollectionEventArgs = TryCast(e, DocumentCollectionEventArgs)
			If docCollArgs IsNot Nothing AndAlso docCollArgs.Document IsNot Nothing AndAlso docCollArgs.Document.IsActive Then
				NewDoc = docCollArgs.Document
			Else
				NewDoc = Application.DocumentManager.MdiActiveDocument
			End If

			' A missing document or database leaves the active document unchanged.
			If NewDoc Is Nothing OrElse NewDoc.Database Is Nothing Then
				'----------------------------------
				'--in special cases there is no current document
				'----------------------------------
			Else

				' Switching back to the already active document queues nothing, so the project is
				' not reloaded without need.
				If NewDoc.Equals(AppLoad.AppInitialize.DocumentActive) Then
					'----------------------------------
					'--Document activated was already active
					'----------------------------------

				Else
					AppLoad.AppInitialize.NewDoc = NewDoc
					' Only one Idle handler is attached. If more switches come in before Idle,
					' they just replace the shared NewDoc.
					If Not NewDoc_EventHandlerActive Then
						NewDoc_EventHandlerActive = True
						AddHandler Application.Idle, AddressOf NewDoc_EventHandler
					End If
				End If

			End If

			Debug.Print("")

		End Sub

		''' <summary>
		''' Runs once per queued switch: it removes itself first, then makes the pending document
		''' active and reloads its project information.
		''' </summary>
		Private Shared Sub NewDoc_EventHandler(sender As Object, e As EventArgs)
			RemoveHandler Application.Idle, AddressOf NewDoc_EventHandler
			NewDoc_EventHandlerActive = False
			AppLoad.AppInitialize.DocumentActive = NewDoc
			NewDoc = Nothing
			' ObjectId.Null means no specific info block is given; getCurrentProjectInfo is left
			' to find the project for the document on its own.
			HMapSkProject.getCurrentProjectInfo(AppLoad.AppInitialize.DocumentActive, False, ObjectId.Null)

		End Sub

		''' <summary>
		''' Setting this property also sets the WithEvents database field. The database event
		''' handlers then follow the active document. The value must not be Nothing, because the
		''' setter reads its Database.
		''' </summary>
		Friend Shared Property DocumentActive As Autodesk.AutoCAD.ApplicationServices.Document
			Get
				Return pDocActive
			End Get
			Set(value As Autodesk.AutoCAD.ApplicationServices.Document)
				pDocActive = value
				' Assigning a WithEvents field detaches the Handles-bound handlers from the old
				' database and attaches them to this one.
				pDocDbActive = pDocActive.Database
			End Set
		End Property
		Private Shared pDocActive As Autodesk.AutoCAD.ApplicationServices.Document = Nothing

		Private Shared WithEvents pDocDbActive As Autodesk.AutoCAD.DatabaseServices.Database = Nothing
		''' <summary>
		''' Keeps at most one lock. A second call while a lock is held does nothing, and the call
		''' does nothing while no active document is set. The return value is always False, because
		''' Nothing converts to False.
		''' </summary>
		Friend Shared Function DocumentLock() As Boolean
			If pDocActive IsNot Nothing Then
				If pDocActiveLock Is Nothing Then
					pDocActiveLock = pDocActive.LockDocument()
				End If
			End If
			Return Nothing
		End Function
		''' <summary>
		''' Disposes the one held lock, if any, and clears the field, so DocumentLockIsActive
		''' reports False again. Like DocumentLock, it always returns False.
		''' </summary>
		Friend Shared Function DocumentUnLock() As Boolean
			If pDocActive IsNot Nothing Then
				If pDocActiveLock IsNot Nothing Then
					pDocActiveLock.Dispose()
					pDocActiveLock = Nothing
				End If
			End If
			Return Nothing
		End Function
		''' <summary>
		''' The drawing commands read this before they lock. A command called while a lock is
		''' already held then leaves the unlock to the caller that took the lock.
		''' </summary>
		Friend Shared Function DocumentLockIsActive() As Boolean
			Return (pDocActiveLock IsNot Nothing)
		End Function
		Private Shared pDocActiveLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing


		''' <summary>
		''' True while updateProjectMain runs, so that database changes made by the update itself do
		''' not queue another update.
		''' </summary>
		Private Shared pEventIsActive As Boolean = False
		''' <summary>
		''' True while an update is queued on EnteringQuiescentState. Both database handlers then
		''' return at once, so many changes in one command lead to a single update.
		''' </summary>
		Private Shared pEventHandlerActivated As Boolean = False

		''' <summary>
		''' Marks the project info block, the current alignment or one vehicle entry as outdated
		''' when that object is modified, and queues the update.
		''' </summary>
		Private Shared Sub pDocDbActive_ObjectModified(sender As Object, e As ObjectEventArgs) Handles pDocDbActive.ObjectModified
			If pEventIsActive Then Exit Sub
			If pEventHandlerActivated Then Exit Sub
			If HMapSkProject.HMapSkProjectCurrentShared Is Nothing Then Exit Sub
			' Returns unless the modified object is in AllObjIDs or is the project info block. The
			' block is compared by handle value, so it matches even when it is not in AllObjIDs.
			If Not HMapSkProject.HMapSkProjectCurrentShared.AllObjIDs.Contains(e.DBObject.ObjectId) AndAlso HMapSkProject.HMapSkProjectCurrentShared.pProjectInfoBlRefID.Handle.Value <> e.DBObject.ObjectId.Handle.Value Then Exit Sub

			Dim UpdateRequired As Boolean = False
			If HMapSkProject.HMapSkProjectCurrentShared.pProjectInfoBlRefID.Handle.Value = e.DBObject.ObjectId.Handle.Value Then
				'---At ProjInfoBlock
				HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_PROJBLOCK()
				UpdateRequired = True
			End If

			If HMapSkProject.HMapSkProjectCurrentShared.Alignment_isValid = True Then
				If HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent.ObjID = e.DBObject.ObjectId Then
					'---At Alignmet
					HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_ALIGNMENT()
					UpdateRequired = True
				End If
			End If

			' Any matching vehicle entry clears the whole list. Exit For stops the loop at once,
			' so the enumeration is not continued over a collection that was just cleared.
			If HMapSkProject.HMapSkProjectCurrentShared.FzgList_isValid Then
				For Each Fzg As cFZG In HMapSkProject.HMapSkProjectCurrentShared.FzgList_getCurrent.Values
					If Fzg.ObjID = e.DBObject.ObjectId Then
						'---At Fzg
						HMapSkProject.HMapSkProjectCurrentShared.FzgList_clear()
						HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_FZG()
						UpdateRequired = True
						Exit For
					End If
				Next
			End If

			' The update waits for EnteringQuiescentState, because the database may not be changed
			' from inside ObjectModified while the command that changed it is still running.
			If UpdateRequired AndAlso Not pEventHandlerActivated Then
				'--now it is time to update
				AddHandler pDocActive.Editor.EnteringQuiescentState, AddressOf pDocDbActive_ObjectsChanged

				pEventHandlerActivated = True
			End If
		End Sub

		''' <summary>
		''' Reacts only to erased objects that belong to the project. It checks the validity of the
		''' alignment and of the vehicle list, not which single object was erased.
		''' </summary>
		Private Shared Sub pDocDbActive_ObjectErased(sender As Object, e As ObjectErasedEventArgs) Handles pDocDbActive.ObjectErased
			If pEventIsActive Then Exit Sub
			If pEventHandlerActivated Then Exit Sub
			If HMapSkProject.HMapSkProjectCurrentShared Is Nothing Then Exit Sub
			' Unlike the modified handler, this has no separate check for the project info block,
			' so erasing that block causes an update only if it is listed in AllObjIDs.
			If Not HMapSkProject.HMapSkProjectCurrentShared.AllObjIDs.Contains(e.DBObject.ObjectId) Then Exit Sub

			Dim UpdateRequired As Boolean = False
			' The erased object is already erased here, so the alignment or vehicle chain that held
			' it no longer counts as valid: that is the one to clear.
			If Not HMapSkProject.HMapSkProjectCurrentShared.Alignment_isValid Then
				HMapSkProject.HMapSkProjectCurrentShared.Alignment_clear()
				HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_ALIGNMENT()
				UpdateRequired = True
			End If


			If Not HMapSkProject.HMapSkProjectCurrentShared.FzgList_isValid Then
				HMapSkProject.HMapSkProjectCurrentShared.FzgList_clear()
				HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_FZG()
				UpdateRequired = True
			End If

			' Queues the same single deferred update as the modified handler.
			If UpdateRequired AndAlso Not pEventHandlerActivated Then
				'--now it is time to update
				AddHandler pDocActive.Editor.EnteringQuiescentState, AddressOf pDocDbActive_ObjectsChanged

				pEventHandlerActivated = True
			End If
		End Sub

		''' <summary>
		''' Runs once, when the editor becomes quiescent after a change was queued. It rebuilds the
		''' project data and the UI through updateProjectMain.
		''' </summary>
		Private Shared Sub pDocDbActive_ObjectsChanged(sender As Object, e As EventArgs)
			'--now it is time to update

			RemoveHandler pDocActive.Editor.EnteringQuiescentState, AddressOf pDocDbActive_ObjectsChanged
			' The handler is removed and the flag cleared before the update, so the next change
			' after this update can queue a new one.
			pEventHandlerActivated = False

			' With pEventIsActive set, the database handlers ignore the objects that
			' updateProjectMain itself changes.
			pEventIsActive = True
			HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()
			pEventIsActive = False
		End Sub

	End Class

	''' <summary>
	''' Nothing before InitializeValues_UserInterface has run and again after myFinalize. The
	''' drawing commands read their text fields from it.
	''' </summary>
	Friend Shared ReadOnly Property HMapSkMainUI() As UC_HMapSKMainUI
		Get
			Return pHMapSKMainUI
		End Get
	End Property

	''' <summary>
	''' Shared and created at most once per load. Nothing means the UI must be built (HMapSKLoad); a
	''' disposed set is treated like a missing one.
	''' </summary>
	Private Shared WithEvents pAppPaletteSet As Autodesk.AutoCAD.Windows.PaletteSet = Nothing

	Private Shared pHMapSKMainUI As UC_HMapSKMainUI
	Private Shared pHMapSKConfigUI As UC_HMapSKConfig

	'------------------------------------
	'--zentrale Variablen
	'----------------------------------

	Public Shared Function getConfigBlockPaths() As String()
		' The result is cached after the first call, so later changes to HMapSKSymbolDir are
		' not seen. Both ";" and "," separate entries. For example, with apps path "C:\Apps\",
		' "<TORTERIOAcadAppsPath>Sym;D:\B" gives {"C:\Apps\Sym", "D:\B"}.
		If pConfigBlockPaths Is Nothing OrElse pConfigBlockPaths.GetUpperBound(0) < 0 Then
			' Commas and semicolons are both turned into one separator before the split. An empty
			' setting gives a one-element array holding "", which the cache check counts as
			' filled.
			pConfigBlockPaths = My.Settings.HMapSKSymbolDir.Replace(";", ",").Split(","c)

			If pConfigBlockPaths IsNot Nothing AndAlso pConfigBlockPaths.GetUpperBound(0) >= 0 Then
				For i = 0 To pConfigBlockPaths.GetUpperBound(0)
					' The placeholder is replaced in each entry. The apps path ends with a
					' backslash, so "<TORTERIOAcadAppsPath>Sym" becomes "C:\P\Sym".
					pConfigBlockPaths(i) = pConfigBlockPaths(i).Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)
				Next
			End If
		End If

		Return pConfigBlockPaths
	End Function
	Private Shared pConfigBlockPaths() As String

	''' <summary>
	''' LW and the properties below only forward to the main control's UC_HMapSKLenkWinkelSteuerung.
	''' They need pHMapSKMainUI to exist, and after myFinalize they throw NullReferenceException.
	''' </summary>
	Public Shared Property LW() As Double
		Get
			Return pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.LW
		End Get
		Set(ByVal value As Double)
			pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.LW = value
		End Set
	End Property

	''' <summary>
	''' Grows on demand in setLwMax and is not reset by myFinalize.
	''' </summary>
	Private Shared pLWMaxAll() As Double = Nothing

	''' <summary>
	''' Grows the array so that Index fits and keeps the existing values. For example, setLwMax(3,
	''' 40.0) on an empty array creates four slots, with 0 to 2 set to 0.0 and 3 set to 40.0.
	''' </summary>
	Public Shared Sub setLwMax(ByVal Index As Integer, ByVal Value As Double)

		If pLWMaxAll Is Nothing Then
			ReDim pLWMaxAll(Index)
		ElseIf Index > pLWMaxAll.GetUpperBound(0) Then
			ReDim Preserve pLWMaxAll(Index)
		End If

		pLWMaxAll(Index) = Value
		' Only slot 0 is mirrored into the main control, through LwMaxFirst.
		If Index = 0 Then LwMaxFirst = Value

	End Sub

	''' <summary>
	''' An index past the end gives 0 instead of an error. With three stored values, getLwMax(5)
	''' returns 0.
	''' </summary>
	Public Shared Function getLwMax(index As Int32) As Double
		If index > pLWMaxAll.GetUpperBound(0) Then
			Return 0
		Else
			Return pLWMaxAll(index)
		End If
	End Function

	Public Shared Property LwMaxFirst() As Double
		Get
			Return pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.LWMax
		End Get
		Set(ByVal value As Double)
			pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.LWMax = value
		End Set
	End Property

	Public Shared Property SpurPos() As Double
		Get
			Return pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpurPos
		End Get
		Set(ByVal value As Double)
			pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpurPos = value
		End Set
	End Property

	Public Shared Property SpurSegDist() As Double
		Get
			Return pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpurSegDist
		End Get
		Set(ByVal value As Double)
			pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpurSegDist = value
		End Set
	End Property

	Public Shared Property SpeedMS() As Double
		Get
			Return pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpeedMS
		End Get
		Set(ByVal value As Double)
			pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.SpeedMS = value
		End Set
	End Property
	''' <summary>
	''' Filled by setLwGroupMax in the same grow-on-demand way as pLWMaxAll.
	''' </summary>
	Private Shared pLwGroupMax() As Double


	''' <summary>
	''' An index past the end returns 0, in the same way as getLwMax.
	''' </summary>
	Public Shared Function getLwGroupMax(index As Int32) As Double
		If index > pLwGroupMax.GetUpperBound(0) Then
			Return 0
		Else
			Return pLwGroupMax(index)
		End If
	End Function

	''' <summary>
	''' Stores the value, growing the array if needed. Unlike setLwMax, slot 1 (not slot 0) is the
	''' one copied into the control's LwGroupMax.
	''' </summary>
	Public Shared Sub setLwGroupMax(ByVal Index As Integer, ByVal Value As Double)

		If pLwGroupMax Is Nothing Then
			ReDim pLwGroupMax(Index)
		ElseIf Index > pLwGroupMax.GetUpperBound(0) Then
			ReDim Preserve pLwGroupMax(Index)
		End If

		pLwGroupMax(Index) = Value

		If Index = 1 Then pHMapSKMainUI.UC_HMapSKLenkWinkelSteuerung.LwGroupMax = Value

	End Sub


	''' <summary>
	''' Holds the AutoCAD commands. The drawing commands work on AppInitialize.DocumentActive and
	''' the shared project, not on the document under the cursor.
	''' </summary>
	Public Class AppCommands

#Region "Einmalige App-Befehle"
		''' <summary>
		''' System variable values saved by HMapSK_ProjInfoBlockInsert. They are restored in
		''' HMapSK_ProjInfoBlockInsert_EvHandler2 once the INSERT command has finished.
		''' </summary>
		Private Shared pSysVarBAK_AttDia As Integer = 0
		Private Shared pSysVarBAK_AttReq As Integer = 0
		Private Shared pSysVarBAK_InsUnits As Int32 = 0
		Private Shared pSysVarBAK_FileDia As Int32 = 0

		''' <summary>
		''' Document that the insert handlers were attached to. It is kept so that exactly those
		''' handlers can be removed later.
		''' </summary>
		Private Shared pInsProjInfoBlockActiveDoc As Document = Nothing
		''' <summary>
		''' Set only when the four system variables were saved. Restoring is skipped otherwise, so
		''' stale zeros are never written back.
		''' </summary>
		Private Shared pInsProjInfoBlockSysVarSaved As Boolean = False
		''' <summary>
		''' Filled by the ObjectAppended handler with the ID of the inserted info block. It stays
		''' Null if no block with the matching name was appended.
		''' </summary>
		Private Shared pInsProjInfoBlockActive_InsertedBlRefID As ObjectId = ObjectId.Null

		''' <summary>
		''' Shows the palette, building it first if needed, and hooks the document handlers. If any
		''' error was logged during the call, all messages are shown and the module is unloaded
		''' again.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSKLoad", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoBlockEditor)>
		Public Shared Sub AppLoad()
			Dim msgCount As Int64 = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
			If isRegistered Then
				' A palette disposed by an earlier HMapSKUnLoad has left the field Nothing, so the
				' UI is built again here.
				If pAppPaletteSet Is Nothing Then
					'---try to reinitialize
					AppInitialize.InitializeValues_UserInterface()
				End If

				If pAppPaletteSet IsNot Nothing AndAlso Not pAppPaletteSet.IsDisposed Then
					Try
						pAppPaletteSet.Visible = True
						isInitializedUC = True

						' The minimum width follows the main control plus 30 pixels. A palette
						' that is already narrower is widened to it, while its height is kept.
						pAppPaletteSet.MinimumSize = New System.Drawing.Size(pHMapSKMainUI.MinimumSize.Width + 30, pHMapSKMainUI.MinimumSize.Height)
						If pAppPaletteSet.Size.Width < pAppPaletteSet.MinimumSize.Width Then
							pAppPaletteSet.Size = New System.Drawing.Size(pAppPaletteSet.MinimumSize.Width, pAppPaletteSet.Size.Height)
						End If

						' The BeginQuit and DocumentBecameCurrent handlers are attached once
						' per load; myFinalize detaches them. The flag covers both.
						If Not AppInitialize.pEventHandlerActive_BeginQuit Then
							AddHandler Application.BeginQuit, AddressOf AppInitialize.BeginQuit
							AddHandler Application.DocumentManager.DocumentBecameCurrent, AddressOf AppInitialize.DocumentBecameCurrent
							AppInitialize.pEventHandlerActive_BeginQuit = True
						End If
						' Called directly so that the document current at load time becomes the
						' active one on the next Idle, without waiting for a switch.
						AppInitialize.DocumentBecameCurrent(Nothing, Nothing)
					Catch ex As Exception
						TORTERIOTools.TORTERIOMessaging.MessageAdd2("UserInterface could not be activated", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
					End Try
				Else
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("UserInterface not initialzed", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
				End If
			Else
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error registering/activating HMapSK-License" & vbCrLf & "Please contact Sample Vendor (register@vendor.example)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			End If

			' Any error, license failure included, leads to cleanup, so a partly loaded palette
			' does not stay open.
			If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgCount) Then
				TORTERIOTools.TORTERIOMessaging.MessagesShow(msgCount, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
				AppInitialize.myFinalize()
			End If
		End Sub

		''' <summary>
		''' Session flag: the command runs in the application context, so it works no matter which
		''' document is current.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSKUnLoad", CommandFlags.Session Or CommandFlags.NoBlockEditor)>
		Public Shared Sub AppUnLoad()
			AppInitialize.myFinalize()
		End Sub

		''' <summary>
		''' Undocks the palette, moves it to the main window's location, and enlarges it if it is
		''' very narrow.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSKUnDock", CommandFlags.Session Or CommandFlags.NoBlockEditor)>
		Public Shared Sub AppUnDock()
			If pAppPaletteSet IsNot Nothing AndAlso Not pAppPaletteSet.IsDisposed Then
				pAppPaletteSet.Dock = Autodesk.AutoCAD.Windows.DockSides.None
				Dim appWinLoc As System.Drawing.Point
				appWinLoc = TORTERIOAcTools2.Application.getAppWindowLocation(Application.MainWindow)
				pAppPaletteSet.DeviceIndependentLocation = New System.Windows.Point(appWinLoc.X, appWinLoc.Y)


				If pAppPaletteSet.WindowState = 1 Then
					pAppPaletteSet.WindowState = 0
				End If

				' The palette is resized only when it is narrower than half its palette width. For
				' example, a width of 120 against a palette width of 300 is below 150, so the set
				' is resized to the palette's full size.
				If pAppPaletteSet.Size.Width < pAppPaletteSet.PaletteSize.Width / 2 Then
					pAppPaletteSet.Size = New System.Drawing.Size(CInt(pAppPaletteSet.PaletteSize.Width), CInt(pAppPaletteSet.PaletteSize.Height))
				End If

				' Brings the first palette, the main control, to the front.
				pAppPaletteSet.Activate(0)

				pHMapSKMainUI.Visible = True
			End If

		End Sub

		''' <summary>
		''' Inserts the project info block through a scripted -INSERT command. The command runs
		''' after this method returns, so two event handlers finish the work: one records the new
		''' block reference, and the other reads it in and restores the system variables.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_ProjInfoBlockInsert", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_ProjInfoBlockInsert()

			Dim trans As Transaction = Nothing

			Try
				Dim doc As Document = Application.DocumentManager.MdiActiveDocument
				trans = doc.Database.TransactionManager.StartTransaction

				' Looks up the block by name, also in the apps path. An empty result means it was
				' not found, and nothing is changed.
				Dim blName As String = TORTERIOAcTools2.Blocks.BlockNameToFullName(trans, doc, HMapSkTools.ProjInfoBlockTools.getProjInfoBlockName(), New String() {My.Settings.TORTERIOAcadAppsPath}, True)
				If blName.Trim.Length > 0 Then
					'--set not required system variables
					pSysVarBAK_AttDia = Integer.Parse(Application.GetSystemVariable("ATTDIA").ToString)
					pSysVarBAK_AttReq = Integer.Parse(Application.GetSystemVariable("ATTREQ").ToString)
					pSysVarBAK_InsUnits = Integer.Parse(Application.GetSystemVariable("INSUNITS").ToString)
					pSysVarBAK_FileDia = Integer.Parse(Application.GetSystemVariable("FILEDIA").ToString)
					' Marks the backups as valid before the variables are changed, so EvHandler2
					' restores them.
					pInsProjInfoBlockSysVarSaved = True

					' With all four set to 0, the inserted block takes default attribute values
					' without a dialog or prompt, INSERT uses no unit scaling, and file dialogs
					' are suppressed.
					Application.SetSystemVariable("ATTDIA", 0)
					Application.SetSystemVariable("ATTREQ", 0)
					Application.SetSystemVariable("INSUNITS", 0)
					Application.SetSystemVariable("FILEDIA", 0)

					'----shut down transaction
					trans.Commit()

					'---activate command line window and insert block
					TORTERIOAcTools2.CommandLine.AcSetFocus()
					' The handlers are attached before the command is sent, so the ObjectAppended
					' for the new block is caught.
					pInsProjInfoBlockActiveDoc = doc
					AddHandler pInsProjInfoBlockActiveDoc.Database.ObjectAppended, AddressOf HMapSK_ProjInfoBlockInsert_EvHandler
					AddHandler pInsProjInfoBlockActiveDoc.Editor.EnteringQuiescentState, AddressOf HMapSK_ProjInfoBlockInsert_EvHandler2

					' The scale is written with a period as the decimal separator, as the command
					' line needs. A setting of 1,5 becomes "1.5".
					Dim scaStr As String = My.Settings.HMapSK_ProjInfoBlockScale.ToString.Replace(",", ".")
					' Block name in quotes, then the Scale option with the set scale and the
					' Rotation option with 0. The command then waits at the insertion point
					' prompt, which the user answers.
					Dim cmdStr As String = "_-INSERT" & vbCr & """" & blName & """" & vbCr & "_S" & vbCr & scaStr & vbCr & "_R" & vbCr & "0" & vbCr
					TORTERIOAcTools2.CommandLine.AcSendCommand(cmdStr)

				Else
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block '" & HMapSkTools.ProjInfoBlockTools.getProjInfoBlockName() & "' not found, function cancelled.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
				End If

			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error inserting block, function cancelled.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
			End Try

		End Sub

		''' <summary>
		''' Records the most recently appended block reference whose name equals the info block
		''' name, compared without case. Other appended objects are ignored.
		''' </summary>
		Private Shared Sub HMapSK_ProjInfoBlockInsert_EvHandler(sender As Object, e As ObjectEventArgs)
			' The type must be exactly BlockReference; subclasses of it do not match.
			If e.DBObject.GetType.Equals(GetType(BlockReference)) Then
				If DirectCast(e.DBObject, BlockReference).Name.ToUpper = HMapSkTools.ProjInfoBlockTools.getProjInfoBlockName.ToUpper Then
					pInsProjInfoBlockActive_InsertedBlRefID = e.DBObject.ObjectId
				End If
			End If
		End Sub

		''' <summary>
		''' Fires once the command line is idle after INSERT, whether the insert finished or was
		''' cancelled. It removes both handlers so they fire only for this one insert.
		''' </summary>
		Private Shared Sub HMapSK_ProjInfoBlockInsert_EvHandler2(sender As Object, e As EventArgs)

			Dim accel As Boolean = False
			If pInsProjInfoBlockActiveDoc IsNot Nothing Then
				RemoveHandler pInsProjInfoBlockActiveDoc.Database.ObjectAppended, AddressOf HMapSK_ProjInfoBlockInsert_EvHandler
				RemoveHandler pInsProjInfoBlockActiveDoc.Editor.EnteringQuiescentState, AddressOf HMapSK_ProjInfoBlockInsert_EvHandler2

				' A Null ID, meaning no matching block was appended, or an erased one skips the
				' project reload.
				If pInsProjInfoBlockActive_InsertedBlRefID.IsValid AndAlso Not pInsProjInfoBlockActive_InsertedBlRefID.IsErased Then
					HMapSkProject.getCurrentProjectInfo(pInsProjInfoBlockActiveDoc, False, pInsProjInfoBlockActive_InsertedBlRefID)
				End If
			End If

			' The saved values are restored even when no block was inserted.
			If pInsProjInfoBlockSysVarSaved Then
				'--set not required system variables
				Application.SetSystemVariable("ATTDIA", pSysVarBAK_AttDia)
				Application.SetSystemVariable("ATTREQ", pSysVarBAK_AttReq)
				Application.SetSystemVariable("INSUNITS", pSysVarBAK_InsUnits)
				Application.SetSystemVariable("FILEDIA", pSysVarBAK_FileDia)

				pInsProjInfoBlockSysVarSaved = False
			End If
			' Both fields are reset, so the next insert starts from a clean state.
			pInsProjInfoBlockActiveDoc = Nothing
			pInsProjInfoBlockActive_InsertedBlRefID = ObjectId.Null

			TORTERIOAcTools2.CommandLine.AcSendCommandPrompt()
		End Sub

		''' <summary>
		''' Lets the user pick an existing info block and makes it the current project. The UI
		''' update runs after the transaction is disposed.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_ProjInfoBlockSelect", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_ProjInfoBlockSelect()

			'---call order to update interface if appropriate
			Dim trans As Transaction = Nothing
			Dim uiUpdateRequired As Boolean = False

			Try
				Dim doc As Document = Application.DocumentManager.MdiActiveDocument
				trans = doc.Database.TransactionManager.StartTransaction
				TORTERIOAcTools2.CommandLine.AcSetFocus()
				' The transaction only supports the selection and is disposed right after it
				' without Commit, so nothing is written.
				Dim id As ObjectId = TORTERIOAcTools2.Selection.selectSingle_byBlockName(trans, doc, HMapSkTools.ProjInfoBlockTools.getProjInfoBlockName, vbCrLf & "HMapSK-Schleppkurven ProjektInformationsBlock wählen: ")
				trans.Dispose()
				trans = Nothing
				' Cancelling the pick gives an invalid ID, and nothing changes.
				If id.IsValid AndAlso Not id.IsErased Then

					HMapSkProject.getCurrentProjectInfo(doc, False, id)

					If HMapSkProject.HMapSkProjectCurrentShared IsNot Nothing Then
						'--Set Update-Marker for UserInterface -- actucal update will follow after cancel of function
						HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_PROJBLOCK()
						uiUpdateRequired = True
					End If

				End If

			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error inserting block, function cancelled.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
			End Try

			' The UI update runs after the Finally block, so the selection transaction is already
			' closed when updateProjectMain works on the drawing.
			If uiUpdateRequired Then HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()

			TORTERIOAcTools2.CommandLine.AcSendCommandPrompt()

		End Sub

		''' <summary>
		''' Sets the curve the user picks as the alignment of the current project. If no project is
		''' loaded, it first runs the block selection command.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_ProjInfoSetAchseVerweis", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_ProjInfoSetAchseVerweis()

			'---call order to update interface if appropriate
			Dim doc As Document = Nothing
			Dim docl As DocumentLock = Nothing
			Dim trans As Transaction = Nothing
			Dim uiUpdateRequired As Boolean = False

			Try
				doc = Application.DocumentManager.MdiActiveDocument
				' The Session flag means the command is not inside a document context, so the
				' document is locked by hand before it is changed.
				docl = doc.LockDocument
				trans = doc.Database.TransactionManager.StartTransaction

				' If no project is found, the user is asked to pick an info block, and the lookup
				' is run again.
				Dim pInfo As HMapSkProject = HMapSkProject.getCurrentProjectInfo(doc, False, ObjectId.Null)
				If pInfo Is Nothing OrElse HMapSkProject.HMapSkProjectCurrentShared Is Nothing Then
					AppCommands.HMapSK_ProjInfoBlockSelect()
					pInfo = HMapSkProject.getCurrentProjectInfo(doc, False, ObjectId.Null)
				End If

				If pInfo IsNot Nothing AndAlso HMapSkProject.HMapSkProjectCurrentShared IsNot Nothing Then
					' The curve is opened for reading only. Alignment_setToCurve gets the
					' transaction and the curve's ID.
					Dim alignCS As Curve = TORTERIOAcTools2.Selection.selectSingleCurve(trans, doc, vbCrLf & "Zugachse für ProjektInformationsBlock wählen: ", Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, False)
					If alignCS IsNot Nothing Then
						HMapSkProject.HMapSkProjectCurrentShared.Alignment_setToCurve(trans, alignCS.ObjectId)
						doc.Editor.UpdateScreen()

						'--Set Update-Marker for UserInterface -- actucal update will follow after cancel of function
						HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_ALIGNMENT()
						uiUpdateRequired = True
					End If
				Else
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Projektinfoblock aktiviert, Funktion abgebrochen", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
				End If
				' The commit covers the alignment change and also the case where nothing was
				' picked.
				trans.Commit()

			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
				If docl IsNot Nothing Then
					docl.Dispose()
					docl = Nothing
				End If
			End Try

			' The update runs after the lock is released and the transaction disposed, so it works
			' on the committed state.
			If uiUpdateRequired Then HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()

			TORTERIOAcTools2.CommandLine.AcSendCommandPrompt()

		End Sub

		''' <summary>
		''' Same flow as the alignment command, but it sets the picked block reference as the first
		''' vehicle. Only pInfo is checked here, not the shared project.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_ProjInfoSetFzgVerweis", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_ProjInfoSetFzgVerweis()

			'---call order to update interface if appropriate
			Dim doc As Document = Nothing
			Dim docl As DocumentLock = Nothing
			Dim trans As Transaction = Nothing
			Dim uiUpdateRequired As Boolean = False

			Try
				doc = Application.DocumentManager.MdiActiveDocument
				docl = doc.LockDocument
				trans = doc.Database.TransactionManager.StartTransaction

				Dim pInfo As HMapSkProject = HMapSkProject.getCurrentProjectInfo(doc, False, ObjectId.Null)
				If pInfo Is Nothing Then
					AppCommands.HMapSK_ProjInfoBlockSelect()
					pInfo = HMapSkProject.getCurrentProjectInfo(doc, False, ObjectId.Null)
				End If

				If pInfo IsNot Nothing Then
					' TryCast returns Nothing for any pick that is not a block reference, which
					' cancels without a message.
					Dim bref As BlockReference = TryCast(TORTERIOAcTools2.Selection.selectSingle_byGeomName(trans, doc, vbCrLf & "HMapSK-Schleppkurven Zugfahrzeug wählen: ", GetType(BlockReference).Name, OpenMode.ForRead), BlockReference)
					If bref IsNot Nothing Then
						HMapSkProject.HMapSkProjectCurrentShared.FzgList_setToFzg1BlockCurve(trans, bref.ObjectId)

						'--Set Update-Marker for UserInterface -- actucal update will follow after cancel of function
						HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_FZG()
						uiUpdateRequired = True
					End If

				Else
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Projektinfoblock aktiviert, Funktion abgebrochen", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
				End If
				trans.Commit()

			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
				If docl IsNot Nothing Then
					docl.Dispose()
					docl = Nothing
				End If
			End Try

			If uiUpdateRequired Then HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()

			TORTERIOAcTools2.CommandLine.AcSendCommandPrompt()
		End Sub



		''' <summary>
		''' Draws the vehicle along the current alignment at the positions typed into the main
		''' control: one position, or a range with a step.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_FzgDraw", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_FzgDraw()
			Dim Doc As Document = Nothing
			' The lock state is read before locking. If a caller already holds a lock, this
			' command does not release it in its Finally block.
			Dim IsDocLocked As Boolean = AppInitialize.DocumentLockIsActive()
			Dim trans As Transaction = Nothing

			Try
				Doc = AppInitialize.DocumentActive
				If Not IsDocLocked Then AppInitialize.DocumentLock()
				trans = Doc.Database.TransactionManager.StartTransaction
				Dim bt As BlockTableRecord = TORTERIOAcTools2.Blocks.getModelSpace(trans, Doc.Database, OpenMode.ForWrite)
				Dim FzgLayerID As ObjectId = TORTERIOAcTools2.General.createLayer(trans, Doc.Database, My.Settings.HMapSK_FzgLayerName, My.Settings.HMapSK_FzgLayerColorIndex, -1, 0.0, "", True, True, 0)

				' Val reads only the leading number and Int rounds down, so "12.7" gives 12 and
				' empty or non-numeric text gives 0. Val stops at a comma, so "3,5" gives 3.
				Dim LWPosStart As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosStart.Text))
				Dim LWPosEnd As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosEnd.Text))
				Dim LWPosStep As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosStepSize.Text))

				' A range is drawn only when end > start and step > 0. For example, start 10, end
				' 50 and step 20 calls drawFzgMultiple, while start 10, end 10 draws the single
				' position 10.
				If LWPosEnd > LWPosStart AndAlso LWPosStep > 0 Then
					HMapSkProject.HMapSkProjectCurrentShared.drawFzgMultiple(trans, Doc, bt, FzgLayerID, HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent(), LWPosStart, LWPosEnd, LWPosStep,
																									 HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist, False, Nothing)
				Else
					HMapSkProject.HMapSkProjectCurrentShared.drawFzgSingle(trans, Doc, bt, FzgLayerID, HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent(), LWPosStart,
																									HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist, False, Nothing, False)
				End If


				' Without this commit the drawn objects are discarded when Dispose runs in
				' Finally.
				trans.Commit()
			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zeichnen des Fahrzeugs", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
				If Not IsDocLocked Then AppInitialize.DocumentUnLock()
			End Try
		End Sub


		''' <summary>
		''' Same as HMapSK_FzgDraw, but it passes True and the Hatch type, so that only hatch
		''' objects are drawn.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_FzgDrawHatchOnly", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_FzgDrawHatchOnly()
			Dim Doc As Document = Nothing
			Dim IsDocLocked As Boolean = AppInitialize.DocumentLockIsActive()
			Dim trans As Transaction = Nothing

			Try
				Doc = AppInitialize.DocumentActive
				If Not IsDocLocked Then AppInitialize.DocumentLock()
				trans = Doc.Database.TransactionManager.StartTransaction
				Dim bt As BlockTableRecord = TORTERIOAcTools2.Blocks.getModelSpace(trans, Doc.Database, OpenMode.ForWrite)
				Dim FzgLayerID As ObjectId = TORTERIOAcTools2.General.createLayer(trans, Doc.Database, My.Settings.HMapSK_FzgLayerName, My.Settings.HMapSK_FzgLayerColorIndex, -1, 0.0, "", True, True, 0)
				Dim LWPosStart As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosStart.Text))
				Dim LWPosEnd As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosEnd.Text))
				Dim LWPosStep As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosStepSize.Text))

				If LWPosEnd > LWPosStart AndAlso LWPosStep > 0 Then
					HMapSkProject.HMapSkProjectCurrentShared.drawFzgMultiple(trans, Doc, bt, FzgLayerID, HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent(), LWPosStart, LWPosEnd, LWPosStep,
																									 HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist,
																									 True, GetType(Hatch))
				Else
					HMapSkProject.HMapSkProjectCurrentShared.drawFzgSingle(trans, Doc, bt, FzgLayerID, HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent(), LWPosStart,
																									HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist, True, GetType(Hatch), False)
				End If

				trans.Commit()
			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zeichnen des Fahrzeugs", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
				If Not IsDocLocked Then AppInitialize.DocumentUnLock()
			End Try
		End Sub

		''' <summary>
		''' Same as HMapSK_FzgDraw, but it passes True and the Region type, so that only region
		''' objects are drawn.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_FzgDrawRegionOnly", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_FzgDrawRegionOnly()
			Dim Doc As Document = Nothing
			Dim IsDocLocked As Boolean = AppInitialize.DocumentLockIsActive()
			Dim trans As Transaction = Nothing

			Try
				Doc = AppInitialize.DocumentActive
				If Not IsDocLocked Then AppInitialize.DocumentLock()
				trans = Doc.Database.TransactionManager.StartTransaction
				Dim bt As BlockTableRecord = TORTERIOAcTools2.Blocks.getModelSpace(trans, Doc.Database, OpenMode.ForWrite)
				Dim FzgLayerID As ObjectId = TORTERIOAcTools2.General.createLayer(trans, Doc.Database, My.Settings.HMapSK_FzgLayerName, My.Settings.HMapSK_FzgLayerColorIndex, -1, 0.0, "", True, True, 0)
				Dim LWPosStart As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosStart.Text))
				Dim LWPosEnd As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosEnd.Text))
				Dim LWPosStep As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosStepSize.Text))

				If LWPosEnd > LWPosStart AndAlso LWPosStep > 0 Then
					HMapSkProject.HMapSkProjectCurrentShared.drawFzgMultiple(trans, Doc, bt, FzgLayerID, HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent(), LWPosStart, LWPosEnd, LWPosStep,
																									 HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist,
																									 True, GetType(Region))
				Else
					HMapSkProject.HMapSkProjectCurrentShared.drawFzgSingle(trans, Doc, bt, FzgLayerID, HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent(), LWPosStart,
																									HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist, True, GetType(Region), False)
				End If

				trans.Commit()
			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zeichnen des Fahrzeugs", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
				If Not IsDocLocked Then AppInitialize.DocumentUnLock()
			End Try
		End Sub


		''' <summary>
		''' Draws the marks for one position or a range, on the layer set for these marks (not the
		''' vehicle layer).
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_FzgDrawLWUeberSchreitungen", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_FzgDrawLWUeberSchreitungen()
			Dim Doc As Document = Nothing
			Dim IsDocLocked As Boolean = AppInitialize.DocumentLockIsActive()
			Dim trans As Transaction = Nothing

			Try
				Doc = AppInitialize.DocumentActive
				If Not IsDocLocked Then AppInitialize.DocumentLock()
				trans = Doc.Database.TransactionManager.StartTransaction
				Dim bt As BlockTableRecord = TORTERIOAcTools2.Blocks.getModelSpace(trans, Doc.Database, OpenMode.ForWrite)
				Dim FzgLayerID As ObjectId = TORTERIOAcTools2.General.createLayer(trans, Doc.Database, My.Settings.HMapSK_MarkLWMaxLayerName, My.Settings.HMapSK_MarkLWMaxLayerColorIndex, -1, 0.0, "", True, True, 0)

				Dim LWPosStart As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosStart.Text))
				Dim LWPosEnd As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosEnd.Text))
				Dim LWPosStep As Int32 = Int(Val(HMapSkMainUI.TXT_FzgPosStepSize.Text))

				' An invalid range or step is reduced to the start position alone (one step of 1),
				' instead of switching to a separate single-position call.
				If LWPosEnd <= LWPosStart OrElse LWPosStep <= 0 Then LWPosEnd = LWPosStart : LWPosStep = 1

				' After the check above, end is never below start and the step is at least 1. For
				' example, start 20, end 5 and step 10 becomes end 20 and step 1.
				HMapSkProject.HMapSkProjectCurrentShared.drawFzgLWUeberschreitungen(trans, Doc, bt, FzgLayerID, HMapSkProject.HMapSkProjectCurrentShared.Alignment_getCurrent(), LWPosStart, LWPosEnd, LWPosStep, HMapSkProject.HMapSkProjectCurrentShared.pProjGlobalInfo.AchseSegDist)
				trans.Commit()
			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zeichnen des Fahrzeugs", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
				If Not IsDocLocked Then AppInitialize.DocumentUnLock()
			End Try
		End Sub


		''' <summary>
		''' Builds the Sichtfeld lines for the first quick-draw vehicle. Boundaries are the
		''' quick-draw objects plus every valid vehicle in the project list. The lines are trimmed,
		''' can be hatched, and are drawn on the result layer.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_SichtfeldDraw", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_SichtfeldDraw()

			Dim LastMSGCntr As Int64 = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
			Dim Doc As Document = Nothing
			Dim IsDocLocked As Boolean = AppInitialize.DocumentLockIsActive()
			Dim trans As Transaction = Nothing

			Try
				' Without a loaded project and a valid vehicle list, nothing is locked or opened,
				' and only a message is logged.
				If HMapSkProject.HMapSkProjectCurrentShared IsNot Nothing AndAlso HMapSkProject.HMapSkProjectCurrentShared.FzgList_isValid Then
					Doc = AppInitialize.DocumentActive
					If Not IsDocLocked Then AppInitialize.DocumentLock()
					trans = Doc.Database.TransactionManager.StartTransaction
					Dim bt As BlockTableRecord = TORTERIOAcTools2.Blocks.getModelSpace(trans, Doc.Database, OpenMode.ForWrite)

					Dim FzgIDs As ObjectIdCollection = FzgOnTrack.HMapSKSichtFeldLines.getFzgQD_ObjIDs()
					' The first quick-draw ID serves as the reference vehicle. An empty
					' collection, or an object that is not a block reference, throws, and the
					' Catch logs the Sichtfeld error.
					Dim fzgBlRef As BlockReference = trans.GetObject(FzgIDs(0), OpenMode.ForRead)
					If fzgBlRef IsNot Nothing Then

						' The project's valid vehicles are added to the same collection, so they
						' also act as cutting boundaries.
						For Each Fzg As cFZG In HMapSkProject.HMapSkProjectCurrentShared.FzgList_getCurrent.Values
							If Fzg.isValid Then FzgIDs.Add(Fzg.ObjID)
						Next

						Dim SichtfeldErgLayerID As ObjectId = ObjectId.Null
						' The result layer is created only when no suffix is set. With a suffix,
						' ObjectId.Null is passed on as the layer ID.
						If My.Settings.HMapSK_SichtFeldErgLayerSuffix Is Nothing OrElse My.Settings.HMapSK_SichtFeldErgLayerSuffix.Length = 0 Then
							SichtfeldErgLayerID = TORTERIOAcTools2.General.createLayer(trans, Doc.Database, My.Settings.HMapSK_SichtFeldErgLayerName, 7, -1, 0.0, "", True, True, 0)
						End If


						' The Sichtfeld definition lines are read from the reference block for the
						' type chosen in the main control's combo box.
						Dim _SFConfig As FzgOnTrack.HMapSKSichtFeldLines = FzgOnTrack.HMapSKSichtFeldLines.getSichtFeldDefs(trans, fzgBlRef, HMapSkMainUI.COMB_SichtFeldType.Text)
						If _SFConfig IsNot Nothing AndAlso _SFConfig.LineCount > 0 Then

							' When cutting curves are found, the lines are trimmed from the
							' vehicle's insertion point. Hatches are added only if the hatch
							' setting is on and grouping succeeds.
							If _SFConfig.getCuttingCurves(Doc, trans, FzgIDs) = True Then

								Dim sichtFCol As New DBObjectCollection

								Dim fzgPos As Point3d = fzgBlRef.Position
								If _SFConfig.trimSichtFeldLinien(fzgPos) Then
									If My.Settings.HMapSK_SichtFeldDrawOnline_Hatch Then
										' Grouping receives 0.12 as the distance. The hatch call
										' receives it divided by 1000, that is 0.00012, together
										' with the 0.75 segment length.
										Dim groupDist As Double = 0.12            'm
										Dim segmLMax As Double = 0.75
										If _SFConfig.groupSichtFeldLinien(groupDist, 0.75) Then
											_SFConfig.drawSichtFeldHatches(trans, bt, SichtfeldErgLayerID, groupDist / 1000.0, segmLMax)
										End If

									End If

								End If
							Else
								' With no cutting curves, a message is printed only when the
								' online-draw setting is off.
								If My.Settings.HMapSK_SichtFeldDrawOnline = True Then
									'-no message
								Else
									TORTERIOAcTools2.CommandLine.AcSendMessage(vbCr & "keine Grenzeelemente fuer Sichtfeld gewaehlt!", True, False, True)
								End If
							End If

							' The lines are drawn whether or not trimming took place. The result
							' is not used.
							If _SFConfig.drawSichtFeldLinien(Doc, trans, bt, SichtfeldErgLayerID) = True Then
							End If

							'--------------------------------------------------------------------------------------------

							trans.Commit()
						Else
							' This path skips the Commit, so the transaction is disposed and
							' nothing from this call is kept.
							TORTERIOTools.TORTERIOMessaging.MessageAdd2("Aus gezeigter Fahrzeugblockreferenz konnten keine SichtFeld-Definitionslinien erkannt werden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
						End If

					Else
						TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine HMapSK FZG1-information zugänglich, Funktion abgebrochen.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)

					End If

				Else
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine HMapSK Projektinformation zugänglich, Funktion abgebrochen.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)

				End If

			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erzeugen der Sichtfeldlinien.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
				If Not IsDocLocked Then AppInitialize.DocumentUnLock()
			End Try

			If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(LastMSGCntr) Then
				TORTERIOTools.TORTERIOMessaging.MessagesShow(LastMSGCntr, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
			End If

		End Sub

		''' <summary>
		''' Erases every object on the Sichtfeld result layer. With a suffix set, it erases the
		''' objects on every layer whose name ends in that suffix.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_SichtfeldErase", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_SichtfeldErase()
			Dim LastMSGCntr As Int64 = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
			Dim Doc As Document = Nothing
			Dim IsDocLocked As Boolean = AppInitialize.DocumentLockIsActive()
			Dim trans As Transaction = Nothing

			Try
				Doc = AppInitialize.DocumentActive
				If Not IsDocLocked Then AppInitialize.DocumentLock()
				trans = Doc.Database.TransactionManager.StartTransaction

				Dim selset As SelectionSet = Nothing
				' Without a suffix the exact result layer name is the filter, and with one the
				' wildcard "*" followed by the suffix is used, in the same way as the layer choice
				' in HMapSK_SichtfeldDraw.
				If My.Settings.HMapSK_SichtFeldErgLayerSuffix Is Nothing OrElse My.Settings.HMapSK_SichtFeldErgLayerSuffix.Length = 0 Then
					selset = TORTERIOAcTools2.Selection.getSelectionSet_ByObjectType(Doc.Editor, "*", My.Settings.HMapSK_SichtFeldErgLayerName, True, False, "")
				Else
					selset = TORTERIOAcTools2.Selection.getSelectionSet_ByObjectType(Doc.Editor, "*", "*" & My.Settings.HMapSK_SichtFeldErgLayerSuffix, True, False, "")
				End If


				' The commit happens only when something was selected. With an empty selection the
				' transaction is disposed unchanged.
				If selset IsNot Nothing AndAlso selset.GetObjectIds.Length > 0 Then
					For Each sObj As SelectedObject In selset
						If sObj.ObjectId.IsValid AndAlso Not sObj.ObjectId.IsErased Then
							' Erase(True) erases the object. Objects already erased are skipped by
							' the check above.
							trans.GetObject(sObj.ObjectId, OpenMode.ForWrite).Erase(True)
						End If
					Next
					trans.Commit()
				End If

			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Löschen der Elemente von Sichtbereich-Ergebnis-Layer-", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
				If Not IsDocLocked Then AppInitialize.DocumentUnLock()
			End Try

			If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(LastMSGCntr) Then
				TORTERIOTools.TORTERIOMessaging.MessagesShow(LastMSGCntr, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
			End If


		End Sub


		''' <summary>
		''' Removes all quick-draw objects, then marks the quick-draw vehicles, curves and diagrams
		''' as outdated for the next UI update.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_QuickDrawClear", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_QuickDrawClear()
			Dim LastMSGCntr As Int64 = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
			Dim Doc As Document = Nothing
			Dim IsDocLocked As Boolean = AppInitialize.DocumentLockIsActive()
			Dim trans As Transaction = Nothing

			Try
				Doc = AppInitialize.DocumentActive
				If Not IsDocLocked Then AppInitialize.DocumentLock()
				trans = Doc.Database.TransactionManager.StartTransaction

				HMapSkTools.FzgOnTrack.eraseQDObjects(trans, False)
				trans.Commit()
				'---set UpdateMarkers for user-interface
				If HMapSkProject.HMapSkProjectCurrentShared IsNot Nothing Then
					' The markers are set only after the commit, so they describe the state that
					' was written.
					HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_QDFZG()
					HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_CURVES()
					HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_DIAGRAMS()
				End If
			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Löschen der QuickDraw-Elemente-", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
				If Not IsDocLocked Then AppInitialize.DocumentUnLock()
			End Try

			If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(LastMSGCntr) Then
				TORTERIOTools.TORTERIOMessaging.MessagesShow(LastMSGCntr, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
			End If

		End Sub

		''' <summary>
		''' Turns the quick-draw objects the user picks into permanent ones: it strips their
		''' extended data down to the entries kept below and moves them to the layer name without
		''' the quick-draw suffix.
		''' </summary>
		<CommandMethod("HMapSK", "HMapSK_QuickDrawFixObjects", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
		Public Shared Sub HMapSK_QuickDrawFixObjects()
			Dim LastMSGCntr As Int64 = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
			Dim Doc As Document = Nothing
			Dim IsDocLocked As Boolean = AppInitialize.DocumentLockIsActive()
			Dim trans As Transaction = Nothing

			Try
				Doc = AppInitialize.DocumentActive
				' The user picks the objects before any lock or transaction is taken. An empty or
				' cancelled pick does nothing else.
				Dim selset As SelectionSet = TORTERIOAcTools2.Selection.getSelectionSet_ByObjectType(Doc.Editor, "*", "*" & My.Settings.HMapSK_QuickDrawLayerSuffix, True, True, vbCr & "zu fixierende Elemente wählen: ")
				If selset IsNot Nothing AndAlso selset.GetObjectIds.Length > 0 Then
					If Not IsDocLocked Then AppInitialize.DocumentLock()
					trans = Doc.Database.TransactionManager.StartTransaction
					Dim bt As BlockTableRecord = TORTERIOAcTools2.Blocks.getModelSpace(trans, Doc.Database, OpenMode.ForWrite)
					For Each sObj As SelectedObject In selset
						If sObj.ObjectId.IsValid AndAlso Not sObj.ObjectId.IsErased Then
							Dim ent As Entity = trans.GetObject(sObj.ObjectId, OpenMode.ForWrite)
							' Only application-name entries (code 1001) and extended-data
							' string entries (code 1000) are kept. All other xdata values
							' are dropped.
							If ent.XData IsNot Nothing AndAlso ent.XData.AsArray IsNot Nothing AndAlso ent.XData.AsArray.GetUpperBound(0) >= 0 Then
								Dim rbNew As New ResultBuffer

								For Each xDval As TypedValue In ent.XData.AsArray()
									If xDval.TypeCode = DxfCode.ExtendedDataRegAppName Then
										rbNew.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, xDval.Value.ToString))
									End If
									If xDval.TypeCode = DxfCode.ExtendedDataAsciiString Then
										rbNew.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, xDval.Value.ToString))
									End If
								Next

								ent.XData = rbNew
							End If

							Dim lay As LayerTableRecord = trans.GetObject(ent.LayerId, OpenMode.ForRead)
							' The suffix length is cut off the end of the layer name. Layer
							' "Fzg_QD" with suffix "_QD" gives Left("Fzg_QD", 3), that is "Fzg".
							Dim Layer_non_originalname As String = Left(lay.Name, lay.Name.Length - My.Settings.HMapSK_QuickDrawLayerSuffix.Length)
							' The target layer is created or fetched with the source layer's color
							' index, so the fixed objects keep that color.
							Dim LayerId As ObjectId = TORTERIOAcTools2.General.createLayer(trans, Doc.Database, Layer_non_originalname, lay.Color.ColorIndex, -1, 0.0, "", True, True, 0)
							ent.LayerId = LayerId
						End If
					Next
					trans.Commit()

					' The vehicles are marked as outdated and the UI is updated right away, inside
					' this command and before the lock is released.
					HMapSkProject.HMapSkProjectCurrentShared.setUpdateNeeded_FZG()
					HMapSkProject.HMapSkProjectCurrentShared.updateProjectMain()

				End If
			Catch ex As Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Löschen der QuickDraw-Elemente-", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
			Finally
				If trans IsNot Nothing Then
					trans.Dispose()
					trans = Nothing
				End If
				If Not IsDocLocked Then AppInitialize.DocumentUnLock()
			End Try

			If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(LastMSGCntr) Then
				TORTERIOTools.TORTERIOMessaging.MessagesShow(LastMSGCntr, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
			End If

		End Sub

#End Region


	End Class

End Class
