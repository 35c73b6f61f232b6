' Runs one Excel exercise: it copies a source workbook into a working folder, opens and annotates
' it, then later runs a named VBA macro from that workbook and scores the outcome 0 or 100. State
' passes between the lifecycle overrides through fields. PreInit saves user parameters that
' TestComplete restores, InitComplete records comment cells, active cells, sheet count and sheet
' names in workbookManager for PreTest to check, and Test sets isMacroNonStopped for TestComplete
' to act on. Each override traces entry and exit, returns a non-Ok ReadyState from a helper
' unchanged, rethrows WindowsApplicationException as is and wraps any other exception with this
' class's own error number.
Imports System.Windows.Automation
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools


''' <summary>
''' The base lifecycle methods are called at the end of each override only when every check passed,
''' so an early return skips MyBase entirely.
''' </summary>
Friend Class AU4x6817
    Inherits AssignedUnitModel

#Region " Variables "
    ''' <summary>
    ''' Only the first member has an explicit value, so each later one takes the next integer:
    ''' Init_Error is 12360969 and TestComplete_Error is 12360973.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x6817_PreInit_Error = 12360968
        AU4x6817_Init_Error
        AU4x6817_InitComplete_Error
        AU4x6817_PreTest_Error
        AU4x6817_Test_Error
        AU4x6817_TestComplete_Error
    End Enum

    'IN FUTURE VERSION OF EDITIONS MEDIAPLUS, GUID WILL BE GENERATE AUTOMATICALLY AND CANN'T BE OVERWRITE
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Excel-specific type by casting the inherited pioPaths field.
    ''' If pioPaths holds another type, CType throws, and in a lifecycle method that surfaces as the
    ''' wrapped error of that phase.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
        Get
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
    ''' <summary>
    ''' Filled in PreInit and handed back in TestComplete. It stays Nothing if PreInit returned
    ''' early on an invalid application.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Shared expected state. InitComplete appends to its lists and PreTest compares the workbook
    ''' against them, so both must run on the same instance and in that order.
    ''' </summary>
    Private workbookManager As New WorkbookManager
    ''' <summary>
    ''' Set by Test and never reset there, so once True it stays True for later calls on this
    ''' instance and makes TestComplete stop the macro.
    ''' </summary>
    Private isMacroNonStopped As Boolean = False
#End Region

