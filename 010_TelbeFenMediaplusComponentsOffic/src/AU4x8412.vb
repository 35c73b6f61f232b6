' Runs one graded Excel exercise through the host's lifecycle phases. PreInit checks the
' application and saves user settings, Init copies the source file into the working folder and
' opens it maximized, and InitComplete records the comment cells, active cell, sheet count and
' sheet names, saves the workbook and deletes any existing JALRALOR.crtx chart template. PreTest
' then checks that the workbook still matches what was recorded and locates a chart on sheet 1,
' Test scores whether the template file exists and a chart built from it has the expected shape,
' and TestComplete closes files and restores settings. The userParameters, chart and
' workbookManager fields carry state from one phase to the next, so the phases rely on being
' called in that order.
Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Imports p = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports BaseAssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem

''' <summary>
''' Each override does its own work first, returns the first non-Ok ReadyState it meets as is, and
''' calls the base implementation only when every local step succeeded.
''' </summary>
Friend Class AU4x8412
	Inherits AssignedUnitModel

#Region "Enumérations"

	''' <summary>
	''' The error numbers form one consecutive block, one for each lifecycle phase plus one for
	''' SourceChartOK. Each is set only on the wrapping WindowsApplicationException built in that
	''' method's generic catch.
	''' </summary>
	Private Enum enuExceptionNumber
		AU4x8412_PreInit_Error = 64510192
		AU4x8412_Init_Error = 64510193
		AU4x8412_InitComplete_Error = 64510194
		AU4x8412_PreTest_Error = 64510195
		AU4x8412_Test_Error = 64510196
		AU4x8412_TestComplete_Error = 64510197
		AU4x8412_SourceChartOK_Error = 64510198
	End Enum

#End Region

#Region "Accesseur"

	Public Overrides ReadOnly Property Guid() As Guid
		Get
			Return New Guid
		End Get
	End Property

	''' <summary>
	''' Shadows the base Paths so the base field pioPaths is seen through this component's Paths
	''' type, which gives access to SourceFilePath, WorkingFile, AppDataTemplatePath, TemplateFolder
	''' and the default member indexed by Resources. The setter writes the same base field.
	''' </summary>
	Protected Shadows Property Paths As Paths
		Get
			' CType throws InvalidCastException if pioPaths holds an object of another type.
			Return CType(pioPaths, Paths)
		End Get
		Set(ByVal value As Paths)
			pioPaths = value
		End Set
	End Property

#End Region

#Region "Méthodes subs et fonctions"

