' An Outlook assigned unit run as ordered stages: PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. Each stage calls helper steps in turn and returns the first ReadyState that is not
' Ok; otherwise it returns the base class result. PreInit saves registry values and user
' parameters into userParameters, and TestComplete restores them from that same object. Init
' copies a file and builds the exercise folder. InitComplete opens the mail tagged "mail-1" and
' keeps its subject in mailSubject, which Test uses to find the forward window it scores.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools

Imports Ol = Microsoft.Office.Interop.Outlook


Friend Class AU7x8111
	Inherits AssignedUnitModel

#Region "ExceptionNumber"
	''' <summary>
	''' Error numbers put on the wrapping WindowsApplicationException, one per stage or helper, so a
	''' logged error shows which member failed.
	''' </summary>
	Friend Enum enuExceptionNumber As Integer
		AU7x8111_PreInit_Error = 74541736
        AU7x8111_Init_Error = 74541737
        AU7x8111_InitComplete_Error = 74541738
        AU7x8111_PreTest_Error = 74541739
        AU7x8111_Test_Error = 74541740
        AU7x8111_TestComplete_Error = 74541741
        AU7x8111_closeAllForwardWindow_Error = 74541734
        AU7x8111_getForwardMailFromInspector_Error = 74541735
    End Enum
#End Region

#Region "Var"
    'Variables privées
    Dim userParameters As New UserParameters()
	''' <summary>
	''' Creates, finds, views and deletes the exercise folder under the inbox; Init, InitComplete,
	''' PreTest and TestComplete all use this one instance.
	''' </summary>
	Dim jalralorManager As New JalralorFolderManager()
	Dim common As New Tools.Common()
	Dim dialogBox As New DialogBox()

	''' <summary>
	''' Set only in InitComplete and read only by Test, so InitComplete must run first on the same
	''' instance.
	''' </summary>
	Dim mailSubject As String		'variable principal de la classe
#End Region

#Region "Properties"
	Public Overrides ReadOnly Property Guid As Guid
		Get

		End Get
	End Property
    ''' <summary>
    ''' Shadows hides the base member but reads and writes MyBase.Paths, so this class and the base
    ''' share one Paths value.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "PreInit"
	''' <summary>
	''' Runs the checks in a fixed order and stops at the first one that is not Ok. Registry values
	''' are saved after the dialog box check and before CommonTasks. User parameters are saved only
	''' once the account check passes. If every step is Ok, the base PreInit result is returned.
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
		Try
			Dim readyState As AssignedUnit.ReadyState
			readyState = My.Component.PreInit.initAU(Me.Resources)
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState
			readyState = My.Component.PreInit.IsValidApplication()
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState
			readyState = My.Component.PreInit.IsDialogBoxClosed()
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

			' Saved before any later step can change them; TestComplete restores them from this
			' same userParameters object.
			My.Component.PreInit.SaveRegistryValues(userParameters)

			readyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

			readyState = My.Component.PreInit.isCorrectAccount()
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

			My.Component.PreInit.SaveParamUser(userParameters)
			' The inbox explorer is shown maximized before FinalTasks runs.
			common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Ol.OlWindowState.olMaximized)

			readyState = My.Component.PreInit.FinalTasks()
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
				Return readyState
			End If
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
			Throw

		Catch ex As Exception
			' Any other exception is wrapped with the stage's error number and kept as the inner
			' exception, then logged and thrown. A WindowsApplicationException from a helper is
			' caught above and rethrown unchanged, so it keeps its own number.
			Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString,
				ex)
			Exception.ErrorNumber = enuExceptionNumber.AU7x8111_PreInit_Error
			Trace.TraceError("Error : " & Exception.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
			Throw Exception
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
		Return MyBase.PreInit()
	End Function
#End Region

#Region "Init"
	''' <summary>
	''' Copies the exercise file into the working folder, then creates the exercise folder under the
	''' inbox and fills it. If CommonTasks is not Ok, it returns before anything is copied or
	''' created.
	''' </summary>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		Dim readyState As AssignedUnit.ReadyState
		Dim   [folder] As ol.MAPIFolder = Nothing
		Dim copyFile As FileInfos
		TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
		Try
			readyState = My.Component.Init.CommonTasks
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString, "Init")
				Return readyState
			End If


			' Lecture des procedures a copier
			Dim fileInfos As New FolderInfos With {.SourceFolder = Paths.SourceFilePath,
				.DestinationFolder = paths.Workingfolder}

			With My.Component.Resources.AuResources
				' A single source and destination pair, with both names read from resources; only
				' this one entry is added to the list.
				copyFile = New FileInfos(.GetStringValue("File_SourceName_1"), .GetStringValue("File_DestinationName_1"))
			End With
			fileInfos.FileInfosList.Add(copyFile)

			Client.Plugin.Base.Component.FileSystem.FileCopy(fileInfos, False)


			'Création du dossier dans JALRALOR
			jalralorManager.createJalralorExerciseFolder(ol.OlDefaultFolders.olFolderInbox)
			' The folder is looked up again right after creation; createJalralorItems and
			' displayFolder both work on this reference.
			folder = jalralorManager.getJalralorExerciseFolder(ol.OlDefaultFolders.olFolderInbox)
			jalralorManager.createJalralorItems(folder, paths)


			common.displayFolder(folder)

			My.Component.Init.FinalTasks()

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "Init")
			Throw
		Catch ex As Exception
			Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString,
				ex)
			Exception.ErrorNumber = enuExceptionNumber.AU7x8111_Init_Error
			Trace.TraceError("Error : " & Exception.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "Init")
			Throw Exception
		Finally
			' Cleared in Finally, so it is released on success and on failure.
			copyFile = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString, "Init")
		Return MyBase.Init()
	End Function
