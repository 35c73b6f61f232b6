' Runs one Excel exercise through the plugin lifecycle. PreInit validates the application and
' saves user parameters, Init copies the source workbook and opens the copy maximized, and
' InitComplete registers comment and active-cell entries and records the sheet count and names.
' PreTest checks the open workbook against those recorded values, so InitComplete must run before
' PreTest. Test grades the first sheet by checking C3, A11, E4 and B10 in order, stopping at the
' first failure with a score of 0 and a specific message. TestComplete closes files and restores
' the saved user parameters; each phase wraps unexpected exceptions in a numbered
' WindowsApplicationException.
Imports TelbeFen.Common
Imports TelbeFen.Common.Failure
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Versioning
Imports TelbeFen.Common.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU4x8104
	Inherits AssignedUnitModel
	
	
#Region " Déclarations "
	
	''' <summary>
	''' Error numbers start at 64509644 and each later member adds one, so Init_Error is 64509645
	''' and CheckC3Content_Error is 64509651. Each phase stamps its own value on the exception it
	''' wraps.
	''' </summary>
	Private Enum enuExceptionNumber
		AU4x8104_PreInit_Error = 64509644
		AU4x8104_Init_Error
		AU4x8104_InitComplete_Error
		AU4x8104_PreTest_Error
		AU4x8104_Test_Error
		AU4x8104_TestComplete_Error
		AU4x8104_CheckCellContent_Error
		AU4x8104_CheckC3Content_Error
	End Enum
	
	''' <summary>
	''' Filled by PreInit and handed back in TestComplete. It stays Nothing if PreInit returns early
	''' on a non-Ok validation.
	''' </summary>
	Private userParameters As Tools.UserParameters
	''' <summary>
	''' State shared between phases: InitComplete fills CommentCells, ActiveCells, SheetsCount and
	''' SheetsNames, and PreTest reads them back. The lists are only added to here, so a second
	''' InitComplete call on the same instance appends duplicate entries.
	''' </summary>
	Private workbookManager As New Tools.WorkbookManager
#End Region
	
#Region " Propriétés "
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property
	
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal Value As Component.Paths)
			pioPaths = Value
		End Set
	End Property
	
#End Region
	
