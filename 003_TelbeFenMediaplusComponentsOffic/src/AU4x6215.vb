' Copies a source workbook into a working folder, opens it in Excel and scores the sheets the user
' leaves behind, moving through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete in that order. PreInit saves user parameters. Init copies and opens the file.
' InitComplete records each sheet's start cell and the original sheet names in workbookManager.
' Test compares the active workbook with those names and gives full score only when three sheets
' remain: the original first, third and fourth. TestComplete closes the files, restores the saved
' parameters and drops workbookManager, so the phases depend on each other's state.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports ExcelApi = Microsoft.Office.Interop.Excel
Friend Class AU4x6215
    Inherits AssignedUnitModel

#Region "Member"

    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit and handed back to RestoreUserParameters in
    ''' TestComplete; it stays Nothing when PreInit returns early on an invalid application.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance, filled in InitComplete, read by HasSheetName and IsSheetRenamed
    ''' during Test, and set to Nothing in TestComplete's Finally, so it cannot be reused after
    ''' TestComplete.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region
#Region "Properties"

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Backed by pioPaths. Indexed with Resources it yields the destination folder used for the
    ''' copy, FinalTasks and the closing of files in TestComplete.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Protected Functions"

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim result As Base.AssignedUnit.ReadyState
        Try
            result = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok validation result is returned as is, skipping CommonTasks,
            ' SaveUserParameters and the base PreInit.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            Dim processName As String = Me.Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            Call My.Component.PreInit.CommonTasks(processName, au101)

            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6215_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only after all the local steps have succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Holds an Excel Workbook despite its name; it is cleared in Finally so no reference
        ' outlives the call.
        Dim oAppliWord As ExcelApi.Workbook = Nothing
        Try


            Dim folderInfos As New FolderInfos()
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' The source and destination file names come from the resource keys File_SourceName_1
            ' and File_DestinationName_1, which PreTest uses again to locate the working file.
            Dim fileInfos As FileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            ' The copy must finish before Open, because the opened path is the destination copy
            ' built from File_DestinationName_1, not the source file.
            Base.Component.FileSystem.FileCopy(folderInfos)

            oAppliWord = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            oAppliWord.Activate()

            If (Not (oAppliWord Is Nothing)) Then
                ' Maximizes the active window, which is the workbook just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelApi.XlWindowState.xlMaximized
            End If

            ' Receives the same destination folder that the file was copied into.
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6215_Init_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae

        Finally
            oAppliWord = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim oAppliWord As ExcelApi.Workbook = Nothing
        Try
            oAppliWord = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Each pair maps a sheet index to a cell address: sheets 4, 3 and 2 are given A1 and
            ' sheet 1 is given C12, and ActiveCell applies them to the active workbook.
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "C12"))

            My.Component.InitComplete.ActiveCell(Me.Resources, oAppliWord, Me.workbookManager.ActiveCells)


            ' SheetsNames is appended in sheet order starting at 1, so list index 0 holds the
            ' first sheet's name. The Test helpers read indices 0 to 3, so the copied workbook
            ' must start with at least four sheets.
            Me.workbookManager.SheetsCount = oAppliWord.Sheets.Count
            For i As Integer = 1 To oAppliWord.Sheets.Count
                Me.workbookManager.SheetsNames.Add(DirectCast(oAppliWord.Sheets.Item(i), ExcelApi.Worksheet).Name)
            Next
            ' Saves the working copy after the cell positions are applied and the names are
            ' captured, so later phases start from the saved state.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6215_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        Finally
            oAppliWord = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oAppliWord As ExcelApi.Workbook = Nothing
        Try

            ' The checks run in a fixed order: common tasks, edit mode after activating the
            ' application, locating the working workbook, its hidden state and its active state.
            ' The first non-Ok result is returned with the trace closed, and the base PreTest is
            ' skipped.
            Dim p_tResult As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If p_tResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return p_tResult
            End If

            My.Component.ApplicationManager.Activate()
            p_tResult = My.Component.PreTest.IsInEditMode(Me.Resources)
            If p_tResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return p_tResult
            End If

            ' Looks up the working file by the same destination name that Init opened, together
            ' with the Paths object.
            p_tResult = My.Component.PreTest.GetWorkBook(Me.Resources, oAppliWord, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If p_tResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return p_tResult
            End If

            p_tResult = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If p_tResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return p_tResult
            End If

            ' Runs only after GetWorkBook has succeeded and receives the same oAppliWord variable.
            p_tResult = My.Component.PreTest.IsWorkBookActive(Me.Resources, oAppliWord)
            If p_tResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return p_tResult
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6215_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae

        Finally
            oAppliWord = Nothing


        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        ' The caller's Result is replaced on every call; score and message are set only by the
        ' branches below, so an exception leaves the new Result without them.
        result = New Interfaces.AssignedUnit.Result()
        ' Read before the Try, so a failure here propagates without the wrapping and the closing
        ' trace used below.
        Dim wbApp As ExcelApi.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' The branches are tested in order. Five sheets, or four with nothing removed, give C;
            ' two sheets give A. Only a count of exactly three reaches the name checks below.
            If (wbApp.Sheets.Count >= 4) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf (wbApp.Sheets.Count < 3) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf HasSheetName(wbApp) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf IsSheetRenamed(wbApp) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' This is the only full-score path. It does not return here but falls through
                ' Finally to the final Ok return; every other branch also reports Ok with score 0.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6215_Test_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            wbApp = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A non-Ok result from the common tasks ends TestComplete early, so the working file
            ' is not closed and the user parameters are not restored.
            Dim readyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Only a Failed state closes the files in the Jalralor folders before
                ' returning. Any other non-Ready state is returned unchanged.
                If (readyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    ' Runs only for the None state. When this close returns non-Ok, its result is
                    ' returned in place of readyState.
                    Dim test As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                    If (test.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return test
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Edit mode is checked again before any file is closed.
            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If (readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' The result of closing the working file is not examined; only CloseOtherFiles can
            ' stop the sequence here.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If
            ' Reached only when the edit-mode check and CloseOtherFiles succeed, so an early
            ' return leaves the parameters saved in PreInit unrestored.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' The final close uses the destination folder and the template folder; a non-Ok result
            ' is returned and the base TestComplete is skipped.
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If (readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6215_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        Finally
            ' Runs on every exit, including early returns, so InitComplete and Test must not be
            ' called on this instance afterwards.
            Me.workbookManager = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Each phase and helper has its own number, which is set on the wrapping
    ''' WindowsApplicationException, so a logged error identifies where it arose.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6215_PreInit_Error = 12360391
        AU4x6215_Init_Error = 12360392
        AU4x6215_InitComplete_Error = 12360393
        AU4x6215_PreTest_Error = 12360401
        AU4x6215_Test_Error = 12360402
        AU4x6215_TestComplete_Error = 12360403
        AU4x6215_HasSheetName_Error = 12360404
        AU4x6215_IsSheetRenamed_Error = 12360405
    End Enum

    ''' <summary>
    ''' Returns True as soon as any sheet's name matches, ignoring case, the name recorded at list
    ''' index 1, which is the original second sheet; otherwise returns False.
    ''' </summary>
    Private Function HasSheetName(workbook As ExcelApi.Workbook) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasSheetName")
        Dim worksheet As ExcelApi.Worksheet = Nothing
        Try
            For Each worksheet In workbook.Sheets
                ' Both names are lowercased, so a sheet renamed only in case still counts as the
                ' original.
                If worksheet.Name.ToLower = Me.workbookManager.SheetsNames(1).ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasSheetName", "True")
                    Return True
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasSheetName")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasSheetName de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6215_HasSheetName_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "HasSheetName")
            Throw wae
        Finally
            worksheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "HasSheetName", "False")

        Return False
    End Function

    ''' <summary>
    ''' Returns True for the first sheet whose name, ignoring case, matches none of the names
    ''' recorded at list indices 0, 2 and 3; otherwise returns False.
    ''' </summary>
    Private Function IsSheetRenamed(workbook As ExcelApi.Workbook) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsSheetRenamed")
        Dim worksheet As ExcelApi.Worksheet = Nothing
        Try
            For Each worksheet In workbook.Sheets
                ' A sheet counts as renamed only when its name differs from all three kept names.
                ' Since Excel sheet names are unique, three sheets that pass this check are
                ' exactly the original first, third and fourth.
                If worksheet.Name.ToLower <> Me.workbookManager.SheetsNames(0).ToLower And worksheet.Name.ToLower <> Me.workbookManager.SheetsNames(2).ToLower And worksheet.Name.ToLower <> Me.workbookManager.SheetsNames(3).ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetRenamed", "True")
                    Return True
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetRenamed")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsSheetRenamed de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6215_IsSheetRenamed_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetRenamed")
            Throw wae
        Finally
            worksheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetRenamed", "False")

        Return False
    End Function

#End Region
End Class
