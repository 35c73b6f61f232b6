' Grades one spreadsheet exercise through the host's staged component lifecycle. PreInit validates
' the application and saves the user's settings. Init copies the exercise workbook into the
' working folder and opens it maximized. InitComplete places a comment and the active cell,
' records the sheet count and sheet names in workbookManager, and saves the file. PreTest checks
' the open workbook against that record, Test grades the formula in L4 of the first sheet as 100
' or 0 with a message resource, and TestComplete closes the files and restores the saved settings.
' Each stage rethrows WindowsApplicationException unchanged and wraps any other exception with
' that stage's error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component


Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8302 : Inherits AssignedUnitModel

#Region " Exceptions Numbers "
	''' <summary>
	''' One number per stage or helper, stored in ErrorNumber on the WindowsApplicationException
	''' that wraps an unexpected exception from that method. Exceptions already of that type pass
	''' through without a number from here.
	''' </summary>
	Private Enum enuExceptionNumber
		AU4x8302_PreInit_Error = 64509941
		AU4x8302_Init_Error = 64509942
		AU4x8302_InitComplete_Error = 64509943
		AU4x8302_PreTest_Error = 64509944
		AU4x8302_Test_Error = 64509945
		AU4x8302_TestComplete_Error = 64509946
		AU4x8302_ReplaceFormula_Error = 64509947
		AU4x8302_StrictSup_Error = 64509948
		AU4x8302_FormuleOK_Error = 64509949
	End Enum
#End Region

#Region " Properties "

	''' <summary>
	''' Filled by PreInit and handed back to RestoreUserParameters in TestComplete. It stays Nothing
	''' if PreInit returned early on an invalid application.
	''' </summary>
	Private userParameters As Tools.UserParameters
	''' <summary>
	''' Baseline shared across stages. InitComplete fills its comment cells, active cells, sheet
	''' count and sheet names, and PreTest compares the open workbook against them.
	''' </summary>
	Private workbookManager As WorkbookManager = New WorkbookManager

#Region " Geräte Information "
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property
#End Region

#Region " Component Information "
	''' <summary>Gets the component's paths.</summary>
	Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
		Get
			' The base class stores paths as pioPaths. This property casts it to the Excel
			' component's Paths type, so a value of any other type there makes CType throw
			' InvalidCastException.
			Return CType(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
		End Get
		Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
			MyBase.pioPaths = value
		End Set
	End Property
#End Region

#End Region

#Region " IPreInitComponent Implementation "
	Public Overrides Function PreInit() As ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
		Try
			'Check valid application and process state
			Dim state As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			' A non-Ok state from the application check is returned as is, so common tasks never
			' run and userParameters is not captured.
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return state
			End If

			Dim applicationProcessName As String = Resources.ApplicationProcessName

			Dim au101 As My.Component.PreInit.AU101 = Nothing
			'Common tasks
			My.Component.PreInit.CommonTasks(applicationProcessName, au101)

			'Save user parameters
			userParameters = My.Component.PreInit.SaveUserParameters()

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw
		Catch e As Exception
			' Unexpected failures are wrapped with the class name and this stage's number, logged
			' through Trace.TraceError, and the trace is closed before rethrowing. Every method
			' below follows the same pattern.
			Dim cause As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), e)
			cause.ErrorNumber = CInt(enuExceptionNumber.AU4x8302_PreInit_Error)
			Trace.TraceError("Error : " & cause.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw cause
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
		' The base PreInit is called only after all local steps succeed, and its ReadyState
		' becomes this stage's result.
		Return MyBase.PreInit()
	End Function
#End Region

#Region " IInitComponent Implementation "
	Public Overrides Function Init() As ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
		Dim fileInfos As FileInfos
		Try
			'Création du dossier de travail s'il n'existe pas
			'Il y a en fait 3 dossier de travail
			' - un dossier dans common / components
			' - le dossier spécifique à l'article ex D:\Medias\TelbeFen.Mediaplus.Components.Office.V2016.Word\XP01
			' - le dossier spécifique à WinWord ou Excel ex D:\Medias\TelbeFen.Mediaplus.Components.Office.V2016.Word\W2016_02

			Dim folderInfos As New FolderInfos
			' The exercise file is copied from the source folder into the working folder under the
			' File_DestinationName_1 name. The copy, not the source, is opened below, so the
			' source file is left untouched.
			folderInfos.SourceFolder = Paths.SourceFilePath
			folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
			fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			folderInfos.FileInfosList.Add(fileInfos)
			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

			'Ouverture du classeur exercice
			Dim excelWorkbook As Microsoft.Office.Interop.Excel.Workbook = _
			My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
			' The opened copy is made active and its window is maximized, so ActiveWorkbook, which
			' InitComplete and Test read, refers to this exercise.
			excelWorkbook.Activate()
			If Not excelWorkbook Is Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
			End If

			'Common tasks
			My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw
		Catch e As Exception
			Dim cause As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
			cause.ErrorNumber = CInt(enuExceptionNumber.AU4x8302_Init_Error)
			Trace.TraceError("Error : " & cause.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw cause
		Finally
			' Runs on success and on failure, dropping the local reference once the copy is done.
			fileInfos = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
		Return MyBase.Init()
	End Function
#End Region

#Region " IInitCompleteComponent Implementation "
	Public Overrides Function InitComplete() As ReadyState
		Dim excelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
		Try
			excelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
			' Each call appends to the manager's lists, so the pair (1, "N22") is the only comment
			' entry only when InitComplete runs once on this instance. PreTest's IsCommentOK later
			' checks the same list.
			workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
			My.Component.InitComplete.CreateComment(Resources, excelWorkbook, workbookManager.CommentCells)
			workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "B2"))
			My.Component.InitComplete.ActiveCell(Resources, excelWorkbook, workbookManager.ActiveCells)
			'Récupération du nombre de feuilles et du nom des feuilles
			workbookManager.SheetsCount = excelWorkbook.Sheets.Count
			' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count inclusive.
			' With three sheets it records three names in order, and IsSheetsNameOK later compares
			' them with the open workbook.
			Dim iSheetIndex As Integer
			For iSheetIndex = 1 To excelWorkbook.Sheets.Count Step 1
				workbookManager.SheetsNames.Add(CType(excelWorkbook.Sheets(iSheetIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
			Next
			' Saving here writes the comment, the active cell and the recorded layout to the file
			' on disk before the user starts working.
			My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw
		Catch e As Exception
			Dim cause As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
			cause.ErrorNumber = CInt(enuExceptionNumber.AU4x8302_InitComplete_Error)
			Trace.TraceError("Error : " & cause.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw cause
		Finally
			excelWorkbook = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function
#End Region

#Region " IPreTestComponent Implementation "
	Public Overrides Function PreTest() As ReadyState
		Dim state As ReadyState
		Dim excelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
		Try
			'Common tasks
			state = My.Component.PreTest.CommonTasks(Resources)
			' Each check below returns the first non-Ok state and skips the rest, so the order
			' decides which problem is reported when several apply.
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return state
			End If

			My.Component.ApplicationManager.Activate()

			'On doit être en mode édition
			state = My.Component.PreTest.IsInEditMode(Resources)
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return state
			End If

			'Check workbook
			state = My.Component.PreTest.GetWorkBook(Resources, excelWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
			' excelWorkbook starts as Nothing and is handed to GetWorkBook, with the working file
			' path, before any later check reads it.
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return state
			End If

			'Le classeur doit être caché
			state = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return state
			End If

			'Le classeur doit être actif
			state = My.Component.PreTest.IsWorkBookActive(Resources, excelWorkbook)
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return state
			End If

			'Le classeur doit avoir un nombre de feuilles inchangé
			state = My.Component.PreTest.IsSheetNumberOK(Resources, excelWorkbook, workbookManager.SheetsCount)
			' The sheet count and names are compared against the record made in InitComplete, so
			' PreTest depends on InitComplete having run on this instance.
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return state
			End If

			'Les noms des feuilles doivent être inchangés
			state = My.Component.PreTest.IsSheetsNameOK(Resources, excelWorkbook, workbookManager.SheetsNames)
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return state
			End If

			state = My.Component.PreTest.IsCommentOK(Resources, excelWorkbook, workbookManager.CommentCells)
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return state
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw
		Catch e As Exception
			Dim cause As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
			cause.ErrorNumber = CInt(enuExceptionNumber.AU4x8302_PreTest_Error)
			Trace.TraceError("Error : " & cause.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw cause
		Finally
			excelWorkbook = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function
#End Region

#Region " ITestComponent Implementation "
	''' <summary>
	''' Grades the formula in L4 of the first sheet. Every grading outcome, pass or fail, returns an
	''' Ok ReadyState, and the verdict is carried only in result.Score (0 or 100) and
	''' result.Message. The checks run in a fixed order, and the first failure decides the message.
	''' </summary>
	Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
		Dim excelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
		Dim excelRange As Microsoft.Office.Interop.Excel.Range = Nothing
		Dim respst As String
		Dim resp() As String
		Dim txt As Tools.Common = New Tools.Common

		'Activation application
		result = New AssignedUnit.Result()
		excelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
		TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
		Try
			' Sheets(1) is the first sheet by position, not by name.
			excelRange = CType(excelWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("L4")
			'Test si la cellule L4 formulée
			If Not CBool(excelRange.HasFormula) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_SRF")
				TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If
			' The error-value check runs before any text check, so a formula that shows an error
			' value is rejected even if its text would pass.
			If txt.IsXLCVErr(excelRange) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If
			' Both the formula text and the IF function name for the thread language are
			' lowercased, so the presence check ignores case. An IF anywhere in the formula
			' satisfies it, including a nested one.
			If excelRange.Formula.ToString.ToLower.IndexOf(Tools.ResourceManager.GetIfFunction(My.Component.ApplicationManager.GetThreadLanguage).ToLower) = -1 Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_C")
				TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			' =================================================
			respst = txt.SimplifiedFormula(excelRange.Formula.ToString).ToLower
			'Place les arguments séparés d'une formule dans un tableau
			resp = txt.getArgsFunction(respst, "")
			' The simplified formula is lowercased because StrictSup and FormuleOK search for
			' lowercase fragments such as "k4>120".
			If Not StrictSup(respst) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_D")
				TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If
			' =====================
			' Test si tableau OK
			If Not FormuleOK(respst, resp) Then
				' FormuleOK is reached only after StrictSup accepts the comparison, so a
				' non-strict boundary is reported as Html_Response_D, not Html_Response_E.
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_E")
				TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If
			' ====================
			' Cette option teste si erreur d'exécution
			If txt.IsXLCVErr(excelRange) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_C")
				TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If
			' Only a formula that passes every check above scores 100 and gets the well-done
			' message.
			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw
		Catch e As Exception
			Dim cause As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, e)
			cause.ErrorNumber = CInt(enuExceptionNumber.AU4x8302_Test_Error)
			Trace.TraceError("Error : " & cause.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw cause
		Finally
			excelWorkbook = Nothing
			excelRange = Nothing
			txt = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
		Return New ReadyState(ReadyState.EnuReadyState.Ok)
	End Function

	Private Sub supprEspace(ByVal arg As String)
		arg.Trim()
	End Sub

#End Region

	''' <summary>
	''' Works on the lowercased simplified formula and returns False only for the three shapes
	''' tested below. Text without "k4", or with comparisons that match none of the rejected
	''' fragments, returns True.
	''' </summary>
	Private Function StrictSup(ByVal formula As String) As Boolean
		TraceHelp.DebutTrace(Me.GetType.ToString(), "StrictSup")
		Try
			' Vérifier si on trouve parmi ces signes
			If Not formula.IndexOf("k4") = -1 And formula.IndexOf(">") = -1 And formula.IndexOf("<") = -1 Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "StrictSup", "False")
				Return False
			End If
			' vérifier si on a pas une infériorité non stricte dans la formule ou vice versa
			If formula.IndexOf(">") <> -1 AndAlso formula.IndexOf("k4>=120") <> -1 Then
				' Rejects the non-strict greater-than test. "if(k4>=120,...)" contains both ">"
				' and "k4>=120" and returns False, while "if(k4>120,...)" does not contain
				' "k4>=120" and goes on.
				TraceHelp.FinTrace(Me.GetType.ToString(), "StrictSup", "False")
				Return False
			End If
			If formula.IndexOf("<") <> -1 AndAlso formula.IndexOf("k4<120") <> -1 Then
				' Rejects the strict less-than test "k4<120". "k4<=120" does not contain that
				' fragment and passes, so in both accepted forms 120 itself falls on the <= side.
				TraceHelp.FinTrace(Me.GetType.ToString(), "StrictSup", "False")
				Return False
			End If
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "StrictSup")
			Throw
		Catch e As Exception
			Dim cause As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction StrictSup du point : " & Me.GetType.ToString(), e)
			cause.ErrorNumber = CInt(enuExceptionNumber.AU4x8302_StrictSup_Error)
			Trace.TraceError("Error : " & cause.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "StrictSup")
			Throw cause
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "StrictSup", "True")
		Return True
	End Function

	''' <summary>
	''' Checks the boundary and the order of the last two arguments, all compared in lowercase. sTab
	''' needs at least three entries. With "&gt;" the last two must be Var_Txt1, then Var_Txt2 or
	''' Var_Txt3. With "&lt;" that order is reversed.
	''' </summary>
	Private Function FormuleOK(ByVal formula As String, ByVal sTab As String()) As Boolean
		Dim lastIndex As Integer = 0
		TraceHelp.DebutTrace(Me.GetType.ToString(), "FormuleOK")
		Try
			lastIndex = sTab.GetUpperBound(0)
			' GetUpperBound(0) is the last index, so three entries give 2 and pass, two entries
			' give 1 and return False, and an empty array gives -1 and also returns False.
			If lastIndex < 2 Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "FormuleOK", "False")
				Return False
			End If
			' vérif want of caract in formula
			If formula.IndexOf(">") = -1 And formula.IndexOf("<") = -1 Then
				' A formula with neither comparison sign cannot be graded, so it fails here.
				TraceHelp.FinTrace(Me.GetType.ToString(), "FormuleOK", "False")
				Return False
			End If

			If formula.IndexOf(">") <> -1 Then
				' signe > donc la distinction se fait à la fin
				' test si 120
				If formula.IndexOf("k4>120") = -1 Then
					' Only the exact fragment "k4>120" satisfies this branch. "k4>=120" has
					' already been turned away by StrictSup.
					TraceHelp.FinTrace(Me.GetType.ToString(), "FormuleOK", "False")
					Return False
				End If
				' And binds tighter than Or. The test fails when the last entry is neither
				' Var_Txt2 nor Var_Txt3, or when the entry before it is not Var_Txt1. For three
				' entries, index 2 must be Var_Txt2 or Var_Txt3, and index 1 must be Var_Txt1.
				If sTab(lastIndex).ToLower <> Resources.GetStringValue("Var_Txt2").ToLower And _
											sTab(lastIndex).ToLower <> Resources.GetStringValue("Var_Txt3").ToLower Or _
											sTab(lastIndex - 1).ToLower <> Resources.GetStringValue("Var_Txt1").ToLower Then
					TraceHelp.FinTrace(Me.GetType.ToString(), "FormuleOK", "False")
					Return False
				End If
			End If

			' This block is not an Else, so a formula that contains both signs must also pass the
			' > block above.
			If formula.IndexOf("<") <> -1 Then
				' signe < donc la distinction se fait au début
				' test si 120
				If formula.IndexOf("k4<=120") = -1 Then
					' With "<" the exact fragment "k4<=120" is required.
					TraceHelp.FinTrace(Me.GetType.ToString(), "FormuleOK", "False")
					Return False
				End If
				' Here the Or splits into two cases: the last entry is not Var_Txt1, or the entry
				' before it is neither Var_Txt2 nor Var_Txt3. For three entries, index 2 must be
				' Var_Txt1 and index 1 must be Var_Txt2 or Var_Txt3, the mirror of the > case.
				If sTab(lastIndex).ToLower <> Resources.GetStringValue("Var_Txt1").ToLower Or _
					sTab(lastIndex - 1).ToLower <> Resources.GetStringValue("Var_Txt2").ToLower And sTab(lastIndex - 1).ToLower <> Resources.GetStringValue("Var_Txt3").ToLower _
					Then
					TraceHelp.FinTrace(Me.GetType.ToString(), "FormuleOK", "False")
					Return False
				End If
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "FormuleOK")
			Throw
		Catch e As Exception
			Dim cause As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction FormuleOK du point : " & Me.GetType.ToString(), e)
			cause.ErrorNumber = CInt(enuExceptionNumber.AU4x8302_FormuleOK_Error)
			Trace.TraceError("Error : " & cause.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "FormuleOK")

			Throw cause
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "FormuleOK", "True")
		Return True
	End Function

#Region " ITestCompleteComponent Implementation "
	''' <summary>
	''' Closes the exercise and restores the user's settings. Each step returns the first non-Ok
	''' state, and workbookManager is released only when every step succeeds.
	''' </summary>
	Public Overrides Function TestComplete() As ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
		Try
			Dim state As ReadyState

			'Common tasks
			state = My.Component.TestComplete.CommonTasks(Resources)
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' A None state from the common tasks also triggers closing the files in the
				' working and template folders. If that close is not Ok, its state is returned
				' instead of None.
				If state.ReadyState = ReadyState.EnuReadyState.None Then
					'if files which new path inside jalralor\ folders are already open and TestComplete is canceled, we must close it
					Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
					If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
						Return closeState
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return state
			End If

			'On doit être en mode édition
			state = My.Component.PreTest.IsInEditMode(Resources)
			' Edit mode is required before any file is closed, using the same check as PreTest.
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return state
			End If

			' The working file is closed before CloseOtherFiles. Its own result is not checked, so
			' only CloseOtherFiles can stop the stage at this point.
			My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
			state = My.Component.TestComplete.CloseOtherFiles(Resources)
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return state
			End If

			' The settings saved in PreInit are restored before the final close of the working and
			' template folders.
			My.Component.TestComplete.RestoreUserParameters(userParameters)

			'if files which new path inside jalralor\ folders are already open and TestComplete is canceled, we must close it
			state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
			If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return state
			End If


		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw
		Catch e As Exception
			Dim cause As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
			cause.ErrorNumber = CInt(enuExceptionNumber.AU4x8302_TestComplete_Error)
			Trace.TraceError("Error : " & cause.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw cause
		End Try
		' Released once TestComplete has got through: after an early return the next test still needs them.
		workbookManager = Nothing
		TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
		Return MyBase.TestComplete()
	End Function
#End Region

End Class
