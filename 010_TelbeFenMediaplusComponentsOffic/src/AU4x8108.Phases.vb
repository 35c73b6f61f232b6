Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.My
Imports Microsoft.Office.Interop.Excel


Partial Friend Class AU4x8108
	Inherits AssignedUnitModel

	'Parameters saved in the pre-init function of the component 
	Private userParameters As Tools.UserParameters

	'Variable containing the file de saved date 
	Private fileProgramSaveDate As DateTime

	'definition of the workbook manager variable 
	Private workbookManager As New Tools.WorkbookManager

	'Pre-Initialization of the selected Assigned Unit
	Public Overrides Function PreInit() As ReadyState

		' Every pre-init need to initialize the application and mark it as started


		' Begin of the trace of the assigned Unit
		Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")

		' Exceptions already of type WindowsApplicationException pass through unchanged so
		' they keep their number. Anything else is wrapped with this phase's number. Every
		' exit path calls FinTrace to close the DebutTrace above.
		Try
			'Check the resources and the application
			Dim oReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			' Returning here skips SaveUserParameters, so userParameters stays Nothing, and
			' TestComplete later passes that field to RestoreUserParameters.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' End of the trace of the Assigned Unit
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
				Return oReadyState
			End If

			'set the value for the classeur manager 
			Dim sheetName As String = Resources.ApplicationProcessName
			Dim au101 As My.Component.PreInit.AU101 = Nothing
			'call the function to set the language to english before the validation of the assigned unit
			My.Component.PreInit.CommonTasks(sheetName, au101)

			'Save and modify the parameters of the application
			userParameters = My.Component.PreInit.SaveUserParameters()

		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
			Throw
		Catch ex As Exception
			Dim insException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.[GetType]().ToString(), ex)
			insException.ErrorNumber = CInt(enuExceptionNumber.AU4x8108_PreInit_Error)
			Trace.TraceError("Error : " & insException.ToString())
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
			Throw insException
		End Try

		Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
		' Base PreInit is reached only when every step above succeeded.
		Return MyBase.PreInit()
	End Function


	' Initialize the solution file to make the pre-test. 
	' Call the basic initialisation method
	Public Overrides Function Init() As ReadyState
		' Set the trace
		Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Init")
		' Declared outside the Try so the Finally block can release it on both success and
		' failure.
		Dim fileInfoObject As FileInfos
		Try
			Dim component As New FolderInfos()
			component.SourceFolder = Paths.SourceFilePath
			component.DestinationFolder = Paths(Resources)

			'retrieve parameters of the component
			fileInfoObject = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			' The same File_DestinationName_1 value is used to open the copy, to find it by
			' name in GetWorkBook108 and to read its write time in Test, so all of them must
			' name one file.
			component.FileInfosList.Add(fileInfoObject)

			' Compy file of component
			Client.Plugin.Base.Component.FileSystem.FileCopy(component)

			'Open the file to activate
			Dim workbookObject As Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))


			' set the workbook active to get the line and column working png
			workbookObject.Activate()

			'check if there is a workbook active and modify the view of the classeur 
			If workbookObject IsNot Nothing Then
				'apply of zoom parameters
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
			End If

			'call the function to set the language to english before the initialisation
			My.Component.Init.FinalTasks(Paths(Resources))

		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
			Throw
		Catch ex As Exception
			Dim insException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
			insException.ErrorNumber = CInt(enuExceptionNumber.AU4x8108_Init_Error)
			Trace.TraceError("Error : " & insException.ToString())
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
			Throw insException
		Finally
			'libération de la mémoire.
			fileInfoObject = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
		Return MyBase.Init()
	End Function


	' Let the AU in the state at the end of its initialisation 
	Public Overrides Function InitComplete() As ReadyState
		' Order matters here. Comments are created before the Save, so they are already part
		' of the saved baseline. fileProgramSaveDate is read right after that Save, and Test
		' scores against it. Saved is then set back to False so Excel treats the workbook as
		' having unsaved changes.
		Dim workbookObject As Workbook = Nothing

		'Trace of the function
		Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")
		Try

			'retrieve the reference of the active classeur
			workbookObject = My.Component.ApplicationManager.Application.ActiveWorkbook

			'--------------------------------
			' DEFINITION OF VARIABLES 
			'-------------------------------
			' set the cell to put the comment 
			Dim listComments As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
			' Keys 1 and 2 both point at D11. PreTest passes workbookManager.CommentCells to
			' IsCommentOK, so editing these entries changes what that check expects.
			listComments.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
			listComments.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
			'save the modification of the comment
			My.Component.InitComplete.CreateComment(Resources, workbookObject, workbookManager.CommentCells)

			'------------------------------------------------------------
			' END OF SETTING VARIABLE 
			'-----------------------------------------------------------



			'------------------------------------------------------------ 
			' SET THE ACTIONS TO CHECK IN THE PRE-TEST PART
			'------------------------------------------------------------
			'set the number of sheets in the classeur
			workbookManager.SheetsCount = workbookObject.Sheets.Count

			'set the name of the sheets 
			For index As Integer = 1 To workbookObject.Sheets.Count
				' Sheets is 1-based and also holds chart sheets. Casting a chart sheet to
				' Worksheet throws InvalidCastException, which the generic catch wraps as an
				' InitComplete error. Names are appended in sheet order for IsSheetsNameOK.
				workbookManager.SheetsNames.Add(CType(workbookObject.Sheets(index), Worksheet).Name)
			Next
			'----------------------------------------------------------------
			' END OF SETTING VARIABLE TO CALL IN THE PRE-TEST PART
			'----------------------------------------------------------------

			'-------------------------------------------------------------------
			' SET THE VARIABLE CONTAING THE DATE OF SAVE FILE FOR THE CHECK IN TEST FUNCTION
			'-------------------------------------------------------------------
			'save the file to set the file saved date
			My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
			'set the file program date save 
			fileProgramSaveDate = System.IO.File.GetLastWriteTime(workbookObject.FullName)
			'set the saved property of the file to false							
			My.Component.ApplicationManager.Application.ActiveWorkbook.Saved = False
			'---------------------------------------------------------------------
			' END OF THE SETTING THE FILE PROGRAM SAVE DATE
			'--------------------------------------------------------------------


			'----------------------------------------------------------------
			' SET THE ACTION TO THE ACTIVE CELL VAR for MODIFICATION PURPOSE
			'----------------------------------------------------------------
			'set the list active cells to set the mark of test Complete
			Dim listActiveCell As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
			' Key 2 is added before key 1, and each gets its own cell, A1 and A2. ActiveCell
			' receives workbookManager.ActiveCells.
			listActiveCell.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
			listActiveCell.Add(New KeyValuePair(Of Integer, String)(1, "A2"))

			'set the activecel of the workbook  
			My.Component.InitComplete.ActiveCell(Resources, workbookObject, workbookManager.ActiveCells)
			'---------------------------------------------------------------------------------------------------------

		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			' The message text is the same as in Init; only the error number separates the two
			' phases.
			Dim insException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
			insException.ErrorNumber = CInt(enuExceptionNumber.AU4x8108_InitComplete_Error)
			Trace.TraceError("Error : " & insException.ToString())
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
			Throw insException
		Finally
			'clean the workbook object
			workbookObject = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function


	'function of the pre test part 
	Public Overrides Function PreTest() As ReadyState
		Dim oReadyState As ReadyState
		Dim workbook As Workbook = Nothing
		Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")
		Try

			' Checks run in a fixed order, and the first non-OK state is returned as is. The
			' later checks and base PreTest are then skipped.
			oReadyState = My.Component.PreTest.CommonTasks(Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
				Return oReadyState
			End If

			'Set the focus on the Onglet
			My.Component.ApplicationManager.Activate()

			'check if the user is in edit mode
			oReadyState = My.Component.PreTest.IsInEditMode(Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
				Return oReadyState
			End If

			'retrieve the reference to the active workbook 
			oReadyState = Me.GetWorkBook108(Resources, workbook, Resources.GetStringValue("File_DestinationName_1"))
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
				Return oReadyState
			End If

			'Check if the file is visible
			oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
				Return oReadyState
			End If

			'Check if the file is active
			oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
				Return oReadyState
			End If

			'Check if the user adds a sheet in the classeur
			oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
				Return oReadyState
			End If

			'check if the user adds  change the name of the sheet in the classeur 
			oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
				Return oReadyState
			End If

			'check if the user doesn't delete the comment 
			oReadyState = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
				Return oReadyState
			End If

		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
			Throw
		Catch ex As Exception
			Dim insException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.[GetType]().ToString(), ex)
			insException.ErrorNumber = CInt(enuExceptionNumber.AU4x8108_PreTest_Error)
			Trace.TraceError("Error : " & insException.ToString())
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
			Throw insException
		Finally
			' Clears only this local reference; the workbook stays open in Excel.
			workbook = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function


	''' <summary>
	''' result is replaced on entry, so any object the caller passed in is discarded.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
		result = New Client.Plugin.Interfaces.AssignedUnit.Result()

		Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Test")
		' Pass rule: the score is 100 only when the working file's last write time is strictly
		' later than fileProgramSaveDate, and an equal time counts as not saved. With a
		' baseline of 10:00:00, a file still at 10:00:00 gives 0 and a file written at
		' 10:05:00 gives 100. There is no partial score.
		Try

			'Check the time Modification of the file 
			If System.IO.File.GetLastWriteTime(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1"))) <= fileProgramSaveDate Then
				' If the file is missing, GetLastWriteTime returns an early placeholder time
				' instead of throwing, so this branch gives 0.
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_SRF")
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_SRF")
				' A score of 0 is still an OK ready state: failing the exercise is a result,
				' not an error.
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If


			result.Score = 100
			result.Message = (Resources.HtmlWellDone)

		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
			Throw
		Catch ex As Exception
			Dim insException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.[GetType]().ToString(), ex)
			insException.ErrorNumber = CInt(enuExceptionNumber.AU4x8108_Test_Error)
			Trace.TraceError("Error : " & insException.ToString())
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
			Throw insException
		End Try
		Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Ok")
		Return New ReadyState(ReadyState.EnuReadyState.Ok)
	End Function


	Public Overrides Function TestComplete() As ReadyState
		Dim oReadyState As ReadyState
		Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")
		Try

			' When CommonTasks reports KO, files in the Jalralor folders are closed first, and
			' a failure there takes precedence. Any other non-OK state is returned without
			' closing. On this path RestoreUserParameters is never reached.
			oReadyState = My.Component.TestComplete.CommonTasks(Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				'close all files in the jalralor files folders
				If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
					'close all files in System Folder
					Dim readyState1 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
					If readyState1.ReadyState <> ReadyState.EnuReadyState.Ok Then
						Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
						Return readyState1
					End If
				End If

				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
				Return oReadyState
			End If


			'check if the user is in edit mode
			oReadyState = My.Component.PreTest.IsInEditMode(Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
				Return oReadyState
			End If

			'Close the working file
			My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

			'Close all files
			' close all files but first sheet
			oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
			' Runs after the working file has been closed. A non-OK state here returns before
			' the user's settings are restored.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
				Return oReadyState
			End If

			'Return parameters of the system in the Pre-init
			My.Component.TestComplete.RestoreUserParameters(userParameters)

			'close all files in the solution and template folder
			oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
			' By now the user's settings are already restored, so a non-OK state returned here
			' leaves them restored.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
				Return oReadyState
			End If


		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim insException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.[GetType]().ToString(), ex)
			insException.ErrorNumber = CInt(enuExceptionNumber.AU4x8108_TestComplete_Error)
			Trace.TraceError("Error : " & insException.ToString())
			Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
			Throw insException
		End Try

		Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
		Return MyBase.TestComplete()
	End Function


End Class
