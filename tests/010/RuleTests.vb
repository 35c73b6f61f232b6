' The rules part 010's exercises rest on: PreInit's checks, the error numbers of a failing phase, the
' user settings PreInit changes and TestComplete puts back, the PreTest checks and the Paths.
Imports System.Reflection
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports Xl = Microsoft.Office.Interop.Excel
Imports AuResources = TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

Public Class RuleTests

    ''' <summary>
    ''' Writes AU4x8103's table as key, value pairs: the source and destination files are both
    ''' Navigate.xlsx, and General_Message_C holds the text that the PreTest test later finds in the
    ''' output after the exercise workbook is closed.
    ''' </summary>
    Private Shared Sub SetGoToCellStrings(run As ExcelRun)
        run.SetUnitStrings("AU4x8103", "File_SourceName_1", "Navigate.xlsx", "File_DestinationName_1", "Navigate.xlsx",
                           "General_Message_C", "Open the exercise workbook", "Html_Response_SRF", "Show the Stock sheet")
    End Sub

    <Fact>
    Public Sub PreInit_StopsWhenExcel2016HasNeverBeenStarted()
        Using run As New ExcelRun()
            ' Removing Excel 16.0's user key makes PreInit's first-run check fail, so the unit
            ' should stop before any Excel is started.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\16.0\Excel")
            SetGoToCellStrings(run)
            run.StartUnits("4x8103")
            Assert.Contains("AU 4x8103 PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
            Assert.Contains("Message [Warning] Excel has never been started", run.Output.ToString())
            ' No Excel may be left running: PreInit's immediate exit comes before the component
            ' starts one.
            Assert.Empty(Xl._Application.Running)
        End Using
    End Sub

    <Fact>
    Public Sub FailingPhase_IsReportedWithTheUnitsErrorNumber()
        Using run As New ExcelRun()
            SetGoToCellStrings(run)
            run.StartUnits("4x8103")
            ' No practice file in the source folder: Init can't copy it.
            Assert.Contains("Exception: [64509639] TelbeFen.Common.Exceptions.WindowsApplicationException", run.Output.ToString())
            ' The failing phase shows up only as the wrapped exception carrying the unit's error
            ' number, never as a normal "AU 4x8103 Init:" line.
            Assert.DoesNotContain("AU 4x8103 Init:", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_PutsBackTheScreenTipsAndCommentIndicatorPreInitFound()
        Using run As New ExcelRun()
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Common\Toolbars")
                key.SetValue("ScreenTipScheme", 2, RegistryValueKind.DWord)
            End Using
            run.WritePracticeFile("Navigate.xlsx", "Sales", "Stock")
            SetGoToCellStrings(run)
            run.StartUnits("4x8103")
            Dim toolbars As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Toolbars")
            Assert.Equal(0, CInt(toolbars.GetValue("ScreenTipScheme")))
            ExcelRun.Excel.DisplayCommentIndicator = Xl.XlCommentDisplayMode.xlNoIndicator

            run.Manager.TestCurrentAU()
            Assert.Equal(2, CInt(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Toolbars").GetValue("ScreenTipScheme")))
            Assert.Equal(Xl.XlCommentDisplayMode.xlCommentIndicatorOnly, ExcelRun.Excel.DisplayCommentIndicator)
            ' Excel is left with no open workbook after the test.
            Assert.Equal(0, ExcelRun.Excel.Workbooks.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_AnswersNoneOnceTheLearnerHasClosedExcel()
        Using run As New ExcelRun()
            run.WritePracticeFile("Formats.xlsx", "Sales", "Costs")
            run.SetUnitStrings("AU4x8114", "File_SourceName_1", "Formats.xlsx", "File_DestinationName_1", "Formats.xlsx")
            run.StartUnits("4x8114")
            ' The learner closes Excel's window: an Excel started through automation hides.
            ExcelRun.Excel.Visible = False
            run.Manager.GoToNextAU()
            Assert.Contains("AU 4x8114 TestComplete: None", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub PreTest_WaitsWhileExcelIsBusy_AndAsksForTheClosedWorkbook()
        Using run As New ExcelRun()
            run.WritePracticeFile("Navigate.xlsx", "Sales", "Stock")
            SetGoToCellStrings(run)
            run.StartUnits("4x8103")
            Dim excel As Xl._Application = ExcelRun.Excel
            ' While Ready is False, PreTest only shows the busy warning and waits; it does not go
            ' on to Test.
            excel.Ready = False
            run.Manager.TestCurrentAU()
            Assert.Contains("AU 4x8103 PreTest: ShowMessageAndWaitForManualAction", run.Output.ToString())
            Assert.Contains("Message [Warning] Excel is busy", run.Output.ToString())

            excel.Ready = True
            ' Once Excel is ready again but the exercise workbook is closed, PreTest shows
            ' General_Message_C and asks to start PreTest again.
            excel.ActiveWorkbook.Close()
            run.Manager.TestCurrentAU()
            Assert.Contains("AU 4x8103 PreTest: ShowMessageAndStartPreTestAgain", run.Output.ToString())
            Assert.Contains("Message [Warning] Open the exercise workbook", run.Output.ToString())
            ' Neither PreTest pass reached Test, so no result was recorded.
            Assert.Null(run.LastResult)
        End Using
    End Sub

    <Fact>
    Public Sub OutlineUnit_GivesNoScoreForAWrongGroupingWithSummaryRowsAbove()
        Using run As New ExcelRun()
            run.WritePracticeFile("Outline.xlsx", "Sales")
            run.SetUnitStrings("AU4x8504", "File_SourceName_1", "Outline.xlsx", "File_DestinationName_1", "Outline.xlsx",
                               "Html_Response_B", "Group each region's rows")
            run.StartUnits("4x8504")
            Dim sheet As Xl.Worksheet = CType(ExcelRun.Excel.ActiveWorkbook.Sheets(1), Xl.Worksheet)
            ' Summary rows above the details and rows 4 to 21 all at level 2 make a grouping the
            ' unit scores 0, with Html_Response_B as its message.
            sheet.Outline.SummaryRow = Xl.XlSummaryRow.xlSummaryAbove
            For r As Integer = 4 To 21
                CType(sheet.Rows(r), Xl.Range).OutlineLevel = 2
            Next
            run.Manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("Group each region's rows", run.LastResult.Message)
        End Using
    End Sub

    ''' <summary>AU4x8505's Test reads the grouping through OutlineLevel (its PreInit needs a printer, which this machine lacks).</summary>
    <Fact>
    Public Sub OutlineLevel_TakesARightGroupingAsUnchanged()
        Using run As New ExcelRun()
            Dim sheet As Xl.Worksheet = CType(New Xl.ApplicationClass16().Workbooks.Add().Sheets(1), Xl.Worksheet)
            ' Rows 3, 9, 15, 21 and 22 stay visible at ShowLevels(1); the others are grouped under them.
            For r As Integer = 3 To 22
                ' Worked example: r = 9 gives 9 Mod 6 = 3, so level 1; r = 10 gives 4, so level 2;
                ' r = 22 is the one level-1 row that doesn't fit the Mod rule.
                CType(sheet.Rows(r), Xl.Range).OutlineLevel = If(r Mod 6 = 3 OrElse r = 22, 1, 2)
            Next
            Assert.False(New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.OutlineLevel(sheet).isModifiedOutline())
        End Using
    End Sub

    <Fact>
    Public Sub Paths_PlaceTheWorkInTheDocumentsAndTheTemplatesInExcelsPersonalTemplates()
        Using run As New ExcelRun()
            SetGoToCellStrings(run)
            ' AuResources reads its table from this folder, so it must point at the run's folder
            ' before the constructor below runs.
            TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager.ResourceFolder = run.ResourceFolder
            Dim resources As New AuResources("AU4x8103", GetType(Paths).Assembly)
            Dim documents As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            Dim paths As New Paths()
            ' The indexer gives the exercise folder under the user's Documents folder.
            Assert.Equal(Path.Combine(documents, ExcelRun.ExerciseFolder), paths(resources))
            Assert.Equal(Path.Combine(documents, ExcelRun.ExerciseFolder, "Navigate.xlsx"), paths.WorkingFile(resources, "Navigate.xlsx"))
            ' With no PersonalTemplates option set, the template folder is "Templates" under
            ' Documents\Custom Office Templates.
            Assert.Equal(Path.Combine(documents, "Custom Office Templates", "Templates"), paths.TemplateFolder(resources))

            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Excel\Options")
                key.SetValue("PersonalTemplates", Path.Combine(run.Folder, "Mine"))
            End Using
            ' Once Excel's PersonalTemplates option names a folder, TemplateFolder appends
            ' "Templates" to that folder instead.
            Assert.Equal(Path.Combine(run.Folder, "Mine", "Templates"), paths.TemplateFolder(resources))
            ' The Options key is deleted so the option set here does not change the template
            ' folder in later tests.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\16.0\Excel\Options")
        End Using
    End Sub

End Class
