' Drives one Excel exercise through the assigned-unit lifecycle, with each phase storing state
' that a later phase reads, so the phases must run in order on one instance. PreInit checks the
' host application and saves user preferences. Init copies a template workbook into the working
' folder and opens it. InitComplete records a baseline (a comment cell, the active cell, sheet
' count and names, and the displayed text of A4:F20 on the first sheet) in workbookManager and
' saves the file. PreTest compares the workbook against that baseline before grading, Test scores
' H5:J5 and H6:I11 into a Result, and TestComplete closes files and restores preferences.
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports XL = Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions

''' <summary>
''' Every phase except Test stops early with any non-Ok ReadyState, skipping the base method, and
''' ends in the matching MyBase call only when all its checks pass.
''' </summary>
Friend Class AU4x8609
    Inherits AssignedUnitModel

#Region " Class constructors "

    Public Sub New()
        Me.workbookManager = New WorkbookManager()
    End Sub

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Members without an initializer take the previous value plus one, so Init is 64510505,
    ''' InitComplete 64510506 and TestComplete 64510511.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8609_PreInit_Error = 64510504
        AU4x8609_Init_Error
        AU4x8609_InitComplete_Error
        AU4x8609_PreTest_Error = 64510508
        AU4x8609_Test_Error = 64510510
        AU4x8609_TestComplete_Error
        AU4x8609_IsEmpty_Error = 64510513
    End Enum

#End Region

#Region " Class Fields "
    '
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created only in the constructor, filled by InitComplete, read by PreTest and set to Nothing
    ''' by TestComplete, so an instance serves a single run; calling PreTest or InitComplete after
    ''' TestComplete would dereference Nothing.
    ''' </summary>
    Private workbookManager As WorkbookManager
    '
#End Region

