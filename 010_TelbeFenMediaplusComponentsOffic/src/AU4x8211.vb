' Grades one Excel exercise through the plugin's phases. PreInit captures user parameters and Init
' copies the source workbook into the working folder and opens it. InitComplete adds comments and
' active cells and records the sheet count and names, which PreTest then checks the workbook
' against. Test scores the style of H12:I12 and its neighbours, and TestComplete closes files,
' restores the parameters and purges the working folders. The workbookManager and userParameters
' fields carry state between phases, so the phases must run in this order on one instance.
Imports TelbeFen.Common
Imports System.Windows.Automation

'- Workbook
Imports Microsoft.Office.Interop.Excel
'- Application class and members
'- The Application is the root of the object model. 
'- Most members are only accessible through the instance of the Application object.

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
'- Paths

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
'- The ApplicationManager is used to do the Activate() in PreTest()

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8211
	Inherits AssignedUnitModel
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property


	''' <summary>
	''' et surtout les parametres utilisateurs !
	''' </summary>
	''' <remarks></remarks>
	Private userParameters As UserParameters
	''' <summary>
	''' Holds what InitComplete records (comment cells, active cells, sheet count and names) so that
	''' PreTest can compare the workbook against it later; it is created in the constructor and
	''' released at the end of a TestComplete that gets through.
	''' </summary>
	Private workbookManager As WorkbookManager

	Public Sub New()
		workbookManager = New WorkbookManager()
	End Sub


	''' Ne pas toucher !
	''' Attention Paths diffère du Class ! 
	Protected Property Paths() As Component.Paths
		Get
			' Reads and writes pioPaths. Callers use it both through its default member, as
			' Paths(Resources) for the destination folder, and through named members such as
			' WorkingFile and TemplateFolder.
			Return pioPaths
		End Get
		Set(value As Component.Paths)
			pioPaths = value
		End Set
	End Property

	''' <summary>
	''' Pré-initialisation
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

		Try
			' When the application check is not Ok, its state is returned unchanged, and the
			' common tasks and parameter capture below do not run.
			Dim statesValidApplication As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			If (statesValidApplication.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return statesValidApplication
			End If

			Dim sAppName As String = Resources.ApplicationProcessName

			Dim oPreAU101 As My.Component.PreInit.AU101 = Nothing
			Call My.Component.PreInit.CommonTasks(sAppName, oPreAU101)
			' The parameters captured here are the ones TestComplete hands back to
			' RestoreUserParameters, so PreInit must have run on this instance before
			' TestComplete.
			userParameters = My.Component.PreInit.SaveUserParameters()
		Catch eException As TelbeFen.Common.Exceptions.WindowsApplicationException
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw
		Catch eException As System.Exception
			Dim jalralorException As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), eException)
			jalralorException.ErrorNumber = enuExceptionNumber.AU4x8211_PreInit_Error
			Trace.TraceError("Error : " & jalralorException.ToString())
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw jalralorException
		End Try

		Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
		' Once its own checks pass, the phase returns whatever state the base class gives.
		Return MyBase.PreInit
	End Function

	''' <summary>
	''' Initialisation
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

		Try
			Dim fiSourceDestination As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
			' The copy reads from the source folder and writes to the folder Paths(Resources)
			' resolves, and that destination is the same folder FinalTasks and the TestComplete
			' purge use.
			Dim foFolderList1 As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = _
					New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos() With { _
																 .SourceFolder = Paths.SourceFilePath, _
																 .DestinationFolder = Paths(Resources) _
																 }

			'- Copy working file 
			fiSourceDestination = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
					Resources.GetStringValue("File_SourceName_1"), _
					Resources.GetStringValue("File_DestinationName_1") _
																		)

			foFolderList1.FileInfosList.Add(fiSourceDestination)
			' The copy has to finish before the Open below, because the workbook is opened from
			' the working file built on the File_DestinationName_1 name the copy writes.
			TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foFolderList1)

			'- Open the working file
			Dim oWb1 As Workbook = ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
			oWb1.Activate()
			If oWb1 IsNot Nothing Then
				' Puts the Excel window into the normal state, neither minimised nor maximised,
				' once the workbook is open and active.
				ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlNormal
			End If

			'- Et les taches obligatoires de fin ...

			My.Component.Init.FinalTasks(Paths(Resources))

		Catch eException As TelbeFen.Common.Exceptions.WindowsApplicationException
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw
		Catch eException As System.Exception
			Dim jalralorException As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), eException)
			jalralorException.ErrorNumber = enuExceptionNumber.AU4x8211_Init_Error
			Trace.TraceError("Error : " & jalralorException.ToString())
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw jalralorException
		Finally
		End Try

		Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
		Return MyBase.Init
	End Function

	''' <summary>
	''' Collecte des informations du classeur
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		Dim oWb1 As Workbook = Nothing
		Call TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

		Try
			' Uses whichever workbook is active; Init has just opened and activated the working
			' file, so that is the one expected here.
			oWb1 = ApplicationManager.Application.ActiveWorkbook

			' - On ajoute les cellules à créer comme commentaire
			With workbookManager.CommentCells
				' Each pair joins a number with a cell address. Key 1 appears twice (E12 and L11),
				' so this is a list of pairs rather than one address per key, and the same list is
				' read again by IsCommentOK in PreTest.
				.Add(New KeyValuePair(Of Integer, String)(1, "E12"))
				.Add(New KeyValuePair(Of Integer, String)(1, "L11"))

				.Add(New KeyValuePair(Of Integer, String)(2, "D11"))

				.Add(New KeyValuePair(Of Integer, String)(3, "D11"))

				.Add(New KeyValuePair(Of Integer, String)(4, "D11"))
			End With

			' - on crée et ajoute les commentaires dans les cellules
			My.Component.InitComplete.CreateComment(Resources, oWb1, workbookManager.CommentCells)


			' - On ajoute les cellules à passer en active
			With workbookManager.ActiveCells

				' Same pair form as the comment cells; these are the cells ActiveCell selects, but
				' only where they exist.
				.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
				.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
				.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
				.Add(New KeyValuePair(Of Integer, String)(1, "A11"))
			End With

			' - et on fait passer en cellule active si elle(s) existe(nt)
			My.Component.InitComplete.ActiveCell(Resources, oWb1, workbookManager.ActiveCells)

			' - Stockage du nombre de feuilles du classeur
			workbookManager.SheetsCount = oWb1.Sheets.Count
			' - Stockage des noms des feuilles du classeur
			For i As Integer = 1 To oWb1.Sheets.Count
				' Sheets is 1-based, so the loop runs from 1 up to the count inclusive, and the
				' names are added in tab order.
				workbookManager.SheetsNames.Add(CType(oWb1.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
			Next

			' Saves the working file so that the comments and the active-cell changes are kept on
			' disk.
			ApplicationManager.Application.ActiveWorkbook.Save()

		Catch eException As TelbeFen.Common.Exceptions.WindowsApplicationException
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw
		Catch eException As System.Exception
			Dim jalralorException As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), eException)
			jalralorException.ErrorNumber = enuExceptionNumber.AU4x8211_InitComplete_Error
			Trace.TraceError("Error : " & jalralorException.ToString())
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw jalralorException
		Finally
			' Drops the local COM reference whatever the outcome; the workbook itself stays open.
			oWb1 = Nothing
		End Try
		Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

		Return MyBase.InitComplete
	End Function

	''' <summary>
	''' Pret aux test
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		Dim oWb1 As Workbook = Nothing
		Dim oWSh1 As Microsoft.Office.Interop.Excel.Worksheet
		Dim states As AssignedUnit.ReadyState

		Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

		Try
			' Each check below returns its state as soon as it is not Ok, so the first failing
			' check decides the result and none of the later checks run.
			states = My.Component.PreTest.CommonTasks(Resources)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return states
			End If

			' The application is brought forward before the edit-mode check and the workbook
			' checks that follow.
			ApplicationManager.Activate()

			states = My.Component.PreTest.IsInEditMode(Resources)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return states
			End If

			' oWb1 is passed in as Nothing and every later check uses it, so this is the call that
			' gives it the working workbook found at the File_DestinationName_1 path.
			states = My.Component.PreTest.GetWorkBook(Resources, oWb1, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return states
			End If

			states = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return states
			End If


			states = My.Component.PreTest.IsWorkBookActive(Resources, oWb1)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return states
			End If

			' - on vérifie le nombre de feuilles du classeur
			states = My.Component.PreTest.IsSheetNumberOK(Resources, oWb1, workbookManager.SheetsCount)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return states
			End If

			' - on vérifie le nom des feuilles du classeur
			states = My.Component.PreTest.IsSheetsNameOK(Resources, oWb1, workbookManager.SheetsNames)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return states
			End If


			' The first sheet is the one that IsSheetActive, IsEmptyCell, HasMergedCell and Test
			' all work on.
			oWSh1 = oWb1.Sheets(1)
			states = My.Component.PreTest.IsSheetActive(Resources, oWSh1)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return states
			End If

			' - on vérifie que vos commentaires sont en place 
			states = My.Component.PreTest.IsCommentOK(Resources, oWb1, workbookManager.CommentCells)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return states
			End If


			' H12:I12 is the same range that Test grades, and it is checked here, before grading,
			' by IsEmptyCell and then HasMergedCell.
			states = My.Component.PreTest.IsEmptyCell(Resources, oWb1.Sheets(1), {"H12:I12"})
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return states
			End If

			states = My.Component.PreTest.HasMergedCell(Resources, oWb1.Sheets(1), {"H12:I12"})
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return states
			End If

		Catch eException As TelbeFen.Common.Exceptions.WindowsApplicationException
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw
		Catch eException As System.Exception
			Dim jalralorException As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), eException)
			jalralorException.ErrorNumber = enuExceptionNumber.AU4x8211_PreTest_Error
			Trace.TraceError("Error : " & jalralorException.ToString())
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw jalralorException
		Finally
			oWb1 = Nothing
		End Try

		Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
		Return MyBase.PreTest
	End Function

	''' <summary>
	''' Test
	''' </summary>
	''' <param name="result"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
		Dim oWb1 As Workbook = Nothing
		Dim oWSh1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
		Dim oRn1 As Microsoft.Office.Interop.Excel.Range = Nothing
		Dim oStyle1 As Microsoft.Office.Interop.Excel.Style = Nothing


		Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
		' A new Result is handed back through the ByRef parameter whatever the outcome. Every
		' graded path returns an Ok state, and pass or fail is carried only by Score and Message.
		result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()


		' This call sits outside the Try, so an exception raised while getting the active workbook
		' propagates without the Test_Error wrapping.
		oWb1 = ApplicationManager.Application.ActiveWorkbook

		Try

			oWSh1 = oWb1.Sheets(1)

			oRn1 = oWSh1.Range("H12")
			oRn1 = oWSh1.Range("H12:I12")
			oStyle1 = oRn1.Style
			' A range whose cells do not share one style gives no Style object, so this branch
			' also scores 0 when H12 and I12 carry different styles.
			If oStyle1 Is Nothing Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_SRF")
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Both sides are lowered, so the style name matches case-insensitively; for example,
			' H12:I12 styled in any casing of the Var_StyleName value passes on to the next check.
			If oStyle1.Name.ToLower() <> Resources.GetStringValue("Var_StyleName").ToLower() Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_SRF")
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' G11:J13 has 4 columns by 3 rows, 12 cells. oRangeStyleCorrect skips H12 and I12, so
			' the 10 surrounding cells must not carry the target style.
			oRn1 = oWSh1.Range("G11:J13")
			If Not oRangeStyleCorrect(oRn1) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Full marks are given only when the H12:I12 style matches and no neighbouring cell in
			' G11:J13 uses that style.
			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch eException As TelbeFen.Common.Exceptions.WindowsApplicationException
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw
		Catch eException As System.Exception
			Dim jalralorException As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de test de la classe : ", Me.GetType().ToString()), eException)
			jalralorException.ErrorNumber = enuExceptionNumber.AU4x8211_Test_Error
			Trace.TraceError("Error : " & jalralorException.ToString())
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw jalralorException

		Finally
			oWb1 = Nothing
			oWSh1 = Nothing
			oRn1 = Nothing
			oStyle1 = Nothing
		End Try

		Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

	End Function

	''' <summary>
	''' Test Complete
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		Call TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
		Try
			Dim states As AssignedUnit.ReadyState
			' When the common tasks are not Ok, the method returns early, and the working file,
			' the other files and the user parameters are left untouched.
			states = My.Component.TestComplete.CommonTasks(Resources)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				If states.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					' A No state triggers a purge of the Jalralor folders before returning. If
					' the purge itself fails, its state is returned instead.
					Dim auReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
					If auReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
						Return auReadyState
					End If
				End If
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return states
			End If


			' Edit mode is checked again before anything is closed; a non-Ok state here returns
			' with nothing closed and nothing restored.
			states = My.Component.PreTest.IsInEditMode(Resources)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return states
			End If

			' The working file is closed before the other files are, and the result of this call
			' is not checked.
			My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

			states = My.Component.TestComplete.CloseOtherFiles(Resources)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return states
			End If

			My.Component.TestComplete.RestoreUserParameters(userParameters)

			'-----------------------------------------------------------------
			' On effectue une purge finale des fichiers JalralorTemplate et JalralorApi
			'-----------------------------------------------------------------
			states = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
			If states.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return states
			End If

		Catch eException As TelbeFen.Common.Exceptions.WindowsApplicationException
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw
		Catch eException As System.Exception
			Dim jalralorException As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), eException)
			jalralorException.ErrorNumber = enuExceptionNumber.AU4x8211_TestComplete_Error
			Trace.TraceError("Error : " & jalralorException.ToString())
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw jalralorException
		End Try
		' Released once TestComplete has got through: after an early return the next test still needs them.
		workbookManager = Nothing
		Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
		Return MyBase.TestComplete
	End Function

#Region " Pas d'exceptions coté client web "

	''' <summary>
	''' Test si les styles des cellules de la plage de la feuille active sont ok
	''' </summary>
	''' <param name="range"> la plage à tester </param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function oRangeStyleCorrect(ByVal range As Microsoft.Office.Interop.Excel.Range) As Boolean
		Dim oCell1 As Microsoft.Office.Interop.Excel.Range = Nothing
		Dim oStyle1 As Microsoft.Office.Interop.Excel.Style = Nothing
		Call TraceHelp.DebutTrace(Me.GetType().ToString(), "oRangeStyleCorrect")

		Try
			' Walks each cell of the range one at a time, since the style of a multi-cell range is
			' not defined when its cells differ.
			For Each oCell1 In range
				oStyle1 = oCell1.Style
				' Address() gives the absolute form, such as "$H$12", so these literals match the
				' two target cells and leave them out. Both comparisons are evaluated, because And
				' does not short-circuit.
				If oCell1.Address() <> "$H$12" And oCell1.Address() <> "$I$12" Then
					' Here the name must match exactly, including case. Any one neighbouring cell
					' with the target style returns False at once, without checking the rest.
					If oStyle1 IsNot Nothing AndAlso oStyle1.Name = Resources.GetStringValue("Var_StyleName") Then
						Call TraceHelp.FinTrace(Me.GetType().ToString(), "oRangeStyleCorrect", "False")
						Return False
					End If
				End If
			Next

		Catch eException As TelbeFen.Common.Exceptions.WindowsApplicationException
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "oRangeStyleCorrect")
			Throw
		Catch eException As System.Exception
			Dim jalralorException As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la fonction oRangeStyleCorrect de la classe : ", Me.GetType().ToString()), eException)
			jalralorException.ErrorNumber = enuExceptionNumber.AU4x8211_oRangeStyleCorrect_Error
			Trace.TraceError("Error : " & jalralorException.ToString())
			Call TraceHelp.FinTrace(Me.GetType().ToString(), "oRangeStyleCorrect")
			Throw jalralorException
		Finally
			oCell1 = Nothing
			oStyle1 = Nothing
		End Try

		Call TraceHelp.FinTrace(Me.GetType().ToString(), "oRangeStyleCorrect", "True")
		' Reached only when no cell outside H12 and I12 matched, and an empty range also ends
		' here.
		Return True
	End Function

#End Region

#Region " Enumérations "

	''' <summary>
	''' Liste des exceptions internes à l'AU
	''' </summary>
	''' <remarks>
	''' </remarks>
	Private Enum enuExceptionNumber
		''' <summary>
		''' One consecutive code per phase and helper, so the error number on a wrapped exception
		''' tells which method produced it.
		''' </summary>
		AU4x8211_PreInit_Error = 64509888
		AU4x8211_Init_Error = 64509889
		AU4x8211_InitComplete_Error = 64509890
		AU4x8211_PreTest_Error = 64509891
		AU4x8211_Test_Error = 64509892
		AU4x8211_TestComplete_Error = 64509893
		AU4x8211_oRangeStyleCorrect_Error = 64509894
	End Enum

#End Region

End Class