#Region " Méthodes "
	
	''' <summary>
	''' Returns the validation result unchanged when it is not Ok, skipping the common tasks and the
	''' saving of user parameters. Otherwise it ends by deferring to the base PreInit.
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		
		Try
			Dim response As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return response
			End If
			
			Dim applicationProcessName As String = Resources.ApplicationProcessName
			Dim AU101 As My.Component.PreInit.AU101 = Nothing
			My.Component.PreInit.CommonTasks(applicationProcessName, AU101)
			
			' Saved so TestComplete can restore these settings once the exercise is over.
			userParameters = My.Component.PreInit.SaveUserParameters()
			
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch ex As Exception
			Dim BEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			BEx.ErrorNumber = enuExceptionNumber.AU4x8104_PreInit_Error
			Trace.TraceError("Error : " & BEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw BEx
		End Try
		
		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit()
		
	End Function
	
	''' <summary>
	''' Copies one file, File_SourceName_1 to File_DestinationName_1, from the source folder to the
	''' destination folder, then opens that copy. PreTest later locates the workbook by the same
	''' destination name.
	''' </summary>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		Dim fileInfo As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
		
		Try
			Dim folders As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
			folders.SourceFolder = Paths.SourceFilePath
			folders.DestinationFolder = Paths(Resources)

			'copie du classeur
			fileInfo = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			folders.FileInfosList.Add(fileInfo)
			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folders)

			'ouvrir le classeur 	
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wb.Activate()
            If Not wb Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
			
			' Runs only after the copy has been opened and maximized.
			My.Component.Init.FinalTasks(Paths(Resources))
			
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim BEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			BEx.ErrorNumber = enuExceptionNumber.AU4x8104_Init_Error
			Trace.TraceError("Error : " & BEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw BEx
		Finally
			fileInfo = Nothing
		End Try
		
		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init()
	End Function
	''' <summary>
	''' Works on ActiveWorkbook, which is the copy that Init opened and activated just before.
	''' </summary>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		
		Try
			book = My.Component.ApplicationManager.Application.ActiveWorkbook
			
			'Commentaire sur cellule
			Dim commentsList As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
			commentsList.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
			commentsList.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
			My.Component.InitComplete.CreateComment(Me.Resources, book, workbookManager.CommentCells)
			
			'Cellule Active
			Dim activeCellList As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
			' Entries are added with key 2 first, then key 1, and are handed to ActiveCell in that
			' list order.
			activeCellList.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
			activeCellList.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
			My.Component.InitComplete.ActiveCell(Me.Resources, book, workbookManager.ActiveCells)
			
			'WorkbookManager
			workbookManager.SheetsCount = book.Sheets.Count
			For intWsNumber As Integer = 1 To book.Sheets.Count
				workbookManager.SheetsNames.Add(CType(book.Sheets(intWsNumber), Microsoft.Office.Interop.Excel.Worksheet).Name)
			Next
			' Saving stores the comments and active cells in the file, so they are in place when
			' the file is checked later.
			My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
			
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim BEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			BEx.ErrorNumber = enuExceptionNumber.AU4x8104_InitComplete_Error
			Trace.TraceError("Error : " & BEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw BEx
		Finally
			book = Nothing
		End Try
		
		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete()
	End Function
	
	''' <summary>
	''' Runs a chain of checks and returns the first non-Ok response, so later checks run only once
	''' the earlier ones pass. The order is: common tasks, activate the application, edit mode,
	''' locate the workbook, hidden, active, sheet count, sheet names, active sheet, comments.
	''' </summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
		
		Try
			Dim response As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return response
			End If
			
			'Nous nous assurons que l'application est bien ouverte et active
			My.Component.ApplicationManager.Activate()
			
			' Checked before any access to the workbook.
			response = My.Component.PreTest.IsInEditMode(Me.Resources)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return response
			End If

			response = My.Component.PreTest.GetWorkBook(Me.Resources, book, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return response
			End If
			
			response = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return response
			End If
			
			response = My.Component.PreTest.IsWorkBookActive(Me.Resources, book)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return response
			End If
			
			' Compared with the count recorded in InitComplete, so adding or deleting a sheet
			' makes PreTest fail here.
			response = My.Component.PreTest.IsSheetNumberOK(Me.Resources, book, workbookManager.SheetsCount)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return response
			End If
			
			' Compared with the names recorded in InitComplete, in the same order.
			response = My.Component.PreTest.IsSheetsNameOK(Me.Resources, book, workbookManager.SheetsNames)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return response
			End If
			
			'Sheet destination
			response = My.Component.PreTest.IsSheetActive(Me.Resources, CType(book.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return response
			End If
			
			'verifier les commentaires
			response = My.Component.PreTest.IsCommentOK(Me.Resources, book, workbookManager.CommentCells)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return response
			End If
			
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim BEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			BEx.ErrorNumber = enuExceptionNumber.AU4x8104_PreTest_Error
			Trace.TraceError("Error : " & BEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw BEx
		Finally
			book = Nothing
		End Try
		
		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest()
		
	End Function
	
	''' <summary>
	''' The grade travels only through result, which is replaced by a new Result on entry. The
	''' returned ReadyState is Ok whether the answer passes or fails. A failing check has already
	''' set Score to 0 and the message, so the method just returns at the first failure.
	''' </summary>
	Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' Passed ByRef to each CheckCellContent call in turn. Each call overwrites it with the
        ' message for its own cell.
        Dim response As String = String.Empty
		result = New Result()
		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		
		Try
			sheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
			
			If Not CheckC3Content(result, sheet) Then
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "CheckC3Content")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			
			If Not CheckCellContent(result, sheet, "A11", Resources.GetStringValue("Var_ValueA11"), response) Then
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "CheckCellContent A11")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			' E4 must hold the literal text "%".
			If Not CheckCellContent(result, sheet, "E4", "%", response) Then
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "CheckCellContent E4")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			' A numeric 1326 is read as a Double whose ToString gives "1326", so it matches.
			If Not CheckCellContent(result, sheet, "B10", "1326", response) Then
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "CheckCellContent B10")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Reached only when C3 and all three cells pass.
			result.Score = 100
			result.Message = Resources.HtmlWellDone
			
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception
			Dim BEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			BEx.ErrorNumber = enuExceptionNumber.AU4x8104_Test_Error
			Trace.TraceError("Error : " & BEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw BEx
		Finally
			sheet = Nothing
		End Try
		
		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
		
	End Function
	
	''' <summary>
	''' Uses Z10000 as a scratch cell. Writing "03/03" there lets Excel turn it into a date with its
	''' own number format, and C3 must then match both that value and that local format. The method
	''' returns False with a message as soon as one check fails.
	''' </summary>
	Private Function CheckC3Content(ByRef result As Result, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim sheetCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellb3 As Microsoft.Office.Interop.Excel.Range = Nothing
		Dim common As New Tools.Common
		TraceHelp.DebutTrace(Me.GetType.ToString, "CheckC3Content")
		
		Try
			sheetCell = sheet.Range("C3")
			cellb3 = sheet.Range("Z10000")
			' The error-value test comes first, so a cell holding an Excel error gets
			' Html_Response_H with "#1" replaced by "C3" instead of the type message.
			If common.IsXLCVErr(sheetCell) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_H").Replace("#1", "C3")
				TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content", "False - Html_Response_H")
				Return False
			End If
			
			' Interop returns date cells as DateTime. An empty cell, text or a plain number all
			' give Html_Response_SRF.
			If sheetCell.Value Is Nothing OrElse sheetCell.Value.GetType.Name <> "DateTime" Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_SRF")
				TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content", "False - Html_Response_SRF")
				Return False
			End If
			
			' The scratch cell receives the text and Excel parses it as it would a user's entry.
			cellb3.Value = "03/03"
			
			' Both the value string and NumberFormatLocal must match. A correct date shown in a
			' different format still fails with Html_Response_B.
			If sheetCell.Value.ToString() <> cellb3.Value.ToString() Or sheetCell.NumberFormatLocal.Equals(cellb3.NumberFormatLocal) = False Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content", "False - Html_Response_B")
				Return False
			End If
			
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content", "True")
            Return True

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content")
			Throw
		Catch ex As Exception
			Dim BEx As New WindowsApplicationException("Une erreur est survenue durant la vérification du contenu de la cellule C3" & Me.GetType.ToString, ex)
			BEx.ErrorNumber = enuExceptionNumber.AU4x8104_CheckC3Content_Error
			Trace.TraceError("Error : " & BEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content")
			Throw BEx
		Finally
			sheetCell = Nothing
			' Clearing in Finally removes the scratch value and its format on every exit,
			' including on exceptions.
			If cellb3 IsNot Nothing Then cellb3.Clear()
			cellb3 = Nothing
			common = Nothing
		End Try
		
	End Function
	
	
	''' <summary>
	''' Checks one cell against an expected string, ignoring case. The order is: empty, error value,
	''' extra spaces, displayed text matching but stored value not, then plain mismatch. Each
	''' failure sets Score 0 and a message naming the problem.
	''' </summary>
	Private Function CheckCellContent(ByRef result As Result, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal cellRef As String, ByVal cellValue As String, ByRef response As String) As Boolean
        Dim sheetCell As Microsoft.Office.Interop.Excel.Range = Nothing
		Dim common As New Tools.Common
		TraceHelp.DebutTrace(Me.GetType.ToString, "CheckCellContent")
		
		Try
			sheetCell = sheet.Range(cellRef)
			' For a cellRef not listed here, response keeps whatever value the caller passed in.
			Select Case cellRef
				Case "A11" : response = Resources.GetStringValue("Html_Response_C")
				Case "E4" : response = Resources.GetStringValue("Html_Response_D")
				Case "B10" : response = Resources.GetStringValue("Html_Response_E")
			End Select
			
			' An empty cell reads as Nothing and gets the cell's generic message.
			If sheetCell.Value Is Nothing Then
				result.Score = 0
				result.Message = response
				TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "False")
				Return False
			End If
			
			' Tested after the Nothing check, so an error value is reported with Html_Response_H
			' and the cell reference.
			If common.IsXLCVErr(sheetCell) Then
				response = Resources.GetStringValue("Html_Response_H").Replace("#1", cellRef)
				result.Score = 0
				result.Message = response
				TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "False")
				Return False
			End If
			
			' Catches a value that matches only after trimming. For example, " 1326 " in B10 trims
			' to "1326" but differs untrimmed, so it gets Html_Response_F.
			If sheetCell.Value.ToString().Trim().ToLower() = cellValue.ToLower() And sheetCell.Value.ToString().ToLower() <> cellValue.ToLower() Then
				response = Resources.GetStringValue("Html_Response_F").Replace("#1", cellRef)
				result.Score = 0
				result.Message = response
				TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "False")
				Return False
			End If
			
			' For text or numbers, detects a displayed text that contains the expected value while
			' the stored value differs. For example, E4 holding 0.5 formatted as a percentage
			' displays "50%", which contains "%", but its value "0.5" does not equal it, giving
			' Html_Response_G.
			If sheetCell.Value.GetType.Name = "String" OrElse _
					sheetCell.Value.GetType.Name = "Double" Then
				If sheetCell.Text.ToString.ToLower.Contains(cellValue.ToLower) _
						And sheetCell.Value.ToString.ToLower <> cellValue.ToLower Then
					response = Resources.GetStringValue("Html_Response_G").Replace("#1", cellRef)
					result.Score = 0
					result.Message = response
					TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "False")
					Return False
				End If
			End If

			' Final comparison, without trimming and ignoring case. Any remaining difference falls
			' back to the cell's generic message.
			If sheetCell.Value.ToString().ToLower() <> cellValue.ToLower() Then
				result.Score = 0
				result.Message = response
				TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "False")
				Return False
			End If
			
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "True")
            Return True
			
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent")
			Throw
		Catch ex As Exception
			Dim BEx As New WindowsApplicationException("Une erreur est survenue durant la vérification du contenu de la cellule : " & cellRef & Me.GetType.ToString, ex)
			BEx.ErrorNumber = enuExceptionNumber.AU4x8104_CheckCellContent_Error
			Trace.TraceError("Error : " & BEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent")
			Throw BEx
		Finally
			sheetCell = Nothing
			common = Nothing
		End Try
	End Function
	
	''' <summary>
	''' Cleans up after the exercise. If CommonTasks returns None, files in the folders are still
	''' closed before returning, and a failure there is returned first. Any other non-Ok result is
	''' returned directly.
	''' </summary>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		
		Try
			'Nous nettoyons tout
			Dim response As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				If response.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim rtnValue As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
					If rtnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return rtnValue
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return response
			End If
			
			response = My.Component.PreTest.IsInEditMode(Me.Resources)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return response
			End If
			
			' The working file is closed before the other files and before user parameters are
			' restored.
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
			
			response = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return response
			End If
			
			' Hands back the parameters saved in PreInit.
			My.Component.TestComplete.RestoreUserParameters(userParameters)
			
			' Runs last, once the working file and the other files are closed and the parameters
			' restored.
			response = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
			If response.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return response
			End If
			
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim BEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			BEx.ErrorNumber = enuExceptionNumber.AU4x8104_TestComplete_Error
			Trace.TraceError("Error : " & BEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw BEx
		End Try
		
		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete()
	End Function
#End Region
	
End Class
