' Grades an Excel exercise on pivot-table layout through the AssignedUnitModel phases, and relies
' on them being called in the order PreInit, Init, InitComplete, PreTest, Test, TestComplete.
' PreInit saves user parameters that TestComplete restores at the end. Init copies the exercise
' file into the working folder and opens it, and InitComplete marks cells, records the sheet count
' and names in workbookManager, then saves. PreTest compares the open workbook against that
' recorded state before Test scores the row layout of the first pivot table on the second sheet.
' Each phase wraps unexpected errors in a WindowsApplicationException that carries that phase's
' number from enuExceptionNumber.
#Region "Imports"

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Excel
Imports PreInitComponent = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component.PreInit
Imports ApplicationManagerComponent = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component.ApplicationManager
Imports InitComponent = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component.Init
Imports InitCompleteComponent = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component.InitComplete
Imports PreTestComponent = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component.PreTest
Imports TestCompleteComponent = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component.TestComplete

#End Region

Friend Class AU4x8614
    Inherits AssignedUnitModel

#Region "Properties"

    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Declaration de Classe"

#End Region

    ''' <summary>
    ''' Shadows the base Paths with a typed view over the inherited pioPaths field. Setting it
    ''' replaces the object that field holds. Reading it raises InvalidCastException if pioPaths
    ''' holds something that is not a Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "PreInit"

    ''' <summary>
    ''' Filled by PreInit and handed to TestComplete.RestoreUserParameters near the end of the run.
    ''' It stays Nothing when PreInit returns before the save.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreInit))
        Dim activityName As String
        Try
            ' A non-Ok state from the application check is returned as is, without calling the
            ' base PreInit or saving user parameters. The caller therefore sees why the unit is
            ' not ready rather than an exception.
            Dim lreadyState As ReadyState = PreInitComponent.IsValidApplication(Resources)

            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return lreadyState
            End If

            activityName = Resources.ApplicationProcessName
            Dim au101 As PreInitComponent.AU101 = Nothing
            PreInitComponent.CommonTasks(activityName, au101)

            userParameters = PreInitComponent.SaveUserParameters()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8614_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
        Return MyBase.PreInit
    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Init))
        Dim lFileInfos1 As Plugin.Base.Component.FileInfos
        Try
            ' The copy must run before Workbooks.Open, which opens the file by its destination
            ' name under the working path. The source folder comes from Paths.SourceFilePath and
            ' the destination folder from Paths(Resources).
            Dim lFoldersInfos As New Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}

            lFileInfos1 = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                                              Resources.GetStringValue("File_DestinationName_1"))
            lFoldersInfos.FileInfosList.Add(lFileInfos1)

            Plugin.Base.Component.FileSystem.FileCopy(lFoldersInfos)

            ' Opens the copy, not the source, so the user's edits land in the working file that
            ' PreTest later looks up under the same destination name.
            Dim wb As Workbook = ApplicationManagerComponent.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            CType(wb, _Workbook).Activate()
            If wb IsNot Nothing Then ApplicationManagerComponent.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            InitComponent.FinalTasks(Paths(Resources))
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8614_Init_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw wae
        Finally
            ' Only drops the local reference; the FileInfos object is still listed in
            ' lFoldersInfos.
            lFileInfos1 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
        Return MyBase.Init
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Carries the state InitComplete records (comment cells, cells to activate, sheet count and
    ''' names) to the checks in PreTest.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager()

    Public Overrides Function InitComplete() As ReadyState
        Dim wb As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(InitComplete))
        Try
            wb = ApplicationManagerComponent.Application.ActiveWorkbook

            ' Each pair links an index to a cell address: 1 to K79 and 2 to K13 for comments, then
            ' 1 to A29 and 2 to A12 for active cells. CreateComment and ActiveCell are given the
            ' lists through workbookManager, and IsCommentOK reads the comment list again in
            ' PreTest.
            Dim list As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
            list.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
            list.Add(New KeyValuePair(Of Integer, String)(2, "K13"))
            InitCompleteComponent.CreateComment(Resources, wb, workbookManager.CommentCells)

            Dim list2 As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
            list2.Add(New KeyValuePair(Of Integer, String)(1, "A29"))
            list2.Add(New KeyValuePair(Of Integer, String)(2, "A12"))
            InitCompleteComponent.ActiveCell(Resources, wb, workbookManager.ActiveCells)

            ' Sheets are indexed from 1 in the Excel object model, so a workbook with 3 sheets
            ' records the names at indexes 1, 2 and 3. The cast to Worksheet raises
            ' InvalidCastException for a chart sheet, which surfaces as
            ' AU4x8614_InitComplete_Error.
            workbookManager.SheetsCount = wb.Sheets.Count
            For i As Integer = 1 To wb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(wb.Sheets(i), Worksheet).Name)
            Next
            ' Saves so that the comments and active cells set above are stored in the working file
            ' on disk.
            ApplicationManagerComponent.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8614_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw wae
        Finally
            wb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Pretest"

    Public Overrides Function PreTest() As ReadyState
        Dim lreadyState As ReadyState
        Dim wb As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreTest))
        Try
            ' Each check below returns its non-Ok state at once, so the first failing condition
            ' decides the result and later checks never run. The order matters: the sheet checks
            ' read wb, which starts as Nothing and is first passed to GetWorkBook.
            lreadyState = PreTestComponent.CommonTasks(Resources)

            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return lreadyState
            End If

            ApplicationManagerComponent.Activate()
            lreadyState = PreTestComponent.IsInEditMode(Resources)

            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return lreadyState
            End If

            lreadyState = PreTestComponent.GetWorkBook(Resources, wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return lreadyState
            End If

            lreadyState = PreTestComponent.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return lreadyState
            End If

            lreadyState = PreTestComponent.IsWorkBookActive(Resources, wb)
            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return lreadyState
            End If

            ' Compares the open workbook with the sheet count and sheet names that InitComplete
            ' recorded in workbookManager.
            lreadyState = PreTestComponent.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return lreadyState
            End If

            lreadyState = PreTestComponent.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return lreadyState
            End If

            lreadyState = PreTestComponent.IsCommentOK(Resources, wb, workbookManager.CommentCells)
            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return lreadyState
            End If

            ' Runs on the same second sheet whose first pivot table Test reads through
            ' PivotTables().Item(1).
            lreadyState = PreTestComponent.IsPivotTableNumberOK(Resources, CType(wb.Sheets(2), Worksheet))
            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return lreadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8614_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw wae
        Finally
            wb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        Dim pivotTable As PivotTable = Nothing
        ' result gets a fresh object before the pivot table is read, so the caller never keeps a
        ' score or message from an earlier call.
        result = New Interfaces.AssignedUnit.Result()
        ' Looks the pivot table up again on the active workbook's second sheet rather than keeping
        ' a reference from an earlier phase.
        pivotTable = CType((CType(CType(ApplicationManagerComponent.Application.ActiveWorkbook, _Workbook).Sheets(2), _Worksheet)).PivotTables(), PivotTables).Item(1)
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Test))
        Try
            ' Scores on the default row layout. Compact gives 0 with Html_Response_SRF, tabular
            ' gives 100 with HtmlWellDone, and any other layout, such as outline, gives 0 with
            ' Html_Response_B. Every case ends in an Ok state, so the score carries the verdict
            ' rather than the ready state.
            Select Case pivotTable.LayoutRowDefault
                Case XlLayoutRowType.xlCompactRow
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")

                    TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_SRF")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                ' Unlike the other cases, this one does not return here. It falls out of the
                ' Select, through Finally, to the closing trace tagged Ok.
                Case XlLayoutRowType.xlTabularRow
                    result.Score = 100
                    result.Message = Resources.HtmlWellDone
                Case Else
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Select

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString()), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8614_Test_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw wae
        Finally
            pivotTable = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(TestComplete))
        Try
            Dim lreadyState As ReadyState
            ' On a non-Ok state the folders are emptied only when the state is None. If that
            ' cleanup itself fails, its state is returned in place of the original one.
            lreadyState = TestCompleteComponent.CommonTasks(Resources)

            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If lreadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim lcloseReadyState As ReadyState = TestCompleteComponent.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If lcloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                        Return lcloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return lreadyState
            End If

            ' The edit-mode check runs again and, as in PreTest, ends the phase early on a non-Ok
            ' state, before any file is closed or the user parameters are restored.
            lreadyState = PreTestComponent.IsInEditMode(Resources)

            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return lreadyState
            End If

            ' The working file and the other files are closed before the parameters saved in
            ' PreInit are restored. The folder-wide close runs last, and its non-Ok state still
            ' skips the base TestComplete.
            TestCompleteComponent.CloseWorkingFile(Resources, 1, True)

            lreadyState = TestCompleteComponent.CloseOtherFiles(Resources)

            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return lreadyState
            End If

            TestCompleteComponent.RestoreUserParameters(userParameters)

            lreadyState = TestCompleteComponent.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If lreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return lreadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8614_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw wae
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
        Return MyBase.TestComplete
    End Function

#End Region

    ''' <summary>
    ''' Each phase has its own number, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8614_PreInit_Error = 64510562
        AU4x8614_Init_Error = 64510563
        AU4x8614_InitComplete_Error = 64510565
        AU4x8614_PreTest_Error = 64510567
        AU4x8614_Test_Error = 64510568
        AU4x8614_TestComplete_Error = 64510570
    End Enum

End Class
