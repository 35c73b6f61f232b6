' Grades the page setup of the first worksheet of an Excel workbook: it must use no separate
' first-page or odd/even headers, leave the left and right header and footer parts empty, and hold
' a single field code in the centre header and in the centre footer. The phases share state and
' rely on their order. PreInit saves user parameters, and Init copies the source file and opens
' the copy. InitComplete prepares the workbook and records its layout in workbookManager, which
' PreTest then checks the open workbook against. Test scores it, and TestComplete closes files and
' restores the saved parameters. Every phase rethrows WindowsApplicationException unchanged and
' wraps any other exception with that phase's number from enuExceptionNumber.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.WorkbookManager
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.UserParameters
Imports System.Text.RegularExpressions

#Region "Au4x8314"

Friend Class AU4x8314
    Inherits AssignedUnitModel

#Region "Private variables"
    ''' <summary>
    ''' One error number per phase, set on the wrapping exception, so a logged failure names both
    ''' this class and the phase that raised it.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8314_PreInit_Error = 64510044
        AU4x8314_Init_Error = 64510045
        AU4x8314_InitComplete_Error = 64510046
        AU4x8314_PreTest_Error = 64510047
        AU4x8314_Test_Error = 64510048
        AU4x8314_TestComplete_Error = 64510049
    End Enum
    ''' <summary>
    ''' Filled in PreInit and handed back in TestComplete; it stays Nothing if PreInit failed before
    ''' reaching the save.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Shared record of the prepared workbook. InitComplete fills it, PreTest compares the open
    ''' workbook against it, and Test reads the first sheet name from it.
    ''' </summary>
    Private workbookManager As New WorkbookManager
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Wraps the inherited pioPaths field, which every phase reads for source, working and template
    ''' locations.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Tests"

#Region "PreInit"

    Public Overrides Function PreInit() As ReadyState
        ' DebutTrace opens the trace for a phase. Every exit below, including early returns and
        ' throws, calls FinTrace first, so the entries stay paired.
        TraceHelp.DebutTrace([GetType].ToString, "PreInit")

        Try
            Dim preInitResult As ReadyState

            ' A result other than Ok is returned as is, before the common tasks or the parameter
            ' save run.
            preInitResult = My.Component.PreInit.IsValidApplication(Resources)

            If preInitResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreInit")
                Return preInitResult
            End If

            Dim appName As String = Resources.ApplicationProcessName

            Dim dummy As My.Component.PreInit.AU101 = Nothing

            ' Nothing is passed for the AU101 argument.
            My.Component.PreInit.CommonTasks(appName, dummy)

            ' Kept in a field so that TestComplete can pass it to RestoreUserParameters at the end
            ' of the run.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch pobjException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim pobjExept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + [GetType].ToString, ex)
            pobjExept.ErrorNumber = enuExceptionNumber.AU4x8314_PreInit_Error
            Trace.TraceError("Error : " + pobjExept.ToString)
            TraceHelp.FinTrace([GetType].ToString, "PreInit")
            Throw pobjExept
        End Try

        TraceHelp.FinTrace([GetType].ToString, "PreInit")

        ' The base result is returned only after this class's own checks have passed.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "Init")

        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Try

            ' The source folder comes from Paths.SourceFilePath and the destination from the
            ' indexed Paths. The one file pair added below is copied between them.
            Dim folderInfos As Client.Plugin.Base.Component.FolderInfos = _
                New Client.Plugin.Base.Component.FolderInfos() With _
                {.SourceFolder = Paths.SourceFilePath, _
                .DestinationFolder = Paths(Resources)}

            fileInfos = New Client.Plugin.Base.Component.FileInfos( _
               Resources.GetStringValue("File_SourceName_1"), _
               Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' Opens the copied file by its destination name, resolved through Paths.WorkingFile,
            ' rather than the source file.
            Dim workBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            workBook.Activate()
            If workBook IsNot Nothing Then
                ' Maximizes the active window, which shows the workbook just opened and activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths(Resources))

        Catch pobjException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "Init")
            Throw
        Catch ex As Exception
            Dim pobjExept As New Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " + [GetType].ToString, ex)
            pobjExept.ErrorNumber = enuExceptionNumber.AU4x8314_Init_Error
            Trace.TraceError("Error : " + pobjExept.ToString)
            TraceHelp.FinTrace([GetType].ToString, "Init")
            Throw pobjExept
        Finally
            ' The fileInfos reference is dropped on both the success path and the failure path.
            fileInfos = Nothing
        End Try

        TraceHelp.FinTrace([GetType].ToString, "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace([GetType].ToString, "InitComplete")
        Try

            ' Works on the active workbook, which after Init is the one just opened and activated.
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' The pair (1, "N22") goes to CreateComment here and is read again by IsCommentOK in
            ' PreTest, so both calls see the same list.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)

            ' The same pattern is used for the cell to make active, A1.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)

            Dim workSheet As Microsoft.Office.Interop.Excel.Worksheet = CType(workBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Columns A and B of the first sheet are set to repeat on every printed page before
            ' the workbook is saved.
            workSheet.PageSetup.PrintTitleColumns = "$A:$B"

            ' The count and names recorded here are the reference values for IsSheetNumberOK and
            ' IsSheetsNameOK. Sheets is 1-based, so the loop runs from 1 to Count and
            ' SheetsNames(0) ends up holding the first sheet's name.
            workbookManager.SheetsCount = workBook.Sheets.Count
            For i As Integer = 1 To workBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(workBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saving writes the comment, the active cell and the print titles into the working
            ' file.
            workBook.Save()

        Catch pobjException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim pobjExept As New Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " + [GetType].ToString, ex)
            pobjExept.ErrorNumber = enuExceptionNumber.AU4x8314_InitComplete_Error
            Trace.TraceError("Error : " + pobjExept.ToString)
            TraceHelp.FinTrace([GetType].ToString, "InitComplete")
            Throw pobjExept
        Finally
            workBook = Nothing
        End Try

        TraceHelp.FinTrace([GetType].ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As ReadyState
        Dim preTestResult As ReadyState

        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace([GetType].ToString, "PreTest")
        Try

            ' Each check returns on its first non-Ok result, so later checks run only when the
            ' earlier ones passed. Order matters: workBook is Nothing until it has been passed to
            ' GetWorkBook, and the checks after that call take it.
            preTestResult = My.Component.PreTest.CommonTasks(Resources)

            If preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return preTestResult
            End If

            ' Excel is brought to the front before the edit-mode check and the workbook checks.
            My.Component.ApplicationManager.Activate()

            preTestResult = My.Component.PreTest.IsInEditMode(Resources)
            If preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return preTestResult
            End If

            preTestResult = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return preTestResult
            End If

            preTestResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return preTestResult
            End If

            preTestResult = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return preTestResult
            End If

            ' The sheet and comment checks compare against the values recorded in InitComplete,
            ' not against the source file.
            preTestResult = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
            If preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return preTestResult
            End If

            preTestResult = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
            If preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return preTestResult
            End If

            preTestResult = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
            If preTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return preTestResult
            End If

        Catch pobjException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim pobjExept As New Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " + [GetType].ToString, ex)
            pobjExept.ErrorNumber = enuExceptionNumber.AU4x8314_PreTest_Error
            Trace.TraceError("Error : " + pobjExept.ToString)
            TraceHelp.FinTrace([GetType].ToString, "PreTest")
            Throw pobjExept
        Finally
            workBook = Nothing
        End Try

        TraceHelp.FinTrace([GetType].ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim workSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Dim leftHeaderCode As String = Nothing
        Dim centerFooterCode As String = Nothing

        ' result is replaced on entry, so any Result the caller passed in is discarded.
        result = New Result()

        ' Grades whichever workbook is active when Test is called.
        workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace([GetType].ToString, "Test")

        Try

            ' Only the first sheet's page setup is graded.
            workSheet = CType(workBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' A different-first-page or odd/even header setting fails the test before any header
            ' text is read.
            If workSheet.PageSetup.DifferentFirstPageHeaderFooter _
                OrElse workSheet.PageSetup.OddAndEvenPagesHeaderFooter Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The left and right headers must both be empty; only the centre part may hold
            ' content.
            If Not workSheet.PageSetup.LeftHeader = String.Empty _
                OrElse Not workSheet.PageSetup.RightHeader = String.Empty Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' leftHeaderCode holds the centre header, whatever its name suggests.
            leftHeaderCode = workSheet.PageSetup.CenterHeader

            If leftHeaderCode = String.Empty Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Matches only an ampersand followed by one uppercase letter, such as "&A" or "&P".
            ' "&a", "&A text" or a plain name fail it.
            Dim aValue As String = "^&[A-Z]$"

            ' When the pattern fails, a centre header equal to the first sheet's name ignoring
            ' case (for example "Sheet1" against "sheet1") gives response D. Any other text gives
            ' E.
            If Not Regex.Match(leftHeaderCode, aValue).Success Then
                If leftHeaderCode.ToLower = workbookManager.SheetsNames(0).ToLower Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_E")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' A well-formed code still gives E unless it equals the one GetHeaderFooterCode picks:
            ' "&A", or "&B" in the German case.
            If Not leftHeaderCode = GetHeaderFooterCode("&A", "&B") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The footer is checked like the header: its left and right parts must be empty first.
            If Not workSheet.PageSetup.LeftFooter = String.Empty _
                OrElse Not workSheet.PageSetup.RightFooter = String.Empty Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            centerFooterCode = workSheet.PageSetup.CenterFooter

            ' An empty centre footer gives G.
            If centerFooterCode = String.Empty Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A footer that fails the pattern gives I, while a well-formed but different code
            ' gives H below. For example, "&N" passes the pattern, then fails the comparison with
            ' "&P".
            If Not Regex.Match(centerFooterCode, aValue).Success Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If Not centerFooterCode = GetHeaderFooterCode("&P", "&S") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_H")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check passed; all other graded outcomes score 0.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch pobjException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "Test")
            Throw
        Catch ex As Exception
            Dim pobjExept As New Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du test de la classe : " + [GetType].ToString, ex)
            pobjExept.ErrorNumber = enuExceptionNumber.AU4x8314_Test_Error
            Trace.TraceError("Error : " + pobjExept.ToString)
            TraceHelp.FinTrace([GetType].ToString, "Test")
            Throw pobjExept
        Finally
            workBook = Nothing
            workSheet = Nothing
        End Try

        ' Every graded outcome, score 0 included, returns Ok. Only an exception marks the phase as
        ' failed.
        TraceHelp.FinTrace([GetType].ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As ReadyState
        Dim result As ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "TestComplete")
        Try
            ' When CommonTasks returns None, files in the working and template folders are closed
            ' before returning. If that close fails, its result is returned instead of the None
            ' result.
            result = My.Component.TestComplete.CommonTasks(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim result2 As ReadyState
                    result2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If result2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                        Return result2
                    End If
                End If
                TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                Return result
            End If

            ' The edit-mode check runs before any file is closed.
            result = My.Component.PreTest.IsInEditMode(Resources)

            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                Return result
            End If

            ' Closes the working file with the arguments 1 and True, then any other open files.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            result = My.Component.TestComplete.CloseOtherFiles(Resources)

            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                Return result
            End If

            ' Parameters are restored only after the files are closed, and only when every earlier
            ' step returned Ok.
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                Return result
            End If

        Catch pobjException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim pobjExept As New Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du testcomplete de la classe : " + [GetType].ToString, ex)
            pobjExept.ErrorNumber = enuExceptionNumber.AU4x8314_TestComplete_Error
            Trace.TraceError("Error : " + pobjExept.ToString)
            TraceHelp.FinTrace([GetType].ToString, "TestComplete")
            Throw pobjExept
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace([GetType].ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

#Region "Private service"
    ''' <summary>
    ''' Returns variantCode only when the runtime major version is 2, which is the CLR used by .NET
    ''' 2.0 to 3.5, and the application culture string is "de-DE". Every other case returns
    ''' defaultCode. Test calls it with ("&amp;A", "&amp;B") and ("&amp;P", "&amp;S"). The ByRef
    ''' parameters are only read, never assigned.
    ''' </summary>
    Private Function GetHeaderFooterCode(ByRef defaultCode As String, ByRef variantCode As String) As String

        If System.Environment.Version.Major = 2 Then
            If My.Component.ApplicationManager.CurrentCulture.ToString = "de-DE" Then
                Return variantCode
            End If

            Return defaultCode
        End If

        Return defaultCode 'For fw 4 and more, there is no variant
    End Function

#End Region

End Class

#End Region
