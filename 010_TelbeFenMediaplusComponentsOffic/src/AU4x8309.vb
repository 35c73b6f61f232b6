' Runs one graded spreadsheet exercise through a fixed lifecycle: PreInit checks the host
' application and saves the user's settings, Init copies a sample workbook into the working folder
' and opens it, and InitComplete prepares the window and records a baseline. PreTest then checks
' that the workbook still matches that baseline, Test scores the learner's freeze-pane, split and
' column state, and TestComplete closes files and restores the saved settings. State carries
' between phases in two fields: userParameters goes from PreInit to TestComplete, and
' workbookManager is filled by InitComplete and read by PreTest, so the phases must run in this
' order. Each phase pairs DebutTrace with FinTrace on every exit path. An existing
' WindowsApplicationException is rethrown unchanged, and any other exception is wrapped in one
' that carries a phase-specific error number.
#Region "Imports"

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

#End Region
''' <summary>
''' Port fichier
''' </summary>
Friend Class AU4x8309
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase or helper, set as ErrorNumber on the wrapping
    ''' WindowsApplicationException, so a logged error shows which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8309_PreInit_Error = 64510007
        AU4x8309_Init_Error = 64510008
        AU4x8309_InitComplete_Error = 64510009
        AU4x8309_PreTest_Error = 64510010
        AU4x8309_Test_Error = 64510011
        AU4x8309_TestComplete_Error = 64510012
        AU4x8309_HasFreezePanes_Error = 64510013
        AU4x8309_HasHiddenColumn = 64510014
    End Enum

    ''' <summary>
    ''' Filled by SaveUserParameters at the end of a successful PreInit and handed back to
    ''' RestoreUserParameters in TestComplete. It stays Nothing if PreInit returned early or threw
    ''' before that step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Baseline shared between phases: InitComplete adds the comment cell, the active cell, the
    ''' sheet count and the sheet names, and PreTest compares the open workbook against them. The
    ''' lists are only appended to, so running InitComplete twice on one instance would duplicate
    ''' entries. After a TestComplete that gets through, the field holds Nothing.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#Region "inherited properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base member for access through this type and reads and writes pioPaths directly.
    ''' It is used both indexed, as Paths(Resources) for the destination folder, and through
    ''' SourceFilePath, WorkingFile and TemplateFolder.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "inherited methods"

    ''' <summary>
    ''' Returns the first non-Ok state from IsValidApplication without doing the common tasks or
    ''' saving user parameters. Only after every step succeeds does it defer to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' == 1. COMMON TASKS ========================================================================================================================================================================

            ' == 1.1. CHECK IF APPLICATION IS VALID =====================================================================================================================================================
            Dim returnState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' This early return must close the trace itself because the FinTrace after the Try
            ' block is never reached from here.
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnState
            End If

            ' == 1.2. GET APPLICATION PROCESS NAME FROM RESOURCES =======================================================================================================================================
            Dim sApplicationProcessName As String = Resources.ApplicationProcessName

            ' == 2. SPECIFIC TASKS ========================================================================================================================================================================

            ' == 2.1. CREATE COMMON TASKS ===============================================================================================================================================================
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            ' au101 starts as Nothing and is not read again in this method after the call.
            My.Component.PreInit.CommonTasks(sApplicationProcessName, au101)

            ' == 2.2. SAVE USER PARAMETERS ==============================================================================================================================================================
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is rethrown with Throw so its own ErrorNumber and
            ' stack trace survive; only other exception types get the PreInit error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' == 4. HANDLE EXCEPTION ========================================================================================================================================================================
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8309_PreInit_Error}
            ' The wrapped error is logged before it is thrown, and the trace is closed before the
            ' throw so each DebutTrace still gets a matching FinTrace.
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when no check returned early and nothing threw.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the sample file into the user's folder, opens the copy and hands the destination
    ''' folder to FinalTasks. InitComplete relies on this workbook being the active one.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fileInfos As Client.Plugin.Base.Component.FileInfos = Nothing

        Try
            ' == 1. CREATE FOLDER INFO AND FILE INFO ====================================================================================================================================================
            Dim folderInfo As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfos)

            ' Recopy files from sample to user folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo)

            ' Opens the copied file, not the sample, through WorkingFile with the same destination
            ' name, so FileCopy must have run first. PreTest builds this same path again to find
            ' the workbook.
            Dim oWS As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            oWS.Activate()

            If Not IsNothing(oWS) Then
                ' Puts the active Excel window into its normal, non-maximised state.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
            End If

            ' == 2. Common tasks ========================================================================================================================================================================
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8309_Init_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Runs on every exit, including the rethrow paths, so the local reference is dropped
            ' whichever way the method ends.
            fileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the starting state and records the baseline. It reads ActiveWorkbook and
    ''' ActiveWindow, so it depends on Init having just opened and activated the working file.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' The window gets a split at row 7 without freezing it. Test fails that untouched state at
        ' its first rule, because HasFreezePanes returns False when the panes are not frozen and
        ' SplitRow is not 0.
        Try

            ' == 1. DEFINE WORKING FILE =================================================================================================================================================================
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' == 2. Set/change windows management =======================================================================================================================================================
            My.Component.ApplicationManager.Application.ActiveWindow.SplitRow = 7

            ' == 3. Initialize cells and comments for the assigned unit =================================================================================================================================
            workbookManager.CommentCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "N22"))

            ' CreateComment gets the list holding the single pair with key 1 and address N22.
            ' PreTest later passes the same list to IsCommentOK.
            My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)

            ' == 4. Set the active cells ================================================================================================================================================================
            workbookManager.ActiveCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "A1"))

            ' Uses the same pair shape as the comment list, with key 1 and address A1.
            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            ' == 6. Save number of sheets ===============================================================================================================================================================
            workbookManager.SheetsCount = workbook.Sheets.Count

            ' == 7. Save name of sheets =================================================================================================================================================================
            For sheetIndex As Integer = 1 To workbook.Sheets.Count
                ' Sheets are read 1-based, matching the Excel collection. DirectCast to Worksheet
                ' throws InvalidCastException for a sheet that is not a worksheet, and that
                ' exception is wrapped with the InitComplete error number.
                workbookManager.SheetsNames.Add(DirectCast(workbook.Sheets.Item(sheetIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' == 8. Save file ============================================================================================================================================================================
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Same rethrow-or-wrap pattern as the other phases. The Save above is inside the Try,
            ' so a failed save surfaces here as an InitComplete error.
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8309_InitComplete_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            ' The baseline has already been written to workbookManager, so clearing the local
            ' workbook reference loses nothing.
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Runs a chain of gates and returns the first state that is not Ok. The order matters: the
    ''' application is activated before the edit-mode check, and oWS must come from GetWorkBook
    ''' before the visibility, active, sheet-count, sheet-name and comment checks that read it.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oWS As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' oWS is Nothing until GetWorkBook runs, so every check after step 2 depends on that call
        ' having supplied the workbook.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' == 1. COMMON TASKS =========================================================================================================================================================================

            ' == 1.1. CHECK IF COMMON TASKS RETURN TRUE ==================================================================================================================================================
            Dim returnState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' CommonTasks decides first whether the test may go on at all; any non-Ok state skips
            ' every later check.
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

            ' == 1.2. ACTIVATE PUPIL'S APPLICATION =======================================================================================================================================================
            My.Component.ApplicationManager.Activate()

            ' == 1.3. CHECK IF PUPIL'S APPLICATION IS IN EDIT MODE =======================================================================================================================================
            returnState = My.Component.PreTest.IsInEditMode(Resources)
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

            ' == 2. GET WORKBOOK =========================================================================================================================================================================
            returnState = My.Component.PreTest.GetWorkBook(Resources, oWS, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetWorkBook looks for the same working-file path that Init opened and is the only
            ' call that gives oWS a value.
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

            ' == 3. ASSIGNEDUNIT VISIBLE =================================================================================================================================================================
            returnState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

            ' == 4. ASSIGNEDUNIT ACTIVE ==================================================================================================================================================================
            returnState = My.Component.PreTest.IsWorkBookActive(Resources, oWS)
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

            ' == 5. SHEET NUMBER =========================================================================================================================================================================
            returnState = My.Component.PreTest.IsSheetNumberOK(Resources, oWS, workbookManager.SheetsCount)
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

            ' == 6. SHEETS NAME ==========================================================================================================================================================================
            returnState = My.Component.PreTest.IsSheetsNameOK(Resources, oWS, workbookManager.SheetsNames)
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

            ' == 11. COMMENTS IN CELL ====================================================================================================================================================================
            returnState = My.Component.PreTest.IsCommentOK(Resources, oWS, workbookManager.CommentCells)
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8309_PreTest_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            ' Clears the workbook reference on every exit, including the early returns.
            oWS = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every gate returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores the active window with ordered rules: the first rule that fails sets Score 0 and a
    ''' message key and still returns Ok, because an unmet rule is a result, not an error. Walking
    ''' the rules through, the only way to score 100 is frozen panes with SplitRow 0, SplitColumn 0
    ''' or 2, none of columns 1 to 11 hidden or grouped, and ScrollColumn exactly 11.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim window As Microsoft.Office.Interop.Excel.Window = Nothing

        ' result is replaced before any check, so the caller never sees an earlier result. These
        ' three lines run before the Try, so an error here is not wrapped with the Test error
        ' number.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        window = My.Component.ApplicationManager.Application.ActiveWindow

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' The first sheet is used only by HasHiddenColumn; the freeze and split rules read the
            ' window instead.
            worksheet = DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' == 1. MUST HAVE FREEZE PANES OF ANY KIND ==
            If Not HasFreezePanes(window) Then
                ' Example: the InitComplete state, not frozen with SplitRow 7, makes
                ' HasFreezePanes return False and ends here with Html_Response_SRF.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' == 2. MUST HAVE FREEZE PANES OR A SPLIT ==
            If Not window.FreezePanes AndAlso Not window.Split Then
                ' Reached when HasFreezePanes returned True without a freeze, meaning SplitRow 0,
                ' SplitColumn 0 and ScrollRow 1. With no split either, this gives Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' == 3. MUST NOT HAVE ROW FREEZE PANES OF ANY KIND ==
            If window.FreezePanes AndAlso Not window.SplitRow = 0 Then
                ' Any frozen row fails here. For example, FreezePanes True with SplitRow 1 gives
                ' Html_Response_C, so from this point on only column freezes remain.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' == 4. CONTROLS THERE ARE NO HIDDEN COLUMNS AMONG THE FIRST 11 COLUMNS ==
            If HasHiddenColumn(worksheet) Then
                ' Checked before the column rules, so a hidden or grouped column gives
                ' Html_Response_A even when the freeze itself would also fail.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' == 5. MUST HAVE A COMPLETE LEFT COLUMN VISIBLE ==
            If window.FreezePanes And window.SplitColumn = 1 Then
                ' Uses And, not AndAlso, so both operands are evaluated. Freezing only the first
                ' column gives Html_Response_D.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' == 6. COULD NOT HAVE MORE THAN 2 COLUMNS FROZEN ==
            If window.FreezePanes And window.SplitColumn > 2 Then
                ' A freeze of 3 or more columns, for example SplitColumn 3, gives Html_Response_E.
                ' Together with the previous rule, this leaves SplitColumn 0 or 2 for a frozen
                ' window.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' == 7. CONTROLS VISIBILITY OF THE DATA THAT WAS HIDDEN ==
            If Not window.ScrollColumn = 11 Then
                ' ScrollColumn is the leftmost column shown in the scrollable pane. It must be
                ' exactly 11, so both 10 and 12 fail with Html_Response_F.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' == 8. SUCCESSFUL ACHIEVMEMENT ==
            result.Score = 100
            ' All rules passed. For example, FreezePanes True, SplitRow 0, SplitColumn 2, no
            ' hidden columns among 1 to 11 and ScrollColumn 11 reach this point.
            result.Message = Resources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8309_Test_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            ' The window, workbook and sheet references are cleared on every exit, including the
            ' rule returns inside the Try.
            workbook = Nothing
            worksheet = Nothing
            window = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The trace is closed with Ok only on the full-score path; each failing rule closes it
        ' with its own message key.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up after the test. If CommonTasks is not Ok, its state is returned, and when that
    ''' state is None the working folders are closed first. Otherwise the method checks edit mode,
    ''' closes the working file and other files, restores the saved user parameters and closes the
    ''' working folders. It stops at the first step that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' == 2. CHECK IS NOT EXCEPTED MODAL AND IS SOLVABLE MODAL ===================================================================================================================================
            Dim returnState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Only the None state triggers this cleanup. A cleanup failure takes
                    ' precedence and is returned in place of the original state.
                    Dim returnCloseAllFilesInJalralorFolders As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not returnCloseAllFilesInJalralorFolders.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return returnCloseAllFilesInJalralorFolders
                    End If
                End If

                ' When the cleanup succeeded or was not needed, the original non-Ok state from
                ' CommonTasks is passed back.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnState
            End If

            ' == 2.2. Check if pupil's application is in edit mode ==
            returnState = My.Component.PreTest.IsInEditMode(Resources)
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnState
            End If

            ' == 3.1. Close working file ==
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' == 3.2. Close other files ==
            returnState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If other files cannot be closed, the method returns before the user parameters are
            ' restored.
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnState
            End If

            ' == 4.1. Restore default value ==
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' == 4.2. Close all files in the working folders ==
            returnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The last cleanup gate; only when it succeeds are workbookManager released and the
            ' base TestComplete called.
            If Not returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8309_TestComplete_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        ' == FINAL THING TO DO ==
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "local methods"

    ''' <summary>
    ''' Returns False when the panes are not frozen but the window shows a split or is scrolled
    ''' below row 1, and True otherwise, including an unfrozen window with no split. Both branches
    ''' share the ScrollRow test, so the second one only adds the SplitColumn check. And and Or do
    ''' not short-circuit, so every property is read each time.
    ''' </summary>
    Private Function HasFreezePanes(ByVal window As Microsoft.Office.Interop.Excel.Window) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasFreezePanes")

        Try
            ' Example: FreezePanes False, SplitRow 0, SplitColumn 0, ScrollRow 3 returns False
            ' here; the same values with ScrollRow 1 fall through to True.
            If Not window.FreezePanes And (Not window.SplitRow = 0 Or window.ScrollRow > 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasFreezePanes", "False")
                Return False
            ElseIf Not window.FreezePanes And (Not window.SplitColumn = 0 Or window.ScrollRow > 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasFreezePanes", "False")
                Return False
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasFreezePanes")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasFreezePanes du point : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8309_HasFreezePanes_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasFreezePanes")
            Throw newEx
        End Try

        ' Returned for every frozen window, because both conditions begin with Not
        ' window.FreezePanes.
        TraceHelp.FinTrace(Me.GetType.ToString, "HasFreezePanes", "True")
        Return True

    End Function

    ''' <summary>
    ''' Walks columns 1 to 11 of the given sheet and returns True at the first column that is hidden
    ''' or sits inside an outline group. It returns False only when all 11 are clear.
    ''' </summary>
    Private Function HasHiddenColumn(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean

        Dim col As Microsoft.Office.Interop.Excel.Range = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasHiddenColumn")
        Try
            For cel As Integer = 1 To 11
                col = DirectCast(sheet.Columns.Item(cel), Microsoft.Office.Interop.Excel.Range)
                ' OutlineLevel 1 is the ungrouped level, so a grouped column counts even while its
                ' group is expanded and the column is visible. Or evaluates both tests for each
                ' column.
                If CBool(col.Hidden) = True Or CInt(col.OutlineLevel) > 1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenColumn", "True")
                    Return True
                End If
            Next
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenColumn")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasHiddenColumn du point : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8309_HasHiddenColumn}
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenColumn")
            Throw newEx
        Finally
            ' Releases the last column reference on every exit, including the early True return.
            col = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenColumn", "False")
        Return False

    End Function

#End Region

End Class
