' Checks, inside Outlook, whether the user has created a new mail folder directly under the Inbox
' with the name given by the "var_folder_name" resource. PreInit validates the environment, saves
' registry and user settings, and shows the Inbox maximized. InitComplete removes exercise folders
' and any existing matching folder, and records the Inbox subfolders as a baseline in
' listInitFolder. Test and TestComplete treat any subfolder whose EntryID is missing from that
' baseline as new. Test scores the new folders, and TestComplete deletes them and restores the
' saved settings, so InitComplete has to run before either of them.
Imports Microsoft.Office.Interop.Outlook
Imports System.Linq

Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class AU7x6203
	Inherits AssignedUnitModel

	''' <summary>
	''' Filled by PreInit through SaveRegistryValues and SaveParamUser, then read back by
	''' TestComplete to put the user's registry values and parameters back.
	''' </summary>
	Dim userParameters As New UserParameters
	Dim jalralorManager As New JalralorFolderManager
	Dim common As New Tools.Common
	Dim dialogBox As New DialogBox
	''' <summary>
	''' Folder being compared at the moment; a List predicate takes only one argument, so the caller
	''' sets this before each Exists call and equalItem reads it.
	''' </summary>
	Dim currentFolder As MAPIFolder = Nothing
	''' <summary>
	''' Baseline of the Inbox subfolders captured in InitComplete; InitComplete appends to it and
	''' never clears it, so calling it again keeps the earlier entries.
	''' </summary>
	Dim listInitFolder As New List(Of MAPIFolder)
	''' <summary>
	''' Rebuilt from getListOfNewFolder in both Test and TestComplete, so its contents reflect the
	''' Inbox at the moment of each call.
	''' </summary>
	Dim listFinalFolder As New List(Of MAPIFolder)

	''' <summary>
	''' The first member is set to 42506600 and each later one adds one, so
	''' AU7x6203_getListOfNewFolder_Error is 42506606.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU7x6203_PreInit_Error = 42506600
		AU7x6203_Init_Error
		AU7x6203_InitComplete_Error
		AU7x6203_PreTest_Error
		AU7x6203_Test_Error
		AU7x6203_TestComplete_Error
		AU7x6203_getListOfNewFolder_Error
	End Enum

#Region "GUID"

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return New System.Guid
		End Get
	End Property

#End Region

#Region "Attributes"
	''' <summary>
	''' Hides the base property with a typed view; the CType fails with an InvalidCastException if
	''' the base holds an object that is not a Component.Paths.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return CType(MyBase.Paths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			MyBase.Paths = value
		End Set
	End Property
#End Region

	''' <summary>
	''' Runs the checks in order and returns the first ReadyState that is not Ok unchanged; only
	''' when all of them pass does it defer to MyBase.PreInit. WindowsApplicationException is
	''' rethrown as is, and any other exception is wrapped with AU7x6203_PreInit_Error.
	''' </summary>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

		Try
			' the AU is applied only in one application
			Dim ret = My.Component.PreInit.initAU(Resources)
			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return ret
			End If
			ret = My.Component.PreInit.IsValidApplication()

			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return ret
			End If
			ret = My.Component.PreInit.IsDialogBoxClosed()
			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return ret
			End If
			'save the current reg value
			My.Component.PreInit.SaveRegistryValues(userParameters)
			ret = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return ret
			End If

			ret = My.Component.PreInit.isCorrectAccount()

			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return ret
			End If

			My.Component.PreInit.SaveParamUser(userParameters)
			' Opens the Inbox maximized, because the exercise folder is expected to be created
			' under it.
			common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

			ret = My.Component.PreInit.FinalTasks()
			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return ret
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw
		Catch ex As System.Exception

			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = enuExceptionNumber.AU7x6203_PreInit_Error
			Trace.TraceError("Error : " & newEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw newEx
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
		Return MyBase.PreInit()

	End Function

	''' <summary>
	''' After the common tasks succeed, refreshes the display of the active explorer's current
	''' folder before the final tasks run; the local holders are cleared in Finally whatever the
	''' outcome.
	''' </summary>
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

		Dim singleFolder As MAPIFolder = Nothing
		Dim folders As FolderInfos = Nothing
		Dim files As FileInfos = Nothing
		Dim targetFolder As FolderInfos = Nothing
		TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
		Try
			Dim ret = My.Component.Init.CommonTasks()
			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
				Return ret
			End If
			folders = New FolderInfos
			folders.SourceFolder = Paths.SourceFilePath
			folders.DestinationFolder = Paths.Workingfolder
			common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)
			My.Component.Init.FinalTasks()

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw
		Catch ex As System.Exception

			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = enuExceptionNumber.AU7x6203_Init_Error
			Trace.TraceError("Error : " & newEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw newEx
		Finally
			folders = Nothing
			files = Nothing
			targetFolder = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
		Return MyBase.Init()

	End Function


	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim parentFolder As MAPIFolder = Nothing
		Dim singleFolder As MAPIFolder = Nothing
		TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
		Try
			Dim ret = My.Component.InitComplete.CommonTasks()
			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
				Return ret
			End If

			' Exercise folders are cleared before the baseline is taken, so leftovers from a
			' previous run are not part of it.
			jalralorManager.deleteJalralorExerciceFolders(OlDefaultFolders.olFolderInbox)
			parentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)

			' The baseline is built before the matching folder is deleted below, so listInitFolder
			' still holds that deleted folder's entry.
			For Each singleFolder In parentFolder.Folders
				listInitFolder.Add(singleFolder)
			Next

			' Finds the first subfolder that already matches the target, and deletes it so the
			' user has to create it again during the exercise.
			singleFolder = listInitFolder.Find(AddressOf findFolder)

			If Not singleFolder Is Nothing Then
				jalralorManager.deleteCompleteFolder(singleFolder)
			End If

			ret = My.Component.InitComplete.FinalTasks()
			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
				Return ret
			End If
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw
		Catch ex As System.Exception

			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = enuExceptionNumber.AU7x6203_InitComplete_Error
			Trace.TraceError("Error : " & newEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw newEx
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
		Return MyBase.InitComplete()

	End Function
	''' <summary>
	''' Requires an explorer to exist, brings the application forward, and then requires the active
	''' explorer to show mail items before the test can proceed.
	''' </summary>
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim singleFolder As MAPIFolder = Nothing
		TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
		Try
			Dim ret = My.Component.PreTest.CommonTasks()
			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return ret
			End If

			ret = My.Component.PreTest.hasExplorer()
			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return ret
			End If
			My.Component.ApplicationManager.Activate(False)
			ret = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), OlItemType.olMailItem)

			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return ret
			End If

			ret = My.Component.PreTest.FinalTasks()
			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return ret
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw
		Catch ex As System.Exception

			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = enuExceptionNumber.AU7x6203_PreTest_Error
			Trace.TraceError("Error : " & newEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw newEx
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
		Return MyBase.PreTest()

	End Function

	''' <summary>
	''' Result is always replaced by a new object, and every path without an exception returns Ok;
	''' only the score and message differ. For example, with a baseline of {A, B}, if the user adds
	''' a mail folder named as the resource in any letter case, the new list holds that single
	''' folder, findFolder matches it and the score is 100. If there is no new folder, or no new
	''' folder matches, the score is 0.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

		Dim parentFolder As MAPIFolder = Nothing
		Dim singleFolder As MAPIFolder = Nothing
		TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
		result = New Client.Plugin.Interfaces.AssignedUnit.Result

		Try

			listFinalFolder = getListOfNewFolder()

			' With no new folder at all, the answer fails without running the name check.
			If listFinalFolder.Count = 0 Then
				result.Score = 0
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			If Not listFinalFolder.Exists(AddressOf findFolder) Then

				result.Score = 0
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

			End If

			result.Score = 100
			result.Message = My.Component.Resources.AuResources.HtmlWellDone

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw
		Catch ex As System.Exception

			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = enuExceptionNumber.AU7x6203_Test_Error
			Trace.TraceError("Error : " & newEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw newEx
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

	End Function

	''' <summary>
	''' If the common tasks fail, the registry values are restored unless the state is
	''' ShowDialogAndWaitForManualAction, and the state is returned as is.
	''' </summary>
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

		Dim parentFolder As MAPIFolder = Nothing
		TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
		Try

			Dim ret = My.Component.TestComplete.CommonTasks()

			If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
				If ret.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
					My.Component.TestComplete.RestoreRegistryValues(userParameters)
				End If
				Return ret
			End If

			My.Component.TestComplete.RestoreParamUser(userParameters)
			parentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
			listFinalFolder = getListOfNewFolder()

			' Iterates over a copied list rather than the live Folders collection, because
			' deleteCompleteFolder removes folders from that collection during the loop.
			For Each singleFolder As Object In parentFolder.Folders.Cast(Of Object)().ToList()

				currentFolder = singleFolder

				' Every subfolder that is new since the baseline is deleted, not only the one that
				' matches the target name.
				If (listFinalFolder.Exists(AddressOf equalItem)) Then
					jalralorManager.deleteCompleteFolder(singleFolder)
				End If

			Next
			' The registry is restored only after the cleanup, and FinalTasks then receives the
			' typed Paths.
			My.Component.TestComplete.RestoreRegistryValues(userParameters)
			My.Component.TestComplete.FinalTasks(Paths)

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw
		Catch ex As System.Exception

			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = enuExceptionNumber.AU7x6203_TestComplete_Error
			Trace.TraceError("Error : " & newEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw newEx
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
		Return MyBase.TestComplete()

	End Function

	''' <summary>
	''' Returns the current Inbox subfolders whose EntryID is not in listInitFolder; if the baseline
	''' is empty, every subfolder counts as new.
	''' </summary>
	Private Function getListOfNewFolder() As List(Of MAPIFolder)

		Dim returnList As New List(Of MAPIFolder)
		Dim parentFolder As MAPIFolder = Nothing
		Dim singleFolder As MAPIFolder = Nothing
		TraceHelp.DebutTrace(Me.GetType().ToString(), "getListOfNewFolder")
		Try
			parentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
			For Each singleFolder In parentFolder.Folders
				' Sets the shared field so that equalItem compares each baseline entry against
				' this folder.
				currentFolder = singleFolder

				If Not listInitFolder.Exists(AddressOf equalItem) Then
					returnList.Add(singleFolder)
				End If
			Next
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "getListOfNewFolder")
			Throw
		Catch ex As System.Exception

			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewFolder de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = enuExceptionNumber.AU7x6203_getListOfNewFolder_Error
			Trace.TraceError("Error : " & newEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "getListOfNewFolder")
			Throw newEx
		Finally
			parentFolder = Nothing
			singleFolder = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "getListOfNewFolder")
		Return returnList
	End Function

	''' <summary>
	''' Compares by EntryID rather than by reference, since two COM wrappers for the same folder are
	''' different objects; currentFolder must already be set, or reading its EntryID throws.
	''' </summary>
	Private Function equalItem(ByVal item As MAPIFolder) As Boolean

		If item.EntryID = currentFolder.EntryID Then
			Return True
		End If

		Return False
	End Function


	''' <summary>
	''' Both names are lowered before comparing, so "Dossier" and "DOSSIER" match. The folder's
	''' default item type must also be mail, so a calendar or contacts folder with the right name is
	''' rejected. Because And does not short-circuit, both conditions are always evaluated.
	''' </summary>
	Private Function findFolder(ByVal folder As MAPIFolder) As Boolean

		If folder.Name.ToLower() = My.Component.Resources.AuResources.GetStringValue("var_folder_name").ToLower _
			And folder.DefaultItemType = OlItemType.olMailItem Then

			Return True
		End If

		Return False

	End Function

End Class
