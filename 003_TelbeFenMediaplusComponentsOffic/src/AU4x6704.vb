' Grades an Excel exercise across the AssignedUnitModel phases. PreInit validates the application
' and saves user settings, and Init copies and opens the working workbook. InitComplete records
' reference cells and sheet names, and PreTest checks the workbook against those records. Test
' grades the formula in F33 of the second sheet and its copies below it, and TestComplete closes
' files and restores the settings. The fields userParameters and workbookManager carry state from
' one phase to another, so the phases must run in this order. Every phase rethrows
' WindowsApplicationException unchanged and wraps other exceptions with its own number from
' enuExceptionNumber.
Imports System.Text.RegularExpressions
Imports System.Globalization

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Sums
Imports excel = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU4x6704
    Inherits AssignedUnitModel


#Region "Enum"

    ''' <summary>
    ''' Numbers set on the WindowsApplicationException that a phase builds when it wraps an
    ''' unexpected exception, so a logged error names the phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6704_PreInit_Error = 12360738
        AU4x6704_Init_Error = 12360739
        AU4x6704_InitComplete_Error = 12360740
        AU4x6704_PreTest_Error = 12360741
        AU4x6704_Test_Error = 12360742
        AU4x6704_TestComplete_Error = 12360743
        AU4x6704_CheckRangeContent_Error = 12370587
    End Enum

#End Region

#Region "Properties"
    ''' <summary>
    ''' Captured by PreInit from SaveUserParameters and handed back to RestoreUserParameters in
    ''' TestComplete. It stays Nothing if PreInit never reached that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters



    ''' <summary>
    ''' Shared record of the workbook. InitComplete fills its comment-cell and active-cell lists,
    ''' sheet count and sheet names, and PreTest compares the open workbook against them. The lists
    ''' are only ever added to, so running InitComplete twice on the same instance appends duplicate
    ''' entries.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property


    ''' <summary>
    ''' Shadows hides the base member for access through this type, and it reads and writes pioPaths
    ''' directly. The phases use it both as an object (SourceFilePath, WorkingFile, TemplateFolder)
    ''' and indexed with Resources.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Returns the non-Ok state at once when the application check fails. Otherwise it runs the
    ''' common tasks for the configured process name, saves the user parameters and then defers to
    ''' the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' An invalid application is reported as a returned state, not as an exception, so the
            ' caller decides what happens next. The trace is closed before each early return so
            ' that every DebutTrace has a matching FinTrace.
            Dim result As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6704_PreInit_Error
            Trace.TraceError("Error : " + wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the single file pair named by the resources File_SourceName_1 and
    ''' File_DestinationName_1 from the source folder to the folder given by Paths(Resources). It
    ''' then opens the copy from the working path, so the workbook being graded is the copy and not
    ''' the source.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim sourceFileInfos As PluginComponent.FileInfos = Nothing
        Dim folderInfos As PluginComponent.FolderInfos = Nothing
        Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            folderInfos = New PluginComponent.FolderInfos
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths(Resources)
            sourceFileInfos = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(sourceFileInfos)
            PluginComponent.FileSystem.FileCopy(folderInfos)
            ' PreTest rebuilds this same working path from File_DestinationName_1, so both phases
            ' must use the same resource name for the workbook to be found again.
            activeWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            activeWorkbook.Activate()
            If Not activeWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))
        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6704_Init_Error
            Trace.TraceError("Error : " + wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            activeWorkbook = Nothing
            sourceFileInfos = Nothing
            folderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Records which cells carry comments and which cells are active, and lets the component create
    ''' them. It then stores the sheet count and the sheet names that PreTest checks later.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            activeWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Each entry pairs an integer with a cell address. The same list goes to CreateComment
            ' here and to IsCommentOK in PreTest, so both calls must read the pairs the same way.
            With WorkbookManager.CommentCells
                .Add(New KeyValuePair(Of Integer, String)(1, "D8"))
                .Add(New KeyValuePair(Of Integer, String)(2, "K84"))
                .Add(New KeyValuePair(Of Integer, String)(3, "G21"))
            End With
            My.Component.InitComplete.CreateComment(Me.Resources, activeWorkbook, Me.WorkbookManager.CommentCells)
            With WorkbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "B3"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A29"))
            End With
            My.Component.InitComplete.ActiveCell(Me.Resources, activeWorkbook, Me.WorkbookManager.ActiveCells)
            ' Sheets is a one-based COM collection, hence the loop from 1 to Count. The names are
            ' stored in that order for IsSheetsNameOK.
            WorkbookManager.SheetsCount = activeWorkbook.Sheets.Count
            For i As Integer = 1 To activeWorkbook.Sheets.Count
                WorkbookManager.SheetsNames.Add(CType(activeWorkbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            ' Saving here makes the created comments and active cells part of the file that is
            ' later graded.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6704_InitComplete_Error
            Trace.TraceError("Error : " + wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        Finally
            activeWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function



    ''' <summary>
    ''' Runs a fixed chain of workbook checks and returns the first state that is not Ok. Later
    ''' checks can therefore assume the earlier ones passed; for example, GetWorkBook sets
    ''' activeWorkbook before the sheet checks use it.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim result As ReadyState
        Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            result = My.Component.PreTest.CommonTasks(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            My.Component.ApplicationManager.Activate()
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' activeWorkbook is passed in as Nothing and filled by this call, and every check
            ' after it depends on that.
            result = My.Component.PreTest.GetWorkBook(Resources, activeWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            result = My.Component.PreTest.IsWorkBookActive(Resources, activeWorkbook)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' SheetsCount and SheetsNames come from InitComplete, so PreTest needs InitComplete to
            ' have run on this same instance.
            result = My.Component.PreTest.IsSheetNumberOK(Resources, activeWorkbook, WorkbookManager.SheetsCount)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            result = My.Component.PreTest.IsSheetsNameOK(Resources, activeWorkbook, WorkbookManager.SheetsNames)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' The second sheet must be the active one. Test reads F33 from Sheets(2), and
            ' IsValidCell below uses the active sheet, so once this check passes both refer to the
            ' same sheet.
            result = My.Component.PreTest.IsSheetActive(Resources, CType(activeWorkbook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet))
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            result = My.Component.PreTest.IsCommentOK(Resources, activeWorkbook, Me.workbookManager.CommentCells)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' Checks the cells in C33:C77 of the active sheet, the rows that the graded formulas
            ' in F33:F77 compare against.
            result = My.Component.PreTest.IsValidCell(Resources, activeWorkbook.ActiveSheet, New String() {"C33:C77"})
            If (result.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6704_PreTest_Error
            Trace.TraceError("Error : " + wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            activeWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the formula in F33 of the second sheet. The cell must hold a formula that is not an
    ''' Excel error. The formula is then lowercased, passed through SimplifiedSigns and split on the
    ''' localized IF, OR and AND names. Two shapes are accepted: one IF whose condition is an OR of
    ''' two comparisons, or two IFs that each hold one comparison. The comparisons must cover both
    ''' reference groups, and the IF arguments must follow fixed text rules. Finally, F34:F77 must
    ''' hold the same formula adjusted to their own rows.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim activeSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim activeCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim common As New Tools.Common
        Dim nbCriteria As Integer

        ' result is replaced on entry, so whatever the caller passed in is discarded. Each failure
        ' path then fills Score and Message through readyStateFunction.
        result = New AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            activeWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            activeSheet = activeWorkbook.Sheets(2)
            activeCell = activeSheet.Range("F33")

            ' HasFormula comes back from COM as an Object, hence the CBool. A constant value in
            ' F33 ends grading with response A.
            If Not CBool(activeCell.HasFormula) Then
                Return Me.readyStateFunction(result, "Test", "Html_Response_A")
            End If

            If common.IsXLCVErr(activeCell) Then
                Return Me.readyStateFunction(result, "Test", "Html_Response_B")
            End If

            Dim ifFunction As String
            Dim orFunction As String
            Dim formulaCellF33 As String = String.Empty
            Dim andFunction As String
            Dim ListSeparator As String = String.Empty

            ifFunction = String.Empty
            ' The function names are taken for the thread's language and lowercased to match the
            ' lowercased formula. A "(" is appended, so only a call of the function is counted and
            ' not the bare name.
            ifFunction = Tools.ResourceManager.GetIfFunction(My.Component.ApplicationManager.GetThreadLanguage).ToLower
            Dim ifCriteria() As String = {String.Concat(ifFunction, "(")}

            ' The F33 formula here and each pasted formula in isCorrectPaste both go through
            ' SimplifiedSigns and ToLower, so they are compared in the same normalized form.
            formulaCellF33 = common.SimplifiedSigns(activeCell.Formula.ToString.ToLower)
            Dim ifSplitFunction() As String = {}
            Dim andSplitFunction() As String = {}
            Dim orSplitFunction() As String = {}

            ' nbCriteria is the number of IF calls. ifSplitFunction(0) holds the text before the
            ' first call, and ifSplitFunction(k) holds the text after the k-th. For example,
            ' "=if(or(c33=b$9;c33=b$16);t;e)" gives ["=", "or(c33=b$9;c33=b$16);t;e)"] and a count
            ' of 1.
            nbCriteria = Me.countCriteria(formulaCellF33, ifCriteria, ifSplitFunction)

            andFunction = String.Empty
            orFunction = String.Empty
            orFunction = Tools.ResourceManager.GetOrFunction(My.Component.ApplicationManager.GetThreadLanguage).ToLower
            Dim orCriteria() As String = {String.Concat(orFunction, "(")}
            andFunction = Tools.ResourceManager.GetAndFunction(My.Component.ApplicationManager.GetThreadLanguage).ToLower
            Dim andCriteria() As String = {String.Concat(andFunction, "(")}
            ' The separator comes from the component's current culture. With ";" as the list
            ' separator, the splits below cut the text at ";" and at ");".
            ListSeparator = My.Component.ApplicationManager.CurrentCulture.TextInfo.ListSeparator

            Select Case nbCriteria

                ' A formula with no IF call at all gets response C.
                Case Is = 0
                    Return Me.readyStateFunction(result, "Test", "Html_Response_C")

                Case Is = 1
                    ' With one IF, an AND anywhere after it gives response D, and anything other
                    ' than exactly one OR gives response E.
                    If Me.countCriteria(ifSplitFunction(1), andCriteria, andSplitFunction) >= 1 Then
                        Return Me.readyStateFunction(result, "Test", "Html_Response_D")
                    End If

                    If Me.countCriteria(ifSplitFunction(1), orCriteria, orSplitFunction) <> 1 Then
                        Return Me.readyStateFunction(result, "Test", "Html_Response_E")
                    End If

                    Dim splitSecondCriteria() As String = {}
                    ' Cutting at ")" followed by the separator marks the end of the OR arguments.
                    ' Continuing the example, "c33=b$9;c33=b$16);t;e)" becomes
                    ' ["c33=b$9;c33=b$16", "t;e)"]. Splitting the first part at the separator then
                    ' yields the individual OR conditions.
                    splitSecondCriteria = orSplitFunction(1).Split(New String() {String.Concat(")", ListSeparator)}, StringSplitOptions.None)
                    Dim splitSecondOrCriteria() As String = {}
                    splitSecondOrCriteria = splitSecondCriteria(0).Split(New String() {ListSeparator}, StringSplitOptions.None)

                    ' An upper bound of 1 means exactly two OR conditions. One condition, or
                    ' three, falls through to response F, the same response as a wrong reference.
                    If splitSecondOrCriteria.GetUpperBound(0) = 1 Then
                        If Me.isCorrectFirstCriteriaIf(splitSecondOrCriteria, activeCell, activeSheet, ListSeparator, 0, 1) Then
                            ' After every Convert.ToChar(41) character is stripped, the remainder
                            ' splits into the IF's second and third arguments; in the example
                            ' "t;e)" becomes ["t", "e"]. A single part means the third argument is
                            ' missing, which gives response H.
                            splitSecondCriteria = splitSecondCriteria(1).Replace(Convert.ToChar(41), "").Split(New String() {ListSeparator}, StringSplitOptions.None)
                            If splitSecondCriteria.GetUpperBound(0) = 0 Then
                                Return Me.readyStateFunction(result, "Test", "Html_Response_H")
                            End If
                            ' The second argument must equal the lowercased Var_TextCriteria
                            ' resource with a Convert.ToChar(34) character on each side, otherwise
                            ' response G. The third argument is checked by
                            ' isCorrectThirdCriteriaIf, otherwise response H.
                            If Me.isCorrectSecondCriteriaIf(splitSecondCriteria(0), Resources.GetStringValue("Var_TextCriteria").ToLower) = False Then
                                Return Me.readyStateFunction(result, "Test", "Html_Response_G")
                            End If
                            If Me.isCorrectThirdCriteriaIf(splitSecondCriteria(1)) = False Then
                                Return Me.readyStateFunction(result, "Test", "Html_Response_H")
                            End If
                        Else
                            Return Me.readyStateFunction(result, "Test", "Html_Response_F")
                        End If
                    Else
                        Return Me.readyStateFunction(result, "Test", "Html_Response_F")
                    End If

                Case Is = 2
                    ' With two IFs, neither piece after an IF may contain an AND (response D) or
                    ' an OR (response E), because each IF must hold a single comparison.
                    For i As Integer = 1 To 2
                        If Me.countCriteria(ifSplitFunction(i), andCriteria, andSplitFunction) >= 1 Then
                            Return Me.readyStateFunction(result, "Test", "Html_Response_D")
                        End If
                        If Me.countCriteria(ifSplitFunction(i), orCriteria, orSplitFunction) >= 1 Then
                            Return Me.readyStateFunction(result, "Test", "Html_Response_E")
                        End If
                    Next

                    ' Pieces 1 and 2 each start with one comparison, for example "c33=b$9;..." and
                    ' "c33=b$16;...". Together the two comparisons must reference both groups,
                    ' otherwise response F.
                    If Me.isCorrectFirstCriteriaIf(ifSplitFunction, activeCell, activeSheet, ListSeparator, 1, 2) = False Then
                        Return Me.readyStateFunction(result, "Test", "Html_Response_F")
                    End If

                    Dim splitThirdOrCriteria() As String = {}
                    ' chec records whether the first piece contains Convert.ToChar(38). When it
                    ' does, the first IF's third argument is graded too; otherwise only the second
                    ' IF's third argument is graded.
                    Dim chec As Boolean = ifSplitFunction(1).Contains(Convert.ToChar(38))
                    For i As Integer = 1 To 2
                        ' Each piece has every Convert.ToChar(41) removed and is then split into
                        ' comparison, second argument and third argument. A piece such as
                        ' "c33=b$9;t;" splits into three parts with an empty third, because the
                        ' nested IF begins after it. Exactly two parts means the third argument is
                        ' missing, which gives response H.
                        splitThirdOrCriteria = ifSplitFunction(i).Replace(Convert.ToChar(41), "").Split(New String() {ListSeparator}, StringSplitOptions.None)
                        If splitThirdOrCriteria.GetUpperBound(0) = 1 Then
                            Return Me.readyStateFunction(result, "Test", "Html_Response_H")
                        End If
                        If Me.isCorrectSecondCriteriaIf(splitThirdOrCriteria(1), Resources.GetStringValue("Var_TextCriteria").ToLower) = False Then
                            Return Me.readyStateFunction(result, "Test", "Html_Response_G")
                        End If
                        If chec = True OrElse (chec = False And i = 2) Then
                            If Me.isCorrectThirdCriteriaIf(splitThirdOrCriteria(2).Replace(Convert.ToChar(38), "")) = False Then
                                Return Me.readyStateFunction(result, "Test", "Html_Response_H")
                            End If
                        End If
                    Next
                ' Three or more IF calls give response E.
                Case Else
                    Return Me.readyStateFunction(result, "Test", "Html_Response_E")
            End Select

            ' This is reached only when the F33 formula has passed. The copies in F34:F77 are
            ' checked last, and a mismatch gives response I.
            If Me.isCorrectPaste(activeSheet, formulaCellF33, common) = False Then
                Return Me.readyStateFunction(result, "Test", "Html_Response_I")
            End If

            ' Only a fully matching formula gets here. The returned state is Ok whether the answer
            ' passes or fails, so callers read the grade from result.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6704_Test_Error
            Trace.TraceError("Error : " + wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            activeWorkbook = Nothing
            activeSheet = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs the common completion tasks. Any result other than Ok or None is returned at once. On
    ''' Ok, it checks edit mode, closes the working file and then the other files, restores the
    ''' parameters saved in PreInit and closes the folder files. It stops at the first state that is
    ''' not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim result As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            result = My.Component.TestComplete.CommonTasks(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = ReadyState.EnuReadyState.None Then
                    ' On a None result, the files in the Paths(Resources) and template folders are
                    ' still closed. If that close fails, its result is returned instead of None.
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            ' Restoring happens only after the working and other files have closed successfully,
            ' so an earlier return skips it.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6704_TestComplete_Error
            Trace.TraceError("Error : " + wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function


#Region "Private Methods"

    ''' <summary>
    ''' Méthode utilisée pour compter le nombre de criterias "AND" ou "OR".
    ''' </summary>
    ''' <param name="formulaCell">Le contenu de la cellule à traiter.</param>
    ''' <param name="criteria">Le Tableau correspondant au(x) différent(s) criteria(s).</param>
    ''' <param name="splitFunction">Le Tableau contenant les conditions après le(urs) criteria(s).</param>
    ''' <returns>Le compteur des critères présent dans la cellule f33.</returns>
    Private Function countCriteria(ByVal formulaCell As String, ByVal criteria() As String, ByRef splitFunction() As String) As Integer
        ' Splitting on the token yields one more piece than there are occurrences, so Length - 1
        ' is the count; for example, "a;if(x;if(y" split on "if(" gives three pieces and returns
        ' 2. Text with no occurrence gives one piece and a count of 0. If Split throws, for
        ' example on a Nothing formula, 0 is returned and splitFunction keeps the caller's value.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "countCriteria")
        Try
            splitFunction = formulaCell.Split(criteria, StringSplitOptions.None)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "countCriteria", (splitFunction.Length - 1).ToString)
            Return splitFunction.Length - 1
        Catch ex As Exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "countCriteria", "0")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Méthode utilisée pour vérifier si la formule est bien correcte
    ''' </summary>
    ''' <param name="splitFunction">Le string correspondant à la deuxième condition du criteria.</param>
    ''' <param name="cell">La cellule F33 active.</param>
    ''' <param name="sheet">La feuille active.</param>
    ''' <param name="separator">Le séparateur ";".</param>
    ''' <param name="numberRowColumnB"> Le numéro de la ligne de la colonne B où il faut rentrer le nom de la devise. </param>
    ''' <param name="numberRowColumnC"> Les numéros des lignes de la colonne C où il faut rentrer la devise. </param>
    ''' <returns>Un booleen.</returns>
    Private Function isCorrectCondition(ByVal splitFunction As String, ByVal cell As Microsoft.Office.Interop.Excel.Range, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal separator As String, ByVal numberRowColumnB As Integer, ByVal numberRowColumnC() As Integer) As Boolean
        ' Accepts a comparison written in any of three forms, tried in order. The first is the
        ' literal text shown in column B at the given row, checked by isWriteCriteria. The second
        ' is a reference to column Convert.ToChar(98) at that row, and the third is a reference to
        ' column Convert.ToChar(99) at one of the listed rows. The first form that matches returns
        ' True.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectCondition")
        Try
            ' "B$" plus the row number gives addresses such as "B$9" or "B$16".
            If Me.isWriteCriteria(splitFunction, cell, sheet, separator, "B$" & numberRowColumnB) Then
                Return True
            End If

            If Me.isMatchRegExp(Convert.ToChar(98), separator, numberRowColumnB, splitFunction) Then
                Return True
            End If

            For Each conditionNumberRowColumnC As Integer In numberRowColumnC
                If Me.isMatchRegExp(Convert.ToChar(99), separator, conditionNumberRowColumnC, splitFunction) Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectCondition", "False")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Méthode utilisée pour vérifier si la condition compare la cellule au texte de la cellule de référence.
    ''' </summary>
    ''' <param name="splitFunction">Le string correspondant à la première condition du criteria.</param>
    ''' <param name="cell">La cellule F33 active.</param>
    ''' <param name="sheet">La feuille active.</param>
    ''' <param name="separator">Le séparateur ";".</param>
    ''' <param name="cellReference">Le string de la reference de la cellule à verifier.</param>
    ''' <returns>Un booleen.</returns>
    Private Function isWriteCriteria(ByVal splitFunction As String, ByVal cell As Microsoft.Office.Interop.Excel.Range, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal separator As String, ByVal cellReference As String) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isWriteCriteria")
        Try
            ' The characters Convert.ToChar(40) and Convert.ToChar(41) are removed first, so they
            ' cannot sit between the parts of the comparison searched for below.
            Dim conditionSplitFunction As String = splitFunction.Replace(Convert.ToChar(40), "").Replace(Convert.ToChar(41), "")

            ' The search string is "c" plus the graded cell's row, then "=", then the displayed
            ' text of cellReference wrapped in Convert.ToChar(34). The whole string is lowercased
            ' to match the lowercased formula. This is a substring search, so other text around
            ' the comparison is allowed; for F33 and a B9 text of "Abc", it looks for c33=
            ' followed by the wrapped text abc.
            If conditionSplitFunction.Contains(String.Concat("C", cell.Row.ToString, "=", Convert.ToChar(34), sheet.Range(cellReference).Text.ToString, Convert.ToChar(34)).Trim.ToLower) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isWriteCriteria", "False")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Méthode utilisée pour vérifier la fonction avec l'utilisation d'expressions régulières
    ''' </summary>
    ''' <param name="charColum">Le caractère correspondant à la lettre de la colonne</param>
    ''' <param name="separator">Le séparateur ";".</param>
    ''' <param name="numberRow">Le numéro de ligne de la cellule référencée</param>
    ''' <param name="splitFunction">Le string correspondant à la condition à tester.</param>
    ''' <returns>Un boolean</returns>
    ''' <remarks>Utilisation d'expressions régulières en remplacement d'une succession de contains</remarks>
    Private Function isMatchRegExp(ByVal charColum As Char, ByVal separator As String, ByVal numberRow As Integer, ByVal splitFunction As String) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isMatchRegExp")
        Try
            ' The pattern fixes "c33=", allows an optional "$" before the column letter and
            ' requires a "$" before the row. With column x and row 9, it matches "c33=x$9" and
            ' "c33=$x$9" but not "c33=x9". The pattern is not anchored, so a match anywhere in the
            ' condition text counts.
            Dim conditionReference As String = "c33=" & "\$?" & charColum & "\$" & numberRow
            If Regex.IsMatch(splitFunction, conditionReference) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isMatchRegExp", "False")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Méthode utilisée pour vérifier si la formule correspondant au premier critère est correcte.
    ''' </summary>
    ''' <param name="splitFunction">Le Tableau correspondant au(x) différent(s) splitFunction du ifFunction.</param>
    ''' <param name="cell">La cellule F33 active.</param>
    ''' <param name="sheet">La feuille active.</param>
    ''' <param name="separator">Le séparateur ";".</param>
    ''' <param name="firstArgument">Le premier argument qui est l'indice start de la boucle du tableau.</param>
    ''' <param name="secondArgument">Le deuxième argument qui est l'indice de fin de la boucle du tableau.</param>
    ''' <returns>Un booleen.</returns>
    Private Function isCorrectFirstCriteriaIf(ByVal splitFunction() As String, ByVal cell As Microsoft.Office.Interop.Excel.Range, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal separator As String, ByVal firstArgument As Integer, ByVal secondArgument As Integer) As Boolean
        ' There are two reference groups: row 9 of column B or the rows in numberRowColumnC1, and
        ' row 16 of column B or the rows in numberRowColumnC2. Each piece from firstArgument to
        ' secondArgument is assigned to the first group it matches, and that group's B text is
        ' appended to checkCondition. A piece that matches neither group fails at once.
        Dim numberRowColumnC1() As Integer = {33, 35, 37, 47, 51, 66, 67}
        Dim numberRowColumnC2() As Integer = {42, 43, 46, 62, 73, 74, 75, 76}
        Dim checkCondition As String = String.Empty
        For i As Integer = firstArgument To secondArgument
            If Me.isCorrectCondition(splitFunction(i), cell, sheet, separator, 9, numberRowColumnC1) Then
                checkCondition = checkCondition + sheet.Range("B$9").Text.ToString
            ElseIf Me.isCorrectCondition(splitFunction(i), cell, sheet, separator, 16, numberRowColumnC2) Then
                checkCondition = checkCondition + sheet.Range("B$16").Text.ToString
            Else
                Return False
            End If
        Next

        ' The check passes only when the two pieces did not both land in the same group. With B9
        ' text "a" and B16 text "b", "ab" or "ba" passes while "aa" and "bb" fail. If B9 and B16
        ' display the same text, every combination equals a forbidden string and the check fails.
        If Not checkCondition = String.Concat(sheet.Range("B$9").Text.ToString, sheet.Range("B$9").Text.ToString) AndAlso Not checkCondition = String.Concat(sheet.Range("B$16").Text.ToString, sheet.Range("B$16").Text.ToString) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Méthode utilisée pour vérifier le deuxième criteria de la formule.
    ''' </summary>
    ''' <param name="textCriteria">Le string correspondant à la deuxième condition du criteria.</param>
    ''' <param name="criteria">Le texte attendu.</param>
    ''' <returns>Un booleen.</returns>
    Private Function isCorrectSecondCriteriaIf(ByVal textCriteria As String, Optional ByVal criteria As String = Nothing) As Boolean
        ' Only textCriteria is lowercased here; the caller passes criteria already lowercased, so
        ' the comparison ignores case. A Nothing criteria concatenates as empty, leaving just the
        ' two Convert.ToChar(34) characters to match.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectSecondCriteriaIf")
        Try
            If textCriteria.ToLower = String.Concat(Convert.ToChar(34), criteria, Convert.ToChar(34)) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectSecondCriteriaIf", "False")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Méthode utilisée pour vérifier le troisième criteria de la formule.
    ''' </summary>
    ''' <param name="textCriteria">Le string correspondant à la troisième condition du criteria.</param>
    ''' <returns>Un booleen.</returns>
    Private Function isCorrectThirdCriteriaIf(ByVal textCriteria As String) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectThirdCriteriaIf")
        Try
            ' Passes only for exactly two Convert.ToChar(34) characters with nothing between or
            ' around them, so even a leading or trailing space fails.
            If textCriteria.ToLower = String.Concat(Convert.ToChar(34), Convert.ToChar(34)) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectThirdCriteriaIf", "False")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Méthode utilisée pour vérifier que l'étudiant a bien collé la formule en F34:F77.
    ''' </summary>
    ''' <param name="sheet">La feuille active.</param>
    ''' <param name="formulaCellF33">Le string correspondant à la formule en F33.</param>
    ''' <returns>Un booleen.</returns>
    Private Function isCorrectPaste(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal formulaCellF33 As String, ByVal common As Tools.Common) As Boolean
        ' Each cell of F34:F77 is normalized the same way as F33 and must equal the F33 formula
        ' with every occurrence of the three characters from codes 99, 51 and 51 replaced by
        ' Convert.ToChar(99) followed by that cell's row; for F40, the row part becomes 40. Only
        ' that token is rewritten, so any other reference must be identical in every row. The
        ' first cell that does not match returns False.
        Dim formulaCellRange As String = String.Empty
        Dim cellRange As Microsoft.Office.Interop.Excel.Range = Nothing
        cellRange = sheet.Range("F34:F77")
        Dim rangeCell As Microsoft.Office.Interop.Excel.Range = Nothing
        For Each rangeCell In cellRange
            formulaCellRange = common.SimplifiedSigns(rangeCell.Formula.ToString.ToLower)
            If Not formulaCellRange.Equals(formulaCellF33.Replace(String.Concat(Convert.ToChar(99), Convert.ToChar(51), Convert.ToChar(51)), String.Concat(Convert.ToChar(99), rangeCell.Row.ToString))) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Méthode readyStateFunction.
    ''' </summary>
    ''' <param name="result">objet resultat.</param>
    ''' <param name="nameFunction">Le Nom de la fonction à utiliser.</param>
    ''' <param name="response">Le Nom de la ressource du message correspondant à envoyer.</param>
    ''' <returns>Un readystate.</returns>
    Private Function readyStateFunction(ByRef result As AssignedUnit.Result, ByRef nameFunction As String, ByRef response As String) As ReadyState
        ' Records a failed grade: a score of 0 and the message from the resource named by
        ' response, then closes the trace of nameFunction with that response name. The returned
        ' state is Ok, so a wrong answer is not mistaken for a failure of the phase itself.
        result.Score = 0
        result.Message = Resources.GetStringValue(response)
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, nameFunction, response)
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


#End Region

End Class
