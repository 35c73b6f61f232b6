' Grades one Excel exercise through a fixed lifecycle: PreInit, Init, InitComplete, PreTest, Test,
' then TestComplete. PreInit checks the application and saves the user's settings, which
' TestComplete later restores. Init copies the exercise file into the working folder and opens it.
' InitComplete records the workbook's shape and the H4 formula in workbookManager, and PreTest
' checks the live workbook against that baseline before grading. Test scores the A7 and B8:I17
' formulas. Every phase wraps unexpected exceptions with its own error number and closes its trace
' on each exit path.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base


Friend Class AU4x8711
    Inherits AssignedUnitModel

#Region "Attributes"

    ''' <summary>
    ''' Filled by PreInit from SaveUserParameters and handed back to RestoreUserParameters in
    ''' TestComplete, so PreInit must run before TestComplete for the restore to have anything to
    ''' apply.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared baseline between phases: InitComplete fills its comment cells, active cells, sheet
    ''' count, sheet names and reference formulas, and PreTest reads them back to detect tampering.
    ''' Entries are only ever appended, so each InitComplete call adds to what earlier calls stored.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region "Methods (overridable)"

#Region "Constructor"

#End Region

#Region "Method : PreInit"

    ''' <summary>
    ''' Stops at the first non-Ok state from IsValidApplication and returns that state unchanged.
    ''' Otherwise it runs the common pre-init tasks for the application process, captures the user's
    ''' parameters, and defers to the base class for the final state.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            'Is the software valid
            Dim objApplication As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok, such as a missing or invalid application, is passed
            ' straight back to the caller, so no common tasks run and userParameters stays unset.
            If objApplication.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objApplication
            End If

            'get process name
            Dim strApplicationProcessName As String = Me.Resources.ApplicationProcessName

            'Initiate 101
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            'Initiate Common Tasks
            My.Component.PreInit.CommonTasks(strApplicationProcessName, au101)

            'Get User Parameters
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown as is, keeping its stack trace, after the trace is closed.
            Throw
        Catch ex As Exception

            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' tagged with this phase's number from enuExceptionNumber, is logged through
            ' Trace.TraceError, and is then thrown.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8711_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every step succeeded. The result then comes from the base
        ' implementation rather than a locally built Ok state.
        Return MyBase.PreInit()

    End Function

#End Region