#Region " Methods rewrittent "

    ''' <summary>
    ''' Checks the application first. A non-Ok result is returned before CommonTasks and
    ''' SaveUserParameters run, so nothing is changed in that case.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim result As AssignedUnit.ReadyState
            result = My.Component.PreInit.IsValidApplication(Resources)
            If Not (result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            ' The trailing comma leaves the second argument of CommonTasks to its default.
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName,)
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim loc_ex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                          Me.GetType().ToString(), ex)
            loc_ex.ErrorNumber = enuExceptionNumber.AU4x6817_PreInit_Error
            Trace.TraceError("Error : " & loc_ex.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw loc_ex
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the single source file named by File_SourceName_1 to File_DestinationName_1 in the
    ''' destination folder, then opens that copy rather than the source, so the source file is never
    ''' edited.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        '*****************************************************************
        '** Copy of source files to destination folder
        '*****************************************************************

        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim wb As Workbook = Nothing
        Try
            Dim loc_foldersItemInfos = New Client.Plugin.Base.Component.FolderInfos
            loc_foldersItemInfos.SourceFolder = Paths.SourceFilePath
            ' The same Paths(Resources) value is later passed to FinalTasks and to the folder
            ' cleanup in TestComplete, so copy and cleanup target one folder.
            loc_foldersItemInfos.DestinationFolder = Paths(Resources)

            Dim loc_fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                                                           Resources.GetStringValue("File_DestinationName_1"))
            loc_foldersItemInfos.FileInfosList.Add(loc_fileInfos)

            Call Client.Plugin.Base.Component.FileSystem.FileCopy(loc_foldersItemInfos)

            ' The working file path is built from the destination name, so it must match the name
            ' used in the FileInfos just copied.
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wb.Activate()

            If (wb IsNot Nothing) Then
                ' Maximizes whichever window is active after Activate, which is the newly opened
                ' workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            Call My.Component.Init.FinalTasks(Paths(Resources))
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim loc_ex = New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                                                         "d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            loc_ex.ErrorNumber = enuExceptionNumber.AU4x6817_Init_Error
            Trace.TraceError("Error : " & loc_ex.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw loc_ex
        Finally
            ' Only drops the local reference; the workbook stays open in Excel for the next
            ' phases.
            wb = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened workbook and snapshots it. Cell comments and active cells are set first,
    ''' the sheet list is read after them, and the workbook is saved so the file on disk matches the
    ''' recorded expectations used by PreTest.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        '*****************************************************************
        '** Create some Comments in Excel sheet
        '*****************************************************************

        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Dim wb As Workbook = Nothing
        Try
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each entry pairs an integer key with a cell address; the same list is given to
            ' CreateComment here and to IsCommentOK in PreTest, so the two must stay in step.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "L13"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "J16"))
            Call My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)

            'Change de Active Cells on the Active Worksheet - the step 2 click'n run macro fixes the ActiveCells
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            Call My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)

            ' Excel collections are 1-based, hence the loop from 1 to Count. A chart sheet would
            ' fail the Worksheet cast and end as AU4x6817_InitComplete_Error.
            workbookManager.SheetsCount = wb.Sheets.Count
            For i = 1 To wb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(wb.Sheets(i), Worksheet).Name)
            Next

            wb.Save()

            ' The bar is shown only for the duration of the click and hidden again afterwards.
            My.Component.ApplicationManager.Application.CommandBars("stop recording").Visible = True

            ' A failure to run the bar's first control is swallowed so it cannot abort
            ' InitComplete; the bar is still hidden on the next line.
            Try
                My.Component.ApplicationManager.Application.CommandBars("stop recording").Controls(1).Execute()
            Catch ex As Exception
            End Try

            My.Component.ApplicationManager.Application.CommandBars("stop recording").Visible = False
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim loc_ex = New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                                                         "d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            loc_ex.ErrorNumber = enuExceptionNumber.AU4x6817_InitComplete_Error
            Trace.TraceError("Error : " & loc_ex.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw loc_ex
        Finally
            wb = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok result. The later checks
    ''' compare the workbook against what InitComplete recorded, so the values in workbookManager
    ''' must already be filled.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim wb As Workbook = Nothing
        Try
            Dim result As AssignedUnit.ReadyState
            result = My.Component.PreTest.CommonTasks(Resources)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            My.Component.ApplicationManager.Activate()
            result = My.Component.PreTest.IsInEditMode(Resources)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' wb, still Nothing here, is handed to GetWorkBook, and the checks that follow all use
            ' this same variable.
            result = My.Component.PreTest.GetWorkBook(Resources, wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Compares against the count stored by InitComplete; adding or deleting a sheet in the
            ' working file makes this return non-Ok.
            result = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsCommentOK(Resources, wb, workbookManager.CommentCells)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim loc_ex = New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                                                         "de pré-test de la classe : " & Me.GetType().ToString(), ex)
            loc_ex.ErrorNumber = enuExceptionNumber.AU4x6817_PreTest_Error
            Trace.TraceError("Error : " & loc_ex.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw loc_ex
        Finally
            wb = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The verdict is carried by result, not by the return value. A macro that fails to run or a
    ''' stop button already present both give Score 0 with an Ok ReadyState; only unexpected
    ''' exceptions leave through the outer handlers.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim cmdName As String = String.Empty
        Dim cmdFull As String = String.Empty 'ex: 'CopieDansWord.docm'!module64.ReorderSheet
        Dim statusBar As AutomationElement = Nothing
        Dim statusBarName As String = String.Empty
        Dim btnStopExecutionMacro As AutomationElement = Nothing
        Dim btnNameStopExecutionMacro As String = String.Empty
        ' result is ByRef, so the caller always receives a fresh Result even when an exception is
        ' thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        '*****************************************************************
        '** Run the Macro
        '*****************************************************************

        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' Both UI names depend on Excel's UI language, so the Automation search below matches
            ' the localized captions.
            statusBarName = ResourceManager.GetStatusBarName(My.Component.ApplicationManager.GetUILanguage())
            btnNameStopExecutionMacro = ResourceManager.GetToolStopRecordName(My.Component.ApplicationManager.GetUILanguage())

            'Get the StatusBar Window
            statusBar = GetWindowByName(AutomationElement.RootElement, ControlType.StatusBar, statusBarName)
            ' The button is searched only inside the found status bar; with no status bar the flag
            ' keeps its current value.
            If (statusBar IsNot Nothing) Then
                'Get the Stop Execute Macro Button
                btnStopExecutionMacro = GetWindowByName(statusBar, ControlType.Button, btnNameStopExecutionMacro)
                If (btnStopExecutionMacro IsNot Nothing) Then
                    'The Macro is always running
                    isMacroNonStopped = True
                End If
            End If

            Try
                'Launch the Macro : CopieDansWord.docm'!module64.ReorderSheet
                cmdName = ResourceManager.GetVBModuleName(My.Component.ApplicationManager.GetUILanguage()).ToUpper()
                ' With the module name upper-cased, a destination file "Book.xlsm", module
                ' "Module1" and macro "Go" give 'Book.xlsm'!MODULE1.Go; the quotes let a file name
                ' contain spaces.
                cmdFull = "'" & Resources.GetStringValue("File_DestinationName_1") & "'!" & cmdName & "." & Resources.GetStringValue("Var_MacroName")
                My.Component.ApplicationManager.Application.Run(cmdFull) 'Run Macro
            Catch ex As Exception
                ' Any failure of Application.Run, including a missing macro or module, is graded
                ' as response A rather than raised.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            ' The flag was set before the macro ran, so response B reflects a stop button seen in
            ' the status bar at that moment.
            If (isMacroNonStopped) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the macro ran without error and no stop button was detected.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim loc_ex = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                                         Me.GetType().ToString(), ex)
            loc_ex.ErrorNumber = enuExceptionNumber.AU4x6817_Test_Error
            Trace.TraceError("Error : " & loc_ex.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw loc_ex
        Finally
            statusBar = Nothing
            btnStopExecutionMacro = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up in a fixed order: stop a flagged macro, close the working file, close other files,
    ''' restore user parameters, then close everything in the working and template folders. Any
    ''' non-Ok step returns at once and skips the ones after it.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim result As AssignedUnit.ReadyState
            result = My.Component.TestComplete.CommonTasks(Resources)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' A None result from CommonTasks still triggers the folder cleanup; if that
                ' cleanup fails its result is returned instead of the original one.
                If (result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim tmpret As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (tmpret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return tmpret
                    End If
                End If
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Reuses the PreTest edit-mode check, so cleanup does not start while Excel is in edit
            ' mode.
            result = My.Component.PreTest.IsInEditMode(Resources)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Unlike InitComplete, this Execute is not guarded, so a failure here becomes
            ' AU4x6817_TestComplete_Error.
            If (isMacroNonStopped) Then
                My.Component.ApplicationManager.Application.CommandBars("stop recording").Controls(1).Execute()
            End If

            ' The return value is ignored, so a failure to close the working file does not stop
            ' the remaining cleanup.
            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Restores what PreInit saved; it must come after the files are closed and before the
            ' folders are cleared.
            Call My.Component.TestComplete.RestoreUserParameters(userParameters)

            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim loc_ex = New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                                                         "du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            loc_ex.ErrorNumber = enuExceptionNumber.AU4x6817_TestComplete_Error
            Trace.TraceError("Error : " & loc_ex.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw loc_ex
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region


    ''' <summary>
    ''' Builds an AND of control type and Name and returns the first matching descendant of root, or
    ''' Nothing when none matches. The name must match exactly, so a localized caption that differs
    ''' yields Nothing.
    ''' </summary>
    Private Function GetWindowByName(ByVal root As AutomationElement, ByVal type As ControlType, ByVal name As String) As AutomationElement
        Dim windowWithName As New PropertyCondition(AutomationElement.NameProperty, name)
        Dim windowWithType As New PropertyCondition(AutomationElement.ControlTypeProperty, type)
        Dim windObjCondition As New AndCondition(windowWithType, windowWithName)
        ' Starting from AutomationElement.RootElement, Descendants walks the whole desktop tree,
        ' which can be slow on a busy desktop.
        Return root.FindFirst(TreeScope.Descendants, windObjCondition)
    End Function
End Class
