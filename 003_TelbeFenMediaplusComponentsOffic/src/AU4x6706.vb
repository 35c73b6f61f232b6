' Sets up an Excel exercise workbook, checks that the learner has left it in the expected state,
' grades two formulas on its second sheet, and then closes the files and puts the user's settings
' back. The host calls the overrides in sequence. PreInit checks the application and saves the
' user's parameters, Init copies the source file into the working folder and opens it, and
' InitComplete places comments and active cells and records the sheet layout. PreTest runs guard
' checks, Test grades cell B81 (COUNTIF) and cell B82 (SUMIF), and TestComplete cleans up. Two
' fields carry state between phases: userParameters goes from PreInit to TestComplete, and
' workbookManager goes from InitComplete to PreTest, so the phases must run in that order on the
' same instance.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Excel
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' One assigned unit of the exercise; each lifecycle override returns a ReadyState, and any non-Ok
''' state stops that phase early.
''' </summary>
Friend Class AU4x6706
    Inherits AssignedUnitModel

#Region "Attributes"
    ''' <summary>
    ''' Filled at the end of a successful PreInit and handed back in TestComplete through
    ''' RestoreUserParameters; it stays Nothing if PreInit returned early.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and filled during InitComplete; PreTest later compares the live
    ''' workbook against its SheetsCount, SheetsNames and CommentCells.
    ''' </summary>
    Private workbookManager As New TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.WorkbookManager
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Manipulate the resource "Paths"
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Init, PreTest and TestComplete all reach the working folder, the template folder and
            ' the working file through this property.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Each lifecycle phase and each grading helper has its own number, which is set on the
    ''' WindowsApplicationException that wraps an unexpected error, so a logged error shows which
    ''' step failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Define an Error_Number for the call of AU4x6706.PreInit
        ''' </summary>
        AU4x6706_PreInit_Error = 12360868

        ''' <summary>
        ''' Define an Error_Number for the call of AU4x6706.Init
        ''' </summary>
        AU4x6706_Init_Error = 12360869

        ''' <summary>
        ''' Define an Error_Number for the call of AU4x6706.InitComplete
        ''' </summary>
        AU4x6706_InitComplete_Error = 12360870

        ''' <summary>
        ''' Define an Error_Number for the call of AU4x6706.PreTest
        ''' </summary>
        AU4x6706_PreTest_Error = 12360871

        ''' <summary>
        ''' Define an Error_Number for the call of AU4x6706.Test
        ''' </summary>
        AU4x6706_Test_Error = 12360872

        ''' <summary>
        ''' Define an Error_Number for the call of AU4x6706.TestComplete
        ''' </summary>
        AU4x6706_TestComplete_Error = 12360873

        ''' <summary>
        ''' Define an Error_Number for the call of AU4x6706.checkCellB81content
        ''' </summary>
        AU4x6706_checkCellB81content_Error = 12370583

        ''' <summary>
        ''' Define an Error_Number for the call of AU4x6706.checkCellB82content
        ''' </summary>
        AU4x6706_checkCellB82content_Error = 12370584
    End Enum
#End Region

#Region "Methods Public"
    ''' <summary>
    ''' Performs ApplicationCompliance testing
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        ' Every exit from each method closes its trace with FinTrace, including early returns and
        ' both catch branches, so debut and fin traces stay paired.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            'Start IsValidApplication module
            Dim objReadyState As ReadyState
            ' A non-Ok state returns at once, which skips CommonTasks and the saving of user
            ' parameters, so userParameters stays Nothing in that case.
            objReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return objReadyState
            End If

            Dim strApplicationProcessName As String = Resources.ApplicationProcessName

            Dim objAU101 As My.Component.PreInit.AU101 = Nothing

            ' CommonTasks receives the application process name taken from Resources, along with
            ' objAU101, which starts as Nothing.
            My.Component.PreInit.CommonTasks(strApplicationProcessName, objAU101)

            ' These saved parameters are what TestComplete restores, so this step must happen
            ' before any phase changes the user's settings.
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch CExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim CExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            CExcept.ErrorNumber = enuExceptionNumber.AU4x6706_PreInit_Error
            Trace.TraceError("Error : " + CExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw CExcept
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' The base implementation decides the final state, and it is reached only when every step
        ' above succeeded.
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Performs ApplicationCompliance testing,Opens file in Workbooks.Open(),keeps file opened
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim objCopyFileInfos As BaseComponent.FileInfos
        Dim objCopyFolderInfos As BaseComponent.FolderInfos
        Dim wkbOpened As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try
            '--------------------------------------------------------------------
            'Copy the file in the working folder                                '
            '--------------------------------------------------------------------

            objCopyFolderInfos = New BaseComponent.FolderInfos
            'set source folder
            objCopyFolderInfos.SourceFolder = Paths.SourceFilePath
            'set destination folder
            objCopyFolderInfos.DestinationFolder = Paths(Resources)

            ' The destination name under the key File_DestinationName_1 is reused by PreTest to
            ' find and check the workbook, so the copy name and the later lookups must use the
            ' same resource key.
            objCopyFileInfos = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objCopyFolderInfos.FileInfosList.Add(objCopyFileInfos)
            'Start copy
            BaseComponent.FileSystem.FileCopy(objCopyFolderInfos)

            '----- Open the working file
            wkbOpened = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Activate makes the copied file the active workbook, and InitComplete and Test both
            ' read ActiveWorkbook, so they depend on this step.
            wkbOpened.Activate()

            If Not wkbOpened Is Nothing Then
                ' The window is maximized only once a workbook object exists; ActiveWindow here is
                ' the window of the workbook activated above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the working folder, the same folder the file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch CExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim CExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            CExcept.ErrorNumber = enuExceptionNumber.AU4x6706_Init_Error
            Trace.TraceError("Error : " + CExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw CExcept
        Finally
            ' Only the local references are released here; the workbook itself stays open for the
            ' following phases. The block also runs when an exception leaves the Try.
            wkbOpened = Nothing
            objCopyFileInfos = Nothing
            objCopyFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Allow to set any required runtime settings before TestComplete (ex : add comments)
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim wkb As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            Try
                ' Relies on Init having left the working file as the active workbook; nothing here
                ' checks which file that is.
                wkb = My.Component.ApplicationManager.Application.ActiveWorkbook

                '************************************
                'Adding cells to WorkbookManager(CommentCells) to add comments
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
                ' The CommentCells entries are used twice: CreateComment places comments from them
                ' now, and IsCommentOK in PreTest checks them later, so changing an address here
                ' changes both steps.
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "G21"))

                My.Component.InitComplete.CreateComment(Resources, wkb, workbookManager.CommentCells)

                '************************************
                'Adding cells to WorkbookManager(ActiveCells) to select the active cell
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                ' ActiveCell below sets the selection from these entries; in this class PreTest
                ' does not read ActiveCells.
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "B3"))
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "F78"))

                My.Component.InitComplete.ActiveCell(Resources, wkb, workbookManager.ActiveCells)

                'Fill the WorkbookManager(SheetsCount And SheetsNames) to insure the integrity of the file
                workbookManager.SheetsCount = wkb.Sheets.Count
                ' The sheet names are recorded in position order from 1 to Count, so PreTest's
                ' IsSheetsNameOK can detect sheets that were renamed or moved, as well as the
                ' count change caught by IsSheetNumberOK.
                Dim intCounter As Integer
                For intCounter = 1 To wkb.Sheets.Count
                    ' The cast to Worksheet raises an InvalidCastException on a chart sheet; that
                    ' exception is caught below and wrapped with the InitComplete error number.
                    workbookManager.SheetsNames.Add(CType(wkb.Sheets.Item(intCounter), Worksheet).Name)
                Next

                ' Save the workbook file
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch CExcept As WindowsApplicationException
                ' The inner Try handles the errors, and the outer Finally releases wkb on every
                ' path.
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Throw
            Catch ex As Exception
                Dim CExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                CExcept.ErrorNumber = enuExceptionNumber.AU4x6706_InitComplete_Error
                Trace.TraceError("Error : " + CExcept.ToString)
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Throw CExcept
            End Try
        Finally
            wkb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        ' After the save, the base implementation gives the state for this phase.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Performs Final testing
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        ' Each check below returns the first non-Ok state it meets, so a later check runs only
        ' when every earlier one passed.
        Dim objReadyState As ReadyState
        ' wkb starts as Nothing and is first given to GetWorkBook. The checks after that one use
        ' wkb, so they depend on GetWorkBook having set it.
        Dim wkb As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Try
                '------ Begin CommonTasks process
                objReadyState = My.Component.PreTest.CommonTasks(Resources)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return objReadyState
                End If

                ' The application is activated before the edit-mode test and the workbook lookups
                ' that follow.
                My.Component.ApplicationManager.Activate()

                '------ Is the workbook is in Edit mode?
                objReadyState = My.Component.PreTest.IsInEditMode(Resources)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return objReadyState
                End If

                '------ Is the workbook opened?
                objReadyState = My.Component.PreTest.GetWorkBook(Resources, wkb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
                ' The working file path is built the same way as in Init, from the working folder
                ' and the File_DestinationName_1 resource.
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return objReadyState
                End If

                '------ Is the workbook hidden?
                objReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return objReadyState
                End If

                '------ Is the workbook the active one?
                objReadyState = My.Component.PreTest.IsWorkBookActive(Resources, wkb)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return objReadyState
                End If

                '------ Did the user add/delete one or more sheets?
                objReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, wkb, workbookManager.SheetsCount)
                ' SheetsCount was recorded in InitComplete; any added or deleted sheet changes the
                ' live count.
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return objReadyState
                End If

                '------ Did the user renamed or changed position of one or more sheets?
                objReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, wkb, workbookManager.SheetsNames)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return objReadyState
                End If

                '------------------------------------------------------------
                'Is the work sheet the active one?
                objReadyState = My.Component.PreTest.IsSheetActive(Resources, wkb.Sheets.Item(2))
                ' Sheet 2 must be the active sheet; it is the same sheet that Test grades.
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return objReadyState
                End If

                '-----------------------------------------------------------------------'
                'Is the comment still attached to the cell(ref : WorkbookManager)?     '
                '-----------------------------------------------------------------------'
                objReadyState = My.Component.PreTest.IsCommentOK(Resources, wkb, workbookManager.CommentCells)
                ' Compares the comments against the same CommentCells entries that InitComplete
                ' used to create them.
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return objReadyState
                End If

                '---------------------------------------------------------------------------'
                ' Is the active cell  valid ? :must be a cell in Formulas column or        '
                ' in CheckIn column                                                         '
                '---------------------------------------------------------------------------'

                objReadyState = My.Component.PreTest.IsValidCell(Resources, wkb.ActiveSheet, {"C33:C77", "E33:E77"})
                ' The active cell on the active sheet must lie in C33:C77 or E33:E77, the two
                ' columns that the graded formulas refer to.
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return objReadyState
                End If

            Catch CExcept As WindowsApplicationException
                ' Same rethrow-or-wrap pattern as the other phases, using the PreTest error
                ' number.
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Throw
            Catch ex As Exception
                Dim CExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
                CExcept.ErrorNumber = enuExceptionNumber.AU4x6706_PreTest_Error
                Trace.TraceError("Error : " + CExcept.ToString)
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Throw CExcept
            End Try
        Finally
            ' In Visual Basic, Finally also runs on each early Return inside the Try, so wkb is
            ' released on every exit.
            wkb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        ' The base implementation is reached only when every guard check returned Ok.
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Performs testing, sets score and message (result object)
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim wkb As Workbook = Nothing
        Dim wksProjetConso As Worksheet = Nothing
        ' The caller's Result is replaced before anything else, so the caller gets a new object
        ' even when an exception follows.
        result = New Result
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        '---------------------
        'TEST FUNCTION
        '---------------------
        Try
            'get the active workbook
            wkb = My.Component.ApplicationManager.Application.ActiveWorkbook
            '-------------------Begin Test------------------
            'Get Sheet Two
            wksProjetConso = CType(wkb.Sheets.Item(2), Worksheet)
            '1st expected response
            If checkCellB81content(result, wksProjetConso) = False Then
                ' A failed grade is still a completed test: the helper has already set Score to 0
                ' and the message, and the ReadyState reports Ok. B82 is not graded when B81
                ' fails.
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", result.Message)
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            '2nd expected response
            If checkCellB82content(result, wksProjetConso) = False Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", result.Message)
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' The full score of 100 is given only when both cells passed every rule.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
            '--------------------End Test------------------
        Catch CExcept As WindowsApplicationException
            ' The same rethrow-or-wrap pattern, with the Test error number; a wrapped helper error
            ' already carries its own helper number and is passed through unchanged.
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch Ex As Exception
            Dim CExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, Ex)
            CExcept.ErrorNumber = enuExceptionNumber.AU4x6706_Test_Error
            Trace.TraceError("Error : " + CExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw CExcept
        Finally
            ' Releases the local workbook and sheet references; the workbook stays open for
            ' TestComplete.
            wkb = Nothing
            wksProjetConso = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Reached only when both checks passed, after the score and the well-done message were
        ' set.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Ensures that the unit has returned to a state compatible with the sequence prior to running the TestComplete process
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            'Start the CommonTasks process
            Dim objReadyState As ReadyState
            ' CommonTasks decides whether the normal cleanup path runs at all.
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' On a None state, the files in the working and template folders are also closed.
                ' If that cleanup fails, its own state is returned; otherwise the None state is
                ' returned and the base TestComplete is not called.
                If (objReadyState.ReadyState = ReadyState.EnuReadyState.None) Then
                    Dim objReadyState2 As ReadyState
                    objReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (objReadyState2.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return objReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return objReadyState
            Else

                'Is the workbook in Edit mode ?
                '******************************
                objReadyState = My.Component.PreTest.IsInEditMode(Resources)
                ' An edit-mode workbook stops the cleanup here, before any file is closed.
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                    Return objReadyState
                End If

                '----- case # 3* Close the working file
                '******************************
                My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

                '----- case # 3 Close the other files
                '******************************
                objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
                ' The other files are closed only after the working file; a non-Ok state here
                ' stops the cleanup before the user parameters are restored.
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                    Return objReadyState
                End If

                '----- Restore parameters 
                '******************************
                My.Component.TestComplete.RestoreUserParameters(userParameters)

                '----- case # 3* : close all files in AU folders
                '******************************
                objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                ' The last cleanup step runs after the user parameters were restored, and closes
                ' whatever is still open in the working and template folders.
                If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                    Return objReadyState
                End If

            End If
        Catch CExcept As WindowsApplicationException
            ' The same rethrow-or-wrap pattern, with the TestComplete error number.
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch EX As Exception
            Dim CExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), EX)
            CExcept.ErrorNumber = enuExceptionNumber.AU4x6706_TestComplete_Error
            Trace.TraceError("Error : " + CExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw CExcept
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Methods Private"

    ''' <summary>
    ''' Check if the formula used in the cell B81 of the sheet named sheet is correct
    ''' </summary>
    ''' <returns>True if the formula is correct</returns>
    Private Function checkCellB81content(ByRef result As Result, ByVal sheet As Worksheet) As Boolean
        Dim rngB81 As Range = Nothing
        Dim rngCheckIn As Range = Nothing
        ' Provides the helpers used below: error-value detection, sign simplification of the
        ' formula text, and the list separator used to split the arguments.
        Dim objCommon As New Tools.Common
        Dim strResponse As String = String.Empty
        Dim strCountifFunction As String
        Dim booCheckInOK As Boolean = False
        strCountifFunction = String.Empty
        TraceHelp.DebutTrace(Me.GetType().ToString, "checkCellB81content")
        Try
            rngB81 = sheet.Range("B81")

            '---------------------------------------------------------------------------'
            ' Is there somthing in the B81 cell ?                                       '
            '----------------------------------------------------------------------------'
            If Not CBool(rngB81.HasFormula) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A").Replace("#1", "B81")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB81content", "Html_Response_A")
                Return False
            End If

            '---------------------------------------------------------------------------'
            ' Is there a valid result in the B81 cell ?                                 '
            '----------------------------------------------------------------------------'
            If objCommon.IsXLCVErr(rngB81) = True Then
                ' A formula whose result is an Excel error value fails here, before its text is
                ' examined.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", "B81")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB81content", "Html_Response_B")
                Return False
            End If

            ' The text is lowercased before simplification, and the next step removes "$" signs,
            ' so absolute and relative references compare equal. For example,
            ' =COUNTIF($C$33:$C$77,"Liverpool") becomes =countif(c33:c77,"liverpool").
            strResponse = objCommon.SimplifiedSigns(rngB81.Formula.ToString.ToLower)
            'Remove the $ sign
            strResponse = strResponse.Replace("$", "")
            'Get the function to use
            strCountifFunction = ResourceManager.GetCountifFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower()
            ' The function name comes from ResourceManager for the thread language and is
            ' lowercased so that it matches the lowercased formula.
            Dim intCountIfPosition As Integer = strResponse.IndexOf(strCountifFunction)
            '---------------------------------------------------------------------------'
            ' Is there one and only one COUNTIF() function used in the B81 cell ?       '
            '----------------------------------------------------------------------------'
            If intCountIfPosition = -1 Then
                ' No occurrence of the function name gives message C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", "B81")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB81content", "Html_Response_C")
                Return False
            End If
            ' When the first and last occurrences differ, the name appears at least twice. For
            ' example, in "=countif(a,b)+countif(c,d)" they are at 1 and 14, which gives message
            ' I.
            If intCountIfPosition <> strResponse.LastIndexOf(strCountifFunction) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I").Replace("#1", "B81")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB81content", "Html_Response_I")
                Return False
            End If
            ' The content runs from the function name to the first ")" after it. Nested brackets
            ' end the content early, and the final equality check then fails.
            Dim intClosingBracketPosition As Integer = strResponse.IndexOf(")", intCountIfPosition) + 1
            ' For "=countif(c33:c77,"liverpool")", the position is 1 and the first ")" is at 28,
            ' so the length is 28 and the content is "countif(c33:c77,"liverpool")". If there is
            ' no ")", IndexOf gives -1, the length becomes negative, and Substring throws; that
            ' exception is wrapped below.
            Dim strCountificontent As String = strResponse.Substring(intCountIfPosition, intClosingBracketPosition - intCountIfPosition)
            ' With a "," separator, the example splits into "countif(c33:c77" and ""liverpool")".
            ' The closing bracket stays on the last piece, and a formula with a single argument
            ' makes index 1 throw, which is wrapped below.
            Dim objCountifValues As String() = strCountificontent.Split(Convert.ToChar(objCommon.GetListSeparator()))
            ' Skips the function name plus the opening bracket, so "countif(c33:c77" gives
            ' "c33:c77".
            Dim strRangeCountif = objCountifValues(0).Substring(strCountifFunction.Length() + 1)
            '---------------------------------------------------------------------------'
            ' Is the first argument of the COUNTIF() function'range is C33:C77?        '
            '----------------------------------------------------------------------------'
            If strRangeCountif <> "c33:c77" Then
                ' Any other first argument, including a different range size or a different sheet
                ' prefix, fails with message D.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB81content", "Html_Response_D")
                Return False
            End If
            '---------------------------------------------------------------------------'
            ' Is the second COUNTIF function argument is "liverpool" ?                  '
            '----------------------------------------------------------------------------'
            If objCountifValues(1) = Convert.ToChar(34) + "liverpool" + Convert.ToChar(34) + ")" Then
                ' The literal criterion is the last piece here, so it is compared with its closing
                ' bracket attached. Because the formula was lowercased, "Liverpool" in any case
                ' matches.
                booCheckInOK = True
            End If
            If booCheckInOK = False Then
                Try
                    ' Otherwise the criterion is read as a cell reference: the trailing ")" is cut
                    ' off, so "g21)" becomes "g21". The check passes when that cell's displayed
                    ' text is "liverpool" in any case.
                    rngCheckIn = sheet.Range(objCountifValues(1).Substring(0, objCountifValues(1).Length - 1))
                    ' An empty referenced cell has no Value, so the flag stays False and the
                    ' criterion check fails.
                    If Not rngCheckIn.Value Is Nothing Then
                        If rngCheckIn.Text.ToString.ToLower = "liverpool" Then
                            booCheckInOK = True
                        Else
                            booCheckInOK = False
                        End If
                    End If
                Catch ex As Exception
                    ' Any error while reading the criterion as an address, such as a literal other
                    ' than "liverpool", only fails the criterion check; it is not wrapped as an
                    ' error.
                    booCheckInOK = False
                End Try
            End If

            If booCheckInOK = False Then
                ' Both the literal test and the reference test failed, which gives message E.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB81content", "Html_Response_E")
                Return False
            End If

            '---------------------------------------------------------------------------'
            ' Is the only function used in the cell the COUNTIF()function?             '
            '----------------------------------------------------------------------------'
            If strResponse.ToLower <> "=" + strCountificontent.ToLower Then
                ' The whole formula must be "=" followed by the COUNTIF call. Text before or after
                ' it, as in "=countif(...)*2" or "=1+countif(...)", gives message I.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I").Replace("#1", "B81")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB81content", "Html_Response_I")
                Return False
            End If
        Catch cex As WindowsApplicationException
            ' A WindowsApplicationException from a lower layer keeps its own error number.
            TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB81content")
            Throw
        Catch ex As Exception
            ' Unexpected errors, such as a missing ")" or a missing argument, end the grading by
            ' throwing rather than by scoring 0.
            Dim CExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            CExcept.ErrorNumber = enuExceptionNumber.AU4x6706_checkCellB81content_Error
            Trace.TraceError("Error : " + CExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB81content")
            Throw CExcept
        Finally
            rngB81 = Nothing
            rngCheckIn = Nothing
            objCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB81content", "True")
        ' True means that every rule passed; Score and Message are left for Test to set.
        Return True
    End Function
    ''' <summary>
    ''' Check if the formula used in the cell B82 of the sheet named sheet is correct
    ''' </summary>
    ''' <returns>True if the formula is correct</returns>
    Private Function checkCellB82content(ByRef result As Result, ByVal sheet As Worksheet) As Boolean
        Dim rngB82 As Range = Nothing
        Dim rngCheckIn As Range = Nothing
        Dim objCommon As New Tools.Common
        Dim strResponse As String = String.Empty
        Dim strSumifFunction As String
        Dim booCheckInOK As Boolean = False
        strSumifFunction = String.Empty
        TraceHelp.DebutTrace(Me.GetType().ToString, "checkCellB82content")
        Try
            ' The same rule order as for B81 applies, with SUMIF in place of COUNTIF and its own
            ' messages F, G and H for the three arguments.
            rngB82 = sheet.Range("B82")

            '---------------------------------------------------------------------------'
            ' Is there somthing in the B82 cell ?                                       '
            '----------------------------------------------------------------------------'
            If Not CBool(rngB82.HasFormula) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A").Replace("#1", "B82")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB82content", "Html_Response_A")
                Return False
            End If

            '---------------------------------------------------------------------------'
            ' Is there a valid result in the B82 cell ?                                 '
            '----------------------------------------------------------------------------'
            If objCommon.IsXLCVErr(rngB82) = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", "B82")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB82content", "Html_Response_B")
                Return False
            End If

            ' The same normalization as for B81: the text is lowercased, the signs are simplified,
            ' and the "$" signs are removed next.
            strResponse = objCommon.SimplifiedSigns(rngB82.Formula.ToString.ToLower)
            'Remove the $ sign
            strResponse = strResponse.Replace("$", "")
            'Get the function to use
            strSumifFunction = ResourceManager.GetSumifFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower()
            ' The SUMIF name comes from ResourceManager for the thread language.
            Dim intSumIfPosition As Integer = strResponse.IndexOf(strSumifFunction)
            '---------------------------------------------------------------------------'
            ' Is there one and only one SUMIF() function used in the B82 cell ?       '
            '----------------------------------------------------------------------------'
            If intSumIfPosition = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", "B82")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB82content", "Html_Response_C")
                Return False
            End If
            ' Two or more SUMIF calls give message I, as with COUNTIF.
            If intSumIfPosition <> strResponse.LastIndexOf(strSumifFunction) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I").Replace("#1", "B82")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB82content", "Html_Response_I")
                Return False
            End If
            Dim intClosingBracketPosition As Integer = strResponse.IndexOf(")", intSumIfPosition) + 1
            ' For "=sumif(c33:c77,"liverpool",e33:e77)", the content is
            ' "sumif(c33:c77,"liverpool",e33:e77)".
            Dim strSumificontent As String = strResponse.Substring(intSumIfPosition, intClosingBracketPosition - intSumIfPosition)
            ' The example splits into three pieces: "sumif(c33:c77", ""liverpool"" and "e33:e77)".
            ' Here the closing bracket stays on the third piece, not on the criterion.
            Dim objSumifValues As String() = strSumificontent.Split(Convert.ToChar(objCommon.GetListSeparator()))
            ' Skips the name and the opening bracket, so "sumif(c33:c77" gives "c33:c77".
            Dim strRangeSumif = objSumifValues(0).Substring(strSumifFunction.Length() + 1)
            '---------------------------------------------------------------------------'
            ' Is the first argument of the SUMIF() function'range is C33:C77?          '
            '----------------------------------------------------------------------------'
            If strRangeSumif <> "c33:c77" Then
                ' Any other first argument gives message F.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB82content", "Html_Response_F")
                Return False
            End If
            '---------------------------------------------------------------------------'
            ' is the second SUMIF function argument criteria is "liverpool" ?           '
            '----------------------------------------------------------------------------'
            If objSumifValues(1) = Convert.ToChar(34) + "liverpool" + Convert.ToChar(34) Then
                ' Unlike B81, the criterion piece has no bracket attached, so the literal is
                ' compared without ")".
                booCheckInOK = True
            End If
            If booCheckInOK = False Then
                Try
                    ' The reference fallback uses the whole piece as the address, for example
                    ' "g21". A two-argument SUMIF still has ")" on this piece, so it fails here
                    ' and gives message G.
                    rngCheckIn = sheet.Range(objSumifValues(1).Substring(0, objSumifValues(1).Length))
                    If Not rngCheckIn.Value Is Nothing Then
                        If rngCheckIn.Text.ToString.ToLower = "liverpool" Then
                            booCheckInOK = True
                        Else
                            booCheckInOK = False
                        End If
                    End If
                Catch ex As Exception
                    ' Any error while reading the criterion as an address only fails the criterion
                    ' check.
                    booCheckInOK = False
                End Try
            End If
            If booCheckInOK = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB82content", "Html_Response_G")
                Return False
            End If
            '---------------------------------------------------------------------------'
            ' is the third SUMIF function argument range is E33:E77                     '
            '----------------------------------------------------------------------------'
            If objSumifValues(2) <> "e33)" And objSumifValues(2) <> "e33:e77)" Then
                ' The third argument may be the single cell "e33)" or the full range "e33:e77)";
                ' each is compared with the closing bracket that the split left attached.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB82content", "Html_Response_H")
                Return False
            End If

            '---------------------------------------------------------------------------'
            ' Is the only function used in the cell the SUMIF()function?           '
            '----------------------------------------------------------------------------'
            If strResponse.ToLower <> "=" + strSumificontent.ToLower Then
                ' As for B81, the formula must be "=" followed by the SUMIF call with nothing
                ' before or after it.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I").Replace("#1", "B82")
                TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB82content", "Html_Response_I")
                Return False
            End If
        Catch cex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB82content")
            Throw
        Catch ex As Exception
            ' Unexpected errors are wrapped with the B82 helper's error number, and Test passes
            ' them through unchanged.
            Dim CExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            CExcept.ErrorNumber = enuExceptionNumber.AU4x6706_checkCellB82content_Error
            Trace.TraceError("Error : " + CExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB82content")
            Throw CExcept
        Finally
            rngB82 = Nothing
            rngCheckIn = Nothing
            objCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "checkCellB82content", "True")
        ' True means that all three arguments and the whole formula passed every rule.
        Return True
    End Function
#End Region

End Class
