' Runs one Excel exercise through the base class's life-cycle phases. It copies a source workbook
' into the working folder, opens it, prepares it and records reference data, checks that the
' user's Excel is in a usable state, grades the number formats on the first sheet, and then closes
' files and restores settings. InitComplete must run before PreTest and Test, because it fills
' workbookManager and formatByDefaultCells, which those phases compare against. PreInit saves
' userParameters, which TestComplete hands back. Each phase passes a WindowsApplicationException
' on unchanged and wraps any other exception in one that carries the phase's own enum number.
Imports System.Drawing
Imports ExcelInterop = Microsoft.Office.Interop.Excel

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports System.Globalization


''' <summary>
''' Every phase returns the first non-Ok ReadyState it meets and skips the base implementation, so
''' the base phase runs only after all local checks succeed.
''' </summary>
Friend Class AU4x6114
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Stored by PreInit and passed to RestoreUserParameters in TestComplete. It stays Nothing when
    ''' PreInit returns early at the application check.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created once in the constructor. InitComplete adds comment cells, active cells, the sheet
    ''' count and the sheet names, and PreTest validates the live workbook against them.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager
    ''' <summary>
    ''' Holds the number format text of an untouched cell, read in InitComplete. Both grading
    ''' helpers treat a match with it as "format not changed". Until InitComplete runs it is empty.
    ''' </summary>
    Private formatByDefaultCells As String

#Region "Custom Enumeration"

    ' Exception numbering
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value becomes the ErrorNumber of the wrapping exception raised by the method of the
        ''' same name, so a logged error shows which phase or helper failed.
        ''' </summary>
        AU4x6114_PreInit_Error = 12360370
        AU4x6114_Init_Error = 12360371
        AU4x6114_InitComplete_Error = 12360372
        AU4x6114_PreTest_Error = 12360373
        AU4x6114_Test_Error = 12360374
        AU4x6114_TestComplete_Error = 12360375
        AU4x6114_isNumberFormatCorrect_Error = 12360389
        AU4x6114_NumberFormatAdjacentCells_Error = 12360390
    End Enum

#End Region