#Region " Methods inherited from AssignedUnit "
    '
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    '
    Protected Shadows Property Paths() As Paths
        Get
            ' Casts the base field pioPaths each time, so storing an object that is not a Paths
            ' makes this getter throw InvalidCastException; being Shadows, it is only seen through
            ' this class's type.
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property
    '
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Every method here uses the same pattern: a WindowsApplicationException is rethrown with
        ' a plain Throw, keeping its stack, while any other exception is wrapped with the class
        ' name and the phase's error number.
        Try
            '
            ' Validate CLIENT application
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A rejected application returns its state as is, so the saved user preferences are
            ' never captured and MyBase.PreInit is not reached.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If
            '
            Dim ApplicationProcessName As String = Me.Resources.ApplicationProcessName
            '
            ' Common tasks
            Dim objAU101 As My.Component.PreInit.AU101 = Nothing
            ' objAU101 is passed as Nothing and its content is not read afterwards in this method.
            My.Component.PreInit.CommonTasks(ApplicationProcessName, objAU101)
            '
            ' Save user preferences
            Me.userParameters = My.Component.PreInit.SaveUserParameters()
            '
        Catch wae As WindowsApplicationException
            ' Already posted
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8609_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when validation returned Ok and no exception occurred.
        Return MyBase.PreInit()
        '
    End Function
    '
    Public Overrides Function Init() As AssignedUnit.ReadyState
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        '
        Dim fi As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            '
            Dim objFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Indexing Paths with Resources gives the working folder, the same value later passed
            ' to FinalTasks and to TestComplete's cleanup.
            With objFolderInfos
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths(Me.Resources)
            End With
            '
            fi = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                    Me.Resources.GetStringValue("File_DestinationName_1"))
            '
            objFolderInfos.FileInfosList.Add(fi)
            ' The copy must finish before Open, because the opened path is built from the same
            ' File_DestinationName_1 that names the copied file.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)
            '
            Dim wbk As XL.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open( _
Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            wbk.Activate()
            If wbk IsNot Nothing Then
                ' Maximizes the active window, which Activate has just made the opened workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If
            '
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))
            '
        Catch wae As WindowsApplicationException
            ' Already posted
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8609_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Runs on success and failure alike, so fi is dropped even when the copy or the open
            ' throws.
            fi = Nothing
        End Try
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
        '
    End Function
    '
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        '
        Dim wbk As XL.Workbook = Nothing
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        '
        Try
            wbk = My.Component.ApplicationManager.Application.ActiveWorkbook
            '
            ' Comment Cell
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
            ' The same CommentCells list is later given to IsCommentOK in PreTest, so both sides
            ' see the pair 1/K79.
            My.Component.InitComplete.CreateComment(Me.Resources, wbk, Me.workbookManager.CommentCells)
            '
            ' Activate cell
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            ' ActiveCells holds 1/A1, used by ActiveCell to place the selection before the
            ' baseline is saved.
            My.Component.InitComplete.ActiveCell(Me.Resources, wbk, Me.workbookManager.ActiveCells)
            '
            Me.workbookManager.SheetsCount = wbk.Sheets.Count
            ' Sheets is 1-based under COM, so the loop runs 1 to Count; the stored count and name
            ' list let PreTest detect added, removed or renamed sheets.
            For intSheetCount As Integer = 1 To wbk.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(wbk.Sheets.Item(intSheetCount), XL.Worksheet).Name)
            Next
            '
            Dim wksBudget As XL.Worksheet = wbk.Worksheets.Item(1)
            ' Builds 17 rows by 6 columns, 102 snapshot entries, covering A4:F20 of the first
            ' worksheet; HasModifiedCells in PreTest compares these entries as text.
            For intRowsLoop As Integer = 4 To 20
                For intColumnLoop As Integer = 1 To 6
                    ' Adding 64 maps column numbers 1 to 6 to the letters A to F, so column 3 and
                    ' row 7 give "C7".
                    Dim strCellReference As String = Convert.ToChar(intColumnLoop + 64) & intRowsLoop
                    ' Text is the displayed, formatted string, so a later change of number format
                    ' alone also counts as a modification.
                    Me.workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)(strCellReference, wksBudget.Range(strCellReference).Text.ToString))
                Next
            Next
            '
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            '
        Catch wae As WindowsApplicationException
            ' Already posted
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8609_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
        '
    End Function
    '
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        '
        Dim oState As AssignedUnit.ReadyState
        ' Starts as Nothing and is handed to GetWorkBook; the checks after that call read
        ' wbk.Sheets, so they rely on it being set there.
        Dim wbk As XL.Workbook = Nothing
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        '
        Try
            '
            ' Validate WKS application
            oState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns its own non-Ok state at once, so the first failure in this order
            ' is the one reported and later checks do not run.
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            '
            ' Set focus
            My.Component.ApplicationManager.Activate()
            '
            ' Is in EDIT mode
            oState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            '
            ' Work book can be found
            oState = My.Component.PreTest.GetWorkBook(Me.Resources, wbk, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' The expected file path is rebuilt from Paths and the destination name exactly as
            ' Init opened it.
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            '
            ' Work book name correct
            oState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            '
            ' Work book active
            oState = My.Component.PreTest.IsWorkBookActive(Me.Resources, wbk)
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            '
            ' Sheets Name 
            oState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wbk, Me.workbookManager.SheetsCount)
            ' Compares against SheetsCount captured in InitComplete, so PreTest is only meaningful
            ' after InitComplete has run.
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            ' Uses the SheetsNames list recorded in InitComplete, in the same 1-based sheet order.
            oState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wbk, Me.workbookManager.SheetsNames)
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            '
            ' Modifications made
            oState = My.Component.PreTest.HasModifiedCells(Me.Resources, CType(wbk.Sheets.Item(1), XL.Worksheet), Me.workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            ' Compares against the 102 A4:F20 entries from InitComplete using displayed text,
            ' matching how they were captured.
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            '
            ' Start editing authorized cells
            oState = My.Component.PreTest.IsValidCell(Me.Resources, CType(wbk.Sheets.Item(1), XL.Worksheet), New String() {"H5:I5", "H6:I11"})
            ' Edits are allowed only in H5:I5 and H6:I11, the exact cells that Test grades.
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            '
            ' Message on active cell
            oState = My.Component.PreTest.IsCommentOK(Me.Resources, wbk, Me.workbookManager.CommentCells)
            ' Checks the comment set on K79 during InitComplete, using the same CommentCells list.
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            '
        Catch wae As WindowsApplicationException
            ' Already posted
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8609_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            ' Drops the workbook reference whether the checks passed, returned early or threw.
            wbk = Nothing
        End Try
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
        '
    End Function
    '
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        '
        Dim wksBudget As XL.Worksheet = Nothing
        ' A fresh Result replaces the caller's value on every call; every branch below fills Score
        ' and Message before returning.
        result = New AssignedUnit.Result
        Dim rngCellSolde As XL.Range = Nothing, rngCellMoney As XL.Range = Nothing
        Dim rngCellCityText As XL.Range = Nothing
        Dim rngCellMoneyCode As XL.Range = Nothing
        Dim rngCellCityTextValue As XL.Range = Nothing
        Dim i As Integer

        ' Read before the Try block, so a failure here is not wrapped with the Test error number.
        wksBudget = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1)
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' H5 and I5 take the two names from B4 and F4, J5 must stay empty, and H6:I11 holds
            ' six rows of a name and a number.
            rngCellMoney = wksBudget.Range("H5")
            rngCellSolde = wksBudget.Range("J5")
            rngCellCityText = wksBudget.Range("I5")
            rngCellMoneyCode = wksBudget.Range("H6:I11")

            ' Six pairs, one per row of H6:I11 in order; the second comes from the Var_Marseille
            ' resource rather than a literal.
            Dim LstResult As New List(Of KeyValuePair(Of String, String))
            LstResult.Add(New KeyValuePair(Of String, String)("Cannes", "70"))
            LstResult.Add(New KeyValuePair(Of String, String)(Me.Resources.GetStringValue("Var_Marseille"), "67"))
            LstResult.Add(New KeyValuePair(Of String, String)("Preston", "55"))
            LstResult.Add(New KeyValuePair(Of String, String)("Liverpool", "68"))
            LstResult.Add(New KeyValuePair(Of String, String)("Maidstone", "72"))
            LstResult.Add(New KeyValuePair(Of String, String)("Canterbury", "73"))

            ' Checks run in order and the first failure decides the message: H5 blank, then I5
            ' blank, then a name mismatch, then J5 filled, then the table cells.
            If IsEmpty(rngCellMoney) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If IsEmpty(rngCellCityText) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Value of an empty B4 or F4 is Nothing, so ToString throws here and the general catch
            ' reports it as a Test error.
            Dim strValeurCelluleCity As String = wksBudget.Range("B4").Value.ToString.ToLower
            Dim strValeurCelluleCity2 As String = wksBudget.Range("F4").Value.ToString.ToLower
            ' Fails only when the joined lowercase text of H5 and I5 matches neither order of B4
            ' and F4; with B4 "Paris" and F4 "Lyon", H5 "lyon" and I5 "PARIS" give "lyonparis" and
            ' pass.
            If rngCellMoney.Value.ToString.ToLower & rngCellCityText.Value.ToString.ToLower <> strValeurCelluleCity & strValeurCelluleCity2 And rngCellMoney.Value.ToString.ToLower & rngCellCityText.Value.ToString.ToLower <> strValeurCelluleCity2 & strValeurCelluleCity Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any content in J5, even a single space, fails with Html_Response_B, because IsEmpty
            ' treats only Nothing or an empty string as empty.
            If Not IsEmpty(rngCellSolde) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Cells(k) on the 6-row, 2-column range walks across each row before moving down: k=1
            ' is H6, k=2 is I6, k=3 is H7.
            For k As Integer = 1 To 12
                rngCellCityTextValue = rngCellMoneyCode.Cells(k)
                ' A cell passes if its displayed text equals either the name or the number of the
                ' current row's pair, so H6 may hold "Cannes" or "70"; the comparison is
                ' case-sensitive and exact.
                If ((rngCellCityTextValue.Text.ToString <> LstResult.Item(i).Key) _
                   And (rngCellCityTextValue.Text.ToString <> LstResult.Item(i).Value)) Then

                    ' A blank cell gets Html_Response_E and a wrong non-blank one Html_Response_D;
                    ' both still return Ok, because the grade travels in result, not in the state.
                    If (rngCellCityTextValue.Text.ToString = String.Empty) Then

                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_E")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Else
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                    End If
                End If
                ' i starts at 0 and moves on after each even k, so both cells of a row use the
                ' same pair: k=3 and k=4 (H7, I7) use pair 1.
                If k Mod 2 = 0 Then
                    i += 1
                End If
            Next

            ' Reached only when all twelve cells passed, giving the full score.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch wae As WindowsApplicationException
            ' Already posted
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8609_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            ' Clears every Excel reference on each exit path, including the early returns inside
            ' the Try.
            wksBudget = Nothing
            rngCellMoney = Nothing
            rngCellCityText = Nothing
            rngCellSolde = Nothing
            rngCellMoneyCode = Nothing
            rngCellCityTextValue = Nothing
        End Try
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The Ok state means only that grading ran; the score itself is in result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        '
    End Function
    '
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        '
        Try
            '
            Dim oState As AssignedUnit.ReadyState
            ' A None state gets extra cleanup of files in the working and template folders before
            ' it is returned; any other non-Ok state returns directly.
            oState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' A failing cleanup returns its own state instead of the None state.
                    Dim oState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returns the original state, including None after a successful cleanup.
                Return oState
            End If
            '
            ' Is in EDIT mode
            oState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If
            '
            ' Close Working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            '
            ' Close other file
            oState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Runs after CloseWorkingFile, so only files other than the working copy remain to be
            ' handled here.
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If
            '
            ' Restore user preferences
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)
            '
            ' Close all files in Template Folder
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' The preferences are restored first, so an early return here still leaves them
            ' restored.
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If
            '
        Catch wae As WindowsApplicationException
            ' Already posted
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8609_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
        '
    End Function
    '
#End Region

#Region " Methods "

    ''' <summary>
    ''' Meant for single cells: a multi-cell range returns an array as Value, which is neither
    ''' Nothing nor an empty string.
    ''' </summary>
    Private Shadows Function IsEmpty(ByVal cell As XL.Range) As Boolean
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsEmpty")
        '
        Try
            ' A never-filled or cleared cell gives Nothing as Value.
            If cell.Value Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty", "True")
                Return True
            Else
                ' Only a value whose ToString is an empty string counts; " " or a numeric 0
                ' (giving "0") is not empty.
                If cell.Value.ToString = String.Empty Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty", "True")
                    Return True
                End If
            End If
            '
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsEmpty de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8609_IsEmpty_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty")
            Throw newEx
        End Try
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty", "False")
        ' Reached for every non-empty value, including whitespace and zero.
        Return False
        '
    End Function

#End Region

End Class
