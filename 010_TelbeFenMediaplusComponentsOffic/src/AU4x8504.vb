' Grades one Excel exercise. The phases prepare a working copy of the exercise workbook, check
' before grading that the learner is still in that workbook with the same sheets, score the row
' outline of its first sheet, then close the files and restore the user's settings. Two fields
' carry state between phases: userParameters is saved in PreInit and restored in TestComplete, and
' workbookManager is filled in InitComplete and read by PreTest, so those phases must run in that
' order. Every method traces its entry and exit, rethrows a WindowsApplicationException unchanged,
' and wraps any other exception raised inside its Try with its own number from enuExceptionNumber.
Imports System.Web
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports office = Microsoft.Office.Core
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Each override except Test ends by returning the base class's result for its phase, unless it has
''' returned early or thrown; Test builds its own Ok state instead.
''' </summary>
Friend Class AU4x8504

  Inherits AssignedUnitModel
#Region "Declarations"
      ''' <summary>
      ''' One error number per method, so a wrapped exception in the trace shows which phase or
      ''' check failed.
      ''' </summary>
      Private Enum enuExceptionNumber
          AU4x8504_PreInit_Error = 64510371
          AU4x8504_Init_Error = 64510372
          AU4x8504_InitComplete_Error = 64510373
          AU4x8504_PreTest_Error = 64510374
          AU4x8504_Test_Error = 64510375
          AU4x8504_TestComplete_Error = 64510376
          AU4x8504_HasOutline_Error = 64510377
          AU4x8504_IsCorrectOutline_Error = 64510378
      End Enum
      ''' <summary>
      ''' Filled in PreInit and passed back in TestComplete; if PreInit returned or threw before
      ''' SaveUserParameters, TestComplete passes Nothing.
      ''' </summary>
      Private userParameters As Tools.UserParameters
      ''' <summary>
      ''' Baseline of the prepared workbook (active cells, sheet count, sheet names) recorded in
      ''' InitComplete and compared against by PreTest's sheet checks.
      ''' </summary>
      Private workbookManager As New WorkbookManager()
