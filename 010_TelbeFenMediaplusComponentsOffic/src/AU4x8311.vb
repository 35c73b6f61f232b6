' Runs one Excel exercise through the plugin's lifecycle. PreInit checks the application and saves
' user settings, and Init copies the exercise file into the working folder and opens the copy.
' InitComplete prepares the sheet and records its layout, and PreTest checks that the workbook
' still matches that layout. Test grades the answer, and TestComplete closes files and restores
' settings. The grade rests on rows 20 and 21 of the first sheet: they must hold data, be hidden,
' not be grouped, and be the only hidden rows among rows 1 to 40. Every phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports System.IO
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports UnitReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports EnuReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState
Imports UnitResult = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

Friend Class AU4x8311
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions. Only the first member is given a value, so
    ''' each later member is one more: Init_Error is 64510022 and HasOtherHiddenRow_Error is
    ''' 64510029.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8311_PreInit_Error = 64510021
        AU4x8311_Init_Error
        AU4x8311_InitComplete_Error
        AU4x8311_PreTest_Error
        AU4x8311_Test_Error
        AU4x8311_TestComplete_Error
        AU4x8311_HasHiddenRow_Error
        AU4x8311_HasGroupRow_Error
        AU4x8311_HasOtherHiddenRow_Error
    End Enum
    'Classes variables
    Private savedUserParameters As UserParameters

    ''' <summary>
    ''' Carries state between phases. InitComplete fills its comment cells, active cells, sheet
    ''' count and sheet names, and PreTest reads them back to compare the open workbook with the
    ''' state recorded at setup. InitComplete must therefore run before PreTest.
    ''' </summary>
    Private currentWorkbookManager As New WorkbookManager
    ''' <summary>
    ''' Assigned Unit global unique identifier.
    ''' </summary>
    ''' <value>Guid.</value>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' The getter casts the inherited pioPaths field, so whatever is stored there must be a
    ''' Component.Paths. The file copy, the working-file path and the folder closing all go through
    ''' it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "PREINIT"
    ''' <summary>
    ''' Stops at the first failing step. If IsValidApplication reports anything but Ok, that state
    ''' is returned and neither the common tasks nor the parameter save run. Only a fully successful
    ''' run falls through to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As UnitReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim currentState As UnitReadyState

            'preInit dll and application (exit if error).
            currentState = My.Component.PreInit.IsValidApplication(Resources)
            If Not (currentState.ReadyState = EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentState
            End If

            'preInit des tâches commune sur les dll 101 à 105
            Dim applicationProcessName As String = Resources.ApplicationProcessName
            ' Passed as Nothing, and this method does not read class101 afterwards.
            Dim class101 As My.Component.PreInit.AU101 = Nothing
            ' The user's settings are saved after the common tasks and kept in savedUserParameters
            ' until TestComplete restores them. If PreInit stops earlier, the field stays Nothing.
            My.Component.PreInit.CommonTasks(applicationProcessName, class101)

            'Save de l'environnement de l'utilisateur.
            savedUserParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' WindowsApplicationException is rethrown untouched so the error number set by a
            ' helper survives. Only other exceptions are wrapped below with this phase's number
            ' and written to the trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ex1 As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x8311_PreInit_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex1
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "INIT"
    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from Paths.SourceFilePath into the working folder
    ''' Paths(Resources) under the name File_DestinationName_1, then opens that copy. The exercise
    ''' therefore works on a copy rather than the source.
    ''' </summary>
    Public Overrides Function Init() As UnitReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfo As PluginComponent.FileInfos
        Try
            Dim fileCopy As New PluginComponent.FolderInfos
            fileCopy.SourceFolder = Paths.SourceFilePath
            fileCopy.DestinationFolder = Paths(Resources)
            fileInfo = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fileCopy.FileInfosList.Add(fileInfo)
            PluginComponent.FileSystem.FileCopy(fileCopy)

            'Ouverture du tableur de travail.
            Dim oWorkBook As ExcelInterop.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The workbook is opened from the same working-file path that PreTest later hands to
            ' GetWorkBook, so both phases must resolve File_DestinationName_1 the same way.
            oWorkBook.Activate()
            If Not oWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Reached only after the copy was opened. An exception in any earlier step skips
            ' FinalTasks.
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex1 As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x8311_Init_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex1
        Finally
            ' Runs on success and failure alike, since fileInfo was only needed to build the copy
            ' list.
            fileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "INITCOMPLETE"
    ''' <summary>
    ''' Prepares the opened copy for the user and records its layout. It reads ActiveWorkbook, so it
    ''' relies on Init having left the working copy active.
    ''' </summary>
    Public Overrides Function InitComplete() As UnitReadyState
        Dim activeWorkBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            activeWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Add Comments on specific cells
            currentWorkbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            ' N22, paired with key 1, stays in currentWorkbookManager so that PreTest's
            ' IsCommentOK checks the same cells later.
            My.Component.InitComplete.CreateComment(Resources, activeWorkBook, currentWorkbookManager.CommentCells)

            'Move active cell
            currentWorkbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "C1"))
            ' The active cell is set before the freeze below, because Excel places the frozen
            ' split at the active cell. With C1 active, columns A and B stay fixed, matching the
            ' print title columns set further down.
            My.Component.InitComplete.ActiveCell(Resources, activeWorkBook, currentWorkbookManager.ActiveCells)

            'Pane figés
            My.Component.ApplicationManager.Application.ActiveWindow.FreezePanes = True
            ' Scrolls the unfrozen part of the window eight columns to the right while the frozen
            ' columns stay in view.
            My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(ToRight:=8)

            ' Repeats columns A and B on every printed page of the first sheet.
            CType(activeWorkBook.Sheets(1), ExcelInterop.Worksheet).PageSetup.PrintTitleColumns = "$A:$B"

            ' Count and names are captured after all the changes above, so PreTest compares the
            ' open workbook with the prepared one, not with the raw copy.
            currentWorkbookManager.SheetsCount = activeWorkBook.Sheets.Count
            ' Excel sheet indexes start at 1, so the loop runs from 1 to Count inclusive. The cast
            ' expects every sheet to be a Worksheet, and a chart sheet would throw here.
            For c As Integer = 1 To activeWorkBook.Sheets.Count
                currentWorkbookManager.SheetsNames.Add(CType(activeWorkBook.Sheets(c), ExcelInterop.Worksheet).Name)
            Next

            'Save on workbook
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex1 As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x8311_InitComplete_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex1
        Finally
            ' Drops only this method's reference; the workbook stays open.
            activeWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PRETEST"
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok, skipping the
    ''' rest. Only when all of them pass does it reach the base PreTest. Order matters because
    ''' activeWorkBook starts as Nothing and is passed to GetWorkBook before any of its members are
    ''' read by later checks.
    ''' </summary>
    Public Overrides Function PreTest() As UnitReadyState
        Dim currentState As UnitReadyState
        Dim activeWorkBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Test OS.
            currentState = My.Component.PreTest.CommonTasks(Resources)
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Brings the application forward before the edit-mode and workbook checks query it.
            My.Component.ApplicationManager.Activate()

            'test du mode Edit de l'application à l'appui du bouton "Enregistrer et tester" (exit si erreur)
            currentState = My.Component.PreTest.IsInEditMode(Resources)
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Existence du workbook.
            currentState = My.Component.PreTest.GetWorkBook(Resources, activeWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Vérification que le workbook n'est pas caché.
            currentState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Vérification que le workbook est actif. (exit if error)
            currentState = My.Component.PreTest.IsWorkBookActive(Resources, activeWorkBook)
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Vérification du nombre de sheets
            currentState = My.Component.PreTest.IsSheetNumberOK(Resources, activeWorkBook, currentWorkbookManager.SheetsCount)
            ' Compared with the count InitComplete recorded after preparing the workbook, so
            ' adding or deleting a sheet since then is caught here.
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Vérification des noms de sheets
            currentState = My.Component.PreTest.IsSheetsNameOK(Resources, activeWorkBook, currentWorkbookManager.SheetsNames)
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Testing valid cells
            currentState = My.Component.PreTest.IsValidCell(Resources, CType(activeWorkBook.Sheets(1), ExcelInterop.Worksheet), New String() {"A20:A21"})
            ' A20:A21 is the range that Test reads and whose rows the hidden-row helpers examine,
            ' so it is validated before grading.
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Test les cellules commentées. (exit if error).
            currentState = My.Component.PreTest.IsCommentOK(Resources, activeWorkBook, currentWorkbookManager.CommentCells)
            ' Checks the cells that InitComplete commented, here N22.
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex1 As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x8311_PreTest_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex1
        Finally
            activeWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "TEST"
    ''' <summary>
    ''' Grades by trying four checks in order and stopping at the first that fails. Empty A20:A21
    ''' gives Html_Response_B, rows 20 and 21 not both hidden give Html_Response_SRF, and either of
    ''' them grouped gives Html_Response_C. Any hidden row among 1 to 19 or 22 to 40 gives
    ''' Html_Response_D. Each failure scores 0 and passing all four scores 100. Every graded
    ''' outcome, pass or fail, returns Ok, so only an exception signals that grading itself failed.
    ''' </summary>
    Public Overrides Function Test(ByRef result As UnitResult) As UnitReadyState
        Dim activeWorkBook As ExcelInterop.Workbook = Nothing
        Dim oSheet As ExcelInterop.Worksheet = Nothing
        Dim ActiveRange As ExcelInterop.Range = Nothing
        Dim commonTest As New Tools.Common
        ' The caller's earlier result object is replaced before anything in the Try can throw.
        result = New UnitResult
        activeWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            oSheet = CType(activeWorkBook.Sheets(1), ExcelInterop.Worksheet)
            ActiveRange = CType(oSheet.Range("A20:A21"), ExcelInterop.Range)

            ' Checked first, so an answer with no data is reported as such even if the rows are
            ' hidden correctly.
            If commonTest.IsXLEmpty(ActiveRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New UnitReadyState(EnuReadyState.Ok)
            End If

            If Not HasHiddenRow(oSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New UnitReadyState(EnuReadyState.Ok)
            End If

            ' For example, grouping rows 20 and 21 and collapsing the group hides them with
            ' OutlineLevel 2. They pass the hidden check above but are rejected here.
            If HasGroupRow(oSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New UnitReadyState(EnuReadyState.Ok)
            End If

            ' Reached only when rows 20 and 21 are hidden and ungrouped. The answer still fails if
            ' the user hid extra rows.
            If HasOtherHiddenRow(oSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New UnitReadyState(EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex1 As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x8311_Test_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex1
        Finally
            ' Runs on every return path, including the early graded returns.
            activeWorkBook = Nothing
            oSheet = Nothing
            ActiveRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New UnitReadyState(EnuReadyState.Ok)
    End Function
#End Region

#Region "TESTCOMPLETE"
    ''' <summary>
    ''' Perform post-test tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As UnitReadyState
        ' Closes files and restores the user's settings after grading. When CommonTasks returns a
        ' state other than Ok, that state is returned as is. If that state is None, the files in
        ' the working and template folders are closed first, and a failure there is returned
        ' instead.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim currentState As UnitReadyState
            'Common TestComplete tasks
            currentState = My.Component.TestComplete.CommonTasks(Resources)
            If Not (currentState.ReadyState = EnuReadyState.Ok) Then
                If (currentState.ReadyState = EnuReadyState.None) Then
                    Dim readyStateCloseFile As UnitReadyState
                    'close files in JalralorPath if it's a no save close.
                    readyStateCloseFile = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not (readyStateCloseFile.ReadyState = EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyStateCloseFile
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            'test du mode Edit de l'application à l'appui du bouton "Enregistrer et tester" (exit si erreur)
            currentState = My.Component.PreTest.IsInEditMode(Resources)
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            'close work file if it's a save and close.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'close others Excel files if it is open
            currentState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The working file is closed before other workbooks. User settings are restored only
            ' once CloseOtherFiles reports Ok, so a failure here returns with the saved settings
            ' not yet restored.
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            'close all Jalralor Folders
            currentState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The folders are closed last, after settings are restored. A failure is returned
            ' before currentWorkbookManager is released below.
            If Not currentState.ReadyState = EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex1 As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x8311_TestComplete_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex1
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        currentWorkbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "FONCTIONS TOOLS"

    ''' <summary>
    ''' Returns True only when both row 20 and row 21 are hidden, and the first visible row returns
    ''' False. For example, row 20 hidden and row 21 shown gives False.
    ''' </summary>
    Private Function HasHiddenRow(ByVal sheet As ExcelInterop.Worksheet) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasHiddenRow")
        Try
            For r As Integer = 20 To 21
                If Not CBool(CType(sheet.Rows.Item(r), ExcelInterop.Range).Hidden) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenRow", "False")
                    Return False
                End If
            Next
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenRow")
            Throw
        Catch ex As Exception
            Dim ex1 As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasHiddenRow du point : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x8311_HasHiddenRow_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenRow")
            Throw ex1
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenRow", "True")
        Return True
    End Function

    ''' <summary>
    ''' Returns True as soon as row 20 or 21 has an outline level other than 1, which is the level
    ''' of rows outside any group. A row inside one group has level 2.
    ''' </summary>
    Private Function HasGroupRow(ByVal sheet As ExcelInterop.Worksheet) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasGroupRow")
        Try
            For r As Integer = 20 To 21
                If CInt(CType(sheet.Rows.Item(r), ExcelInterop.Range).OutlineLevel) <> 1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasGroupRow", "True")
                    Return True
                End If
            Next
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasGroupRow")
            Throw
        Catch ex As Exception
            Dim ex1 As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasGroupRow du point : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x8311_HasGroupRow_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasGroupRow")
            Throw ex1
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "HasGroupRow", "False")
        Return False
    End Function

    ''' <summary>
    ''' Scans rows 1 to 19 and 22 to 40 and skips 20 and 21, which must be hidden for the answer to
    ''' pass. Rows beyond 40 are not examined, so a hidden row 41 does not affect the grade.
    ''' </summary>
    Private Function HasOtherHiddenRow(ByVal sheet As ExcelInterop.Worksheet) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasOtherHiddenRow")
        Try
            For r As Integer = 1 To 19
                If CBool(CType(sheet.Rows.Item(r), ExcelInterop.Range).Hidden) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasOtherHiddenRow", "True")
                    Return True
                End If
            Next

            ' Second half of the scan, starting just below the answer rows.
            For r As Integer = 22 To 40
                If CBool(CType(sheet.Rows.Item(r), ExcelInterop.Range).Hidden) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasOtherHiddenRow", "True")
                    Return True
                End If
            Next
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasOtherHiddenRow")
            Throw
        Catch ex As Exception
            Dim ex1 As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasOtherHiddenRow du point : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x8311_HasOtherHiddenRow_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasOtherHiddenRow")
            Throw ex1
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "HasOtherHiddenRow", "False")
        Return False
    End Function


#End Region

End Class
