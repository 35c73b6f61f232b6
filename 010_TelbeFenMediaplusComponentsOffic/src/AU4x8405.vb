' Runs one Excel exercise through the plugin's lifecycle, in this order: PreInit, Init,
' InitComplete, PreTest, Test, TestComplete. Init copies a template workbook into the working
' folder and opens it. InitComplete records a baseline of that workbook in workbookManager.
' PreTest checks the student's workbook against that baseline and against input rules for H5:K5.
' PreTest also passes the shared chart field to the chart checks, and Test then grades the second
' series of that chart by colour. Every phase rethrows WindowsApplicationException unchanged and
' wraps any other exception in one that carries its own enuExceptionNumber value.
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Grading unit whose state lives in three fields. userParameters is set in PreInit and restored in
''' TestComplete. workbookManager is filled in InitComplete and read in PreTest. chart is handed to
''' checks in PreTest, read in Test and cleared at the end of Test.
''' </summary>
Friend Class AU4x8405
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers attached to the wrapped WindowsApplicationException, one per phase plus one
    ''' for HasRightColorPoints, so a logged error shows which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8405_PreInit_Error = 64510095
        AU4x8405_Init_Error = 64510097
        AU4x8405_InitComplete_Error = 64510098
        AU4x8405_PreTest_Error = 64510099
        AU4x8405_Test_Error = 64510100
        AU4x8405_TestComplete_Error = 64510102
        AU4x8405_HasRightColorPoints_Error = 64510103
    End Enum

    ''' <summary>
    ''' Holds whatever PreInit's SaveUserParameters returns, so that TestComplete can hand it back
    ''' to RestoreUserParameters.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Baseline store built once per instance. InitComplete only appends to its lists, so running
    ''' InitComplete twice would add each comment cell, active cell and reference text a second
    ''' time.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager()
    ''' <summary>
    ''' Starts as Nothing and is reset to Nothing in Test's Finally. In this class it is passed only
    ''' to IsChartOK and All4SeriesOK in PreTest and dereferenced only in Test, so PreTest must run
    ''' again before every Test.
    ''' </summary>
    Private chart As ExcelInterop.Chart = Nothing

#Region "Privates 'AssignedUnit' properties"

