' Runs one graded Excel exercise through the plugin lifecycle. PreInit checks the environment and
' saves the user's settings. Init copies the exercise file and opens it. InitComplete prepares the
' workbook and records its sheet layout, and PreTest rejects a learner's workbook whose structure
' or input cells are not usable. Test grades the formula in H4 of the first sheet: it must be a
' single absolute-value call wrapping a single payment call with the expected arguments.
' TestComplete closes the files and restores the saved settings. The phases share the workbook
' manager and the saved settings, so InitComplete must run before PreTest, and PreInit before
' TestComplete.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.IO
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Windows
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' Each lifecycle override does its own work first and only then defers to the base model's result.
''' Every unexpected exception is turned into a WindowsApplicationException tagged with this class's
''' phase number.
''' </summary>
Friend Class AU4x8710
    Inherits AssignedUnitModel

#Region "Private Enumerations"
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per lifecycle phase plus one for the F4
    ''' type check. They are only assigned as ErrorNumber, so the numbers let a log reader tell
    ''' which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8710_PreInit_Error = 64510551
        AU4x8710_Init_Error = 64510553
        AU4x8710_InitComplete_Error = 64510555
        AU4x8710_PreTest_Error = 64510556
        AU4x8710_Test_Error = 64510558
        AU4x8710_TestComplete_Error = 64510560
        AU4x8710_typeCellOk_Error = 64510561
    End Enum

#End Region

#Region " Variables privées "
    ''' <summary>
    ''' Filled by PreInit and read back by TestComplete to restore the user's settings, so it stays
    ''' Nothing if PreInit did not reach that step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared state between phases: InitComplete stores the comment cells, active cells, sheet
    ''' count and sheet names here, and PreTest compares the learner's workbook against them.
    ''' </summary>
    Private workbookManager As WorkbookManager
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Creating the manager here means it exists before InitComplete adds to it, even on a fresh
    ''' instance.
    ''' </summary>
    Public Sub New()
        Me.workbookManager = New WorkbookManager
    End Sub
#End Region