#End Region

#Region "InitComplete"
	''' <summary>
	''' Prepares the screen for the trainee. It closes leftover forward windows, applies the message
	''' view, and opens the "mail-1" item maximized. It then records that item's subject and
	''' inspector window handle.
	''' </summary>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		Dim readyState As AssignedUnit.ReadyState
		Dim mail As Ol.MailItem = Nothing
		Dim folder As ol.MAPIFolder = Nothing
		TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
		Try
			readyState = My.Component.InitComplete.CommonTasks()
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
				Return readyState
			End If

			' Closed before the mail opens, so a forward window from an earlier run cannot be
			' picked up later by Test.
			closeAllForwardWindow()

			' The view is applied to whatever folder the active explorer shows, sorted by received
			' date.
			jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder,
				JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)


			folder = jalralorManager.getJalralorExerciseFolder(ol.OlDefaultFolders.olFolderInbox)
			mail = jalralorManager.getObjectTaggedFromFolder("mail-1", folder)

			mail.Display()
			mail.GetInspector.Activate()
			mail.GetInspector.WindowState = Ol.OlWindowState.olMaximized
			' Test looks for a forward window whose caption starts with the forward caption
			' followed by this subject.
			mailSubject = mail.Subject
			' The handle is found by the inspector caption and the window class name
			' "rctrl_renwnd32", then stored on the application manager.
			My.Component.ApplicationManager.ActiveInspectorHandle = dialogBox.findHwndWindow(mail.GetInspector.Caption, "rctrl_renwnd32")
			' The working folder filled in Init is emptied here, after the items have been built
			' and the mail opened.
			common.emptyTheFolder(Paths.Workingfolder)
			readyState = My.Component.InitComplete.FinalTasks(True)
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
				Return readyState
			End If


		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString,
				ex)
			Exception.ErrorNumber = enuExceptionNumber.AU7x8111_InitComplete_Error
			Trace.TraceError("Error : " & Exception.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
			Throw Exception
		Finally
			folder = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
		Return MyBase.InitComplete()
	End Function
#End Region

#Region "PreTest"
	''' <summary>
	''' Checks that Outlook and the exercise folder are still as Init left them. Activate(False)
	''' runs only after the explorer check passes. The folder checks run in order: it exists, its
	''' item count, then the "mail-1" item.
	''' </summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		Dim readyState As AssignedUnit.ReadyState
		Dim folder As ol.MAPIFolder = Nothing
		TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
		Try

			readyState = My.Component.PreTest.CommonTasks
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState
			readyState = My.Component.PreTest.hasExplorer()
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

			My.Component.ApplicationManager.Activate(False)

			folder = jalralorManager.getJalralorExerciseFolder(ol.OlDefaultFolders.olFolderInbox)
			readyState = My.Component.PreTest.FolderExists(folder)
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState
			readyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(folder)
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState
			readyState = My.Component.PreTest.hasCorrectItemInFolder("mail-1", folder, True)
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState


			readyState = My.Component.PreTest.FinalTasks()
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return readyState
			End If
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString,
				ex)
			Exception.ErrorNumber = enuExceptionNumber.AU7x8111_PreTest_Error
			Trace.TraceError("Error : " & Exception.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
			Throw Exception
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
		Return MyBase.PreTest()
	End Function
#End Region

#Region "Test"
	''' <summary>
	''' Scores the trainee's forward. No forward window gives 0 with Html_Response_SRF. A forward
	''' holding the embedded item gives 0 with Html_Response_A. Any other forward gives 100.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
		Dim mail As Ol.MailItem = Nothing
		TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
		' The result is replaced on every call before anything else, so a thrown exception still
		' leaves a fresh Result in the ByRef argument.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result()
		Try

			mail = getForwardMailFromInspector(mailSubject)
			If mail Is Nothing Then
				result.Score = 0
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			mail.GetInspector.Activate()

			For Each att As Ol.Attachment In mail.Attachments
				' The resource named by "item-1" is used as a key prefix: its value plus
				' "_property_subject" gives a subject, and ".msg" is appended. If that subject is
				' "Report", a file name of "Report.MSG" matches, because both sides are
				' lowercased. Only embedded items can match, and And evaluates both conditions.
				If att.Type = Ol.OlAttachmentType.olEmbeddeditem And att.FileName.ToLower() = My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue("item-1") & "_property_subject").ToLower & ".msg" Then
					result.Score = 0
					result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
					Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
				End If
			Next

			' Reached only when a forward window exists and none of its attachments matched.
			result.Score = 100
			result.Message = My.Component.Resources.AuResources.HtmlWellDone

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "Test")
			Throw
		Catch ex As Exception
			Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString,
				ex)
			Exception.ErrorNumber = enuExceptionNumber.AU7x8111_Test_Error
			Trace.TraceError("Error : " & Exception.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "Test")
			Throw Exception
		Finally
			mail = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString, "Test")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function
#End Region

#Region "TestComplete"
	''' <summary>
	''' Undoes what the earlier stages set up. If CommonTasks is ShowDialogAndWaitForManualAction,
	''' it returns without restoring the registry, so a later call can still do it. Any other non-Ok
	''' state restores the registry first and then returns.
	''' </summary>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

		Try


			Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks
			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
					My.Component.TestComplete.RestoreRegistryValues(userParameters)
				End If
				Return readyState
			End If
			' Restore order: user parameters, close forwards, delete the folder view, registry
			' values, then FinalTasks with Paths.
			My.Component.TestComplete.RestoreParamUser(userParameters)

			closeAllForwardWindow()
			jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(ol.OlDefaultFolders.olFolderInbox))
			My.Component.TestComplete.RestoreRegistryValues(userParameters)

			readyState = My.Component.TestComplete.FinalTasks(Paths)

			If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString,
				ex)
			Exception.ErrorNumber = enuExceptionNumber.AU7x8111_TestComplete_Error
			Trace.TraceError("Error : " & Exception.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
			Throw Exception
		Finally
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
		Return MyBase.TestComplete()
	End Function
#End Region

#Region "private function"
	''' <summary>
	''' Closes every inspector whose caption starts, ignoring case, with the "var_forwardCaption"
	''' resource, a space, and the "mail-1" subject resource. Unsaved changes are discarded. It
	''' walks the 1-based Inspectors collection from Count down to 1, so closing a window does not
	''' shift the indexes still to be visited.
	''' </summary>
	Public Sub closeAllForwardWindow()
		TraceHelp.DebutTrace(Me.GetType().ToString, "closeAllForwardWindow")
		Try
			For inspectorIndex As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
				' Declared as Object, so Caption and Close are called late-bound.
				Dim InspectorForward As Object = My.Component.ApplicationManager.Application.Inspectors(inspectorIndex)
				If InspectorForward.Caption.ToLower().StartsWith(My.Component.Resources.AuResources.GetStringValue("var_forwardCaption").ToLower() & " " & My.Component.Resources.AuResources.GetStringValue("mail-1" & "_property_subject").ToLower()) Then
					InspectorForward.Close(Ol.OlInspectorClose.olDiscard)
				End If
			Next
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "closeAllForwardWindow")
			Throw
		Catch ex As Exception
			Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du closeAllForwardWindow de la classe : " & Me.GetType().ToString,
				ex)
			Exception.ErrorNumber = enuExceptionNumber.AU7x8111_closeAllForwardWindow_Error
			Trace.TraceError("Error : " & Exception.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "closeAllForwardWindow")
			Throw Exception
		Finally
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString, "closeAllForwardWindow")
	End Sub

	''' <summary>
	''' Returns the current item of the first inspector that meets two tests. Its lowercased caption
	''' must start with the forward caption, a space and sSubject. Its current item must be a
	''' MailItem. Nothing is returned when no inspector matches. Unlike closeAllForwardWindow, the
	''' subject comes from the caller, not from resources.
	''' </summary>
	Private Function getForwardMailFromInspector(sSubject As String) As Object
		TraceHelp.DebutTrace(Me.GetType().ToString, "getForwardMailFromInspector")
		Try
			For Each NewInspectorForward As Ol.Inspector In My.Component.ApplicationManager.Application.Inspectors
				If NewInspectorForward.Caption.ToLower().StartsWith(My.Component.Resources.AuResources.GetStringValue("var_forwardCaption").ToLower() & " " & sSubject.ToLower()) AndAlso TypeOf (NewInspectorForward.CurrentItem) Is Ol.MailItem Then
					Return NewInspectorForward.CurrentItem
				End If
			Next
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString, "getForwardMailFromInspector")
			Throw
		Catch ex As Exception
			Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du getForwardMailFromInspector de la classe : " & Me.GetType().ToString,
				ex)
			Exception.ErrorNumber = enuExceptionNumber.AU7x8111_getForwardMailFromInspector_Error
			Trace.TraceError("Error : " & Exception.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString, "getForwardMailFromInspector")
			Throw Exception
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString, "getForwardMailFromInspector")
		Return Nothing
	End Function
#End Region

End Class
