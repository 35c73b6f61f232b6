' Grades one Excel exercise in which the learner must break the text of cell A5 on the first sheet
' onto two lines. The base class drives the lifecycle methods in order. PreInit saves the user's
' settings. Init copies the exercise workbook into a working folder and opens it. InitComplete
' adds comments and active cells, then records the sheet count and sheet names in workbookManager.
' PreTest checks the open workbook against that record. Test scores the cell with the two private
' helpers, and TestComplete closes the files and restores the settings saved in PreInit.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' Each lifecycle override follows one pattern. It opens a trace, checks with shared component
''' helpers, returns the first ReadyState that is not Ok, and otherwise ends by returning the base
''' class result. Each exit path closes the trace with FinTrace.
''' </summary>
Friend Class AU4x6210

    Inherits AssignedUnitModel

    ' Add exception definition here .
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' There is one error number for each method that wraps exceptions. A wrapped exception's
        ''' ErrorNumber therefore shows which stage failed. The values are consecutive, so a new
        ''' entry should keep the sequence.
        ''' </summary>
        AU4x6210_PreInit_Error = 12360355
        AU4x6210_Init_Error = 12360356
        AU4x6210_InitComplete_Error = 12360357
        AU4x6210_PreTest_Error = 12360358
        AU4x6210_Test_Error = 12360359
        AU4x6210_TestComplete_Error = 12360360
        AU4x6210_oCellValueCorrect_Error = 12360361
        AU4x6210_newLinePositionCorrect_Error = 12360362
    End Enum


