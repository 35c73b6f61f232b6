' Runs one Excel exercise through the plugin's lifecycle phases, from setup to grading to cleanup.
' PreInit checks the application and saves user parameters. Init copies the exercise workbook into
' the working folder and opens it. InitComplete records comment cells, active cells, sheet count
' and sheet names in workbookManager, which PreTest later compares against the open workbook. Test
' grades the fill colours and font of the first sheet, using ModifyColor for the cells that must
' stay unfilled, and TestComplete closes files and restores the parameters saved in PreInit. Every
' phase traces its entry and exit, rethrows WindowsApplicationException unchanged and wraps any
' other exception with its own error number.
Imports ExcelInterop = Microsoft.Office.Interop.Excel

Friend Class AU4x8119
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers given to wrapped exceptions, one per lifecycle phase plus ModifyColor. The
    ''' values run consecutively from the PreInit entry.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU4x8119_PreInit_Error = 64509758

        AU4x8119_Init_Error = 64509759

        AU4x8119_InitComplete_Error = 64509760

        AU4x8119_PreTest_Error = 64509761

        AU4x8119_Test_Error = 64509762

        AU4x8119_TestComplete_Error = 64509763

        AU4x8119_ModifyColor_Error = 64509764

    End Enum
    ''' <summary>
    ''' Set by PreInit and handed back in TestComplete. It stays Nothing if PreInit returns or
    ''' throws before saving.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled during InitComplete and read by the PreTest checks, so both phases must run on the
    ''' same instance. Its lists are only added to, so a second InitComplete appends the same
    ''' entries again.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of the base pioPaths. CType throws if the base holds an object of another
    ''' type.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#Region "PreInit"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' A non-Ok state ends PreInit at once, skipping the common tasks and the saving of
            ' user parameters.
            Dim enuState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If enuState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuState
            End If

            Dim strNomProcessus As String = Resources.ApplicationProcessName

            ' au101 starts as Nothing and is not read again in this method after CommonTasks.
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(strNomProcessus, au101)
            ' Kept in the field so that TestComplete can restore these parameters once the
            ' exercise is over.
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch myEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim InitException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            InitException.ErrorNumber = enuExceptionNumber.AU4x8119_PreInit_Error
            Trace.TraceError("Error : " & InitException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw InitException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base result is reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fisFileInfo As Client.Plugin.Base.Component.FileInfos

        Try
            ' The source comes from Paths.SourceFilePath and the destination from the Paths
            ' default member indexed by Resources. Later steps open and close files in this same
            ' destination folder.
            Dim foiFolderInfos As New Client.Plugin.Base.Component.FolderInfos With {
                .SourceFolder = Me.Paths.SourceFilePath,
                .DestinationFolder = Me.Paths(Resources)
            }

            ' A single source/destination pair is copied, with both names read from resource keys.
            ' The destination name is reused below to build the path of the file that gets opened.
            fisFileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                                     Resources.GetStringValue("File_DestinationName_1"))
            foiFolderInfos.FileInfosList.Add(fisFileInfo)


            ' The copy has to exist before Workbooks.Open, which opens the working copy in the
            ' destination folder rather than the source file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(foiFolderInfos)
            Dim workBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workBook.Activate()

            ' Maximizes Excel's active window so the opened workbook fills the screen.
            If workBook IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized

            My.Component.Init.FinalTasks(Paths(Resources))

        Catch myEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim InitException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            InitException.ErrorNumber = enuExceptionNumber.AU4x8119_Init_Error
            Trace.TraceError("Error : " & InitException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw InitException
        Finally
            ' Runs on every exit path, including the rethrows, so the local reference is always
            ' cleared.
            fisFileInfo = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim workBook As ExcelInterop.Workbook = Nothing

        Try
            ' Relies on Init having opened and activated the working copy, because the active
            ' workbook is the one that gets recorded and saved.
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            Dim listComment = workbookManager.CommentCells
            ' Each entry pairs an integer key with an A1-style address. D11 is recorded for keys 1
            ' and 2, and the same collection is later passed to PreTest.IsCommentOK.
            listComment.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            listComment.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)

            Dim listActiveCell = workbookManager.ActiveCells
            ' Records A1 for key 2 and F4 for key 1 as the active cells to set.
            listActiveCell.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            listActiveCell.Add(New KeyValuePair(Of Integer, String)(1, "F4"))
            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)
            ' The count and names stored here are the expected values for IsSheetNumberOK and
            ' IsSheetsNameOK in PreTest.
            workbookManager.SheetsCount = workBook.Sheets.Count
            ' The Excel Sheets collection is 1-based, so the loop runs from 1 to Count inclusive.
            ' A chart sheet would make the DirectCast throw, and the generic catch then wraps it
            ' with the InitComplete number.
            For index = 1 To workBook.Sheets.Count
                workbookManager.SheetsNames.Add(DirectCast(workBook.Sheets().Item(index), ExcelInterop.Worksheet).Name)
            Next
            ' Saves the working copy so the comments and active cells written above are on disk
            ' before the learner starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch myEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim InitCompleteException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            InitCompleteException.ErrorNumber = enuExceptionNumber.AU4x8119_InitComplete_Error
            Trace.TraceError("Error : " & InitCompleteException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw InitCompleteException
        Finally
            workBook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs a chain of checks in which the first non-Ok state is returned at once, so later checks
    ''' run only when earlier ones pass. GetWorkBook must come before every check that reads
    ''' workBook, because workBook starts as Nothing.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Brings the application to the front before the edit-mode check and the workbook
            ' lookups.
            My.Component.ApplicationManager.Activate()

            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Locates the working copy by the same destination name that Init used when opening
            ' it.
            ReadyState = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Compares against the count recorded in InitComplete, so adding or removing a sheet
            ' makes this check fail.
            ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Only the first sheet by position is checked for being active.
            ReadyState = My.Component.PreTest.IsSheetActive(Resources, workBook.Sheets(1))
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.isThemeOK(Resources, workBook.Theme)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch myEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim MyExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            MyExc.ErrorNumber = enuExceptionNumber.AU4x8119_PreTest_Error
            Trace.TraceError("Error : " & MyExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw MyExc
        Finally
            workBook = Nothing
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Every grading outcome, pass or fail, returns an Ok state and carries the verdict in
    ''' result.Score and result.Message. Only exceptions leave the method any other way.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim sheet As ExcelInterop.Worksheet = Nothing
        Dim countGreenCell = 0
        ' result is replaced before the try block, so the caller never sees a score from an
        ' earlier call.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            sheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets(1), ExcelInterop.Worksheet)

            ' Codes 65 to 67 become the characters A, B and C, so the loop checks cells A1, B1 and
            ' C1.
            For index = CInt(65) To CInt(67)
                ' Any of the three cells with no fill at all ends the test at once with score 0
                ' and the SRF message.
                If CInt(sheet.Range(Convert.ToChar(index) & "1").Interior.ColorIndex) = ExcelInterop.XlColorIndex.xlColorIndexNone Then
                    result.Score = CInt(0)
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' Counts filled cells whose palette index prints as "20". A cell filled with
                    ' any other index is not counted and does not end the loop.
                    If sheet.Range(Convert.ToChar(index) & "1").Interior.ColorIndex.ToString = "20" Then
                        countGreenCell += 1
                    End If
                End If
            Next
            ' All three cells must carry index 20. For example, A1=20, B1=20 and C1=6 give a count
            ' of 2, which leads to score 0 and message B.
            If countGreenCell <> 3 Then
                result.Score = CInt(0)
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' True means a fill that is not allowed was found in A2:C2 or D1, which leads to
            ' message C.
            If ModifyColor(sheet, {"A2:C2", "D1"}) = True Then
                result.Score = CInt(0)
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A1 must use exactly the font name Verdana. This failure shares message C with the
            ' colour check above.
            If sheet.Range("A1").Font.Name.ToString <> "Verdana" Then
                result.Score = CInt(0)
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when every check passed, giving the full score of 100.
            result.Score = CInt(100)
            result.Message = Resources.HtmlWellDone
        Catch myEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim TestException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            TestException.ErrorNumber = enuExceptionNumber.AU4x8119_Test_Error
            Trace.TraceError("Error : " & TestException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw TestException
        Finally
            sheet = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' When CommonTasks returns None, the folder files are still closed before returning.
            ' If that close fails, its state wins, otherwise None is returned. Other non-Ok states
            ' return directly, and on every early return the user parameters are not restored.
            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
            ' Reuses the PreTest edit-mode check, so no files are closed while Excel is still in
            ' edit mode.
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' The state returned by CloseWorkingFile is not checked. The steps that follow run
            ' whatever it returns.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If


            ' Restores the parameters saved in PreInit after the open workbooks are closed and
            ' before the final folder-wide close.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch myEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim TestCompleteException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            TestCompleteException.ErrorNumber = enuExceptionNumber.AU4x8119_TestComplete_Error
            Trace.TraceError("Error : " & TestCompleteException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw TestCompleteException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' Returns True at the first cell in the given ranges whose fill is not allowed, and False once
    ''' every cell passes. A2 must carry palette index "37", and every other cell must have no fill.
    ''' For example, if A2 is unfilled, its index prints as the xlColorIndexNone value, which is not
    ''' "37", so the result is True. If A2=37 and B2, C2 and D1 are unfilled, the result is False.
    ''' </summary>
    Private Function ModifyColor(ByVal sheet As ExcelInterop.Worksheet, ByVal refRange() As String) As Boolean
        Dim None As ExcelInterop.Range = Nothing
        Dim Err As ExcelInterop.Range = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ModifyColor")

        Try
            ' Each string is an A1-style reference. A multi-cell range such as A2:C2 is enumerated
            ' cell by cell in the inner loop.
            For Each Item In refRange
                None = sheet.Range(Item)
                For Each Err In None
                    ' With the row and column flags left at their defaults, Address returns an
                    ' absolute form, which is why the comparison uses "$A$2".
                    If Err.Address(, , ExcelInterop.XlReferenceStyle.xlA1) = "$A$2" Then
                        If Err.Interior.ColorIndex.ToString = "37" Then
                            ' Continue For applies to the inner loop, so the next cell of the same
                            ' range is checked next.
                            Continue For
                        Else
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyColor", ("True"))
                            Return True
                        End If
                    Else
                        If CInt(Err.Interior.ColorIndex) <> ExcelInterop.XlColorIndex.xlColorIndexNone Then
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyColor", ("True"))
                            Return True
                        End If
                    End If
                Next
            Next

        Catch myEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyColor")
            Throw
        Catch ex As Exception
            Dim MyExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'alignement des cellules" & Me.GetType.ToString(), ex)
            MyExc.ErrorNumber = enuExceptionNumber.AU4x8119_ModifyColor_Error
            Trace.TraceError("Error : " & MyExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyColor")
            Throw MyExc
        Finally
            ' Clears both range references on every exit path, including the early Return True.
            None = Nothing
            Err = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyColor", ("False"))
        Return False
    End Function
End Class
