' Drives one Excel exercise through its phases: it copies the exercise workbook into a working
' folder and opens it, prepares comments, active cells and a record of the sheets, checks the
' workbook before grading, grades the formula in E5 of the first sheet, and then closes files and
' restores settings. The fields carry state between phases: userParameters is saved in PreInit and
' restored in TestComplete, and workbookManager is filled in InitComplete and read back in
' PreTest. So InitComplete must run before PreTest, and PreInit before TestComplete. Every phase
' handles errors the same way: WindowsApplicationException is rethrown unchanged, and any other
' exception is wrapped with that phase's error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions.WindowsApplicationException
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Friend Class AU4x6112
    Inherits AssignedUnitModel

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers are consecutive, one for each phase. Each is set as ErrorNumber on the
    ''' wrapping exception when an unexpected error is caught in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6112_PreInit_Error = 12360337
        AU4x6112_Init_Error = 12360338
        AU4x6112_InitComplete_Error = 12360339
        AU4x6112_PreTest_Error = 12360340
        AU4x6112_Test_Error = 12360341
        AU4x6112_TestComplete_Error = 12360342
    End Enum
#End Region

#Region "Declarations"
    ''' <summary>
    ''' Set by SaveUserParameters in PreInit and handed to RestoreUserParameters in TestComplete. If
    ''' PreInit did not complete, TestComplete restores whatever value this field holds.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the comment cells, active cells, sheet count and sheet names that InitComplete
    ''' records. PreTest compares the live workbook against these values.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
#End Region

#Region "properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Wraps the inherited pioPaths. Paths.SourceFilePath is where the exercise file comes from,
    ''' and Paths(Resources) is the folder it is copied to and later cleaned.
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

#Region "methods"

#Region "PreInit"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim udtResult As AssignedUnit.ReadyState
        Dim sapp As String
        ' Every exit path calls FinTrace before it returns or throws, so each DebutTrace has a
        ' matching end trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'check the validity of the application
            udtResult = My.Component.PreInit.IsValidApplication(Resources)

            ' A non-Ok result from the validity check is returned as is, so the common tasks and
            ' the parameter save are skipped.
            If udtResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return udtResult
            End If

            'Set application name for displaying error message
            sapp = Resources.ApplicationProcessName

            'Common Tasks : go back to the template tab
            My.Component.PreInit.CommonTasks(sapp)

            'Save user parameters before modifying them
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original exception and its stack, so an error already
            ' numbered by a lower layer is not wrapped a second time.
            Throw

        Catch ex As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException
            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6112_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' When PreInit succeeds, the base implementation decides the final ready state.
        Return MyBase.PreInit()
    End Function
#End Region ' PreInit