#Region "Method : Init"

    ''' <summary>
    ''' Copies the source exercise file into the working folder under its destination name, opens
    ''' that copy in the shared Excel application, brings it to the front maximized, and runs the
    ''' final init tasks on the working folder. PreTest and Init both rebuild the working-file path
    ''' from the same File_DestinationName_1 resource.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            'Copy files from source folder to destination folder 
            Dim objFolderInfos As New Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}
            ' The source and destination names both come from resources, so renaming the working
            ' copy only means changing File_DestinationName_1, which PreTest also uses to find and
            ' check the workbook.
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            ' The copy must finish before the Open below, because Open reads the file from the
            ' working folder, not the source folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            'Open files
            Dim objworkbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(FileName:=Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the workbook makes it the ActiveWorkbook and gives it the ActiveWindow.
            ' InitComplete and Test both reach the workbook only through ActiveWorkbook.
            objworkbook.Activate()

            'Seting a windows state (maximized, minimized, hidden, normal, visible)
            If IsNothing(objworkbook) = False Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            'final tasks
            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8711_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wae
        Finally
            ' Only the local reference is dropped here. The opened workbook stays open in Excel
            ' for the later phases.
            objFileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "Method : InitComplete"

    ''' <summary>
    ''' Records the state the student must start from: a comment at L20 and active cell H4 on sheet
    ''' 1, the sheet count and every sheet name in order, and the formula text of H4. It then saves
    ''' the workbook so the saved file matches this baseline. PreTest compares against these values.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wksActive As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Relies on Init having left the working copy as the active workbook. Another active
            ' workbook would have its baseline recorded instead.
            objExcelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Add the comment texts of the required cells in the hashtable
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "L20"))
            'Create comments
            My.Component.InitComplete.CreateComment(Me.Resources, objExcelWorkbook, workbookManager.CommentCells)

            'Add the active cell of the required sheets in the hashtable
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "H4"))
            'Add the active cell
            My.Component.InitComplete.ActiveCell(Me.Resources, objExcelWorkbook, workbookManager.ActiveCells)

            'Get the number of sheets and their names
            workbookManager.SheetsCount = objExcelWorkbook.Sheets.Count
            ' Excel sheet indexes are 1-based, so a three-sheet workbook is read at 1, 2 and 3.
            ' Each sheet is cast to Worksheet, so a chart sheet in the collection would throw and
            ' be reported as an InitComplete error.
            For sheetNumber As Integer = 1 To objExcelWorkbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(objExcelWorkbook.Sheets(sheetNumber), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Sheet 1 is the exercise sheet. Its H4 formula is stored as text under the key "H4"
            ' so HasModifiedCells can later compare it in FORMULA mode.
            wksActive = CType(objExcelWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            'Stock cells formula

            workbookManager.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)("H4", wksActive.Range("H4").Formula.ToString))


            'Save init
            objExcelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' The workbook is fetched again as the active one and saved, so the comment and
            ' active-cell changes made above become part of the working file.
            objExcelWorkbook.Save()


        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8711_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wae
        Finally
            objExcelWorkbook = Nothing
            wksActive = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Method : PreTest"

    ''' <summary>
    ''' Runs a chain of gates, each returning a ReadyState. The first non-Ok state is returned at
    ''' once and the later checks are skipped. The order matters: application state, edit mode,
    ''' workbook lookup and visibility come before the workbook's contents are read. Only when every
    ''' gate passes does the base PreTest decide the final state.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objAdmState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing 'Handle the Workbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            'Get common conditions result before starting the assigned unit
            objAdmState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each early return closes the trace itself, because the trace call after the Try
            ' block is only reached when all checks pass.
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objAdmState
            End If

            'Activate windows application
            My.Component.ApplicationManager.Activate()

            'Check if app has been launched at initial conditions (not in edit mode and no modal windows)
            objAdmState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objAdmState
            End If

            'Get Workbook
            objAdmState = My.Component.PreTest.GetWorkBook(Me.Resources, objExcelWorkbook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' GetWorkBook receives objExcelWorkbook together with the working-file path built from
            ' File_DestinationName_1, and every content check below reads that same workbook
            ' variable.
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objAdmState
            End If

            'Check if workBook is visible
            objAdmState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objAdmState
            End If

            'Check if WorkBook is Active
            objAdmState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objExcelWorkbook)
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objAdmState
            End If

            'Verify sheet Number
            objAdmState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objExcelWorkbook, workbookManager.SheetsCount)
            ' Compares the live sheet count with the count recorded in InitComplete, so adding or
            ' deleting a sheet stops the test here.
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objAdmState
            End If

            'Verify sheet Names
            objAdmState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objExcelWorkbook, workbookManager.SheetsNames)
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objAdmState
            End If

            'Check if comments cells contains right comment text
            objAdmState = My.Component.PreTest.IsCommentOK(Me.Resources, objExcelWorkbook, workbookManager.CommentCells)
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objAdmState
            End If

            'Check if authorized cells are protected
            objAdmState = My.Component.PreTest.IsValidCell(Me.Resources, CType(objExcelWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), {"H4", "B7:I7", "A8:A17"})
            ' The listed ranges (H4, B7:I7 and A8:A17 on sheet 1) are passed as the cells covered
            ' by IsValidCell's protection check. Editing this list changes which cells the student
            ' may touch.
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objAdmState
            End If

            'Check if formules are modified
            objAdmState = My.Component.PreTest.HasModifiedCells(Me.Resources, CType(objExcelWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), workbookManager.CellsReferenceFormula, My.Component.PreTest.ValueType.FORMULA)
            ' Compares H4's current formula with the text stored in CellsReferenceFormula during
            ' InitComplete, so a student who overwrote the H4 formula is caught before grading.
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objAdmState
            End If

            'Check cell type
            objAdmState = My.Component.PreTest.TypeCellsOk(Me.Resources, CType(objExcelWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), {"B7:I7", "A8:A17"}, "Double", False)
            ' B7:I7 and A8:A17 are checked against the "Double" type with the final flag False, so
            ' these cells must hold numbers before Test's formulas are judged.
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objAdmState
            End If


        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8711_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wae
        Finally
            objExcelWorkbook = Nothing
        End Try

        'All conditions are true, return MyBase
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' The workbook reference was already cleared in Finally, so the base PreTest gets no
        ' workbook from here.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Method : Test"

    ''' <summary>
    ''' Grades the answer in a fixed order, and the first failed rule sets score 0 with that rule's
    ''' message and returns. A7 must hold a formula, not an Excel error, equal to H4's formula or to
    ''' =H4. B8 must be an array formula that starts with the localized function name, has F4 as its
    ''' first reference and ends with E4). All of B8:I17 must be array cells. Passing every rule
    ''' gives score 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim excelworksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing 'Handle the Worksheet
        Dim excelRangeA7 As Microsoft.Office.Interop.Excel.Range = Nothing 'Handle the Range A7
        Dim excelRangetmp As String = String.Empty
        Dim excelRangeH4 As Microsoft.Office.Interop.Excel.Range = Nothing 'Handle the Range H4
        Dim excelRangeSource As Microsoft.Office.Interop.Excel.Range = Nothing 'Handle the Range B8
        Dim excelRangeDestination As Microsoft.Office.Interop.Excel.Range = Nothing 'Handle the Range B8:I17
        Dim commonTools As New Tools.Common 'allows access to common tools
        Dim strFunctionArray As String = String.Empty

        ' A fresh Result is assigned before anything can fail, so the caller never sees an earlier
        ' result if Test throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            'Worksheet Number 1
            excelworksheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            'Cell Interface in rang A7
            excelRangeA7 = excelworksheet.Range("A7")
            'Cell H4
            excelRangeH4 = excelworksheet.Range("H4")
            'Range destination
            excelRangeDestination = excelworksheet.Range("B8:I17")

            'Does cell A7 has formula
            If CBool(excelRangeA7.HasFormula) = False Then
                ' A wrong answer is still a completed test: the Ok state means grading ran, and
                ' the fault is carried in Score and Message.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Check whether the cell contains error
            If commonTools.IsXLCVErr(excelRangeA7) = True Then
                ' Reached when IsXLCVErr reports that A7 evaluates to an Excel error, so an error
                ' value is graded separately from a formula that merely points at the wrong cell.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Simplify formula sign
            excelRangetmp = commonTools.SimplifiedSigns(excelRangeA7.Formula.ToString.ToUpper)
            'Special case of formula N/A
            excelRangetmp = excelRangetmp.Replace("$", "")
            ' A7's formula is upper-cased, passed through SimplifiedSigns and stripped of every $
            ' before the comparison. For example, =$H$4 becomes =H4 and passes. A7 also passes
            ' when its text matches H4's formula exactly, for the case where H4 itself returns
            ' #N/A.
            If excelRangetmp <> excelRangeH4.Formula.ToString And excelRangetmp <> "=H4" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Range source
            excelRangeSource = excelworksheet.Range("B8")

            'Does cell B8 has an array
            If CBool(excelRangeSource.HasArray) = False Then
                ' B8 must belong to an array formula. A plain formula that produces the same
                ' values still fails with Html_Response_D.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' The expected function name depends on Excel's UI language and is upper-cased, so the
            ' StartsWith check below matches formula text in upper case.
            strFunctionArray = Tools.ResourceManager.GetArrayFunction(My.Component.ApplicationManager.GetUILanguage)
            strFunctionArray = strFunctionArray.ToUpper()

            'check if formula (cell B8) start with the right function
            If excelRangeSource.Formula.ToString().StartsWith("=" & strFunctionArray) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Check if formula (cell B8) call the right cell
            If excelRangeSource.Formula.ToString().Substring(strFunctionArray.Length + 2, 2) <> "F4" Then
                ' Reached when the two characters right after "=" + name + "(" are not F4. For a
                ' 5-letter name, Substring(7, 2) reads the 8th and 9th characters, the start of
                ' the first argument. A $F$4 reference fails here, and a formula shorter than that
                ' makes Substring throw, which ends up as a Test error.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Check if formula (cell B8) end the right end
            If excelRangeSource.Formula.ToString().EndsWith("E4)") = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Range destination
            excelRangeDestination = excelworksheet.Range("B8:I17")

            'Does range B8:I17 has an array
            If excelRangeDestination.HasArray Is DBNull.Value OrElse CBool(excelRangeDestination.HasArray) = False Then
                ' OrElse checks for DBNull first, which Excel returns when only part of the range
                ' is an array. That avoids CBool on DBNull, which would throw, so a partly
                ' array-filled B8:I17 fails with Html_Response_G.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If


            'Success
            result.Score = 100
            ' Only reached after every rule above passed. The message comes from the shared
            ' HtmlWellDone resource rather than a per-rule key.
            result.Message = Me.Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8711_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wae
        Finally
            ' Clears local references to the Excel objects on every exit, whether a rule returned
            ' early, the test passed or an exception was thrown.
            excelworksheet = Nothing
            excelRangeA7 = Nothing
            excelRangeH4 = Nothing
            excelRangeSource = Nothing
            excelRangeDestination = Nothing
            commonTools = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Test always reports Ok unless it throws. Pass or fail is read from result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