#Region " Module variables "

    ''' <summary>
    ''' Set in PreInit only when the application check passes. TestComplete hands it back to
    ''' RestoreUserParameters once the workbook has been closed.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    'WorkbookManager, object for Workbook management in this Assigned Unit
    Private workbookManager As New Tools.WorkbookManager
    'Carriage return character
    Private carriageReturn As Char = Convert.ToChar(10)

#End Region


#Region " Model Properties : you must add yours here... "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()

        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The Path component
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Property Paths As Component.Paths
        Get
            ' DirectCast of the base class field. If pioPaths holds any other type, each use of
            ' Paths throws InvalidCastException, and the calling stage then wraps it with its own
            ' error number.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Performed when the Assigned Unit is loading. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Passed to BIR all the components.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Begin TRACE
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The application check runs first, so nothing is set up when this unit does not match the
        ' running application.
        Try
            ' When this state is not Ok, it is returned unchanged, userParameters stays unset, and
            ' the base PreInit is not reached.
            Dim enuReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            'If the rurent application (Excel) isn't the same that the model,
            'there is nothing to do with this AU
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If
            ' CommonTasks gets the process name of the target application. The user settings
            ' captured next are the ones TestComplete restores later.
            Dim processName As String = Resources.ApplicationProcessName
            'Open some tasks
            My.Component.PreInit.CommonTasks(processName, Nothing)
            'Save user parameters
            userParameters = My.Component.PreInit.SaveUserParameters
        Catch ex As WindowsApplicationException
            'EndTrace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException has already been wrapped and numbered lower down, so
            ' it is rethrown as is to keep its original ErrorNumber.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped once, with a French message naming this class and the
            ' stage error number, then logged with Trace.TraceError before being thrown.
            Dim myEx As New Common.Exceptions.WindowsApplicationException _
                (String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString) _
                , ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x6210_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", myEx.ToString))
            'End Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        Finally
        End Try

        'EndTrace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded. The final ReadyState comes from the base
        ' class.
        Return MyBase.PreInit()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Performed when the Assigned Unit is active. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Set the excel application properties.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Begin Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim srcFile As Client.Plugin.Base.Component.FileInfos
        Dim srcFolders As Client.Plugin.Base.Component.FolderInfos
        Dim wb As Workbook = Nothing

        Try
            ' The copy is described as a source folder, a destination folder taken from Paths
            ' indexed by Resources, and one source/destination name pair.
            srcFolders = New Client.Plugin.Base.Component.FolderInfos
            srcFolders.SourceFolder = Paths.SourceFilePath
            srcFolders.DestinationFolder = Paths(Resources)

            ' File_DestinationName_1 is the key that Init, PreTest and the working file path all
            ' share. Renaming it in the resources changes the file that every stage opens and
            ' checks.
            srcFile = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            srcFolders.FileInfosList.Add(srcFile)

            'Copy file in process folder
            Client.Plugin.Base.Component.FileSystem.FileCopy(srcFolders)

            ' The learner works on the copy in the working folder, so the source file is never
            ' opened here.
            wb = My.Component.ApplicationManager.Application.Workbooks.Open( _
            Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wb.Activate()

            If wb IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If
            ' FinalTasks gets the same destination folder the file was copied to.
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException _
                (String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString) _
                , ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x6210_Init_Error
            Trace.TraceError(String.Concat("Error : ", myEx.ToString))
            'End Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myEx
        Finally
            ' Clears the local references to the workbook and the copy descriptors on every exit
            ' path, including after an exception.
            wb = Nothing
            srcFile = Nothing
            srcFolders = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Performed after the other Init
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim wb As Workbook = Nothing

        'Begin trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' The active workbook is the one Init has just opened, so InitComplete must run after
        ' Init.
        Try
            'Get workbook object
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook
            'HACK : Add some comments & avtive cells (Step 1)
            With workbookManager.CommentCells
                'Comments (Only for control cells)
                .Add(New Generic.KeyValuePair(Of Integer, String)(1, "E12"))
                ' Each entry pairs an integer with a cell address. The same collection is later
                ' passed to IsCommentOK in PreTest, so changing an entry here also changes what
                ' PreTest expects to find.
                .Add(New Generic.KeyValuePair(Of Integer, String)(1, "L11"))
                .Add(New Generic.KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New Generic.KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New Generic.KeyValuePair(Of Integer, String)(4, "D11"))
            End With
            'Create comments
            My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)
            ' These pairs go to ActiveCell. The existing rule says they must keep ascending order,
            ' so a new entry has to be placed to respect it.
            With workbookManager.ActiveCells
                'Active cells, differente of A1
                'These must be set in ascending order (Column, LIGNE)
                .Add(New Generic.KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New Generic.KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New Generic.KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New Generic.KeyValuePair(Of Integer, String)(1, "A5"))
            End With
            'Set active cells
            My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)
            'ENDHACK


            'Set the number of sheets in a list...
            workbookManager.SheetsCount = wb.Sheets.Count
            'Set the sheet names in a list
            For i As Integer = 1 To wb.Sheets.Count
                ' Excel sheet collections are 1-based, hence 1 To Count. Each sheet is cast to
                ' Worksheet, so a chart sheet in the workbook makes the cast fail and the stage
                ' ends with the InitComplete error number.
                workbookManager.SheetsNames.Add( _
                                    DirectCast(wb.Sheets(i), _
                                             Worksheet).Name)
            Next

            ' Saving writes the comments and active cells into the working copy, so the file
            ' PreTest reopens already holds them.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            'End Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException _
                (String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString) _
                , ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x6210_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", myEx.ToString))
            'End Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myEx
        Finally
            wb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Performed before TEST. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Every check below returns at the first non-Ok state. The order is therefore the order of
        ' priority, and later checks never run after an earlier one fails.
        Dim enuReadyState As ReadyState
        Dim wb As Workbook = Nothing

        ' Debug trace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' The window is activated only after the common tasks pass, and the edit-mode check
            ' comes next. This keeps the workbook from being inspected while a cell is still being
            ' edited.
            enuReadyState = My.Component.PreTest.CommonTasks(Resources)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If
            'Set the focus on the main window
            My.Component.ApplicationManager.Activate()
            'Check the edition mode
            enuReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' wb starts as Nothing, and every check after this one uses it. GetWorkBook is
            ' therefore where the working file, built from the same resource key as in Init, is
            ' obtained.
            enuReadyState = My.Component.PreTest.GetWorkBook(Resources _
                                                                    , wb _
                                                                    , Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")) _
                                                                    , Paths)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Checked by file name, not through wb.
            enuReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Compares the workbook with the sheet count and sheet names that InitComplete
            ' recorded in workbookManager. Adding or removing a sheet after InitComplete makes
            ' these checks fail.
            enuReadyState = My.Component.PreTest.IsSheetNumberOK(Resources _
                                                                    , wb _
                                                                    , workbookManager.SheetsCount)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If
            enuReadyState = My.Component.PreTest.IsSheetsNameOK(Resources _
                                                                , wb _
                                                                , workbookManager.SheetsNames)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Sheet 1 and cell A5 are the same sheet and cell that Test grades. A change of target
            ' cell has to be made here and in Test together.
            enuReadyState = My.Component.PreTest.IsSheetActive(Resources, DirectCast(wb.Sheets(1), Worksheet))
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreTest.IsValidCell(Resources _
                                                            , DirectCast(wb.Sheets(1), Worksheet) _
                                                            , New String() {"A5"} _
                                                            )
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Checks the comments against the same CommentCells list InitComplete created them
            ' from.
            enuReadyState = My.Component.PreTest.IsCommentOK(Resources, wb, workbookManager.CommentCells)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If
        Catch ex As WindowsApplicationException
            'EndTrace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException _
                (String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString) _
                , ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x6210_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", myEx.ToString))

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myEx
        Finally
            wb = Nothing
        End Try

        ' Debug trace.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only if all of the checks returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' TEST.
    ''' </summary>
    ''' <param name="Result"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef Result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim wb As Workbook = Nothing
        Dim ws As Worksheet = Nothing
        Dim rg As Range = Nothing
        ' A fresh Result is given to the caller before anything else. The ReadyState returned
        ' below only says the test ran, and the grade is carried in Result.Score and
        ' Result.Message.
        Result = New AssignedUnit.Result()

        'Defines the current Page Set-up
        wb = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Begin TRACE
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'Sets the active worksheet
            ws = DirectCast(wb.Sheets(1), Worksheet)
            ' The line-break character used below is character code 10, a line feed, which is what
            ' Excel stores when a line is broken inside a cell.
            rg = ws.Range("A5")
            'Check the cell not empty
            If rg.Value Is Nothing Then
                ' An empty A5 scores 0 with Html_Response_A. Each failing branch returns Ok,
                ' because a wrong answer is still a completed test.
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '<HACK>
            Dim carriageReturnPos As Integer = rg.Value.ToString().IndexOf(carriageReturn)
            'Check the presence of carriage return character !
            If carriageReturnPos = -1 Then
                'if not we have to test if the cell is well wrapped
                'the application has to give a feeback message
                If Not Convert.ToBoolean(rg.WrapText) Then
                    ' With no line feed, the message depends only on whether the cell's wrap-text
                    ' flag is set: Html_Response_B when it is off, Html_Response_F when it is on.
                    ' The score is 0 in both cases.
                    Result.Score = 0
                    Result.Message = Resources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    Result.Score = 0
                    Result.Message = Resources.GetStringValue("Html_Response_F")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Else
                'Check the wrap text transformation
                If carriageReturnPos <> rg.Value.ToString().LastIndexOf(carriageReturn) Then
                    ' Different first and last positions mean more than one line feed. For
                    ' example, "ab" + LF + "cd" + LF + "e" gives 2 and 5, which leads to
                    ' Html_Response_D. Past this point the value holds exactly one line feed.
                    Result.Score = 0
                    Result.Message = Resources.GetStringValue("Html_Response_D")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If
            '</HACK>
            'Check the cell content
            If cellValueCorrect(rg) = False Then
                ' Spaces become &nbsp; so the message, which is HTML, shows the learner's
                ' spaces as typed instead of collapsing runs of them. #1 in Html_Response_C is
                ' replaced with this text.
                Dim cellValue As String = rg.Value.ToString().Replace(Convert.ToChar(Keys.Space), "&nbsp;")
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", cellValue)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Check the position of the carriage return
            If newLinePositionCorrect(rg) = False Then
                ' The text matched, but the single break sits at the wrong index. Html_Response_E
                ' is returned.
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only a value that passed every check above scores 100.
            Result.Score = 100
            Result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'End Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException _
                (String.Concat("Une erreur est survenue durant la phase de test de la classe : ", Me.GetType.ToString) _
                , ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x6210_Test_Error
            Trace.TraceError(String.Concat("Error : ", myEx.ToString))
            'End Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myEx
        Finally
            wb = Nothing
            ws = Nothing
            rg = Nothing
        End Try

        'End Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' The Ok state is returned whether or not the answer was correct.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Performed after Test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Debug trace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        ' When the common tasks report a state that is not Ok, any files in the Jalralor folders
        ' are closed only when that state is None. The state from the common tasks is returned in
        ' every such case, unless closing those files itself fails.
        Try
            'TestComplete
            Dim enuReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            'If the Model Corresponds to the client 
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Model corresponds to client 
                If enuReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Close all file on Jalralor Export or jalralor template folder !
                    Dim closeReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If
            'Check the edition mode
            enuReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check comes before closing, because the workbook should not be closed
            ' while a cell is still being edited.
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If
            'Close working File
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            'Close all working Files
            enuReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' CloseWorkingFile is called with 1 and True, and its result is not checked. Closing
            ' the other files is checked, and a failure there returns before the user settings are
            ' restored.
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If
            'Restore user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            ' Close all file on Jalralor Export or Jalralor template folder
            enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The same folder cleanup as in the None branch, run after the settings are restored.
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If
        Catch ex As WindowsApplicationException
            ' End trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException _
            (String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString) _
            , ex)
            ' Wrapped exceptions here escape before workbookManager is cleared, so the recorded
            ' sheets and cells are kept.
            myEx.ErrorNumber = enuExceptionNumber.AU4x6210_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", myEx.ToString))
            ' End trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        ' End trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base class TestComplete decides the final state once every close step above has
        ' succeeded.
        Return MyBase.TestComplete()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Function testing if the value of the cell is the wanted value 
    ''' </summary>
    ''' <param name="cell">Excel Range object corresponding to a cell</param>
    ''' <returns>True if the value of the cell is the wanted value, else False</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function cellValueCorrect(ByVal cell As Range) As Boolean
        ' Called by Test only once A5 is known to hold exactly one line feed. The position of the
        ' break is therefore checked separately, in newLinePositionCorrect.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "cellValueCorrect")
        Try
            ' Every line feed is removed without a replacement and trailing whitespace is trimmed,
            ' so only the text itself is compared. For example, "Total" + LF + "Sales  " becomes
            ' "TotalSales". Leading spaces are kept.
            Dim cellvalue As String = cell.Value.ToString().Replace(carriageReturn, String.Empty).TrimEnd()
            ' The comparison ignores case, since both sides are lowered with the current culture.
            ' The value must equal one of the four Var_CellA5Value resources. Because And is used
            ' rather than AndAlso, all four resources are read on every call.
            If cellvalue.ToLower <> Resources.GetStringValue("Var_CellA5Value1").ToLower _
                And cellvalue.ToLower <> Resources.GetStringValue("Var_CellA5Value2").ToLower _
                    And cellvalue.ToLower <> Resources.GetStringValue("Var_CellA5Value3").ToLower _
                        And cellvalue.ToLower <> Resources.GetStringValue("Var_CellA5Value4").ToLower _
                            Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "cellValueCorrect", "False")
                Return False
            End If
        Catch ex As WindowsApplicationException
            'End Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "cellValueCorrect")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException _
            (String.Concat("Une erreur est survenue durant l'appel de la fonction cellValueCorrect de la classe : ", Me.GetType.ToString) _
            , ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x6210_oCellValueCorrect_Error
            Trace.TraceError(String.Concat("Error : ", myEx.ToString))
            'End Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "cellValueCorrect")
            Throw myEx
        End Try

        'End Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "cellValueCorrect", "True")
        ' True means one of the four resource values matched.
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the single line feed sits at the index given by Var_PosString or one index
    ''' later. Any other index returns False, and failures are wrapped with the
    ''' newLinePositionCorrect error number.
    ''' </summary>
    Private Function newLinePositionCorrect(ByVal cell As Range) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "newLinePositionCorrect")
        Try
            ' TrimEnd counts a line feed as whitespace. A break at the very end is therefore
            ' removed, IndexOf returns -1, and the check fails for any non-negative Var_PosString.
            Dim cellValue As String = cell.Value.ToString().TrimEnd()
            ' A non-numeric Var_PosString makes Convert.ToInt32 throw. That error is wrapped with
            ' this method's error number, not reported as a wrong answer.
            Dim newLinePos As Integer = Convert.ToInt32(Resources.GetStringValue("Var_PosString"))
            ' The break must be at newLinePos or one index after it. With Var_PosString set to 5,
            ' "Total" + LF passes at index 5, "Total " + LF passes at 6, and "Tota" + LF fails at
            ' 4.
            If cellValue.IndexOf(carriageReturn) <> newLinePos _
                And cellValue.IndexOf(carriageReturn) <> (newLinePos + 1) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "newLinePositionCorrect", "False")
                Return False
            End If
        Catch ex As WindowsApplicationException
            'End Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "newLinePositionCorrect")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException _
            (String.Concat("Une erreur est survenue durant l'appel de la fonction newLinePositionCorrect de la classe : ", Me.GetType.ToString) _
            , ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x6210_newLinePositionCorrect_Error
            Trace.TraceError(String.Concat("Error : ", myEx.ToString))
            'End Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "newLinePositionCorrect")
            Throw myEx
        End Try

        'End Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "newLinePositionCorrect", "True")
        ' True means the break was found at one of the two accepted indexes.
        Return True
    End Function

#End Region

End Class
