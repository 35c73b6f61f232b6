' Prepares, checks and cleans up an Outlook exercise in which messages from one sender must be
' purged from Deleted Items and a message tagged "mail-3" must end up in a dedicated inbox
' subfolder. The class overrides the assigned-unit lifecycle. PreInit validates the environment
' and saves user settings. Init seeds Deleted Items and recreates the subfolder, and InitComplete
' opens it. PreTest confirms that Outlook shows mail and that the subfolder exists, Test scores
' the outcome, and TestComplete removes exercise data and restores settings. Folders and the
' sender filter live in fields so later phases reuse what earlier ones set, and unexpected errors
' are wrapped with a phase-specific number from the enum.
Imports System.Windows.Forms
Imports System.Diagnostics.Trace
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

Friend Class AU7x6401
	Inherits AssignedUnitModel

	'Exercice :
	' 1- Supprimer les mails supprimés venant de l'expéditeur de l'exercice
	' 2- Créer un mail depuis un modèle dans un dossier non urgent

	'####################################################
	' Paramètrage des exceptions
	'####################################################
	Friend Enum enuExceptionNumber
		'*** AU7x6401
		AU7x6401_PreInit_Error = 42506414
		''' <summary>
		''' Each following member is one more than the previous: Init_Error is 42506415,
		''' InitComplete_Error 42506416, PreTest_Error 42506417, Test_Error 42506418 and
		''' TestComplete_Error 42506419.
		''' </summary>
		AU7x6401_Init_Error
		AU7x6401_InitComplete_Error
		AU7x6401_PreTest_Error
		AU7x6401_Test_Error
		AU7x6401_TestComplete_Error
	End Enum
	'####################################################

	'####################################################
	'Variables de classe
	'####################################################
	Private userParameters As New Tools.UserParameters
	''' <summary>
	''' Shared helper used by Init, Test and TestComplete to delete exercise folders, seed items,
	''' find the tagged message and remove the subfolder with its content.
	''' </summary>
	Private jalralorManager As New Tools.JalralorFolderManager
	Private common As New Tools.Common
	Private dialogBox As New Tools.DialogBox

	''' <summary>
	''' Deleted Items folder, assigned in Init and again in Test; TestComplete reads it without
	''' reassigning, so one of those phases must have run on this instance first.
	''' </summary>
	Private folderDelete As OutlookInterop.MAPIFolder = Nothing
	''' <summary>
	''' Learner's subfolder under the inbox, looked up by the configured name in Test and again in
	''' TestComplete.
	''' </summary>
	Private folderNonUrgent As OutlookInterop.MAPIFolder = Nothing

	''' <summary>
	''' Sender-name restriction, set in Init and TestComplete; Test uses whatever value Init left
	''' here.
	''' </summary>
	Private filterMail As String = String.Empty
	Private listMailDeleted As OutlookInterop.Items
	''' <summary>
	''' First remaining item that matches the filter in Test, or Nothing when there are no matches.
	''' </summary>
	Private mailDeleted As OutlookInterop.MailItem = Nothing
	'###################################################

	Overrides ReadOnly Property Guid() As System.Guid
		Get

		End Get
	End Property

	''' <summary>
	''' Shadows the base Paths with a typed view; the getter casts the base value, so the base must
	''' hold a Component.Paths or CType throws.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return CType(MyBase.Paths, Component.Paths)
		End Get
		Set(ByVal Value As Component.Paths)
			MyBase.Paths = Value
		End Set
	End Property


#Region "Private Methods"

	'begin_init
#Region "Init"

	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		Dim retour As AssignedUnit.ReadyState = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			' Each check returns its ReadyState as soon as it is not Ok, so saving settings and
			' opening the explorer happen only after every earlier check passes.
			retour = My.Component.PreInit.initAU(Me.Resources)
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return retour
			End If
			retour = My.Component.PreInit.IsValidApplication()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return retour
			End If
			retour = My.Component.PreInit.IsDialogBoxClosed()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return retour
			End If
			' These registry values are put back by RestoreRegistryValues in TestComplete through
			' the same userParameters instance.
			My.Component.PreInit.SaveRegistryValues(userParameters)
			retour = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return retour
			End If
			retour = My.Component.PreInit.isCorrectAccount()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return retour
			End If
			' User parameters saved here are restored by RestoreParamUser in TestComplete.
			My.Component.PreInit.SaveParamUser(userParameters)

			common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)

			retour = My.Component.PreInit.FinalTasks()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return retour
			End If
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			' Framework exceptions are rethrown unchanged so they keep their own error number; any
			' other exception is wrapped with 42506414 and traced first.
			Throw
		Catch ex As Exception
			Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU7x6401_PreInit_Error
			System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw e
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		' The base implementation decides the final state only after every step has returned Ok.
		Return MyBase.PreInit()
	End Function

	Public Overrides Function Init() As AssignedUnit.ReadyState

		Dim retour As AssignedUnit.ReadyState = Nothing
		Dim jalralorFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
		Dim jalralorFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
		Dim mailBox As OutlookInterop.MailItem = Nothing
		Dim folder As OutlookInterop.MAPIFolder

		folder = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
		Try
			retour = My.Component.Init.CommonTasks()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "Init")
				Return retour
			End If
			jalralorFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
			jalralorFolderInfos.SourceFolder = Me.Paths.SourceFilePath
			jalralorFolderInfos.DestinationFolder = Me.Paths.Workingfolder

			'Vérification de l'exercice à créer 

			' 1- Supprimer les mails supprimés venant de l'expéditeur de l'exercice
			folderDelete = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDeletedItems)
			' Exercise folders in the inbox are removed before seeding, so repeated runs start
			' from the same state.
			jalralorManager.deleteJalralorExerciceFolders(OutlookInterop.OlDefaultFolders.olFolderInbox)

			filterMail = "[SenderName] = 'Marc DURAND'"
			listMailDeleted = folderDelete.Items.Restrict(filterMail)

			' Deleting from the highest index down keeps lower indexes valid: with 3 matches,
			' items 3, 2 and 1 are removed in turn, whereas counting up would shift a later item
			' into each freed position.
			For i As Integer = listMailDeleted.Count To 1 Step -1
				listMailDeleted.Item(i).Delete()
			Next

			' Seeding happens only after old matches are gone, so Deleted Items holds exactly the
			' exercise items from this sender.
			jalralorManager.createJalralorItems(folderDelete, Me.Paths)

			'nettoyage des dossiers créés par l'utilisateur
			folder = common.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name"))
			If (folder IsNot Nothing) Then
				jalralorManager.deleteCompleteFolder(folder)
			End If

			My.Component.ApplicationManager.Application().GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox).Folders.Add(Resources.GetStringValue("var_folder_name"))

			' Clears the move-folder MRU entries under the key returned by getMruRegKey.
			common.deleteMruValues(common.getMruRegKey, Tools.Common.eMruType.moveFolderMRU)

			common.displayFolder(My.Component.ApplicationManager.Application().ActiveExplorer.CurrentFolder())

			retour = My.Component.Init.FinalTasks()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "Init")
				Return retour
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU7x6401_Init_Error
			System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw e
		Finally
			' The Finally block runs on every exit path, including the early return and the
			' rethrows.
			jalralorFolderInfos = Nothing
			jalralorFileInfos = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init()
	End Function

	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		Dim retour As AssignedUnit.ReadyState = Nothing
		Dim folder As OutlookInterop.MAPIFolder = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		Try
			retour = My.Component.InitComplete.CommonTasks()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return retour
			End If

			' Finds the subfolder that Init recreated and selects it in the active explorer, so
			' the exercise opens on it.
			folder = common.getFolderByName(My.Component.ApplicationManager.Application().GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name"))

			My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(folder)

			retour = My.Component.InitComplete.FinalTasks()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return retour
			End If
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU7x6401_InitComplete_Error
			System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw e
		Finally
			folder = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete()
	End Function

	'end_init
#End Region

#Region "PreTest"

	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		Dim retour As AssignedUnit.ReadyState = Nothing
		Dim folder As OutlookInterop.MAPIFolder = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Try
			retour = My.Component.PreTest.CommonTasks()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return retour
			End If

			retour = My.Component.PreTest.hasExplorer()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return retour
			End If
			' Outlook is activated before the active explorer is checked for showing mail items.
			My.Component.ApplicationManager.Activate(False)
			retour = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), OutlookInterop.OlItemType.olMailItem)
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return retour
			End If

			' The subfolder must still exist, since Test looks for the tagged message inside it.
			folder = common.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name"))
			retour = My.Component.PreTest.FolderExists(folder)
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return retour
			End If

			retour = My.Component.PreTest.FinalTasks()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return retour
			End If
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU7x6401_PreTest_Error
			System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw e
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest()
	End Function

#End Region

	'begin_test
#Region "Test"

	Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

		Dim modele As OutlookInterop.MailItem = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

		' Result is always replaced by a new object, so any value the caller passed in is
		' discarded even if an exception follows.
		result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

		Try
			' 1- Supprimer les mails supprimés venant de l'expéditeur de l'exercice
			folderDelete = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDeletedItems)
			folderNonUrgent = common.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name"))

			' Reuses the filter set in Init to see whether any matching item is still in Deleted
			' Items.
			listMailDeleted = folderDelete.Items.Restrict(filterMail)
			' Only the first match is kept, because a single leftover item is enough to fail.
			If (listMailDeleted.Count <> 0) Then mailDeleted = listMailDeleted.Item(1) Else mailDeleted = Nothing
			' The expected message is identified by its "mail-3" tag inside the subfolder, not by
			' its subject or position.
			modele = jalralorManager.getObjectTaggedFromFolder("mail-3", folderNonUrgent)

			' Full marks need both conditions: no matching item left and the tagged message
			' present. For example, an empty match list with the message present gives 100, while
			' one leftover gives 0 even if the message is there. Both operands of Or are
			' evaluated.
			If (mailDeleted IsNot Nothing Or modele Is Nothing) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				' A failed exercise still returns Ok; only Score and Message carry the outcome.
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			Else
				result.Score = 100
				result.Message = Resources.HtmlWellDone
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception
			Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU7x6401_Test_Error
			System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw e
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Test")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

#End Region
	'end_test

#Region "Test"

	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		Dim retour As AssignedUnit.ReadyState = Nothing
		Dim modele As OutlookInterop.MailItem = Nothing
		Dim jalralorRegistry As Microsoft.Win32.RegistryKey = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			retour = My.Component.TestComplete.CommonTasks()
			If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' When CommonTasks asks to show a dialog and wait for manual action, registry
				' values are left as they are; any other non-Ok state restores them before
				' returning.
				If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
					My.Component.TestComplete.RestoreRegistryValues(userParameters)
				End If
				Return retour
			End If

			'restoration des données de l'utilisateur
			My.Component.TestComplete.RestoreParamUser(userParameters)

			' The filter is set again here, but folderDelete must already have been assigned by
			' Init or Test.
			filterMail = "[SenderName] = 'Marc DURAND'"
			listMailDeleted = folderDelete.Items.Restrict(filterMail)

			For Each mail In listMailDeleted
				CType(mail, OutlookInterop.MailItem).Delete()
			Next

			' The restriction is rebuilt and the deletion repeated, so matches still present after
			' the first pass are also removed.
			listMailDeleted = folderDelete.Items.Restrict(filterMail)

			For Each mail In listMailDeleted
				CType(mail, OutlookInterop.MailItem).Delete()
			Next

			'nettoyage des dossiers créés par l'utilisateur
			folderNonUrgent = common.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name"))
			' The subfolder and everything the learner put in it are removed only when the lookup
			' finds it.
			If (folderNonUrgent IsNot Nothing) Then
				jalralorManager.deleteCompleteFolder(folderNonUrgent)
			End If

			' suppression des clés de la liste des fichiers ouverts
			My.Component.TestComplete.RestoreRegistryValues(userParameters)

			' FinalTasks receives the typed Paths view from the shadowing property.
			My.Component.TestComplete.FinalTasks(Paths)

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU7x6401_TestComplete_Error
			System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw e
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete()
	End Function

#End Region


#End Region

End Class