#End Region

#Region "Method : TestComplete"
    ''' <summary>
    ''' Cleans up after grading. CommonTasks gates the rest, and when it returns None, the files in
    ''' the working and template folders are still closed before that state goes back. Otherwise it
    ''' checks edit mode, closes the working file, closes other files, restores the user's
    ''' parameters saved in PreInit, then closes all files in both folders. It stops at the first
    ''' non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            'Get common tasks
            Dim objAdmState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                ' None is the one non-Ok state that still gets the folder cleanup. Every other
                ' non-Ok state from CommonTasks returns without closing anything.
                If objAdmState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    ' When cleanup itself fails, its state replaces the None state, so the caller
                    ' sees the cleanup failure first.
                    Dim stateCloseAllFilesInJalralorFolders As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If stateCloseAllFilesInJalralorFolders.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return stateCloseAllFilesInJalralorFolders
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                ' The original CommonTasks state is returned even when cleanup succeeded, so a
                ' None result still reaches the caller.
                Return objAdmState
            End If

            'Check if app has been launched at initial conditions (not in edit mode and no modal windows)
            objAdmState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objAdmState
            End If

            'Close working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'close other files
            objAdmState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' CloseWorkingFile is called with 1 and True, and its result is not checked. Only
            ' CloseOtherFiles can stop the sequence at this point.
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objAdmState
            End If

            'Restore User's parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Close all files in the working folders
            objAdmState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' User parameters are restored before this final folder cleanup, so settings come back
            ' even if the cleanup returns a non-Ok state.
            If objAdmState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objAdmState
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8711_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region


#End Region

#Region "Propertries Overrides"

#Region "Get : Guid"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim uidGuid As New System.Guid
            Return uidGuid
        End Get
    End Property
#End Region

#End Region

#Region "Methods"

#Region "Propertries"

#Region "Set / Get : Path"

    ''' <summary>
    ''' Supplies the folder and file locations that Init, PreTest and TestComplete combine with
    ''' Resources to find the source file, the working copy and the template folder, and it reads
    ''' and writes pioPaths directly.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#End Region

#Region "Methods"
#End Region

#End Region

#Region "Enumeration"
    ''' <summary>
    ''' Holds the number given to each phase's wrapped exception, one per overridden lifecycle
    ''' method. Each value is distinct, so the logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU4x8711_PreInit_Error = 64510564
        AU4x8711_Init_Error = 64510566
        AU4x8711_InitComplete_Error = 64510569
        AU4x8711_PreTest_Error = 64510571
        AU4x8711_Test_Error = 64510572
        AU4x8711_TestComplete_Error = 64510573

    End Enum

#End Region

End Class