#End Region

      Public Overrides ReadOnly Property Guid As Guid
          Get
              Return New Guid()
          End Get
      End Property

      ''' <summary>
      ''' Wraps the inherited pioPaths field; the default indexer Paths(Resources) gives the
      ''' destination folder that holds the working copy, and SourceFilePath gives the folder it is
      ''' copied from.
      ''' </summary>
      Protected Property Paths As Component.Paths
          Get
              Return Me.pioPaths
          End Get
          Set(value As Component.Paths)
              Me.pioPaths = value
          End Set
      End Property

#Region "Life cycle"
      Public Overrides Function PreInit() As AssignedUnit.ReadyState
          TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
          Try
              Dim returnState As AssignedUnit.ReadyState
              ' A non-Ok application check ends PreInit before the common tasks run and before
              ' user parameters are saved.
              returnState = My.Component.PreInit.IsValidApplication(Me.Resources)
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                  Return returnState
              End If

              'AU commune
              Dim applicationProcessName As String = Me.Resources.ApplicationProcessName
              Dim objAU101 As My.Component.PreInit.AU101 = Nothing
              My.Component.PreInit.CommonTasks(applicationProcessName, objAU101)

              ' On enregistre les paramètres utilisateurs
              userParameters = My.Component.PreInit.SaveUserParameters()

          Catch wae As WindowsApplicationException
              ' An exception that is already a WindowsApplicationException keeps its own error
              ' number; only the trace is closed before it is rethrown.
              TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
              Throw
          Catch ex As Exception
              ' Any other failure is wrapped, with the original as inner exception, so callers
              ' always receive a WindowsApplicationException carrying this phase's number.
              Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
              wae.ErrorNumber = enuExceptionNumber.AU4x8504_PreInit_Error
              Diagnostics.Trace.TraceError("Error : " & wae.ToString())
              TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
              Throw wae
          End Try
          TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
          Return MyBase.PreInit
      End Function

      Public Overrides Function Init() As AssignedUnit.ReadyState
          TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
          Dim file As BaseComponent.FileInfos
          Try
              ' The file is copied from the source folder to the destination folder under the
              ' File_DestinationName_1 name; PreTest later finds the working copy by this same
              ' resource name.
              Dim filesSourceIn As New BaseComponent.FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Me.Resources)}
              file = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
              filesSourceIn.FileInfosList.Add(file)
              BaseComponent.FileSystem.FileCopy(filesSourceIn)

              'Open JALRALOR file
              Dim objBook As ExcelInterop.Workbook
              ' Opens the copy in the destination folder rather than the source file, so the
              ' learner's edits go to the copy.
              objBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
              objBook.Activate()
              If Not objBook Is Nothing Then
                  My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
              End If
              My.Component.Init.FinalTasks(Paths(Me.Resources))
          Catch wae As WindowsApplicationException
              TraceHelp.FinTrace(Me.GetType.ToString, "Init")
              Throw
          Catch ex As Exception
              Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
              wae.ErrorNumber = enuExceptionNumber.AU4x8504_Init_Error
              Diagnostics.Trace.TraceError("Error : " & wae.ToString())
              TraceHelp.FinTrace(Me.GetType.ToString, "Init")
              Throw wae
          Finally
              file = Nothing
          End Try
          TraceHelp.FinTrace(Me.GetType.ToString, "Init")
          Return MyBase.Init()
      End Function

      Public Overrides Function InitComplete() As AssignedUnit.ReadyState
          Dim objBook As ExcelInterop.Workbook = Nothing
          TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
          Try
              ' Relies on the workbook that Init opened and activated still being the active one.
              objBook = My.Component.ApplicationManager.Application.ActiveWorkbook

              'Get workbook values
              workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
              ' The pair (1, "A1") is added to the baseline's ActiveCells list before it is passed
              ' to ActiveCell.
              My.Component.InitComplete.ActiveCell(Me.Resources, objBook, workbookManager.ActiveCells)
              ' Count and names are taken while the copy is still as Init opened it; for example,
              ' a three-sheet workbook stores 3 and its three names in index order, which PreTest
              ' compares with the workbook as the learner left it.
              workbookManager.SheetsCount = objBook.Sheets.Count
              For i As Integer = 1 To objBook.Sheets.Count
                  ' DirectCast fails on a sheet that is not a worksheet, such as a chart sheet,
                  ' and the error is then wrapped with AU4x8504_InitComplete_Error.
                  workbookManager.SheetsNames.Add(DirectCast(objBook.Sheets(i), ExcelInterop.Worksheet).Name)
              Next

              'reset workbook
              My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
          Catch wae As WindowsApplicationException
              TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
              Throw
          Catch ex As Exception
              Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
              wae.ErrorNumber = enuExceptionNumber.AU4x8504_InitComplete_Error
              Diagnostics.Trace.TraceError("Error : " & wae.ToString())
              TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
              Throw wae
          Finally
              objBook = Nothing
          End Try
          TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
          Return MyBase.InitComplete()
      End Function

      Public Overrides Function PreTest() As AssignedUnit.ReadyState
          Dim objBook As ExcelInterop.Workbook = Nothing
          TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
          Try
              Dim returnState As AssignedUnit.ReadyState
              ' Each check runs only if every earlier one returned Ok, and the first non-Ok state
              ' is returned unchanged. Keep GetWorkBook ahead of the checks that take objBook,
              ' because objBook is Nothing until it has been passed to GetWorkBook.
              returnState = My.Component.PreTest.CommonTasks(Me.Resources)
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                  Return returnState
              End If

              'Avoid Excel logout
              My.Component.ApplicationManager.Activate()

              returnState = My.Component.PreTest.IsInEditMode(Me.Resources)
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                  Return returnState
              End If

              ' Looks up the working copy by the same destination name Init used when it copied
              ' and opened the file.
              returnState = My.Component.PreTest.GetWorkBook(Me.Resources, objBook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                  Return returnState
              End If

              returnState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                  Return returnState
              End If

              returnState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objBook)
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                  Return returnState
              End If

              ' Compares against the count recorded in InitComplete, so a workbook whose sheets
              ' were added or removed does not reach grading.
              returnState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objBook, Me.workbookManager.SheetsCount)
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                  Return returnState
              End If

              returnState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objBook, Me.workbookManager.SheetsNames)
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                  Return returnState
              End If

          Catch wae As WindowsApplicationException
              TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
              Throw
          Catch ex As Exception
              Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
              wae.ErrorNumber = enuExceptionNumber.AU4x8504_PreTest_Error
              Diagnostics.Trace.TraceError("Error : " & wae.ToString())
              TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
              Throw wae
          Finally
              objBook = Nothing
          End Try
          TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
          Return MyBase.PreTest()
      End Function


      ''' <summary>
      ''' result is always replaced by a new Result. Each path that does not throw returns an Ok
      ''' ReadyState, so the grade is carried only by result.Score and result.Message.
      ''' </summary>
      Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
          Dim objSheet As ExcelInterop.Worksheet = Nothing
          result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
          ' Only the first sheet of the active workbook is graded. This cast runs before the Try,
          ' so an error here is not wrapped with AU4x8504_Test_Error.
          objSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), ExcelInterop.Worksheet)

          TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
          Try
              ' Checks go from coarse to fine: a sheet with no grouping gets Html_Response_SRF, a
              ' grouping of the wrong shape gets Html_Response_B, and only the exact pattern
              ' scores 100.
              If Not Me.HasOutline(objSheet) Then
                  result.Score = 0
                  result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                  TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                  Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
              End If

              If Not Me.IsCorrectOutline(objSheet) Then
                  result.Score = 0
                  result.Message = Me.Resources.GetStringValue("Html_Response_B")
                  TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                  Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
              End If

              result.Score = 100
              result.Message = Resources.HtmlWellDone
          Catch wae As WindowsApplicationException
              TraceHelp.FinTrace(Me.GetType.ToString, "Test")
              Throw
          Catch ex As Exception
              Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
              wae.ErrorNumber = enuExceptionNumber.AU4x8504_Test_Error
              Diagnostics.Trace.TraceError("Error : " & wae.ToString())
              TraceHelp.FinTrace(Me.GetType.ToString, "Test")
              Throw wae
          Finally
              objSheet = Nothing
          End Try
          TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
      End Function

      Public Overrides Function TestComplete() As AssignedUnit.ReadyState
          TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
          Try
              Dim returnState As AssignedUnit.ReadyState
              ' The special closing of the Jalralor folders applies only when this first call
              ' fails; the later steps return their own non-Ok state directly.
              returnState = My.Component.TestComplete.CommonTasks(Me.Resources)
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  ' On a technical failure the Jalralor folders are closed before returning, and
                  ' a failing close takes precedence over the original state.
                  If (returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                      Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                      If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                          TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                          Return closeState
                      End If
                  End If
                  TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  Return returnState
              End If

              ' A non-Ok edit-mode state returns before any file is closed or any user setting is
              ' restored.
              returnState = My.Component.PreTest.IsInEditMode(Me.Resources)
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  Return returnState
              End If

              ' The result of this close is not checked, unlike the closes that follow it.
              My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

              returnState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  Return returnState
              End If

              ' User settings are restored only after the working file and other files are closed,
              ' and only when CloseOtherFiles returned Ok.
              My.Component.TestComplete.RestoreUserParameters(userParameters)

              ' This runs last, so a failure here is reported after the user's settings have
              ' already been restored.
              returnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
              If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  Return returnState
              End If

          Catch wae As WindowsApplicationException
              TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
              Throw
          Catch ex As Exception
              Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
              wae.ErrorNumber = enuExceptionNumber.AU4x8504_TestComplete_Error
              Diagnostics.Trace.TraceError("Error : " & wae.ToString())
              TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
              Throw wae
          End Try
          ' Released once TestComplete has got through: after an early return the next test still needs them.
          workbookManager = Nothing
          TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
          Return MyBase.TestComplete()
      End Function
#End Region

#Region "Functions"
      ''' <summary>
      ''' Returns True as soon as any of rows 3 to 22 or columns 1 to 20 (A to T) has an outline
      ''' level other than 1, and False when all of them are ungrouped. For example, grouping rows 4
      ''' to 8 once puts row 4 at level 2, so the loop stops at i = 4 on the row test.
      ''' </summary>
      Private Function HasOutline(sheet As ExcelInterop.Worksheet) As Boolean
          Dim firstCell As String = String.Empty
          Dim lastCell As String = String.Empty

          TraceHelp.DebutTrace(Me.GetType.ToString, "HasOutline")
          Try

              For i As Integer = 3 To 22

                  ' Row i and column i - 2 share one counter, so row 3 is paired with column A and
                  ' row 22 with column T; levels are compared as text against "1".
                  If DirectCast(DirectCast(sheet, ExcelInterop._Worksheet).Rows(i), ExcelInterop.Range).OutlineLevel.ToString() <> "1" Then
                      TraceHelp.FinTrace(Me.GetType.ToString, "HasOutline", "True")
                      Return True
                  End If

                  If DirectCast(DirectCast(sheet, ExcelInterop._Worksheet).Columns(i - 2), ExcelInterop.Range).OutlineLevel.ToString() <> "1" Then
                      TraceHelp.FinTrace(Me.GetType.ToString, "HasOutline", "True")
                      Return True
                  End If

              Next

          Catch wae As WindowsApplicationException
              TraceHelp.FinTrace(Me.GetType.ToString, "HasOutline")
              Throw
          Catch ex As Exception
              Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasOutline du point : " & Me.GetType.ToString, ex)
              wae.ErrorNumber = enuExceptionNumber.AU4x8504_HasOutline_Error
              Diagnostics.Trace.TraceError("Error : " & wae.ToString())
              TraceHelp.FinTrace(Me.GetType.ToString, "HasOutline")
              Throw wae
          End Try
          TraceHelp.FinTrace(Me.GetType.ToString, "HasOutline", "False")
          Return False
      End Function

      ''' <summary>
      ''' Accepts only a sheet whose summary rows sit below their detail rows and whose rows 3 to 22
      ''' match one exact level pattern; columns are not examined here.
      ''' </summary>
      Private Function IsCorrectOutline(sheet As ExcelInterop.Worksheet) As Boolean
          Dim actualLevel As String = String.Empty
          TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectOutline")
          Try

              ' Expected shape: rows 3 and 22 at level 1, rows 9, 15 and 21 at level 2, and rows 4
              ' to 8, 10 to 14 and 16 to 20 at level 3. That is three five-row detail groups, each
              ' closed by a level-2 summary row, all nested in one outer group whose summary row
              ' is 22.
              If DirectCast(sheet, ExcelInterop._Worksheet).Outline.SummaryRow = ExcelInterop.XlSummaryRow.xlSummaryBelow Then
                  For i As Integer = 3 To 22
                      actualLevel = DirectCast(DirectCast(sheet, ExcelInterop._Worksheet).Rows(i), ExcelInterop.Range).OutlineLevel.ToString()

                      ' Example: row 12 falls to the Else branch and must report "3"; if it
                      ' reports "2", the method returns False at i = 12 without reading later
                      ' rows.
                      If i = 3 Or i = 22 Then
                          If actualLevel <> "1" Then
                              TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline", "False")
                              Return False
                          End If
                      ElseIf i = 9 Or i = 15 Or i = 21 Then
                          If actualLevel <> "2" Then
                              TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline", "False")
                              Return False
                          End If
                      Else
                          If actualLevel <> "3" Then
                              TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline", "False")
                              Return False
                          End If
                      End If
                  Next

              Else
                  ' With summary rows above their details, the sheet is rejected before any row
                  ' level is read.
                  TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline", "False")
                  Return False
              End If

          Catch wae As WindowsApplicationException
              TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline")
              Throw
          Catch ex As Exception
              Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsCorrectOutline du point : " & Me.GetType.ToString, ex)
              wae.ErrorNumber = enuExceptionNumber.AU4x8504_IsCorrectOutline_Error
              Diagnostics.Trace.TraceError("Error : " & wae.ToString())
              TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline")
              Throw wae
          End Try
          TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline", "True")
          Return True
      End Function

#End Region

  End Class