#Region "Init"
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim filesInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'Cleaning anterior training
            folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The copy reads File_SourceName_1 from the source folder and writes it into the
            ' destination folder as File_DestinationName_1. The workbook opened below is that
            ' copy, so the original file is never edited.
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)

            ' Only one source/destination pair is added here, so FileCopy handles a single file.
            filesInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(filesInfos)

            'Copy excel file
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            'Open workbook
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The cast to _Workbook is needed because the interop Workbook type exposes both an
            ' Activate method and an Activate event, and VB cannot resolve the name on Workbook
            ' itself.
            CType(workbook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            'Place window at maximum size
            If Not workbook Is Nothing Then
                ' ActiveWindow is read right after Activate, so it is the window of the workbook
                ' just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Close empty files and folders
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException
            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6112_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' Only the local references are cleared here; the workbook stays open in Excel for the
            ' next phases.
            workbook = Nothing
            filesInfos = Nothing
            folderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init supplies the ready state returned after a successful setup.
        Return MyBase.Init()
    End Function
#End Region 'Init

#Region "InitComplete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook

        Try
            'set workbook
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Comment
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            ' The integer in each pair goes with the cell address. The same CommentCells list is
            ' passed to CreateComment here and to IsCommentOK in PreTest, so whatever is created
            ' now is what PreTest checks later.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)

            'Active cell
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            ' The ActiveCell call receives both pairs together: A1 with 2 and B12 with 1.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "B12"))
            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            'Save sheets properties
            workbookManager.SheetsCount = workbook.Sheets.Count
            ' Excel sheet collections are 1-based, so the loop runs from 1 to Count. The names are
            ' stored in sheet order for the later IsSheetsNameOK check.
            For Index As Integer = 1 To workbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(Index), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next Index

            'Save workbook to save Comments
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException
            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6112_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' The ready state comes from the base InitComplete.
        Return MyBase.InitComplete()
    End Function
#End Region 'InitComplete

#Region "PreTest"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim udtReadyState As AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks run in a fixed order and the first non-Ok state is returned at once. Later
        ' checks depend on earlier ones, for example the sheet and cell checks need the workbook
        ' found by GetWorkBook.
        Try
            'Common tasks
            udtReadyState = My.Component.PreTest.CommonTasks(Resources)
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Activate the application window in front
            My.Component.ApplicationManager.Activate()

            'check that the application is in edit mode 
            udtReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check runs before any workbook lookup.
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Get the workbook
            udtReadyState = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' workbook starts as Nothing and is only read after GetWorkBook returns Ok. From here
            ' on, every check uses the workbook that call resolved.
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Check that the workbook is not visible
            udtReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Check that the workbook is active
            udtReadyState = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Check the sheets number
            udtReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
            ' The stored count comes from InitComplete. Adding or deleting a sheet after setup
            ' therefore stops the flow here, before grading.
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Check the sheets names
            udtReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
            ' The names are compared with those recorded in InitComplete, in sheet order.
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Comment
            udtReadyState = My.Component.PreTest.IsSheetActive(Resources, workbook.Sheets(1))
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            ' CommentCells is the list built in InitComplete, so the same integer-and-address
            ' pairs are checked here.
            udtReadyState = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'cell is empty
            udtReadyState = My.Component.PreTest.IsEmptyCell(Resources, workbook.Sheets(1), _
                            New String() {"B5"})
            ' B5 and D5 are the operands of the formula graded in Test. Both accepted formulas
            ' divide by B5, so the checks on B5 here cover the divisor before grading.
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'cellules type
            udtReadyState = My.Component.PreTest.TypeCellsOk(Resources, workbook.Sheets(1), _
                                New String() {"B5", "D5"}, "Double", False)
            ' TypeCellsOk receives both operand cells with the type name "Double" and False.
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'value in cells
            udtReadyState = My.Component.PreTest.valueZeroInCells(Resources, workbook.Sheets(1), _
                                    New String() {"B5"})
            ' Only B5 is passed here, matching its role as the divisor in both accepted formulas.
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Cell must not be empty
            udtReadyState = My.Component.PreTest.IsValidCell(Resources, workbook.Sheets(1), _
                                    New String() {"B5", "D5"})
            ' IsValidCell gets the same two operand cells as the type check.
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException
            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6112_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' When every check returns Ok, the base PreTest supplies the result.
        Return MyBase.PreTest
    End Function
#End Region 'PreTest

#Region "Test"
    ''' <summary>
    ''' result is replaced with a new object before any check. Every grading outcome, pass or fail,
    ''' returns ready state Ok; only result.Score and result.Message tell a wrong answer from a
    ''' right one. The checks run in order and the first failure decides the message.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim ErrorCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim myFormula As String = String.Empty
        Dim commonTools As New Tools.Common

        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            activeWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Selection de la feuille 1
            worksheet = activeWorkbook.Sheets(1)

            'Selection de la cellule E5
            ErrorCell = worksheet.Range("E5")

            'Check formula result
            If commonTools.IsErrorValue(ErrorCell) Then
                ' An error value in E5 is caught before the empty and formula checks, so a broken
                ' formula gets message C rather than A or B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Control presence of formula
            If ErrorCell.Value Is Nothing Then
                ' An empty E5 has a Value of Nothing, which gives message A.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not CBool(ErrorCell.HasFormula) Then
                result.Score = 0
                ' A typed constant, such as 0.5 entered directly, gets message B, with #1 replaced
                ' by the value found in the cell.
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", ErrorCell.Value.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Control formula
            If commonTools.IsXLCVErr(ErrorCell) Then
                ' Message C is reused for this second error check, which runs only once E5 is
                ' known to hold a formula.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The formula is uppercased before comparing, so "=d5/b5" becomes "=D5/B5".
            ' SimplifiedSigns is applied to the uppercased text before the "$" removal and the
            ' comparison below.
            myFormula = commonTools.SimplifiedSigns(ErrorCell.Formula.ToString.ToUpper)

            ' Removing "$" makes absolute and relative references equal: "=$D$5/$B$5" becomes
            ' "=D5/B5" and is accepted.
            myFormula = myFormula.Replace("$", String.Empty)

            ' Only these two exact strings pass after normalisation. An equal formula written any
            ' other way, such as "=D5*1/B5", gets message D.
            If myFormula <> "=1/(B5/D5)" And myFormula <> "=D5/B5" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Formatting
            If ErrorCell.NumberFormat.ToString.IndexOf("0%") = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'TraceSuccess
            result.Score = 100
            ' Score 100 and HtmlWellDone are set only after every check above has passed.
            result.Message = Resources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException

            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6112_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            ' The Finally block runs on every path, including the early returns, so these
            ' references are cleared whichever message was chosen.
            activeWorkbook = Nothing
            worksheet = Nothing
            ErrorCell = Nothing
            commonTools = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' This return is reached only after success; the early returns carry the same Ok state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region 'Test

#Region "TestComplete"
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim udtReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Common tasks
            udtReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok result from CommonTasks ends the phase. The None state alone first closes
            ' every file in the training folders, and if that closing fails, its own state is
            ' returned instead.
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If udtReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Close all documents in the training folders
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState
            End If

            'check that the application is in edit mode 
            udtReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState
            End If

            'Close the training file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Close training folders
            udtReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Close all documents in tutorial folder
            udtReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException
            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6112_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete supplies the final state once all cleanup steps returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region 'TestComplete

#End Region 'methods

End Class
