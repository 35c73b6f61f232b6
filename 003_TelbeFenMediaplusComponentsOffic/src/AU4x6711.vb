' Grades one Excel exercise across the plugin lifecycle. PreInit validates the application and
' saves the user settings into userParameters. Init copies the exercise file to a working folder
' and opens it. InitComplete records a baseline in workbookManager (comment cell, active cell,
' sheet count and names, H4's formula) and saves the workbook. PreTest checks the open workbook
' against that baseline, Test scores the answer as 0 or 100 with a resource message, and
' TestComplete closes files and restores userParameters. InitComplete must therefore run before
' PreTest, and PreInit before TestComplete.
Option Explicit On
Option Strict On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

''' <summary>
''' Classe de l'unité Microsoft Excel
''' </summary>
Friend Class AU4x6711
	Inherits AssignedUnitModel

#Region "Propriétés"
	''' <summary>Obtient le GUID unique de notre AU.</summary>
	Public Overrides ReadOnly Property Guid() As Guid
		Get
			Return New Guid()
		End Get
	End Property

	''' <summary>
	''' Exposes the base field pioPaths as the Excel-specific Paths type; the getter's cast fails if
	''' that field holds another type.
	''' </summary>
	Protected Property Paths() As Paths
		Get
			Return CType(pioPaths, Paths)
		End Get
		Set(ByVal value As Paths)
			pioPaths = value
		End Set
	End Property

#End Region

