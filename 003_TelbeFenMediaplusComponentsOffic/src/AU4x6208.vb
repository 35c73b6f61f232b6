' Grades one Excel exercise by overriding the AssignedUnitModel phases in order. PreInit validates
' the application and saves the user's settings. Init copies the template to a working file and
' opens it. InitComplete adds cell comments, sets active cells and records the sheet layout, and
' PreTest checks the workbook is still in that prepared state. Test scores whether A5 on the first
' sheet is merged down to A10, and TestComplete closes files and restores the settings.
' userParameters carries state from PreInit to TestComplete, and workbookManager carries it from
' InitComplete to PreTest.
Imports MPA = TelbeFen.Mediaplus.Client.Plugin
Imports MOX = Microsoft.Office.Interop.Excel

Friend Class AU4x6208
    Inherits AssignedUnitModel

#Region "Constants"
    ''' <summary>
    ''' One number per lifecycle phase; a phase puts its number on the WindowsApplicationException
    ''' it builds when an unexpected exception reaches its Catch, so the trace shows which phase
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6208_PreInit_Error = 12360343
        AU4x6208_Init_Error = 12360344
        AU4x6208_InitComplete_Error = 12360345
        AU4x6208_PreTest_Error = 12360346
        AU4x6208_Test_Error = 12360347
        AU4x6208_TestComplete_Error = 12360348
    End Enum
#End Region

#Region "Private Members"
    ''' <summary>
    ''' Filled only by PreInit and read only by TestComplete, so restoring the settings relies on
    ''' PreInit having run on this same instance.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and filled during InitComplete; PreTest compares the live workbook
    ''' against the comment cells, sheet count and sheet names it holds.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()
#End Region

#Region "Win32"

#End Region

#Region "Public access"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Friend access"

#End Region

#Region "Protected access"
    ''' <summary>
    ''' Shadows the base member and reads and writes pioPaths directly; the phases use it both as an
    ''' indexer taking Resources (the destination folder) and for SourceFilePath, WorkingFile and
    ''' TemplateFolder.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Assigned unit"

    ''' <summary>
    ''' Stops at the first check that is not Ok and returns that state unchanged; only when every
    ''' step passes does it defer to the base PreInit for the final state.
    ''' </summary>
    Public Overrides Function PreInit() As MPA.Base.AssignedUnit.ReadyState
        Dim readyStateResult As MPA.Base.AssignedUnit.ReadyState
        ' {{begincodeblock(PreInit)}}

        'Init Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

#Region "Variables declaration"

#End Region

        Try
            ' ------------
            ' Check if the application owing to the assigned unit is valid
            readyStateResult = My.Component.PreInit.IsValidApplication(Resources)
            ' Any non-Ok state from the application check is handed straight back, so no
            ' environment changes or settings snapshot happen for an invalid application.
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyStateResult
            End If

            ' ------------
            ' Put here all things necessary to change the environment during the pretest

            Dim proccessName As String = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            ' au101 starts as Nothing and is not read again in this method.
            My.Component.PreInit.CommonTasks(proccessName, au101)

            ' ------------
            ' Save the current (before test) user parameters
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exWindowsApplication As Common.Exceptions.WindowsApplicationException
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already-wrapped exceptions are rethrown as they are, so an error number set by a
            ' helper is not replaced by this phase's number.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the PreInit number, logged
            ' through Trace, and the trace for the phase is closed before throwing.
            Dim exWinAppHelp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            exWinAppHelp.ErrorNumber = enuExceptionNumber.AU4x6208_PreInit_Error
            Trace.TraceError("Error : " & exWinAppHelp.ToString())
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exWinAppHelp
        End Try
        'Trace End
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

        ' {{endcodeblock(PreInit)}}
    End Function

    ''' <summary>
    ''' Works on a copy of the template rather than the template itself: the source file is copied
    ''' into the destination folder under its destination name, and that copy is opened as the
    ''' working file.
    ''' </summary>
    Public Overrides Function Init() As MPA.Base.AssignedUnit.ReadyState

        ' {{begincodeblock(Init)}}

        'Init Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