#Region "Guid property"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Paths property"
    ''' <summary>
    ''' Reads and writes pioPaths directly. Init, PreTest and TestComplete use it to build the
    ''' folder and file paths.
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

#End Region

#Region "Methods/Functions"

#Region "Base class 'AssignedUnitModel' methods/functions"

#Region "PreInit method"
    ''' <summary>
    ''' Returns the IsValidApplication state as soon as it is not Ok, skipping the common tasks and
    ''' the saving of user parameters. Only a full run reaches MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            'Checks resources integrity
            Dim objValidApplicationReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If (objValidApplicationReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objValidApplicationReadyState
            End If

            'Common tasks for all AU
            Dim objAU101 As My.Component.PreInit.AU101 = Nothing
            ' Runs the shared setup for the application process named in Resources, and only after
            ' the resource check above has passed.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, objAU101)

            'User Parameters
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure becomes a WindowsApplicationException carrying the class name and
            ' AU4x8405_PreInit_Error, and the original error is kept as the inner exception.
            Dim exc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex) With {.ErrorNumber = enuExceptionNumber.AU4x8405_PreInit_Error}
            Trace.TraceError(String.Concat("Error : ", exc.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return MyBase.PreInit
    End Function
#End Region

#Region "Init method"
    ''' <summary>
    ''' Copies the template named File_SourceName_1 from the source folder to the working folder as
    ''' File_DestinationName_1. It then opens that copy in Excel, maximizes the window and runs the
    ''' final setup tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim fi As Client.Plugin.Base.Component.FileInfos

        Try
            'Copy files
            Dim sourceDestinationFolder As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Resources)}
            ' Exactly one source/destination pair goes into the copy list, so FileCopy handles
            ' only this template.
            fi = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            'Add template file
            sourceDestinationFolder.FileInfosList.Add(fi)

            ' The copy must finish before Workbooks.Open, because the open call uses the
            ' WorkingFile path built from the same destination name.
            Client.Plugin.Base.Component.FileSystem.FileCopy(sourceDestinationFolder)

            'Open file
            Dim myWorkbook As ExcelInterop.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            'Activates current workbook
            myWorkbook.Activate()
            If myWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            'Close useless files
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex) With {.ErrorNumber = enuExceptionNumber.AU4x8405_Init_Error}
            Trace.TraceError(String.Concat("Error : ", exc.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw exc
        Finally
            ' Clears the local reference whether the copy and open succeeded or threw.
            fi = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete method"
    ''' <summary>
    ''' Records the baseline that PreTest compares against. It adds a comment at K9 and sets the
    ''' active cell to G2, then stores the sheet count, every sheet name and the text of G5, and
    ''' finally saves the workbook so that the file on disk matches the baseline.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim myWorkbook As ExcelInterop.Workbook = Nothing
        Dim wkWorksheet As ExcelInterop.Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            myWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Set comments
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' The CommentCells pair pushed just above (1, "K9") is the list that PreTest's
            ' IsCommentOK later receives.
            My.Component.InitComplete.CreateComment(Resources, myWorkbook, workbookManager.CommentCells)

            'Set activecells
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Resources, myWorkbook, workbookManager.ActiveCells)

            'Set workbookmanager
            'Sheets number
            workbookManager.SheetsCount = myWorkbook.Sheets.Count

            'Sheets name
            For sheetIndex As Integer = 1 To myWorkbook.Sheets.Count Step 1
                ' Each sheet is cast to Worksheet. A workbook that contains a chart sheet raises
                ' an invalid cast here, which is wrapped with AU4x8405_InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(myWorkbook.Sheets(sheetIndex), ExcelInterop.Worksheet).Name)
            Next

            ' The chart and the G5 cell are both taken from the first sheet, the same sheet that
            ' PreTest's cell checks pass as Sheets(1).
            wkWorksheet = myWorkbook.Sheets(1)

            'Set cellsReferences
            Dim objchartObject As ExcelInterop.ChartObjects = wkWorksheet.ChartObjects()
            ' Activates the first chart object and selects its second series, the same
            ' SeriesCollection(2) that Test later grades. If the sheet has no chart object, or the
            ' chart has fewer than two series, an exception is raised and then wrapped.
            CType(objchartObject.Item(1), ExcelInterop.ChartObject).Activate()
            CType(CType(objchartObject.Item(1), ExcelInterop.ChartObject).Chart.SeriesCollection(2), ExcelInterop.Series).Select()
            ' Stores the displayed text of G5, not its value. PreTest's HasModifiedCells compares
            ' against it in TEXT mode.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("G5", wkWorksheet.Range("G5").Text.ToString))

            ' Saving after the baseline is recorded means the file the student starts from already
            ' carries the comment and the active cell.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex) With {.ErrorNumber = enuExceptionNumber.AU4x8405_InitComplete_Error}
            Trace.TraceError(String.Concat("Error : ", exc.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw exc
        Finally
            myWorkbook = Nothing
            wkWorksheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest method"
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the state of the first one that is not Ok. Only
    ''' when every check passes does it fall through to MyBase.PreTest, so a later check never sees
    ''' a workbook that failed an earlier one.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objResult As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myWorkbook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            ' The common pre-test state comes first; only after it passes is Excel activated with
            ' ApplicationManager.Activate.
            objResult = My.Component.PreTest.CommonTasks(Me.Resources)
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            ' Excel is brought forward before the edit-mode check and the workbook lookups that
            ' follow.
            My.Component.ApplicationManager.Activate()

            'Checks EditMode
            objResult = My.Component.PreTest.IsInEditMode(Resources)
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Checks worbook is open
            objResult = My.Component.PreTest.GetWorkBook(Me.Resources, myWorkbook, Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' myWorkbook starts as Nothing and is handed to GetWorkBook with the working file
            ' path, before any later check here reads it.
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Checks copied File
            objResult = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Checks worbook active
            objResult = My.Component.PreTest.IsWorkBookActive(Resources, myWorkbook)
            ' The sheet count from InitComplete is compared here, so InitComplete must have run on
            ' this instance or the baseline count is zero.
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Check sheets number
            objResult = My.Component.PreTest.IsSheetNumberOK(Resources, myWorkbook, workbookManager.SheetsCount)
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Check sheets names
            objResult = My.Component.PreTest.IsSheetsNameOK(Resources, myWorkbook, workbookManager.SheetsNames)
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Check comments
            objResult = My.Component.PreTest.IsCommentOK(Resources, myWorkbook, workbookManager.CommentCells)
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Check if the chart exists
            objResult = My.Component.PreTest.IsChartOK(Resources, myWorkbook, 1, chart)

            ' The chart is looked up on sheet 1 together with the chart field. Test dereferences
            ' that same field.
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            ' This check also receives the chart field and sheet index 1. Test relies on the
            ' chart's second series and its first four points.
            objResult = My.Component.PreTest.All4SeriesOK(Resources, myWorkbook, 1, chart)

            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Check if empty cell
            objResult = My.Component.PreTest.IsEmptyCell(Resources, myWorkbook.Sheets(1), New String() {"H5:K5"})
            ' H5:K5 must not contain empty cells. The wider G5:K5 range checked next also covers
            ' the G5 reference cell.
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Check if valid cells
            objResult = My.Component.PreTest.IsValidCell(Resources, myWorkbook.Sheets(1), New String() {"G5:K5"})
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Checks if good type
            objResult = My.Component.PreTest.TypeCellsOk(Resources, myWorkbook.Sheets(1), New String() {"H5:K5"}, "Double", False)
            ' H5:K5 must hold values of type Double, with the flag False passed to TypeCellsOk.
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Checks if value Different Zero
            objResult = My.Component.PreTest.valueZeroInCells(Resources, myWorkbook.Sheets(1), New String() {"H5:K5"})
            ' A zero in any of H5:K5 makes this state non-Ok, which ends the pre-test here.
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

            'Checks if cells have been modified
            objResult = My.Component.PreTest.HasModifiedCells(Resources, myWorkbook.Sheets(1), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            ' Compares the current text of G5 with the text recorded in InitComplete, so a changed
            ' display in G5 stops the run before grading.
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex) With {.ErrorNumber = enuExceptionNumber.AU4x8405_PreTest_Error}
            Trace.TraceError(String.Concat("Error : ", exc.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw exc
        Finally
            myWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest
    End Function
#End Region

#Region "Test method"
    ''' <summary>
    ''' Grades the chart's second series. The result is a new Result filled with a score of 0 or 100
    ''' and a message key. Every grading outcome returns an Ok ready state, so the grade is carried
    ''' only by result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim chartSeries As ExcelInterop.Series = Nothing
        Dim chartSeriesPoints As ExcelInterop.Points = Nothing
        ' Set before the Try block, so a caller gets a fresh Result object even when grading
        ' throws.
        result = New Result
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            chartSeries = chart.SeriesCollection(2)
            chartSeriesPoints = chartSeries.Points

            ' First case: the series fill does not equal the fixed RGB value 10730475. For
            ' example, if the fill differs but point 3 has that value, HasRightColorPoints returns
            ' True at index 3 and the answer is Html_Response_B. If no point has it, the answer is
            ' Html_Response_SRF. Either way the score is 0.
            If chartSeries.Format.Fill.ForeColor.RGB <> 10730475 Then
                If HasRightColorPoints(chartSeriesPoints) = True Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Reached only when the series fill equals 10730475. The series border and the borders
            ' of points 1 to 4 must all have ColorIndex 46. Because Or evaluates every operand,
            ' all five reads always happen, and a series with fewer than four points raises an
            ' exception that is wrapped with AU4x8405_Test_Error.
            If CInt(chartSeries.Border.ColorIndex) <> 46 Or CInt(chartSeriesPoints.Item(1).Border.ColorIndex) <> 46 Or CInt(chartSeriesPoints.Item(2).Border.ColorIndex) <> 46 Or CInt(chartSeriesPoints.Item(3).Border.ColorIndex) <> 46 Or CInt(chartSeriesPoints.Item(4).Border.ColorIndex) <> 46 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score only when the fill matches and all five border colour indexes equal 46.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString()), ex) With {.ErrorNumber = enuExceptionNumber.AU4x8405_Test_Error}
            Trace.TraceError(String.Concat("Error : ", exc.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw exc
        Finally
            chartSeries = Nothing
            chartSeriesPoints = Nothing
            ' Clearing chart here, on every exit path, means a second Test call without a new
            ' PreTest dereferences Nothing.
            chart = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete method"
    ''' <summary>
    ''' Closes the exercise. It checks the common state and edit mode, closes the working file and
    ''' any other open files, restores the saved user parameters and then closes every file in the
    ''' plugin folders. It returns the first non-Ok state it meets.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim objResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' When the common state is None rather than Ok, the plugin folders are still
                ' cleaned before returning. If that cleanup fails, its own state is returned
                ' instead of the common one.
                If (objResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim objResultClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If (objResultClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return objResultClose
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objResult
            End If

            'Checks EditMode
            objResult = My.Component.PreTest.IsInEditMode(Resources)
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objResult
            End If

            'close working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'close other opened files
            objResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The CloseWorkingFile call just above returns nothing that is checked, so only a
            ' failure to close the other files stops the sequence here.
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objResult
            End If

            'User parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'close useless files of plugin
            objResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            ' User parameters are restored before this last cleanup, so a failure here still
            ' leaves them in place.
            If (objResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex) With {.ErrorNumber = enuExceptionNumber.AU4x8405_TestComplete_Error}
            Trace.TraceError(String.Concat("Error : ", exc.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region

#End Region

#Region "Private"
#Region "HasRightColorPoints"
    ''' <summary>
    ''' Returns True at the first point whose fill equals 10730475 and does not look at the rest. It
    ''' returns False when no point matches, including when Points.Count is 0 and the loop body
    ''' never runs.
    ''' </summary>
    Private Function HasRightColorPoints(Points As ExcelInterop.Points) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "HasRightColorPoints")
        Try
            ' Excel collections are 1-based, so the loop runs from 1 through Count inclusive.
            For pointsIndex As Integer = 1 To Points.Count Step 1
                If Points.Item(pointsIndex).Format.Fill.ForeColor.RGB = 10730475 Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "HasRightColorPoints", "True")
                    Return True
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasRightColorPoints")
            Throw
        Catch ex As Exception
            ' Any failure reading a point's format is wrapped with
            ' AU4x8405_HasRightColorPoints_Error. Test then sees it as a
            ' WindowsApplicationException and rethrows it unchanged.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la fonction HasWrongColorPoints dans le point : " & Me.GetType.ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU4x8405_HasRightColorPoints_Error}
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasRightColorPoints")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "HasRightColorPoints", "False")

        Return False
    End Function
#End Region 'Functions

#End Region 'Functions

#End Region 'functions/Methods

End Class