#Region "New"

	''' ----------------------------------------------------------------------------
	''' <summary>
	''' AU4x8412
	''' </summary>
	''' ----------------------------------------------------------------------------
	Sub New()

	End Sub

#End Region

#Region "PreInit"

	''' <summary>
	''' PreInit du point 
	''' </summary>
	Overrides Function PreInit() As BaseAssignedUnit.ReadyState

		' Every exit path calls FinTrace exactly once to close this DebutTrace. That includes each
		' early return and each catch, because no Finally block does the tracing.
		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

		Try

			' The application check comes first. A non-Ok state is handed back directly, so base
			' PreInit is skipped and no user settings are saved.
			Dim preInitState As BaseAssignedUnit.ReadyState = p.PreInit.IsValidApplication(Resources)
			If preInitState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return preInitState
			End If

			Dim activeApplicationName As String = Resources.ApplicationProcessName
			Dim au101Unit As p.PreInit.AU101 = Nothing
			p.PreInit.CommonTasks(activeApplicationName, au101Unit)

			' These saved settings are what TestComplete later passes to RestoreUserParameters. If
			' an earlier step throws, the field is never assigned.
			userParameters = p.PreInit.SaveUserParameters()

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			' A bare Throw keeps the original stack trace and any ErrorNumber already set deeper
			' down. Only exceptions of other types are wrapped with this phase's number.
			Throw
		Catch ex As Exception
			Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU4x8412_PreInit_Error
			Trace.TraceError("Error : " & ex2.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw ex2
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

		' The base PreInit is reached only when every local step succeeded without an early
		' return.
		Return MyBase.PreInit()

	End Function

#End Region

#Region "Init"

	''' <summary>
	''' Init du point
	''' </summary>
	Overrides Function Init() As BaseAssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

		Dim fileInfo As FileInfos

		Try
			' Describes a single copy: File_SourceName_1 from SourceFilePath into the working
			' folder, saved under File_DestinationName_1. FileCopy must finish before Open,
			' because Open reads the destination path built from that same resource key.
			Dim foldersInfo As New FolderInfos()
			foldersInfo.SourceFolder = Paths.SourceFilePath
			foldersInfo.DestinationFolder = Paths(Resources)
			fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			foldersInfo.FileInfosList.Add(fileInfo)
			FileCopy(foldersInfo)

			'------------------------------------------------------------------------------
			' Ouvert le fichier dans l’application
			'------------------------------------------------------------------------------
			Dim workBook As Microsoft.Office.Interop.Excel.Workbook = p.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

			'------------------------------------------------------------------------------
			' Active le fichier ouvert
			'------------------------------------------------------------------------------
			workBook.Activate()

			'------------------------------------------------------------------------------
			' Maximise la fenêtre
			'------------------------------------------------------------------------------
			If workBook IsNot Nothing Then
				' ActiveWindow is the window of the workbook activated just above, so only that
				' window is maximized.
				p.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
			End If

			p.Init.FinalTasks(Paths(Resources))

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw
		Catch ex As Exception
			Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU4x8412_Init_Error
			Trace.TraceError("Error : " & ex2.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw ex2
		Finally
			fileInfo = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

		Return MyBase.Init()

	End Function

#End Region

#Region "InitComplete"

	''' <summary>
	''' InitComplete du point
	''' </summary>
	Overrides Function InitComplete() As BaseAssignedUnit.ReadyState

		Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

		Try
			'------------------------------------------------------------------------------
			' Prend le workbook qui doit être selectionné
			'------------------------------------------------------------------------------
			workBook = p.ApplicationManager.Application.ActiveWorkbook

			'------------------------------------------------------------------------------
			'Ajout les cellules qui doivent être commentés 
			'------------------------------------------------------------------------------
			workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
			' The pair (1, "K9") is added to the shared CommentCells list before CreateComment
			' uses it. PreTest later passes the same list to IsCommentOK.
			p.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)

			'------------------------------------------------------------------------------
			'Ajout les cellules qui doivent être active 
			'------------------------------------------------------------------------------
			workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
			' The ActiveCells list pairs 1 with G2 in the same way and is given to ActiveCell
			' here.
			p.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)

			'------------------------------------------------------------------------------
			'Sauvegard le le nombre de Sheets dans le fichier Excel
			'------------------------------------------------------------------------------
			workbookManager.SheetsCount = workBook.Sheets.Count

			'------------------------------------------------------------------------------
			'Sauvegard le noms des Sheets dans une variable
			'------------------------------------------------------------------------------
			For i As Int32 = 1 To workBook.Sheets.Count
				' Excel's Sheets collection is 1-based, hence 1 To Count. The CType to Worksheet
				' means a chart sheet in the workbook would fail the cast and end up in the
				' generic catch with the InitComplete error number. The count and names stored
				' here are the snapshot that PreTest compares against.
				workbookManager.SheetsNames.Add(CType(workBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
			Next

			'------------------------------------------------------------------------------
			'Sauvegard les documents Word et Excel
			'------------------------------------------------------------------------------
			p.ApplicationManager.Application.ActiveWorkbook.Save()

			'------------------------------------------------------------------------------
			'Supprimer le modele de graphique
			'------------------------------------------------------------------------------
			If File.Exists(Path.Combine(Paths.AppDataTemplatePath, "Charts\JALRALOR.crtx")) Then
				' Removing the template here means Test's File.Exists check can only pass for a
				' file created after setup. Without this, a leftover file from an earlier attempt
				' would satisfy it.
				IO.File.Delete(Path.Combine(Paths.AppDataTemplatePath, "Charts\JALRALOR.crtx"))
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU4x8412_InitComplete_Error
			Trace.TraceError("Error : " & ex2.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw ex2
		Finally
			' Only the local reference is dropped; the workbook itself stays open in Excel.
			workBook = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

		Return MyBase.InitComplete()

	End Function

#End Region

#Region "PreTest"

	''' <summary>
	''' PreTest du point 
	''' </summary>
	Overrides Function PreTest() As BaseAssignedUnit.ReadyState

		Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

		Try
			' Each check below runs only if all earlier ones returned Ok, and the first non-Ok
			' state goes back to the caller unchanged. Later checks depend on this order, for
			' example IsWorkBookActive uses the workbook obtained by GetWorkBook.
			Dim preTestState As BaseAssignedUnit.ReadyState = p.PreTest.CommonTasks(Resources)
			If preTestState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return preTestState
			End If

			p.ApplicationManager.Activate()

			preTestState = p.PreTest.IsInEditMode(Resources)
			If preTestState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return preTestState
			End If

			preTestState = p.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
			If preTestState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return preTestState
			End If

			preTestState = p.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
			If preTestState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return preTestState
			End If

			preTestState = p.PreTest.IsWorkBookActive(Resources, workBook)
			If preTestState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return preTestState
			End If

			' Compares the current workbook against the sheet count recorded in InitComplete. The
			' next check does the same with the recorded sheet names.
			preTestState = p.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
			If preTestState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return preTestState
			End If

			preTestState = p.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
			If preTestState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return preTestState
			End If

			preTestState = p.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
			If preTestState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return preTestState
			End If

			'------------------------------------------------------------------------------
			'Test si Graphique est OK , Renumer une variable en ChartObject dans la page de verosito 
			'------------------------------------------------------------------------------
			preTestState = p.PreTest.IsChartOK(Resources, workBook, 1, chart)
			If preTestState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return preTestState
			End If

			' Works on the same sheet index 1 and chart field as IsChartOK, and runs only once
			' that check returned Ok.
			preTestState = p.PreTest.All5SeriesOK(Resources, workBook, 1, chart)
			If preTestState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return preTestState
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw
		Catch ex As Exception
			Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU4x8412_PreTest_Error
			Trace.TraceError("Error : " & ex2.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw ex2
		Finally
			workBook = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

		' Reached only when all of the checks above returned Ok.
		Return MyBase.PreTest()

	End Function

#End Region

#Region "Test"

	''' <summary>
	''' Test du point 
	''' </summary>
	Overrides Function Test(ByRef result As Result) As BaseAssignedUnit.ReadyState
		' The caller's result is replaced at once, so no score from an earlier call survives. If
		' an exception is thrown, the new Result keeps its default values.
		result = New Result

		TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

		Try
			' Both failing cases still return an Ok ReadyState with score 0, because Ok means the
			' test ran and the grade is carried in the score. A missing template gives
			' Html_Response_SRF; a template whose clone does not match gives Html_Response_B.
			If Not File.Exists(Path.Combine(Paths.AppDataTemplatePath, "Charts\JALRALOR.crtx")) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_SRF")
				TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
				Return New BaseAssignedUnit.ReadyState(BaseAssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			If Not SourceChartOK(chart) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
				Return New BaseAssignedUnit.ReadyState(BaseAssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			result.Score = 100
			result.Message = Resources.HtmlWellDone
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw
		Catch ex As Exception
			Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU4x8412_Test_Error
			Trace.TraceError("Error : " & ex2.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw ex2
		Finally
			' Clearing the field in Finally means that after any Test call the chart must be found
			' again by PreTest before another Test.
			chart = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

		Return New BaseAssignedUnit.ReadyState(BaseAssignedUnit.ReadyState.EnuReadyState.Ok)

	End Function

#End Region

#Region "TestComplete"

	''' <summary>
	''' Test Complete du point 
	''' </summary>
	Overrides Function TestComplete() As BaseAssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

		Try
			Dim testCompleteState As BaseAssignedUnit.ReadyState = p.TestComplete.CommonTasks(Resources)
			If testCompleteState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				' On Retest, files in the Jalralor folders are closed before Retest is
				' returned. A failure while closing them is returned instead.
				If testCompleteState.ReadyState = BaseAssignedUnit.ReadyState.EnuReadyState.None Then
					'Fermer tous les fichiers dans tous les dossiers Jalralor
					Dim closeFilesState As BaseAssignedUnit.ReadyState = p.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
					If closeFilesState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
						Return closeFilesState
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return testCompleteState
			End If

			' Reuses PreTest's edit-mode check. If it is not Ok, that state is returned and none
			' of the closing or restoring below happens.
			testCompleteState = p.PreTest.IsInEditMode(Resources)
			If testCompleteState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return testCompleteState
			End If

			' The order is: working file, then other files, then user settings, then
			' everything in the Jalralor folders.
			p.TestComplete.CloseWorkingFile(Resources, 1, False)

			testCompleteState = p.TestComplete.CloseOtherFiles(Resources)
			If testCompleteState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return testCompleteState
			End If


			' Restores the settings captured in PreInit. This happens after the working file and
			' other files are closed and before the folder-wide close.
			p.TestComplete.RestoreUserParameters(userParameters)

			'Fermer tous les fichiers dans tous les dossiers Jalralor
			testCompleteState = p.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
			If testCompleteState.ReadyState <> BaseAssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return testCompleteState
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU4x8412_TestComplete_Error
			Trace.TraceError("Error : " & ex2.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw ex2
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

		Return MyBase.TestComplete()

	End Function

#End Region

#Region "SourceChartOK"

	''' <summary>
	''' Assigned in PreInit and read back in TestComplete.
	''' </summary>
	Dim userParameters As UserParameters
	''' <summary>
	''' Filled through PreTest's chart checks, passed by Test to SourceChartOK, and reset to Nothing
	''' at the end of every Test.
	''' </summary>
	Dim chart As Microsoft.Office.Interop.Excel.Chart = Nothing
	''' <summary>
	''' Created with the instance. InitComplete fills its cell lists, sheet count and sheet names,
	''' and PreTest reads them back.
	''' </summary>
	Dim workbookManager As New WorkbookManager

	''' <summary>
	''' SourceChartOK du point 
	''' </summary>
	''' <param name="chart"></param>
	Private Function SourceChartOK(ByVal chart As Microsoft.Office.Interop.Excel.Chart) As Boolean
		' Builds a scratch chart on a new sheet, applies the JALRALOR.crtx template from Excel's
		' TemplatesPath, and checks the clone's style, type and series count. Any failure while
		' creating the sheet or applying the template returns False instead of throwing; the outer
		' handlers only see failures from the property checks.
		Dim clone As Microsoft.Office.Interop.Excel.Chart = Nothing
		Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString(), "SourceChartOK")

		Try
			Try
				'------------------------------------------------------------------------------
				'Création d'un nouveau chart
				'------------------------------------------------------------------------------
				worksheet = CType(p.ApplicationManager.Application.ActiveWorkbook.Sheets.Add(), Microsoft.Office.Interop.Excel.Worksheet)
				' xlSheetVeryHidden keeps the scratch sheet out of the user's view and out of
				' Excel's Unhide dialog while the check runs.
				worksheet.Visible = Microsoft.Office.Interop.Excel.XlSheetVisibility.xlSheetVeryHidden
				clone = worksheet.Shapes.AddChart().Chart
				clone.ApplyChartTemplate(Path.Combine(p.ApplicationManager.Application.TemplatesPath, "Charts\JALRALOR.crtx"))

			Catch ex As Exception
				TraceHelp.FinTrace(Me.GetType.ToString(), "SourceChartOK", "False")
				' This early return still runs the outer Finally, so a sheet that was added before
				' the failure is deleted.
				Return False
			End Try

			' A mismatch in any one of the three values gives False. For example, a clone with
			' style 201 and clustered columns but only 4 series still fails.
			If CInt(clone.ChartStyle) <> 201 Or clone.ChartType <> Microsoft.Office.Interop.Excel.XlChartType.xlColumnClustered Or CType(clone.SeriesCollection(), Microsoft.Office.Interop.Excel.SeriesCollection).Count <> 5 Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "SourceChartOK", "False")
				Return False
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "SourceChartOK")
			Throw
		Catch ex As Exception
			Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction SourceChartOK du point : " & Me.GetType.ToString(), ex)
			ex2.ErrorNumber = enuExceptionNumber.AU4x8412_SourceChartOK_Error
			Trace.TraceError("Error : " & ex2.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "SourceChartOK")
			Throw ex2
		Finally
			clone = Nothing
			' The scratch sheet is removed so the workbook keeps its original sheets.
			If worksheet IsNot Nothing Then
				' The current DisplayAlerts value is saved and alerts are turned off so Excel's
				' delete confirmation cannot block. The inner Finally restores the saved value
				' even if Delete throws.
				Dim displayAlerts As Boolean = p.ApplicationManager.Application.DisplayAlerts
				Try
					p.ApplicationManager.Application.DisplayAlerts = False
					worksheet.Delete()
				Finally
					p.ApplicationManager.Application.DisplayAlerts = displayAlerts
					worksheet = Nothing
				End Try
			End If
		End Try

		' Reached only when the template applied and all three chart properties matched.
		TraceHelp.FinTrace(Me.GetType.ToString(), "SourceChartOK", "True")

		Return True
	End Function

#End Region

#End Region

End Class
