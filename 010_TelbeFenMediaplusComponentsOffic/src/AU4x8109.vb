' Runs one graded Excel exercise through the plug-in lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, which must be called in that order because later phases read
' state stored by earlier ones. PreInit saves the user's parameters into savedUserParameters, and
' TestComplete hands them back. Init copies the source workbook into the destination folder and
' opens it. InitComplete records comment cells, active cells, sheet count, sheet names and the
' text of A13 on sheet 1 into wbManager, and PreTest and Test then check the open workbook against
' that snapshot. Test scores only cell A13 of sheet 1, and TestComplete closes the files and
' restores the saved parameters.
Option Explicit On
Option Strict On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports WksPiugin = TelbeFen.Mediaplus.Components.Office.V2016.Excel
Imports WIApplicationResource = TelbeFen.Mediaplus.Client.Plugin.Base.Component.ApplicationResource
Imports System.Windows.Automation
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Friend Class AU4x8109
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers put on the WindowsApplicationException built by each phase's catch-all
    ''' handler, one number per phase, so a logged error shows which phase failed. A
    ''' WindowsApplicationException raised inside a phase is rethrown unchanged and keeps its own
    ''' number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8109_PreInit_Error = 64509688
        AU4x8109_Init_Error = 64509689
        AU4x8109_InitComplete_Error = 64509690
        AU4x8109_PreTest_Error = 64509691
        AU4x8109_Test_Error = 64509692
        AU4x8109_TestComplete_Error = 64509693
    End Enum

    ''' <summary>
    ''' Snapshot of the workbook taken in InitComplete. PreTest and Test read it, so a new instance
    ''' that has not gone through InitComplete has empty lists and a zero sheet count.
    ''' </summary>
    Private wbManager As WorkbookManager
    ''' <summary>
    ''' Set only when PreInit gets past its validity check. It is passed to RestoreUserParameters in
    ''' TestComplete, and it is still Nothing there if PreInit returned early.
    ''' </summary>
    Private savedUserParameters As Tools.UserParameters

    Public Sub New()
        MyBase.New()
        wbManager = New WorkbookManager
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Casts the base pioPaths to the Excel Component.Paths type, so pioPaths must hold that type
    ''' or the cast throws an InvalidCastException.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            ' If the application check is not Ok, its state is returned as is, with no common
            ' tasks, no saved parameters and no base PreInit call.
            Dim udtReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return udtReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)
            savedUserParameters = My.Component.PreInit.SaveUserParameters
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim re As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), ex)
            re.ErrorNumber = CInt(enuExceptionNumber.AU4x8109_PreInit_Error)
            Trace.TraceError(String.Concat("Error : ", re.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw re
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' The base PreInit is reached only after both the check and the parameter save have
        ' succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim oriFI As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' The copy takes File_SourceName_1 from Paths.SourceFilePath to the folder given by
            ' Paths indexed with Resources and writes it under File_DestinationName_1. That folder
            ' is also passed to FinalTasks and to CloseAllFilesInJalralorFolders.
            Dim oriInit As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oriInit.SourceFolder = Me.Paths.SourceFilePath
            oriInit.DestinationFolder = Me.Paths(Me.Resources)

            oriFI = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            oriInit.FileInfosList.Add(oriFI)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oriInit)

            ' Opens the copy, not the source, through WorkingFile with the destination name, the
            ' same path PreTest later passes to GetWorkBook.
            Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = _
                    My.Component.ApplicationManager.Application.Workbooks.Open _
                    (
                    Filename:=Me.Paths.WorkingFile(Me.Resources, _
                    Me.Resources.GetStringValue("File_DestinationName_1")) _
                    )

            objWorkbook.Activate()
            If (Not objWorkbook Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = _
                    Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim re As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)
            re.ErrorNumber = CInt(enuExceptionNumber.AU4x8109_Init_Error)
            Trace.TraceError(String.Concat("Error : ", re.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw re
        Finally
            ' Only the local reference is cleared. The FileInfos object still sits in
            ' oriInit.FileInfosList until oriInit goes out of scope.
            oriFI = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Try
            ' Reads the workbook that is active at this point, which is taken to be the file
            ' opened in Init. Everything recorded below comes from it.
            activeWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Add the comment keys (Number of sheet, Cell reference) to wbManager.CommentCells
            Dim mlstActiveCells As List(Of KeyValuePair(Of Integer, String)) = wbManager.CommentCells

            ' Cell D11 on sheet 1 and D11 on sheet 2 go into wbManager.CommentCells. PreTest
            ' passes the same list to IsCommentOK.
            mlstActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            mlstActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(Resources, activeWorkbook, wbManager.CommentCells)

            'Add the active cell keys (Number of sheet, Cell reference) to wbManager.ActiveCells
            Dim mlstCommentCells As List(Of KeyValuePair(Of Integer, String)) = wbManager.ActiveCells

            ' Cell A1 on sheet 2 and A2 on sheet 1 go into wbManager.ActiveCells, the list passed
            ' to the ActiveCell call.
            mlstCommentCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            mlstCommentCells.Add(New KeyValuePair(Of Integer, String)(1, "A2"))
            My.Component.InitComplete.ActiveCell(Resources, activeWorkbook, wbManager.ActiveCells)

            'Get the number of sheets and add them and their names to wbManager members
            wbManager.SheetsCount = activeWorkbook.Sheets.Count
            ' Sheet names are stored in index order starting at 1, the list later passed to
            ' IsSheetsNameOK. Every sheet is cast to Worksheet, so a workbook with any other kind
            ' of sheet throws here and ends up as InitComplete_Error.
            For i As Integer = 1 To activeWorkbook.Sheets.Count
                wbManager.SheetsNames.Add(CType(activeWorkbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            worksheet = CType(activeWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Stores the displayed text of A13 (Range.Text, not Range.Value) as the first
            ' CellsReferenceText entry. Test reads entry 0 as its reference, so nothing may be
            ' added to this list before it.
            wbManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("A13", worksheet.Range("A13").Text.ToString()))

            ' Saves the active workbook once the comment, active-cell and snapshot steps above
            ' have run.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim re As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)
            re.ErrorNumber = CInt(enuExceptionNumber.AU4x8109_InitComplete_Error)
            Trace.TraceError(String.Concat("Error : ", re.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw re

        Finally
            activeWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            Dim udtReadyState As ReadyState

            ' Each check below returns the first non-Ok state immediately and skips the rest,
            ' including the base PreTest.
            udtReadyState = My.Component.PreTest.CommonTasks(Resources)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return udtReadyState
            End If

            My.Component.ApplicationManager.Activate()

            udtReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return udtReadyState
            End If

            ' The local workbook is Nothing until it is passed to GetWorkBook. The later checks
            ' use it directly, and IsSheetActive dereferences workbook.Sheets(1), so they depend
            ' on that call having filled it in.
            udtReadyState = My.Component.PreTest.GetWorkBook( _
                Me.Resources, _
                workbook, _
                Me.Paths.WorkingFile(Me.Resources, _
                Me.Resources.GetStringValue("File_DestinationName_1")), _
                Paths)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return udtReadyState
            End If

            udtReadyState = My.Component.PreTest.IsWorkBookHide _
                            (Me.Resources, _
                            Me.Resources.GetStringValue("File_DestinationName_1") _
                            )
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return udtReadyState
            End If
            ''Is workBook Show and Active
            udtReadyState = My.Component.PreTest.IsWorkBookActive( _
                                    Me.Resources, _
                                    workbook _
                                    )
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return udtReadyState
            End If

            'Check the number of sheets in the active workbook 
            udtReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, wbManager.SheetsCount)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return udtReadyState
            End If

            'Check the names of the sheets in the active workbook
            udtReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, wbManager.SheetsNames)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return udtReadyState
            End If

            udtReadyState = My.Component.PreTest.IsSheetActive(Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return udtReadyState
            End If

            ' Uses the same CommentCells list that InitComplete filled, which holds D11 on sheets
            ' 1 and 2.
            udtReadyState = My.Component.PreTest.IsCommentOK(Resources, workbook, wbManager.CommentCells)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return udtReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim re As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), ex)
            re.ErrorNumber = CInt(enuExceptionNumber.AU4x8109_PreTest_Error)
            Trace.TraceError(String.Concat("Error : ", re.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw re

        Finally
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The result has three outcomes, each scoring 0 with its own message key: A13 holds an Excel
    ''' error value, A13 is empty, or A13 does not match the expected text. Otherwise the score is
    ''' 100. Every outcome that does not throw returns an Ok ReadyState, and the base Test is not
    ''' called.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim zCommon As New Tools.Common

        ' result is replaced before the Try block, so the caller gets a fresh Result object even
        ' when an exception is thrown later.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            range = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("A13")
            ' The error-value check has to come first, because an error cell still has a
            ' non-Nothing Value and would otherwise fall through to the text comparison.
            If zCommon.IsXLCVErr(range) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If (range.Value() Is Nothing) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The expected text is the A13 text recorded in InitComplete, lowercased, with every
            ' "12" replaced by "10". A single trailing space on the typed value is also accepted.
            ' For example, a recorded "Q12 of 2012" expects "q10 of 2010" or "q10 of 2010 ". Both
            ' comparisons use lowercase, so letter case is ignored. If CellsReferenceText is
            ' empty, index 0 throws and the exception is wrapped as Test_Error.
            If range.Value().ToString.ToLower() <> wbManager.CellsReferenceText(0).Value.ToLower().Replace("12", "10") _
            And range.Value().ToString.ToLower() <> String.Concat(wbManager.CellsReferenceText(0).Value.ToLower().Replace("12", "10"), " ") Then
                result.Score = 0
                ' The #1 placeholder in the message is filled with the value the user actually
                ' entered.
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF").Replace("#1", range.Value().ToString)
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when none of the three checks returned, meaning A13 matched the
            ' expected text.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            Dim re As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType().ToString()), ex)
            re.ErrorNumber = CInt(enuExceptionNumber.AU4x8109_Test_Error)
            Trace.TraceError(String.Concat("Error : ", re.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw re

        Finally
            range = Nothing
            zCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            ' A None state from CommonTasks triggers one extra cleanup pass over the folders
            ' before returning. A non-Ok state from that cleanup is returned in place of None. Any
            ' other non-Ok state is returned as is, without cleanup.
            Dim udtReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If udtReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim udtReadyState0 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), _
                                                            Paths.TemplateFolder(Me.Resources), _
                                                            Me.Resources)
                    If udtReadyState0.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return udtReadyState0
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return udtReadyState
            End If

            udtReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return udtReadyState
            End If

            ' The state returned here is ignored, so a failure to close the working file does not
            ' stop the later steps.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            udtReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return udtReadyState
            End If

            ' Runs only after the edit-mode check and CloseOtherFiles have both returned Ok. If
            ' either returns early, the saved parameters are not restored.
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            ' Closes files in the destination folder and the template folder last, after
            ' parameters are restored. A non-Ok result is returned and skips the base
            ' TestComplete.
            udtReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), _
                                                            Paths.TemplateFolder(Me.Resources), _
                                                            Me.Resources)

            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return udtReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim re As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), ex)
            re.ErrorNumber = CInt(enuExceptionNumber.AU4x8109_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", re.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw re

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