#Region "Méthodes"
	''' <summary>
	''' Exceptions levées dans cette classe
	''' </summary>
	Private Enum enuExceptionNumber
		''' <summary>
		''' Error numbers set on the WindowsApplicationException each phase raises when it wraps an
		''' unexpected exception, one per phase.
		''' </summary>
		AU4x6711_PreInit_Error = 12360799
		AU4x6711_Init_Error = 12360800
		AU4x6711_InitComplete_Error = 12360801
		AU4x6711_PreTest_Error = 12360802
		AU4x6711_Test_Error = 12360803
		AU4x6711_TestComplete_Error = 12360804
	End Enum

	''' <summary>
	''' Set by PreInit and handed back to RestoreUserParameters in TestComplete; it stays Nothing if
	''' PreInit returns early or throws before saving.
	''' </summary>
	Dim userParameters As UserParameters
	''' <summary>
	''' Baseline shared between phases: InitComplete fills its lists and sheet count, and PreTest
	''' compares the workbook against them.
	''' </summary>
	Dim workbookManager As New WorkbookManager()

	''' <summary>pré-initialise de la classe.</summary>
	Public Overrides Function PreInit() As ReadyState

		' Each phase brackets its work with DebutTrace and FinTrace, and every exit path,
		' including early returns and both catch blocks, closes the trace before leaving.
		TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
		Try

			' Vérifie si l'application est valide.
			Dim objState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
			' A non-Ok validity state is returned as is, so CommonTasks and SaveUserParameters are
			' skipped and userParameters is not set.
			If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return objState
			End If

			Dim applicationName As String = Me.Resources.ApplicationProcessName
			Dim aU101Class As My.Component.PreInit.AU101 = Nothing
			My.Component.PreInit.CommonTasks(applicationName, aU101Class)
			userParameters = My.Component.PreInit.SaveUserParameters()
		Catch objEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw
		Catch objEx As Exception
			Dim objToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), objEx)
			objToThrow.ErrorNumber = CType(enuExceptionNumber.AU4x6711_PreInit_Error, Integer)
			Trace.TraceError("Error : " & objToThrow.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw objToThrow
		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

		Return MyBase.PreInit()

	End Function

	''' <summary>initialise de la classe.</summary>
	Public Overrides Function Init() As ReadyState

		Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
		Dim folderInfos As FolderInfos
		Dim fileInfos As FileInfos

		TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
		Try

			' The File_SourceName_1 file is copied from the source path into the destination
			' folder under the File_DestinationName_1 name, and that copy is what gets opened and
			' graded.
			folderInfos = New FolderInfos()
			folderInfos.SourceFolder = Paths.SourceFilePath()
			folderInfos.DestinationFolder = Paths(Resources)
			fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

			folderInfos.FileInfosList.Add(fileInfos)
			Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

			' PreTest later looks the workbook up through Paths.WorkingFile with this same
			' destination name.
			workbook = ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

			workbook.Activate()

			If Not workbook Is Nothing Then
				ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
			End If

			My.Component.Init.FinalTasks(Paths(Resources))
		Catch objEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw
		Catch objEx As Exception
			Dim objToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), objEx)
			objToThrow.ErrorNumber = CType(enuExceptionNumber.AU4x6711_Init_Error, Integer)
			Trace.TraceError("Error : " & objToThrow.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw objToThrow
		Finally
			' Only the local references are cleared; the workbook stays open in Excel for the
			' later phases.
			workbook = Nothing
			fileInfos = Nothing
			folderInfos = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

		Return MyBase.Init()
	End Function

	''' <summary>initialisation complète de la classe.</summary>
	Public Overrides Function InitComplete() As ReadyState

		Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
		Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
		Dim i As Integer

		TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
		Try

			' Relies on the workbook opened in Init still being the active one.
			workbook = ApplicationManager.Application.ActiveWorkbook

			' L20 is registered under key 1; CreateComment receives this list, and IsCommentOK in
			' PreTest checks the same list.
			workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "L20"))
			My.Component.InitComplete.CreateComment(Me.Resources, workbook, workbookManager.CommentCells)

			workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "H4"))
			My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

			' The count and names captured here become the expected values for IsSheetNumberOK and
			' IsSheetsNameOK; Excel sheet indexes start at 1, hence the loop bounds.
			workbookManager.SheetsCount = workbook.Sheets.Count

			For i = 1 To workbook.Sheets.Count
				' Each sheet is cast to Worksheet, so a sheet of another kind makes the cast fail,
				' and the failure is wrapped with the InitComplete error number.
				workbookManager.SheetsNames.Add(CType(workbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
			Next

			worksheet = CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
			' The formula text of H4 on the first sheet is stored as the reference that
			' HasModifiedCells compares against in PreTest.
			workbookManager.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)("H4", worksheet.Range("H4").Formula.ToString()))

			' Writes the changes made above to the working file.
			ApplicationManager.Application.ActiveWorkbook.Save()

		Catch objEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw
		Catch objEx As Exception
			Dim objToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), objEx)
			objToThrow.ErrorNumber = CType(enuExceptionNumber.AU4x6711_InitComplete_Error, Integer)
			Trace.TraceError("Error : " & objToThrow.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw objToThrow
		Finally
			workbook = Nothing
			worksheet = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

		Return MyBase.InitComplete()
	End Function

	''' <summary>Pré-test de la classe étudiant.</summary>
	Public Overrides Function PreTest() As ReadyState

		Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
		Dim val As ReadyState

		TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
		Try

			' PreTest is a chain of gates: each check returns a ReadyState, and the first one that
			' is not Ok is returned at once, skipping the remaining checks and MyBase.PreTest.
			val = My.Component.PreTest.CommonTasks(Me.Resources)
			If val.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return val
			End If

			' Active la fenêtre de l'application.
			ApplicationManager.Activate()

			'on vérifie si la cellule est en mode d'édition
			val = My.Component.PreTest.IsInEditMode(Me.Resources)
			If val.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return val
			End If

			'Recuperation du classeur
			val = My.Component.PreTest.GetWorkBook(Me.Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
			If val.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return val
			End If

			'verifier que le classeur n'est pas masqué
			val = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
			If val.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return val
			End If

			'verifier que le classeur est activé 
			val = My.Component.PreTest.IsWorkBookActive(Me.Resources, workbook)
			If val.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return val
			End If

			'verifier que le nombre de feuilles est correcte
			val = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workbook, workbookManager.SheetsCount)
			If val.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return val
			End If

			'verifier sheet name
			val = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workbook, workbookManager.SheetsNames)
			If val.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return val
			End If

			'verifier que le commentaire est correcte
			val = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
			If val.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return val
			End If

			' Checks H4 and the row B7:I7 and column A8:A17 that border the answer range B8:I17
			' graded in Test.
			val = My.Component.PreTest.IsValidCell(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"H4", "B7:I7", "A8:A17"})
			If val.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return val
			End If

			' Vérification du formule
			val = My.Component.PreTest.HasModifiedCells(Of String, String)(Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), workbookManager.CellsReferenceFormula, My.Component.PreTest.ValueType.FORMULA)
			If val.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return val
			End If

			' Tests sur le type des cellules
			val = My.Component.PreTest.TypeCellsOk(Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B7:I7", "A8:A17"}, "Double", False)
			If val.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return val
			End If

		Catch objEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw
		Catch objEx As Exception
			Dim objToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), objEx)
			objToThrow.ErrorNumber = CType(enuExceptionNumber.AU4x6711_PreTest_Error, Integer)
			Trace.TraceError("Error : " & objToThrow.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw objToThrow
		Finally
			workbook = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

		Return MyBase.PreTest()
	End Function

	''' <summary>Test de la classe étudiant.</summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
		Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
		Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
		Dim ccCellFormulaExam As Microsoft.Office.Interop.Excel.Range = Nothing

		Dim calcul As String = String.Empty
		Dim ccCellRef As Microsoft.Office.Interop.Excel.Range = Nothing
		Dim ccCellFrmlaUser As Microsoft.Office.Interop.Excel.Range = Nothing
		Dim ccCellFrmlaRange As Microsoft.Office.Interop.Excel.Range = Nothing
		Dim common As Tools.Common = New Tools.Common()
		Dim ccFormulaStartExam As String = String.Empty

		' result is replaced before the Try, so the caller receives a fresh Result even when an
		' exception is thrown.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result()

		TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
		Try

			' Test reads the first sheet of the active workbook: A7 is graded first, H4 is the
			' reference it is compared with, and B8:I17 is the answer range.
			workbook = ApplicationManager.Application.ActiveWorkbook
			worksheet = CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
			ccCellFormulaExam = worksheet.Range("A7")
			ccCellRef = worksheet.Range("H4")

			ccCellFrmlaRange = worksheet.Range("B8:I17")

			' Every failed check sets Score to 0, stores one Html_Response_ message and still
			' returns Ok. A wrong answer is a grading result, not an error.
			If Not CBool(ccCellFormulaExam.HasFormula) Then
				result.Score = 0
				result.Message = [Resources].GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' A7 holding an Excel error value fails with response B before its formula text is
			' examined.
			If common.IsXLCVErr(ccCellFormulaExam) Then
				result.Score = 0
				result.Message = [Resources].GetStringValue("Html_Response_B")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' The A7 formula is uppercased, passed through SimplifiedSigns and stripped of $
			' signs, so absolute and relative references compare equal. For example, =$h$4 becomes
			' =H4 if SimplifiedSigns leaves it unchanged.
			calcul = common.SimplifiedSigns(ccCellFormulaExam.Formula.ToString.ToUpper)
			calcul = calcul.Replace("$", "")

			' A7 passes if its normalised formula equals H4's formula text, which is not
			' uppercased or stripped, or is exactly =H4, a direct reference to that cell.
			If calcul <> ccCellRef.Formula.ToString And calcul <> "=H4" Then
				result.Score = 0
				result.Message = [Resources].GetStringValue("Html_Response_C")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			ccCellFrmlaUser = worksheet.Range("B8")

			' B8 must belong to an array formula; its text is then checked for prefix, first
			' argument and ending.
			If Not CBool(ccCellFrmlaUser.HasArray) Then
				result.Score = 0
				result.Message = [Resources].GetStringValue("Html_Response_D")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' The expected function name depends on Excel's UI language and is uppercased before
			' the prefix test.
			ccFormulaStartExam = Tools.ResourceManager.GetArrayFunction(ApplicationManager.GetUILanguage).ToUpper

			If Not ccCellFrmlaUser.Formula.ToString.StartsWith("=" & ccFormulaStartExam) Then
				result.Score = 0
				result.Message = [Resources].GetStringValue("Html_Response_D")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' The offset skips the leading =, the function name and one more character, then reads
			' two characters. With a five-letter name, =ABCDE(F4... puts F4 at index 7. If the
			' formula is shorter than that, Substring throws, and the exception is wrapped with
			' the Test error number.
			If ccCellFrmlaUser.Formula.ToString.Substring(ccFormulaStartExam.Length + 2, 2) <> "F4" Then
				result.Score = 0
				result.Message = [Resources].GetStringValue("Html_Response_E")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' The formula must end with E4 and a closing parenthesis, which fixes its last
			' argument just as the previous check fixes its first.
			If Not ccCellFrmlaUser.Formula.ToString.EndsWith("E4)") Then
				result.Score = 0
				result.Message = [Resources].GetStringValue("Html_Response_F")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' The whole range B8:I17 must report HasArray as True. A DBNull result is rejected
			' first through OrElse, because CBool on DBNull would throw.
			ccCellFrmlaRange = worksheet.Range("B8:I17")

			If ccCellFrmlaRange.HasArray Is DBNull.Value OrElse Not CBool(ccCellFrmlaRange.HasArray) Then
				result.Score = 0
				result.Message = [Resources].GetStringValue("Html_Response_G")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			result.Score = 100

			result.Message = [Resources].HtmlWellDone

		Catch objEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw
		Catch objEx As Exception
			Dim objToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), objEx)
			objToThrow.ErrorNumber = CType(enuExceptionNumber.AU4x6711_Test_Error, Integer)
			Trace.TraceError("Error : " & objToThrow.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw objToThrow
		Finally
			' Clearing the locals closes nothing; the workbook remains open for TestComplete.
			worksheet = Nothing
			workbook = Nothing
			ccCellFormulaExam = Nothing
			ccCellFrmlaUser = Nothing
			ccCellFrmlaRange = Nothing
			ccCellRef = Nothing
			common = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>Post-test de la classe étudiant.</summary>
	Public Overrides Function TestComplete() As ReadyState

		Dim currentState As ReadyState
		Dim closeState As ReadyState
		TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
		Try

			' A None state from CommonTasks still closes the files in the Jalralor folders before
			' returning, and a failing close state takes precedence over it. Any other non-Ok
			' state is returned without that cleanup.
			currentState = My.Component.TestComplete.CommonTasks(Me.Resources)

			If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				If currentState.ReadyState = ReadyState.EnuReadyState.None Then
					closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
					If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
						Return closeState
					End If
				End If
				TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return currentState
			End If

			'on vérifie si la cellule est en mode d'édition
			currentState = My.Component.PreTest.IsInEditMode(Me.Resources)
			If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return currentState
			End If

			' Order matters: the working file is closed first, then other files, then the settings
			' saved in PreInit are restored, and files in the Jalralor folders are closed last.
			' Only the result of CloseWorkingFile goes unchecked; any later non-Ok state stops the
			' sequence.
			My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

			currentState = My.Component.TestComplete.CloseOtherFiles(Resources)
			If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return currentState
			End If

			My.Component.TestComplete.RestoreUserParameters(userParameters)

			currentState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
			If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return currentState
			End If

		Catch objEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw
		Catch objEx As Exception
			Dim objToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), objEx)
			objToThrow.ErrorNumber = CType(enuExceptionNumber.AU4x6711_TestComplete_Error, Integer)
			Trace.TraceError("Error : " & objToThrow.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw objToThrow
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

		Return MyBase.TestComplete()
	End Function

#End Region
End Class
