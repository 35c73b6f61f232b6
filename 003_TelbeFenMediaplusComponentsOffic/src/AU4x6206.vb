' Runs one graded Excel exercise through the plugin lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. The setup phases copy and open a working workbook, add cell
' comments and place a hidden workbook name JALRALOR on G9:G10 of sheet 1. They also record a
' snapshot of that workbook in the shared workbookManager field. PreTest compares the learner's
' workbook against that snapshot and stops at the first failed check. Test then scores 0 or 100
' from the contents, formulas and formats of B9:B10 and G9:G10. TestComplete closes the files and
' restores the Excel user settings that PreInit saved in userParameters.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component

''' <summary>
''' Each lifecycle method traces entry and exit with TraceHelp. It rethrows a
''' WindowsApplicationException unchanged, and wraps any other exception in a new
''' WindowsApplicationException that carries this class's phase number and is logged with
''' Trace.TraceError. On success it returns the result of the base implementation.
''' </summary>
Friend Class AU4x6206
    Inherits AssignedUnitModel

#Region " Private Variables "

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase plus one for checkRangeName, so a
    ''' logged failure shows which step raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6206_PreInit_Error = 12360321
        AU4x6206_Init_Error = 12360322
        AU4x6206_InitComplete_Error = 12360323
        AU4x6206_PreTest_Error = 12360324
        AU4x6206_Test_Error = 12360325
        AU4x6206_TestComplete_Error = 12360326
        AU4x6206_checkRangeName_Error = 12360327
    End Enum
    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters in TestComplete, so both phases
    ''' must run on the same instance for the settings to be restored.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Snapshot shared across phases: InitComplete fills its comment cells, active cells, reference
    ''' texts and sheet data, and PreTest reads them back. TestComplete sets it to Nothing only
    ''' after a full pass.
    ''' </summary>
    Private workbookManager As New WorkbookManager
#End Region

#Region " Definition "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Thin wrapper over the inherited pioPaths field. Its default indexer Paths(Resources)
    ''' supplies the destination folder used by Init and TestComplete.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' Returns early with the validator's own ReadyState when the application check is not Ok, so
    ''' no common tasks run and userParameters stays unset.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim intResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If intResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return intResult
            End If

            ' The process name comes from the resources and is passed to the shared pre-init tasks
            ' together with an AU101 variable that starts as Nothing.
            Dim strProcessName As String = Resources.ApplicationProcessName
            Dim oAU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strProcessName, oAU101)

            ' Must run before TestComplete, which restores exactly these saved parameters.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim dotNetEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            dotNetEx.ErrorNumber = enuExceptionNumber.AU4x6206_PreInit_Error
            Trace.TraceError("Error : " & dotNetEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw dotNetEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded; the base class decides the final ready
        ' state.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the exercise file from the source folder to the destination folder, opens the copy in
    ''' Excel, maximises the window and runs the shared final tasks. InitComplete later works on
    ''' this workbook through ActiveWorkbook.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim mediaplusFoldersInfos As Client.Plugin.Base.Component.FolderInfos
        Dim mediaplusFileInfos As Client.Plugin.Base.Component.FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            ' --- Copy the files

            '' ########## Les chemins sources et destination.
            mediaplusFoldersInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' The destination folder from Paths(Resources) is the same folder that TestComplete
            ' later empties with CloseAllFilesInJalralorFolders.
            mediaplusFoldersInfos.SourceFolder = Paths.SourceFilePath
            mediaplusFoldersInfos.DestinationFolder = Paths(Resources)

            '' ########## Les fichiers copier.
            mediaplusFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1") _
                                                                  , Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source/destination pair is queued, so FileCopy copies the single file named
            ' by the File_SourceName_1 and File_DestinationName_1 resources.
            mediaplusFoldersInfos.FileInfosList.Add(mediaplusFileInfos)

            '' ########## Copie.
            Client.Plugin.Base.Component.FileSystem.FileCopy(mediaplusFoldersInfos)

            '' ########## Ouvre le fichier à utiliser.
            objWorkbook = ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, _
                                                                                        Resources.GetStringValue("File_DestinationName_1")))
            ' Activation makes this workbook the ActiveWorkbook that InitComplete, PreTest and
            ' Test read from.
            objWorkbook.Activate()

            If Not objWorkbook Is Nothing Then
                ' Maximises Excel's active window once the workbook is open.
                With ApplicationManager.Application.ActiveWindow
                    .WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
                End With
            End If
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim dotNetEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                            & Me.GetType.ToString, ex)

            '-- Error details.
            dotNetEx.ErrorNumber = enuExceptionNumber.AU4x6206_Init_Error
            Trace.TraceError("Error : " & dotNetEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw dotNetEx
        Finally
            ' Only local references are cleared; the opened workbook stays open in Excel for the
            ' next phases.
            objWorkbook = Nothing

            mediaplusFileInfos = Nothing
            mediaplusFoldersInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Prepares the opened workbook and records the baseline that PreTest checks against. The
    ''' baseline covers the comment cells, the active cells, the hidden JALRALOR name, the G9/G10
    ''' texts and the sheet count and names. The workbook is then saved so the file holds these
    ''' changes.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objRange As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Relies on Init having activated the copied workbook.
            objWorkbook = ApplicationManager.Application.ActiveWorkbook
            'create list of comment
            With workbookManager.CommentCells
                ' Each entry pairs an integer with a cell address. The same list is passed to
                ' CreateComment now and to IsCommentOK in PreTest, so editing it changes both the
                ' setup and the check.
                .Add(New KeyValuePair(Of Integer, String)(1, "L9"))
                .Add(New KeyValuePair(Of Integer, String)(1, "L10"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(4, "D11"))
            End With
            'create list of active cell
            My.Component.InitComplete.CreateComment(Resources, objWorkbook, workbookManager.CommentCells)
            ' Entries are added in the order 4, 3, 2, 1 and handed as-is to ActiveCell, which
            ' receives them in that order.
            With workbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A1:B1"))
            End With
            My.Component.InitComplete.ActiveCell(Resources, objWorkbook, workbookManager.ActiveCells)
            'Declaration de la feuille sur laquelle on doit travaillé et creation du nom de domaine dans le fichier 
            objSheet = ApplicationManager.Application.ActiveWorkbook.Sheets(1)
            ' G9:G10 is the range the hidden name initially refers to; Test treats it being moved
            ' to $B$9:$B$10 as a distinct scoring case.
            objRange = objSheet.Range("G9:G10")
            ' The name JALRALOR is created on G9:G10 of sheet 1 with Visible set to False, so
            ' it is hidden in the Name Manager. Test scores 0 if the learner makes this name
            ' refer to B9:B10.
            ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", objRange, False)

            'save value of the cell in the list of cellsReferenceText
            With workbookManager.CellsReferenceText
                ' Stored by position: PreTest reads G9 as CellsReferenceText(0) and G10 as
                ' CellsReferenceText(1), so these two adds must keep this order. An empty G9 or
                ' G10 makes Value.ToString throw, which surfaces as the InitComplete error.
                .Add(New KeyValuePair(Of String, String)("G9", objSheet.Range("G9").Value.ToString))
                .Add(New KeyValuePair(Of String, String)("G10", objSheet.Range("G10").Value.ToString))
            End With

            'save informations about the workbook
            workbookManager.SheetsCount = objWorkbook.Sheets.Count
            ' Sheets are read from 1 to Count, so SheetsNames lists the names in workbook order
            ' for IsSheetsNameOK.
            For i As Integer = 1 To objWorkbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(objWorkbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            ' Saving writes the comments and the hidden name into the working file on disk.
            ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim dotNetEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                            & Me.GetType.ToString, ex)

            '-- Error details.
            dotNetEx.ErrorNumber = enuExceptionNumber.AU4x6206_InitComplete_Error
            Trace.TraceError("Error : " & dotNetEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw dotNetEx
        Finally
            objSheet = Nothing
            objRange = Nothing
            objWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first ReadyState that is not Ok, so later
    ''' checks run only when every earlier one passed. GetWorkBook must come before the checks that
    ''' take objWorkbook, since it is what fills that variable.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Shared pre-test tasks run first; a non-Ok result skips all workbook checks.
            result = My.Component.PreTest.CommonTasks(Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' Excel is brought forward before the edit-mode check, which inspects the running
            ' application.
            ApplicationManager.Activate()
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' objWorkbook is passed in as Nothing and is used by the following checks, so this
            ' call must stay ahead of them.
            result = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Paths.WorkingFile(Resources, _
                                                                                   Resources.GetStringValue("File_DestinationName_1")), Paths)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Compares the current sheet count with the count recorded in InitComplete, so adding
            ' or deleting a sheet stops the test here.
            result = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook, workbookManager.SheetsCount)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Compares sheet names with the list captured in InitComplete.
            result = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, workbookManager.SheetsNames)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If


            ' Sheet 1 holds every cell that Test reads.
            result = My.Component.PreTest.IsSheetActive(Resources, objWorkbook.Sheets(1))
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'check the workbook or sheet protection
            result = My.Component.PreTest.IsValidCell(Resources, objWorkbook.Sheets(1), New String() {"G9:G10"})
            ' IsValidCell is given G9:G10 on sheet 1 as the range to check.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'check value after test run
            objSheet = Nothing
            ' Reads through ActiveWorkbook rather than objWorkbook.
            objSheet = ApplicationManager.Application.ActiveWorkbook.Sheets(1)
            ' The comparison runs only when both G9 and G10 have values; if either is empty the
            ' check is skipped and IsCommentOK runs next.
            If Not objSheet.Range("G9").Value Is Nothing And Not objSheet.Range("G10").Value Is Nothing Then
                ' Text comparison against the snapshot. For example, a recorded G9 of "12" against
                ' a current G9 of "13" takes the Else branch and returns Ko.
                If objSheet.Range("G9").Value.ToString = workbookManager.CellsReferenceText(0).Value AndAlso _
                    objSheet.Range("G10").Value.ToString = workbookManager.CellsReferenceText(1).Value Then

                Else
                    ' The warning carries the General_Message_D resource, and the Ko state
                    ' returned with it stops PreTest before the comment check.
                    Dim msgContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
                    With msgContent
                        .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                        .Message = Resources.GetStringValue("General_Message_D")
                    End With
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ko, msgContent)
                End If
            End If
            ' Last check: the comment cells registered in InitComplete must still satisfy
            ' IsCommentOK.
            result = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, workbookManager.CommentCells)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim dotNetEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            dotNetEx.ErrorNumber = enuExceptionNumber.AU4x6206_PreTest_Error
            Trace.TraceError("Error : " & dotNetEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw dotNetEx
        Finally
            objWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"

    ''' <summary>
    ''' Always creates a fresh Result, then sets Score to 0 and a response message at the first
    ''' matching failure, or to 100 when all checks pass. Every scored path returns an Ok
    ''' ReadyState, so Ok means only that grading ran, and the check order decides which message a
    ''' learner sees.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' The Result is assigned before the Try block, so even a thrown exception leaves the
        ' caller holding a new object.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        objWorkbook = ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' This returns True only when a name called "JALRALOR" has RefersTo text
            ' containing "$B$9:$B$10", e.g. "=Sheet1!$B$9:$B$10". Such a name scores 0 with
            ' Html_Response_D. A name still on G9:G10, or no such name at all, falls through
            ' to the next checks.
            If checkRangeName(objWorkbook, "$B$9:$B$10", True) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'test the refersTo property of the name range
            objSheet = CType(objWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' All four cells must be non-empty before the text comparisons below call
            ' Value.ToString on them.
            If objSheet.Range("B9").Value Is Nothing Or objSheet.Range("B10").Value Is Nothing Or _
                objSheet.Range("G9").Value Is Nothing Or objSheet.Range("G10").Value Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' B9 and B10 must show the same text as G9 and G10. A mismatch in either pair gives
            ' Html_Response_B.
            If Not objSheet.Range("G9").Value.ToString = objSheet.Range("B9").Value.ToString Or _
                Not objSheet.Range("G10").Value.ToString = objSheet.Range("B10").Value.ToString Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Formula returns the cell's formula text, beginning with "=", when the cell holds a
            ' formula. A B9 containing "=G9" therefore passes the value comparison above but
            ' scores 0 here with Html_Response_A.
            If objSheet.Range("B9").Formula.ToString.StartsWith("=") _
                    Or objSheet.Range("B10").Formula.ToString.StartsWith("=") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' HasCorrectFormat returns False for an unaccepted number format or colour index on B9
            ' or B10, which leads to Html_Response_C.
            If Not HasCorrectFormat(objSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A B2 holding exactly "." gives Html_Response_E; an empty B2 or any other value
            ' passes.
            If Not objSheet.Range("B2").Value Is Nothing Then
                If objSheet.Range("B2").Value.ToString = "." Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If
            ' Full marks only after the name, value, formula, format and B2 checks all pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim dotNetEx As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
            dotNetEx.ErrorNumber = enuExceptionNumber.AU4x6206_Test_Error
            Trace.TraceError("Error : " & dotNetEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw dotNetEx
        Finally
            objWorkbook = Nothing
            objSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Closes the working files and restores Excel settings in a fixed order. The order is
    ''' edit-mode check, close the working file, close the other files, restore the user parameters,
    ''' then close every file in the exercise folders. It returns at the first non-Ok result.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim intResult As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' The shared tasks may return None, Ok or another state; only None triggers the folder
            ' cleanup below before returning.
            intResult = My.Component.TestComplete.CommonTasks(Resources)
            If intResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When None is returned, a failed cleanup returns the cleanup's state instead; a
                ' successful cleanup returns the original None.
                If intResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return intResult
            End If
            ' Uses the same edit-mode check as PreTest; its result is returned before anything is
            ' closed.
            intResult = My.Component.PreTest.IsInEditMode(Resources)
            If intResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return intResult
            End If
            ' CloseWorkingFile's return value is not checked, so the steps after it run whatever
            ' it returns.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            intResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If intResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return intResult
            End If
            ' Hands back the settings captured in PreInit.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The destination folder from Paths(Resources) and the template folder are both passed
            ' for closing.
            intResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If intResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return intResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim dotNetEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            dotNetEx.ErrorNumber = enuExceptionNumber.AU4x6206_TestComplete_Error
            Trace.TraceError("Error : " & dotNetEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw dotNetEx

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' check the rangeName from the workbook
    ''' </summary>
    ''' <param name="rangeAddress">The string to be found</param>
    Private Function checkRangeName(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, rangeAddress As String, includeRange As Boolean) As Boolean
        ' Loops over every workbook name and returns True at the first one called JALRALOR that
        ' matches the mode. With includeRange True a match means RefersTo contains rangeAddress;
        ' with False it means RefersTo lacks it. Otherwise it returns False.
        TraceHelp.DebutTrace(Me.GetType.ToString, "checkRangeName")
        Dim name As Microsoft.Office.Interop.Excel.Name = Nothing
        Try
            ' With no names, or none called JALRALOR, nothing matches and the function returns
            ' False.
            If workbook.Names.Count > 0 Then
                ' The loop visits every name, including hidden ones, so the JALRALOR name added
                ' with Visible False is still found.
                For Each name In workbook.Names
                    ' Excel reports a sheet-level name as "Sheet!Name", so only a workbook-level
                    ' name equals "JALRALOR" exactly.
                    If name.Name = "JALRALOR" Then
                        If includeRange Then
                            ' Contains is a substring test, so a RefersTo of "=Sheet1!$B$9:$B$100"
                            ' also contains "$B$9:$B$10" and returns True.
                            If name.RefersTo.ToString.Contains(rangeAddress) Then
                                TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName", "True")
                                Return True
                            End If
                        Else
                            ' In inverse mode the result is True when the JALRALOR name does
                            ' not mention the address. Test only calls this with includeRange
                            ' True.
                            If name.RefersTo.ToString.Contains(rangeAddress) = False Then
                                TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName", "True")
                                Return True
                            End If
                        End If

                    End If
                Next
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName")
            Throw
        Catch ex As Exception
            Dim dotNetEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkRangeName de la classe : " & Me.GetType.ToString, ex)
            dotNetEx.ErrorNumber = enuExceptionNumber.AU4x6206_checkRangeName_Error
            Trace.TraceError("Error : " & dotNetEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName")
            Throw dotNetEx
        Finally
            name = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName", "False")
        ' Also the result when the workbook has no names at all.
        Return False
    End Function

    ''' <summary>
    ''' check if the ranges have a general format with backgroung color 
    ''' </summary>
    ''' <param name="sheet">the sheet to check cells format</param>
    Private Function HasCorrectFormat(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        ' B9 and B10 are checked one after the other. A cell with the text format "@" passes
        ' whatever its colour. A cell with the General format for the thread's language fails only
        ' on its listed colour index, 15 for B9 and 19 for B10. Any other number format fails at
        ' once.
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectFormat")
        Try
            ' Only cells not formatted as "@" go through the format and colour checks.
            If Not sheet.Range("B9").NumberFormat.ToString = "@" Then
                ' The General format string is fetched for the current thread language, so the
                ' comparison follows the UI language's format name. With that format, B9 fails
                ' only when its colour index is 15.
                If sheet.Range("B9").NumberFormat.ToString = Tools.ResourceManager.GetCellNumberFormatGeneral(ApplicationManager.GetThreadLanguage) Then
                    If sheet.Range("B9").Interior.ColorIndex.ToString = "15" Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If

            ' Same rule for B10, except that the failing colour index is 19.
            If Not sheet.Range("B10").NumberFormat.ToString = "@" Then
                If sheet.Range("B10").NumberFormat.ToString = Tools.ResourceManager.GetCellNumberFormatGeneral(ApplicationManager.GetThreadLanguage) Then
                    If sheet.Range("B10").Interior.ColorIndex.ToString = "19" Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat")
            Throw
        Catch ex As Exception
            Dim dotNetEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasCorrectFormat de la classe : " & Me.GetType.ToString, ex)
            dotNetEx.ErrorNumber = enuExceptionNumber.AU4x6206_Test_Error
            Trace.TraceError("Error : " & dotNetEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat")
            Throw dotNetEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat", "False")
        ' Reached only when neither cell hit a failing case.
        Return True
    End Function

End Class