#Region "Class Construtors"

    ''' <summary>
    ''' Only the manager and the baseline are set here. userParameters waits for PreInit.
    ''' </summary>
    Public Sub New()

        Me.workbookManager = New Tools.WorkbookManager
        Me.formatByDefaultCells = String.Empty

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Each read builds the value anew with the parameterless constructor, so every instance and
    ''' every call returns the same Guid.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Reinterprets the base field pioPaths as Component.Paths. The CType throws if the stored
    ''' object is of another type.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Overidden Procedures Life Cycle"

    ''' <summary>
    ''' Validates the application, runs the shared pre-initialisation tasks, then saves the user's
    ''' parameters for TestComplete to restore.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' -------------------------------------------------------------------'
            ' Private code -> leave these instructions in the beginning

            Dim udtPreInitReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Returning here skips SaveUserParameters as well as MyBase.PreInit.
            If Not udtPreInitReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return udtPreInitReadyState
            End If

            Dim strApplicationName As String = Me.Resources.ApplicationProcessName
            Dim udtAssignedUnit101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strApplicationName, udtAssignedUnit101)

            ' -------------------------------------------------------------------'
            ' Public code

            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch waEx As WindowsApplicationException
            ' A bare Throw keeps the original stack trace. Only foreign exceptions are wrapped, so
            ' an error is never wrapped twice across nested calls.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' The original exception becomes the inner exception, and the error is traced before
            ' the end-of-method trace and the rethrow.
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                         Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x6114_PreInit_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw jalralorEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy in Excel and maximises its
    ''' window.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim udtFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim udtFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim udtWorkbook As ExcelInterop.Workbook = Nothing

        Try

            ' -------------------------------------------------------------------'
            ' File Copy section
            ' -------------------------------------------------------------------'

            udtFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The destination name comes from resource key File_DestinationName_1. PreTest reuses
            ' that key to find the same working file, so the keys must stay in step.
            udtFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            udtFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            udtFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                     Me.Resources.GetStringValue("File_DestinationName_1"))
            udtFolderInfos.FileInfosList.Add(udtFileInfos)
            ' The copy must finish first, because the Open call below reads the file from the
            ' working folder, not from the source.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(udtFolderInfos)

            udtWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating first makes ActiveWindow, maximised below, the window of the workbook
            ' just opened.
            udtWorkbook.Activate()

            If Not udtWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Receives the same working folder the file was copied into.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

        Catch waEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                         Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x6114_Init_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw jalralorEx


        Finally
            ' This only drops the local references. The workbook stays open for the later phases,
            ' which find it again through ActiveWorkbook.
            udtWorkbook = Nothing
            udtFileInfos = Nothing
            udtFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Works on ActiveWorkbook, which is the copy Init opened and activated.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Dim udtWorksheet As ExcelInterop.Worksheet
        Dim udtWorkbook As ExcelInterop.Workbook

        Try

            udtWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '-------------------------------------------------------------------------'
            'Create comment cell 
            '-------------------------------------------------------------------------'

            With workbookManager.CommentCells
                ' Both entries use cell D11, one keyed 1 and one keyed 2. PreTest later checks the
                ' same collection through IsCommentOK.
                .Add(New KeyValuePair(Of Integer, String)(1, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            End With
            My.Component.InitComplete.CreateComment(Me.Resources, udtWorkbook, workbookManager.CommentCells)

            '-------------------------------------------------------------------------'
            'Active cell in each sheet
            '-------------------------------------------------------------------------'

            With Me.workbookManager.ActiveCells
                ' Key 2 gets A1 and key 1 gets E11. The values are A1-style addresses passed on to
                ' the ActiveCell helper.
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "E11"))
            End With
            My.Component.InitComplete.ActiveCell(Me.Resources, udtWorkbook, Me.workbookManager.ActiveCells)

            ' -------------------------------------------------------------------'
            ' Sheets's count control

            'Store into class all sheets name
            workbookManager.SheetsCount = udtWorkbook.Sheets.Count
            For i As Integer = 1 To udtWorkbook.Sheets.Count

                ' Sheets(i) is cast to Worksheet. A non-worksheet sheet, such as a chart sheet,
                ' makes the cast throw, and the exception is wrapped as InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(udtWorkbook.Sheets(i), ExcelInterop.Worksheet).Name)

            Next

            'Retrieval of cellule format
            udtWorksheet = udtWorkbook.Sheets(1)
            ' Z10000 is far outside the graded area. Its format is taken as the default format of
            ' this Excel, whatever text that is in the current language, so the baseline adapts to
            ' localised Excel.
            Me.formatByDefaultCells = udtWorksheet.Range("Z10000").NumberFormat.ToString

            ' Saves the prepared workbook, so the comments and active cells are part of the
            ' working file the user edits.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch waEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                         Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x6114_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw jalralorEx


        Finally
            udtWorkbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' Runs a fixed chain of checks. The first non-Ok state is returned at once, and MyBase.PreTest
    ''' runs only when every check passes. The order matters: each check assumes the earlier ones
    ''' succeeded.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim udtWorkbook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' -------------------------------------------------------------------'
            ' Yellow Wizard of validation 
            Dim udtState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

            ' -------------------------------------------------------------------'
            ' Activate application
            My.Component.ApplicationManager.Activate()

            ' -------------------------------------------------------------------'
            ' Is in edit mode control
            udtState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

            ' -------------------------------------------------------------------'
            ' Excel Workbook Connection
            udtState = My.Component.PreTest.GetWorkBook(Me.Resources, udtWorkbook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

            ' -------------------------------------------------------------------'
            ' Is Working document hide control
            udtState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

            ' -------------------------------------------------------------------'
            ' Is WorkBook Active Control
            udtState = My.Component.PreTest.IsWorkBookActive(Me.Resources, udtWorkbook)
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

            ' -------------------------------------------------------------------'
            ' Check number of sheet
            udtState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, udtWorkbook, workbookManager.SheetsCount)
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

            ' -------------------------------------------------------------------'
            ' Check name of sheets
            udtState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, udtWorkbook, workbookManager.SheetsNames)
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

            '-------------------------------------------------------------------'
            ' check if comment in cell is correct control

            udtState = My.Component.PreTest.IsSheetActive(Me.Resources, udtWorkbook.Sheets(1))
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

            udtState = My.Component.PreTest.IsCommentOK(Me.Resources, udtWorkbook, workbookManager.CommentCells)
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If


            ' -------------------------------------------------------------------'
            ' Test is not empty cell 

            udtState = My.Component.PreTest.IsEmptyCell(Me.Resources, udtWorkbook.ActiveSheet, New String() {"B5:B11", "C5:D10"})
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

            udtState = My.Component.PreTest.IsValidCell(Me.Resources, udtWorkbook.Sheets(1), New String() {"B5:B11", "C5:D10"})
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

            ' -------------------------------------------------------------------'
            ' Sheet1 Cell Value Must Be Double
            '-------------------------------------------------------------------'
            udtState = My.Component.PreTest.TypeCellsOk(Me.Resources, udtWorkbook.ActiveSheet, New String() {"B5:B11", "C5:D10"}, "Double", False)
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

            ' -------------------------------------------------------------------'
            ' Value cell must be not zero in CellHelper
            ' -------------------------------------------------------------------'
            udtState = My.Component.PreTest.valueZeroInCells(Me.Resources, udtWorkbook.Sheets(1), New String() {"B5:B11", "C5:D10"})
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return udtState
            End If

        Catch waEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                         Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x6114_PreTest_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw jalralorEx

        Finally
            ' The Finally also runs on each early Return above, so the reference is cleared on
            ' every path.
            udtWorkbook = Nothing

        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grading outcome goes into result: Score 0 with Html_Response_A or Html_Response_B, or 100
    ''' with HtmlWellDone. The returned ReadyState is Ok in all three cases. Only an exception
    ''' signals failure to the caller.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim udtWorkbook As ExcelInterop.Workbook = Nothing
        Dim udtWorksheet As ExcelInterop.Worksheet = Nothing
        Dim udtRangeValue As ExcelInterop.Range = Nothing
        Dim udtRangeCost As ExcelInterop.Range = Nothing

        ' Assigned before the Try, so the caller's ByRef variable holds a Result object even when
        ' an exception escapes.
        result = New Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' -------------------------------------------------------------------'
            ' get dossier active
            udtWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '-------------------------------------------------------------------'
            'get sheet 1
            udtWorksheet = udtWorkbook.Sheets.Item(1)

            ' Same addresses that PreTest validated for content, type and zero values.
            udtRangeValue = udtWorksheet.Range("B5:B11")
            udtRangeCost = udtWorksheet.Range("C5:D10")

            ' -------------------------------------------------------------------'
            'Control of the cellFormat into a sheet

            If Not Me.isNumberFormatCorrect(udtRangeValue) OrElse _
                Not Me.isNumberFormatCorrect(udtRangeCost) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' -------------------------------------------------------------------'
            'Control of the first row and last columns of sheet1

            If Not Me.NumberFormatAdjacentCells(udtWorksheet) Then
                ' Reached only when both data ranges are formatted correctly, so response B means
                ' the data is right but a surrounding cell was changed.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' -------------------------------------------------------------------'
            'No error found
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch waEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                         Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x6114_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw jalralorEx

        Finally
            ' Runs after the early Returns as well as on success and on exceptions.
            udtWorkbook = Nothing
            udtWorksheet = Nothing
            udtRangeValue = Nothing
            udtRangeCost = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Closes the exercise and restores Excel. If CommonTasks is not Ok, a None state first closes
    ''' every file in the working and template folders. A failed close overrides None, while other
    ''' non-Ok states return without cleanup. Otherwise the steps run in order: edit-mode check,
    ''' close the working file, close other workbooks, restore parameters and a final folder-wide
    ''' close.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' -------------------------------------------------------------------'
            ' YellowWin control

            Dim udtState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only None triggers the cleanup here. A close failure is returned instead of
                ' udtState.
                If udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim udtStateClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If Not udtStateClose.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return udtStateClose
                    End If


                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return udtState

            End If

            ' -------------------------------------------------------------------'
            ' Is in edit mode control
            udtState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return udtState
            End If

            ' -------------------------------------------------------------------'
            ' Close open working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)


            ' -------------------------------------------------------------------'
            ' Close all remaining opened workbook which is not in jalralor directory
            udtState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return udtState
            End If

            ' -------------------------------------------------------------------'
            ' Restore user parameters

            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' -------------------------------------------------------------------'
            ' CloseAllFiles Excel In AU
            udtState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If Not udtState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return udtState
            End If

        Catch waEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                         Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x6114_TestComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw jalralorEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Tools"

    ''' <summary>
    ''' Returns True only when the range has one shared number format, different from the baseline,
    ''' containing a culture thousands pattern, and no cell's displayed text contains a decimal
    ''' separator. The first failing rule returns False.
    ''' </summary>
    Private Function isNumberFormatCorrect(ByVal range As ExcelInterop.Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "isNumberFormatCorrect")

        Try

            ' For a multi-cell range, Excel returns Null for NumberFormat when the cells' formats
            ' differ. That arrives as DBNull, so mixed formatting fails here, before ToString is
            ' called.
            If (range.NumberFormat).Equals(DBNull.Value) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect", "False")
                Return False
            End If

            ' Equal to the baseline means the user left the range at the default format.
            If range.NumberFormat.ToString = Me.formatByDefaultCells Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect", "False")
                Return False
            End If

            ' Searches for "#", then the group separator of CurrentCulture, then "##". A
            ' non-breaking space (char 160) is mapped to an ordinary space (char 32) so it matches
            ' the format text. Example: with "," the search is "#,##" and "#,##0" passes; with
            ' char 160 the search is "# ##" and "# ##0" passes.
            If range.NumberFormat.ToString.IndexOf("#" & My.Component.ApplicationManager.CurrentCulture.NumberFormat.NumberGroupSeparator.Replace(Convert.ToChar(160), Convert.ToChar(32)) & "##") = -1 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect", "False")
                Return False
            End If


            ' The decimal separator comes from the initial culture, rebuilt from its LCID with
            ' user overrides enabled, not from the CurrentCulture used above.
            Dim initialCultureInfo As New Globalization.CultureInfo(My.Component.ApplicationManager.InitialCultureInfo.LCID, True)

            ' Checks the displayed Text, not the value. Example: with "." as separator, a cell
            ' showing 1,234.50 fails and one showing 1,235 passes, so the format must show no
            ' decimals.
            For Each oCell As ExcelInterop.Range In range
                If oCell.Text.ToString.IndexOf(initialCultureInfo.NumberFormat.NumberDecimalSeparator) <> -1 Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect", "False")
                    Return False
                End If
            Next

        Catch waEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isNumberFormatCorrect de la classe : " & _
                                                         Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x6114_isNumberFormatCorrect_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect")
            Throw jalralorEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect", "True")

        Return True

    End Function

    ''' <summary>
    ''' Checks the frame of cells around the graded blocks: row 4 above, column A on the left,
    ''' B12:C12 under column B, and C11:E11 under the C:D block, must all still match the baseline
    ''' format. E5:E10 must be exactly "0%".
    ''' </summary>
    Private Function NumberFormatAdjacentCells(ByVal sheet As ExcelInterop.Worksheet) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "NumberFormatAdjacentCells")

        Try

            ' Or, unlike OrElse, reads all five formats every time. A region with mixed formats
            ' yields DBNull, whose ToString is an empty string, so it fails unless the baseline is
            ' empty too. "0%" is compared literally, with no culture adjustment.
            If (Not sheet.Range("A4:E4").NumberFormat.ToString = Me.formatByDefaultCells) Or _
                (Not sheet.Range("A5:A12").NumberFormat.ToString = Me.formatByDefaultCells) Or _
                (Not sheet.Range("B12:C12").NumberFormat.ToString = Me.formatByDefaultCells) Or _
                (Not sheet.Range("C11:E11").NumberFormat.ToString = Me.formatByDefaultCells) Or _
                (Not sheet.Range("E5:E10").NumberFormat.ToString = "0%") Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "NumberFormatAdjacentCells", "False")
                Return False
            End If

        Catch waEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "NumberFormatAdjacentCells")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction CheckNumberFormat de la classe : " & _
                                                         Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x6114_NumberFormatAdjacentCells_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "NumberFormatAdjacentCells")
            Throw jalralorEx

        End Try

        ' Reached only when no comparison in the condition above failed.
        TraceHelp.FinTrace(Me.GetType().ToString(), "NumberFormatAdjacentCells", "True")

        Return True

    End Function

#End Region

End Class