#Region "Variables declaration"
        Dim wb As MOX.Workbook = Nothing
        Dim fis As MPA.Base.Component.FolderInfos
        Dim fi As MPA.Base.Component.FileInfos

#End Region

        Try
            ' ------------
            ' Open files from template
            fis = New MPA.Base.Component.FolderInfos()
            ' The same resource key File_DestinationName_1 names the copied file here and the file
            ' opened below, so both must stay in step with PreTest's workbook and hidden-workbook
            ' checks.
            fis.SourceFolder = Paths.SourceFilePath
            fis.DestinationFolder = Paths(Resources)
            fi = New MPA.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fis.FileInfosList.Add(fi)
            ' The copy must finish before Workbooks.Open, which opens the path built from the
            ' destination name.
            MPA.Base.Component.FileSystem.FileCopy(fis)

            ' ------------
            ' Open files required
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes this workbook the ActiveWorkbook and puts it in the ActiveWindow,
            ' which the maximize step here and InitComplete and Test then read.
            wb.Activate()

            ' ------------
            ' Maximize the active window (The state is record in User parameters and restored in TestComplete)
            If Not wb Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MOX.XlWindowState.xlMaximized
            End If

            ' ------------
            ' Put here eventually what must be done after the initialisation
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch exWindowsApplication As Common.Exceptions.WindowsApplicationException
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exWinAppHelp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exWinAppHelp.ErrorNumber = enuExceptionNumber.AU4x6208_Init_Error
            Trace.TraceError("Error : " & exWinAppHelp.ToString())
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exWinAppHelp
        Finally
            ' Local references to the Excel COM objects and file descriptors are dropped on every
            ' path, including after an exception.
            wb = Nothing
            fi = Nothing
            fis = Nothing
        End Try
        'Trace End
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

        ' {{endcodeblock(Init)}}
    End Function

    ''' <summary>
    ''' Reads the workbook from ActiveWorkbook, so it depends on Init having activated the working
    ''' file just before.
    ''' </summary>
    Public Overrides Function InitComplete() As MPA.Base.AssignedUnit.ReadyState

        ' {{begincodeblock(InitComplete)}}

        'Init Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

#Region "Variables declaration"
        Dim wb As MOX.Workbook = Nothing