#Region "Public Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the base class's path object as Component.Paths so the phases can reach
    ''' SourceFilePath, WorkingFile and TemplateFolder; indexing it with the resources gives the
    ''' folder that receives the copied file.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns the first non-Ok state from the environment check unchanged, so the caller can show
    ''' its dialog; otherwise it runs the common preparation, saves the user parameters and returns
    ''' the base result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            'Vérification de l'environnement
            Dim isValidApplicationReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Stops before any preparation work when the application check fails, so no parameters
            ' are saved for an environment that will not be used.
            If isValidApplicationReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return isValidApplicationReadyState
            End If

            Dim applicationProcessName As String = Me.Resources.ApplicationProcessName

            Dim au101 As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(applicationProcessName, au101)

            'Save in memory user parameters
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch jalralorWindowsAppExc As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch exc As Exception
            ' Any exception that is not already a WindowsApplicationException is wrapped with the
            ' phase message and number and logged; exceptions that are already of that type are
            ' rethrown untouched, keeping their own number.
            Dim jalralorExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, exc) With {.ErrorNumber = enuExceptionNumber.AU4x8710_PreInit_Error}
            Trace.TraceError("Error : " & jalralorExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw jalralorExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every step above succeeded without an early return or exception.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source exercise file into the destination folder under its destination name,
    ''' opens that copy in Excel and maximizes the window before the base initialization runs.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim copiedFileInfos As FileInfos = Nothing

        Try

            'Copy files
            Dim folderInfos As New FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Me.Resources)}
            ' The same resource key, File_DestinationName_1, names the copy here and the file
            ' opened just below, and PreTest and TestComplete look the file up by that key too, so
            ' they must stay in step.
            copiedFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(copiedFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)
            'End of copy files

            'Open the working file
            Dim wb As ExcelInterop.Workbook
            ' Opens the copied file rather than the source, so the learner always works on a fresh
            ' copy in the destination folder.
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            wb.Activate()

            If wb IsNot Nothing Then
                ' Maximizes the application's active window, which is the workbook just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Folders liées à l'ex
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch jalralorWindowsAppExc As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch exc As Exception
            Dim jalralorExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exc) With {.ErrorNumber = enuExceptionNumber.AU4x8710_Init_Error}
            Trace.TraceError("Error : " & jalralorExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw jalralorExc
        Finally
            ' Only drops the local reference; the copy on disk is left for the later phases.
            copiedFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Relies on the workbook opened in Init still being the active one. It marks the comment cell
    ''' and the active cell, captures the sheet count and names for later comparison, and saves the
    ''' workbook.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim wb As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        ' Each entry pairs the number 1 with a cell address (L20 for the comment, H4 for the
        ' active cell). The same collections are later passed to the PreTest comment check, so the
        ' addresses must match what Test grades.
        Try
            'Instanciate wb
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Definition of comment cells
            workbookManager.CommentCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "L20"))
            'Creation of the comments' cells
            My.Component.InitComplete.CreateComment(Me.Resources, wb, workbookManager.CommentCells)

            'Definition of active cells
            workbookManager.ActiveCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "H4"))
            'Creation of the active cells
            My.Component.InitComplete.ActiveCell(Me.Resources, wb, workbookManager.ActiveCells)

            'Instanciate workbook manager
            workbookManager.SheetsCount = wb.Sheets.Count
            ' Excel sheet collections are 1-based, so the loop runs from 1 to Count. Names are
            ' stored in sheet order, which gives PreTest a snapshot to compare the learner's
            ' workbook against.
            For i As Integer = 1 To wb.Sheets.Count()
                workbookManager.SheetsNames.Add((CType(wb.Sheets(i), ExcelInterop.Worksheet)).Name)
            Next

            'Free reserve for the previous file
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch jalralorWindowsAppExc As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch exc As Exception
            Dim jalralorExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exc) With {.ErrorNumber = enuExceptionNumber.AU4x8710_InitComplete_Error}
            Trace.TraceError("Error : " & jalralorExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw jalralorExc
        Finally
            ' Releases only the local reference to the active workbook; the workbook stays open
            ' for the learner.
            wb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a fixed chain of guards before grading. Each guard returns its own non-Ok state at
    ''' once, so only the first problem found is reported; the base result is returned only when all
    ''' of them pass.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim wb As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            'Check user action
            Dim isDocumentValidReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' The document-level check runs before the application is activated and before any
            ' workbook lookup.
            If isDocumentValidReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return isDocumentValidReadyState
            End If
            'End of check user action

            My.Component.ApplicationManager.Activate()

            'Check cell active in edit mode
            Dim isCellInEditModeReadyState As ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If isCellInEditModeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return isCellInEditModeReadyState
            End If
            'End of check cell active in edit mode

            'Check user action
            Dim getWorkbookReadyState As AssignedUnit.ReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, wb, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' Fills wb (passed by reference) with the working file found by its destination name
            ' and path. Every check after this point depends on that workbook.
            If getWorkbookReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return getWorkbookReadyState
            End If
            'End of check user action

            'Check if the learner has incorrectly displayed or hidden the workbook
            Dim isWorkBookHideReadyState As ReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            If isWorkBookHideReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return isWorkBookHideReadyState
            End If
            'End of check if the learner has incorrectly displayed or hidden the workbook

            Dim isWorkBookActiveReadyState As ReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, wb)
            If isWorkBookActiveReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return isWorkBookActiveReadyState
            End If

            ' Compares against the count captured in InitComplete. For example, a learner who adds
            ' a sheet to a workbook that had 3 makes the current count 4, and the check stops
            ' here.
            Dim isSheetsCountOKReadyState As ReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wb, workbookManager.SheetsCount)
            If isSheetsCountOKReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return isSheetsCountOKReadyState
            End If

            ' Compares against the names captured in InitComplete, so renaming a sheet is caught
            ' even when the count is unchanged.
            Dim isSheetsNameOK As ReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wb, workbookManager.SheetsNames)
            If isSheetsNameOK.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return isSheetsNameOK
            End If

            Dim isCommentsExist As ReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, wb, workbookManager.CommentCells)
            If isCommentsExist.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return isCommentsExist
            End If

            'Check empty cells
            Dim CheckEmpty As ReadyState = My.Component.PreTest.IsEmptyCell(Me.Resources, CType(wb.Sheets(1), ExcelInterop.Worksheet), New String() {"E4", "G4"})
            ' E4 and G4 must be filled before their range, types and values are checked below.
            If CheckEmpty.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return CheckEmpty
            End If

            Dim iscellValidReadyState As ReadyState
            iscellValidReadyState = My.Component.PreTest.IsValidCell(Me.Resources, CType(wb.Sheets(1), ExcelInterop.Worksheet), New String() {"E4:G4"})
            If iscellValidReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return iscellValidReadyState
            End If

            Dim typeCellsOkReadyState As ReadyState
            ' E4 and G4 are the amount and the period count that Test expects in the payment call;
            ' here both must hold values of type Double.
            typeCellsOkReadyState = My.Component.PreTest.TypeCellsOk(Me.Resources, CType(wb.Sheets(1), ExcelInterop.Worksheet), New String() {"E4", "G4"}, "Double", False)
            If typeCellsOkReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return typeCellsOkReadyState
            End If

            ' F4 is checked by this class's own method instead of TypeCellsOk: it passes when the
            ' cell is empty or holds a Double, and any other content triggers a warning.
            Dim typeCellOkReadyState As ReadyState = Me.typeCellOk(Me.Resources, CType(wb.Sheets(1), ExcelInterop.Worksheet).Range("F4"))
            If typeCellOkReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return typeCellOkReadyState
            End If

            ' Runs last among the input checks, after the types are known to be numeric.
            Dim iCheckValueZeroKOReadyState As ReadyState = My.Component.PreTest.valueZeroInCells(Me.Resources, CType(wb.Sheets(1), ExcelInterop.Worksheet), New String() {"E4", "G4"})
            If iCheckValueZeroKOReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return iCheckValueZeroKOReadyState
            End If

        Catch jalralorWindowsAppExc As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch exc As Exception
            Dim jalralorExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, exc) With {.ErrorNumber = enuExceptionNumber.AU4x8710_PreTest_Error}
            Trace.TraceError("Error : " & jalralorExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw jalralorExc
        Finally
            ' Releases the reference obtained from GetWorkBook; the workbook itself stays open.
            wb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades H4 on the first sheet. Every graded outcome returns an Ok ready state with
    ''' result.Score set to either 0 or 100 and a message chosen by resource key; only exceptions
    ''' leave the method any other way.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim cellRange As ExcelInterop.Range = Nothing
        Dim celluleFormula As String = String.Empty
        Dim jalralorCommon As New Tools.Common
        Dim strFuncPMT As String = String.Empty
        Dim strFuncAbs As String = String.Empty

        ' The result is assigned before the Try block, so the caller's variable holds a fresh
        ' Result even when grading throws.
        result = New AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try

            ' Reads from the active workbook's first sheet, which PreTest has already confirmed is
            ' the working file.
            cellRange = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), ExcelInterop.Worksheet).Range("H4")

            'Check if formulas are used in cell
            If Not CBool(cellRange.HasFormula) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'End of check if formulas are used in cell

            'Check if the cell is in error
            If jalralorCommon.IsXLCVErr(cellRange) Then
                ' A cell showing an Excel error value scores 0 before any text parsing, so the
                ' parsing below only sees formulas that evaluate cleanly.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'End of check if the cell is in error

            'Get the formula
            celluleFormula = jalralorCommon.SimplifiedSigns(cellRange.Formula.ToString().ToUpper())
            ' Uppercasing the formula and removing "$" let the matching ignore case and absolute
            ' references. For example, =abs(pmt($F$4/12,G4,E4)) becomes =ABS(PMT(F4/12,G4,E4)).
            ' The function names are uppercased below for the same reason.
            celluleFormula = celluleFormula.Replace("$", String.Empty)

            strFuncPMT = Tools.ResourceManager.GetPmtFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToUpper
            ' The function name comes from the thread language, so a localized name is matched.
            ' Its first index is compared with its last index below to detect a second occurrence.
            Dim posOpenParentheses As Integer = celluleFormula.IndexOf(strFuncPMT)

            'Check how many PMT functions
            If posOpenParentheses = -1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf posOpenParentheses <> celluleFormula.LastIndexOf(strFuncPMT) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'End of check how many PMT functions

            Dim posCloseParentheses As Integer = celluleFormula.IndexOf(")") + 1
            ' The end of the call is taken from the first ")" in the whole formula, plus one so
            ' the parenthesis is included. In =ABS(PMT(F4/12,G4,E4)) this gives PMT(F4/12,G4,E4),
            ' which relies on nothing before the payment call closing a parenthesis.
            Dim fonctionPMT As String = jalralorCommon.safeSubstring(celluleFormula, posOpenParentheses, posCloseParentheses - posOpenParentheses)

            'Get the arguments of PMT
            Dim fctArgs() As String = jalralorCommon.getArgsFunction(fonctionPMT, "")

            ' Check the rate value
            If jalralorCommon.safeSubstring(fctArgs(0), strFuncPMT.Length() + 1, 2) <> "F4" Then
                ' The first argument piece is expected to still carry the function name and its
                ' opening parenthesis. For a name of n characters, the rate reference is read at
                ' offset n+1 and the divisor at n+3; with PMT (n=3) and PMT(F4/12, "F4" is at
                ' offset 4 and "/12" at offset 6.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If jalralorCommon.safeSubstring(fctArgs(0), strFuncPMT.Length() + 3, 3) <> "/12" Then
                ' Only the exact text /12 directly after F4 is accepted, so an equivalent form
                ' such as F4*(1/12) scores 0 here.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Check the number of repayment
            If fctArgs(1) <> "G4" Then
                ' The second argument must be exactly G4 once "$" is removed, so an expression or
                ' a different cell for the period count fails.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Check the borrowed amount
            If fctArgs(2) <> "E4)" Then
                ' The last piece keeps the closing parenthesis of the payment call because the
                ' substring above includes it, so the amount must read exactly E4) and no further
                ' argument is allowed.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_H")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The second stage checks that the payment call is wrapped by the absolute-value
            ' function, again using the localized, uppercased name.
            strFuncAbs = Tools.ResourceManager.GetAbsFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToUpper
            posOpenParentheses = celluleFormula.IndexOf(strFuncAbs)
            ' For the outer call the end is the last ")" in the formula, so the substring runs
            ' from the absolute-value name to the very end, such as ABS(PMT(F4/12,G4,E4)).
            posCloseParentheses = celluleFormula.LastIndexOf(")") + 1

            ' The variable is reused for the outer call's text, which the final comparison below
            ' uses.
            fonctionPMT = jalralorCommon.safeSubstring(celluleFormula, posOpenParentheses, posCloseParentheses - posOpenParentheses)

            'Check how many ABS functions
            If posOpenParentheses = -1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf posOpenParentheses <> celluleFormula.LastIndexOf(strFuncAbs) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'End of check how many ABS functions

            If celluleFormula.ToLower() <> "=" & fonctionPMT.ToLower() Then
                ' The formula must be exactly "=" followed by the outer call, so anything before
                ' or after it, for example =-ABS(...) or =ABS(...)*1, scores 0 with message I.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every structural check passed; there is no partial score.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch jalralorWindowsAppExc As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch exc As Exception
            Dim jalralorExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, exc) With {.ErrorNumber = enuExceptionNumber.AU4x8710_Test_Error}
            Trace.TraceError("Error : " & jalralorExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw jalralorExc
        Finally
            cellRange = Nothing
            jalralorCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Tears down the exercise. It checks the application state and edit mode, closes the working
    ''' file and any other files, restores the settings saved in PreInit, and closes every file in
    ''' the exercise folders before returning the base result.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            'Check if Excel is launched
            Dim isApplicationValidReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' A non-Ok application state ends the phase here, so none of the closing or restoring
            ' steps below run in that case.
            If isApplicationValidReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers the folder cleanup before returning. If that
                ' cleanup itself is not Ok, its own state is returned instead of None.
                If isApplicationValidReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeAllFileReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeAllFileReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeAllFileReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return isApplicationValidReadyState
            End If
            'Check if cell is edition mode
            Dim isInEditModeReadyState As ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If isInEditModeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return isInEditModeReadyState
            End If
            'Close the working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            ' Runs after the working file is closed, so only files other than the working copy are
            ' left for this step.
            Dim closeOtherFilesReadyState As ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If closeOtherFilesReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return closeOtherFilesReadyState
            End If
            'Restore user parameters
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)
            'End of restore user parameters

            'Close workbook files from Template and Page folders and all documents files in Application
            Dim closeAllFilesReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' This final cleanup runs after the user parameters are restored, so a failure here is
            ' reported with the settings already put back.
            If closeAllFilesReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return closeAllFilesReadyState
            End If

        Catch jalralorWindowsAppExc As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch exc As Exception
            Dim jalralorExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, exc) With {.ErrorNumber = enuExceptionNumber.AU4x8710_TestComplete_Error}
            Trace.TraceError("Error : " & jalralorExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw jalralorExc
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' type d'une case
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Friend Function typeCellOk(ByVal resources As V1.ResourceManager, ByVal cell As ExcelInterop.Range) As AssignedUnit.ReadyState

        ' The message box content is filled only on the warning path; on success it is left
        ' unused.
        Dim msg As New V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType().ToString, "typeCellOk")
        ' Both operands of And are evaluated, so the cell value is read twice. An empty cell makes
        ' the first operand False, so the whole test is False and the cell passes.
        Try
            ' test
            If (cell.Value() IsNot Nothing And Not TypeOf cell.Value() Is Double) Then
                ' Message d'erreur
                msg.Message = resources.GetStringValue("General_Message_D")
                msg.Title = resources.GetStringValue("MessageBox_Title_Warning")
                msg.Buttons = MessageBoxButtons.OK
                msg.Icon = MessageBoxIcon.Exclamation
                TraceHelp.FinTrace(Me.GetType().ToString, "typeCellOk", "ShowDialogAndStartAgain")
                ' ShowDialogAndStartAgain carries the warning so the caller can show it and let
                ' the learner correct F4 before the checks are run again.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
            End If
            TraceHelp.FinTrace(Me.GetType().ToString, "typeCellOk", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch jalralorWindowsAppExc As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "typeCellOk")
            Throw
        Catch exc As Exception
            ' Wrapped with its own error number, distinct from the PreTest number, so a failure
            ' here can be told apart in the log even though PreTest calls this method.
            Dim jalralorExc As New Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction " & "typeCellsOk", exc) With {.ErrorNumber = enuExceptionNumber.AU4x8710_typeCellOk_Error}
            Trace.TraceError("Error : " & jalralorExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "typeCellOk")
            Throw jalralorExc
        End Try

    End Function

#End Region

#Region "Private Methods"

#End Region

End Class
