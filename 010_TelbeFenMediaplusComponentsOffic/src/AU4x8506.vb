' Runs one Excel exercise through the plugin's six lifecycle phases, and the host calls them in
' this order: PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit checks the
' application and saves the user's settings, which TestComplete restores. Init copies a source
' workbook into a working folder and opens it minimized, and InitComplete records that workbook's
' sheet count and sheet names in workbookManager. PreTest checks those recorded values against the
' workbook the user now has open, Test scores the exercise, and TestComplete closes the files.
' Each phase traces its entry and exit, rethrows WindowsApplicationException unchanged, and wraps
' any other exception from its Try block with that phase's error number.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8506
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by PreInit only when application validation passes, and handed back to
    ''' RestoreUserParameters in TestComplete.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the sheet count and sheet names recorded by InitComplete; PreTest compares the open
    ''' workbook against them, so InitComplete must run first.
    ''' </summary>
    Dim workbookManager As New Tools.WorkbookManager
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the pioPaths field. It is also used with a Resources argument to get the
    ''' working folder and the working file path.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
    ''' <summary>
    ''' Each phase has its own number, put into ErrorNumber when a non-application exception is
    ''' wrapped, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8506_PreInit_Error = 64510386
        AU4x8506_Init_Error = 64510387
        AU4x8506_InitComplete_Error = 64510388
        AU4x8506_PreTest_Error = 64510389
        AU4x8506_Test_Error = 64510390
        AU4x8506_TestComplete_Error = 64510391
    End Enum

    ''' <summary>
    ''' Stops at the first check that fails. A non-Ok state from IsValidApplication is returned as
    ''' is, and the base PreInit result is returned only after every step has succeeded.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim applicationProcessName As String
        Dim psiState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            psiState = My.Component.PreInit.IsValidApplication(Resources)
            ' On this early return CommonTasks and SaveUserParameters are skipped, so
            ' userParameters keeps its previous value, which is Nothing on a fresh instance.
            If psiState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return psiState
            End If

            applicationProcessName = Resources.ApplicationProcessName
            My.Component.PreInit.CommonTasks(applicationProcessName, Nothing)

            ' Saved after CommonTasks has run on the application process, so TestComplete can
            ' restore these settings once the exercise is done.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex2 As Exception
            Dim wrappedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex2) With {.ErrorNumber = enuExceptionNumber.AU4x8506_PreInit_Error}

            Trace.TraceError("Error : " & wrappedException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wrappedException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Builds the working copy the user edits. One source/destination file pair, whose names come
    ''' from resources, is copied from Paths.SourceFilePath into the working folder, and the copy is
    ''' then opened in the running Excel instance.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileList As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            Dim Folders As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            fileList = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            Folders.FileInfosList.Add(fileList)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(Folders)

            ' Opens the copy under its destination name, not the source file. PreTest and later
            ' steps find the workbook through that same name.
            Dim newWorkbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            newWorkbook.Activate()

            'Minimization de la fenetre de l application
            If Not newWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized
            End If

            ' Called last, after the copy has been opened and its window minimized.
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw
        Catch ex2 As Exception
            Dim wrappedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2) With {.ErrorNumber = enuExceptionNumber.AU4x8506_Init_Error}
            Trace.TraceError("Error : " & wrappedException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wrappedException
        Finally
            fileList = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Takes a snapshot of the workbook that is active at this moment, which is normally the copy
    ''' Init has just opened. That snapshot becomes the baseline PreTest checks against.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        Dim tmpExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            tmpExcelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Adds to a list rather than replacing it, so every call to this method adds one more
            ' entry to ActiveCells.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, tmpExcelWorkbook, workbookManager.ActiveCells)
            workbookManager.SheetsCount = tmpExcelWorkbook.Sheets.Count
            ' Excel's Sheets collection starts at 1, so the loop runs from 1 to Count and stores
            ' the names in tab order. For a workbook with tabs named A and B, SheetsCount is 2 and
            ' SheetsNames holds A then B. Running it again appends to the same list.
            For i As Integer = 1 To tmpExcelWorkbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(tmpExcelWorkbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            ' Saves the workbook after the active-cell step, so that state is stored in the
            ' working file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex2 As Exception
            Dim wrappedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2) With {.ErrorNumber = enuExceptionNumber.AU4x8506_InitComplete_Error}
            Trace.TraceError("Error : " & wrappedException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wrappedException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first non-Ok state unchanged, without running
    ''' the checks after it. The order matters: Excel is activated and edit mode is checked before
    ''' the workbook is looked up, and the sheet checks use the WorkBook that GetWorkBook has just
    ''' been given.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Response As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim WorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Response = My.Component.PreTest.CommonTasks(Resources)
            If Response.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (Response)

            End If

            My.Component.ApplicationManager.Activate()
            Response = My.Component.PreTest.IsInEditMode(Resources)
            If Response.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Response
            End If

            ' WorkBook starts as Nothing here and is then used by IsWorkBookActive and by the two
            ' sheet checks below.
            Response = My.Component.PreTest.GetWorkBook(Resources, WorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Response.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Response
            End If

            Response = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Response.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Response
            End If
            Response = My.Component.PreTest.IsWorkBookActive(Resources, WorkBook)
            If Response.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Response
            End If
            ' Compares against the count recorded in InitComplete. If the user added or deleted a
            ' sheet, the count differs and the resulting state is returned from PreTest.
            Response = My.Component.PreTest.IsSheetNumberOK(Resources, WorkBook, workbookManager.SheetsCount)
            If Response.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Response
            End If
            Response = My.Component.PreTest.IsSheetsNameOK(Resources, WorkBook, workbookManager.SheetsNames)
            If Response.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Response
            End If


        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex2 As Exception
            Dim wrappedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex2) With {.ErrorNumber = enuExceptionNumber.AU4x8506_PreTest_Error}
            Trace.TraceError("Error : " & wrappedException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wrappedException
        Finally
            ' Clears the local reference on every exit path, including the early returns and the
            ' rethrows above.
            WorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores the exercise by whether cell H4 on the first sheet of the active workbook has a cell
    ''' comment. A missing comment gives score 0 with the Html_Response_SRF message, and a comment
    ''' gives score 100 with the well-done message. Both outcomes return an Ok state, so the result
    ''' is carried only by result.Score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim rngPoint As Microsoft.Office.Interop.Excel.Range = Nothing
        ' The caller's result is replaced with a new object before anything is read, so no earlier
        ' score or message remains.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Sheets(1) is the first sheet in tab order, so moving or inserting a sheet in front of it
        ' changes which sheet is read.
        rngPoint = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("H4")
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            If (rngPoint.Comment Is Nothing) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' Returns at once, so the final "Ok" trace at the end of the method is not written
                ' in this case.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wrappedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8506_Test_Error}
            Trace.TraceError("Error : " & wrappedException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wrappedException
        Finally
            rngPoint = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Returns early when a step does not give Ok. In that case the code after the Try, which
    ''' releases workbookManager and returns the base TestComplete result, does not run.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim State As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If State.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None state from CommonTasks still closes every file in the two folders before
                ' that None is returned. If the close fails, its own state is returned instead.
                If State.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim Resp As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Resp.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return Resp
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return State
            End If


            ' Same edit-mode check as in PreTest; a non-Ok state stops the method before any file
            ' is closed.
            State = My.Component.PreTest.IsInEditMode(Resources)
            If State.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return State
            End If

            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            State = My.Component.TestComplete.CloseOtherFiles(Resources)
            If State.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return State
            End If

            ' Called after the working file and other files are closed, and before the folder-wide
            ' close below. It receives whatever PreInit stored, which is Nothing if PreInit
            ' returned early.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Closes every file in the working folder and in the template folder. A non-Ok state
            ' is returned before workbookManager is released.
            State = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If State.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return State
            End If

        Catch ex1 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex2 As Exception
            Dim wrappedException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex2) With {.ErrorNumber = enuExceptionNumber.AU4x8506_TestComplete_Error}
            Trace.TraceError("Error : " & wrappedException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wrappedException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

End Class