#End Region

        Try

            ' ------------
            ' Get the active workbook
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' ------------
            ' Put here what must be done to initialise and show the working file
            With workbookManager.CommentCells
                ' Each entry pairs an integer with a cell address; the integer 1 is paired with
                ' both E12 and L11, so two entries share that key.
                .Add(New KeyValuePair(Of Integer, String)(1, "E12"))
                .Add(New KeyValuePair(Of Integer, String)(1, "L11"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(4, "D11"))
            End With
            ' The same CommentCells list is kept in workbookManager so that PreTest can later
            ' check the comments against it with IsCommentOK.
            My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)

            With workbookManager.ActiveCells
                ' Entries are added from 4 down to 1, ending with the pair for 1 and the range
                ' G11:L11.
                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "G11:L11"))
            End With
            My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)

            ' ------------
            ' Define list of sheets in the order expected during the test
            workbookManager.SheetsCount = wb.Sheets.Count
            ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count inclusive;
            ' each name is appended in sheet order, which is the order PreTest's name check
            ' receives.
            For sheetIndex As Integer = 1 To wb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(wb.Sheets(sheetIndex), MOX.Worksheet).Name)
            Next sheetIndex

            ' ------------
            ' Save the initialisation that might have done on the working file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exWindowsApplication As Common.Exceptions.WindowsApplicationException
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWinAppHelp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exWinAppHelp.ErrorNumber = enuExceptionNumber.AU4x6208_InitComplete_Error
            Trace.TraceError("Error : " & exWinAppHelp.ToString())
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exWinAppHelp
        Finally
            wb = Nothing
        End Try
        'Trace End
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

        ' {{endcodeblock(InitComplete)}}
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok; only a workbook
    ''' that passes all of them reaches the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As MPA.Base.AssignedUnit.ReadyState
        Dim readyStateResult As MPA.Base.AssignedUnit.ReadyState
        ' {{begincodeblock(PreTest)}}

        'Init Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

#Region "Variables declaration"
        Dim wb As MOX.Workbook = Nothing
#End Region

        Try
            ' ------------
            ' Ensure that all files required are open etc
            readyStateResult = My.Component.PreTest.CommonTasks(Resources)
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' ------------
            ' Activate application
            My.Component.ApplicationManager.Activate()

            ' ------------
            ' Check if Excel is in Edit mode.
            readyStateResult = My.Component.PreTest.IsInEditMode(Resources)
            ' Checked after Activate, so the edit state is read with Excel in the foreground.
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' ------------
            ' Get the workbook and check it is active
            readyStateResult = My.Component.PreTest.GetWorkBook(Resources, wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' wb starts as Nothing and is used by every later check, so those checks rely on
            ' GetWorkBook supplying the workbook for the working-file path.
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' ------------
            ' Check if workbook is hidden
            readyStateResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' Looks the workbook up by its destination name rather than through wb.
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' ------------
            ' Check if Workbook is active
            readyStateResult = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' ------------
            ' Check if the number of sheets is ok
            readyStateResult = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
            ' Compares against the count recorded in InitComplete, so a sheet added or deleted
            ' since then makes this check fail.
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' ------------
            ' Check if name of every sheet is ok
            readyStateResult = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
            ' Compares against the names recorded in InitComplete, so a renamed sheet is caught
            ' even when the count still matches.
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' ------------
            ' Check if First sheet is active
            readyStateResult = My.Component.PreTest.IsSheetActive(Resources, CType(wb.Sheets(1), MOX.Worksheet))
            ' Only the first sheet must be active, because Test reads sheet 1.
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' ------------
            ' Check if all cells are empty
            readyStateResult = My.Component.PreTest.IsEmptyCell(Resources, CType(wb.Sheets(1), MOX.Worksheet), "A5")
            ' A5 on sheet 1 is the cell Test inspects, so it must be empty before the test starts.
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' ------------
            ' Check if all comments in the expected cells
            readyStateResult = My.Component.PreTest.IsCommentOK(Resources, wb, workbookManager.CommentCells)
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

        Catch exWindowsApplication As Common.Exceptions.WindowsApplicationException
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exWinAppHelp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exWinAppHelp.ErrorNumber = enuExceptionNumber.AU4x6208_PreTest_Error
            Trace.TraceError("Error : " & exWinAppHelp.ToString())
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exWinAppHelp
        Finally
            wb = Nothing
        End Try
        'Trace End
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

        ' {{endcodeblock(PreTest)}}
    End Function

    ''' <summary>
    ''' Scores the first sheet: 0 with the Html_Response_A message when A5 is not merged or is
    ''' merged over any other area, 100 with the well-done message when the merge area is exactly
    ''' A5:A10; the returned state is Ok in both cases, so the outcome is carried only by result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As MPA.Interfaces.AssignedUnit.Result) As MPA.Base.AssignedUnit.ReadyState

        ' {{begincodeblock(Test)}}

#Region "Variables declaration"
        Dim wb As MOX.Workbook = Nothing
        Dim ws As MOX.Worksheet = Nothing
        Dim range As MOX.Range = Nothing
        Dim rangeMerged As MOX.Range = Nothing
        ' result is replaced with a new object before any work, so the caller's reference is
        ' overwritten even if a later step throws.
        result = New MPA.Interfaces.AssignedUnit.Result()
        ' Reads ActiveWorkbook rather than a path, so the working file must still be active, as
        ' PreTest checked.
        wb = My.Component.ApplicationManager.Application.ActiveWorkbook

#End Region

        'Init Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Index 1 is the first sheet, the one PreTest required to be active.
            ws = wb.Sheets(1)
            range = ws.Range("A5")
            ' MergeCells is True when A5 belongs to a merged range; a cell that is not merged
            ' returns score 0 at once.
            If Not Convert.ToBoolean(range.MergeCells) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New MPA.Base.AssignedUnit.ReadyState(MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' MergeArea is the whole merged block containing A5, not just the cell itself.
            rangeMerged = range.MergeArea
            ' Address() with no arguments gives an absolute address: a merge of A5:A8 yields
            ' "$A$5:$A$8" and one of A5:B10 yields "$A$5:$B$10", so both fail; only a merge of
            ' exactly A5 through A10 in column A passes.
            If rangeMerged.Address() <> "$A$5:$A$10" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New MPA.Base.AssignedUnit.ReadyState(MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when both checks above pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone()

        Catch exWindowsApplication As Common.Exceptions.WindowsApplicationException
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exWinAppHelp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase dd test de la classe : " & Me.GetType().ToString(), ex)
            exWinAppHelp.ErrorNumber = enuExceptionNumber.AU4x6208_Test_Error
            Trace.TraceError("Error : " & exWinAppHelp.ToString())
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exWinAppHelp
        Finally
            wb = Nothing
            ws = Nothing
            range = Nothing
            rangeMerged = Nothing
        End Try
        'Trace End
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test returns its own Ok state instead of calling the base Test.
        Return New MPA.Base.AssignedUnit.ReadyState(MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        ' {{endcodeblock(Test)}}
    End Function


    ''' <summary>
    ''' Closes the files and restores the environment: runs the common tasks, checks edit mode,
    ''' closes the working file and any others, restores the saved user parameters, then closes
    ''' files in the two folders.
    ''' </summary>
    Public Overrides Function TestComplete() As MPA.Base.AssignedUnit.ReadyState
        Dim readyStateResult As MPA.Base.AssignedUnit.ReadyState
        ' {{begincodeblock(TestComplete)}}

        'Init Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' ------------
            ' Ensure that all files required are open, set the working file as active etc

            readyStateResult = My.Component.TestComplete.CommonTasks(Resources)

            ' A non-Ok state from CommonTasks ends the phase here, so none of the closing or
            ' restoring steps below run.
            If (readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Only when the state is None are the folder files still closed before returning;
                ' any other non-Ok state is returned as it is.
                If (readyStateResult.ReadyState = MPA.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then

                    ' ------------
                    ' Close des fichiers contenu dans le répertoire OUT et TPL d'Jalralor
                    Dim result As MPA.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' A failure while closing takes precedence and is returned in place of the
                    ' None state.
                    If result.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace End
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return result
                    End If

                End If

                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' The caller receives the None state only when the closing above succeeded.
                Return readyStateResult

            End If

            ' ------------
            ' Check if Excel is in Edit mode.
            readyStateResult = My.Component.PreTest.IsInEditMode(Resources)
            ' Checked again here before any file is closed.
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateResult
            End If

            ' ------------
            ' Close the working file (eventually to save)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' ------------
            ' Close all other wokring files not closed by CloseWorkingFile
            readyStateResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The result of CloseWorkingFile is not checked; only a non-Ok state from
            ' CloseOtherFiles stops the phase before the settings are restored.
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateResult
            End If

            ' ------------
            ' Restore some parameters of the environement
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' ------------
            ' Close des fichiers contenu dans le répertoire OUT et TPL d'Jalralor
            readyStateResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Runs after the settings have been restored, so a failure here returns early with the
            ' user parameters already put back.
            If readyStateResult.ReadyState <> MPA.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace End
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateResult
            End If


        Catch exWindowsApplication As Common.Exceptions.WindowsApplicationException
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWinAppHelp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exWinAppHelp.ErrorNumber = enuExceptionNumber.AU4x6208_TestComplete_Error
            Trace.TraceError("Error : " & exWinAppHelp.ToString())
            'Trace End
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exWinAppHelp
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        'Trace End
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every step above returned Ok.
        Return MyBase.TestComplete()

        ' {{endcodeblock(TestComplete)}}
    End Function

#End Region

End Class
