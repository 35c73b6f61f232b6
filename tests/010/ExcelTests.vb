' Part 010 (Excel 2016) through the example host's start: the component Manager created and driven
' as the host drives it, the learner's work done on the stand-in Excel or the animation's variables.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Xl = Microsoft.Office.Interop.Excel

Public Class ExcelTests

    ''' <summary>AU4x8103 asks the learner to go to cell IX66000 of the second sheet.</summary>
    Private Shared Function StartGoToCellUnit(run As ExcelRun, ParamArray nextUnits As String()) As Xl._Application
        ' Two sheets with Sales first, so the workbook opens on Sales and the learner has to move
        ' to Stock.
        run.WritePracticeFile("Navigate.xlsx", "Sales", "Stock")
        run.SetUnitStrings("AU4x8103", "File_SourceName_1", "Navigate.xlsx", "File_DestinationName_1", "Navigate.xlsx",
                           "Html_Response_SRF", "Show the Stock sheet", "Html_Response_B", "Go to the last cell")
        ' Further units follow AU4x8103 in the order given, so GoToNextAU reaches them after it.
        run.StartUnits({"4x8103"}.Concat(nextUnits).ToArray())
        ' Read after the start, so it is the Excel the component opened.
        Return ExcelRun.Excel
    End Function

    <Fact>
    Public Sub InteractiveUnit_GivesFullScoreOnlyForTheLearnersWork()
        Using run As New ExcelRun()
            Dim excel As Xl._Application = StartGoToCellUnit(run)
            ' Nothing done yet and Sales still active: the expected answer is the sheet's
            ' (Html_Response_SRF), not the cell's.
            run.Manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("Show the Stock sheet", run.LastResult.Message)

            ' Graded, the exercise is closed: the learner starts it again and does the work.
            run.Manager.StartAgain()
            ' StartAgain reopened the workbook, so the sheet is looked up again in the
            ' ActiveWorkbook.
            Dim stock As Xl.Worksheet = CType(excel.ActiveWorkbook.Sheets("Stock"), Xl.Worksheet)
            stock.Activate()
            stock.Cells(66000, 258).Select()
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Well done", run.LastResult.Message)
        End Using
    End Sub

    ''' <summary>AU4x8111's workbook: two sheets; in B5:B10 of the first, the six amounts the learner adds up in B11.</summary>
    Private Shared Sub WriteSumPracticeFile(run As ExcelRun)
        ' A separate Excel builds the file and is quit in the Finally, so it does not stay among
        ' the running instances that ExcelRun.Excel reads.
        Dim excel As New Xl.ApplicationClass16()
        Try
            Dim book As Xl.Workbook = excel.Workbooks.Add()
            Dim sales As Xl.Worksheet = CType(book.Sheets(1), Xl.Worksheet)
            sales.Name = "Sales"
            For r As Integer = 5 To 10
                ' Rows 5 to 10 hold 500 to 1000, so the learner's sum comes to 4500.
                sales.Range("B" & r).Value = 100.0 * r
            Next
            ' A second sheet after the first, so the unit works in a workbook of two sheets.
            CType(book.Sheets.Add(After:=book.Sheets(1)), Xl.Worksheet).Name = "Costs"
            book.SaveAs(Path.Combine(run.SourceFolder, "Sum.xlsx"))
        Finally
            excel.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub SumUnit_GradesTheSumAgainOnceTheLearnerHasClosedAnotherWorkbook()
        Using run As New ExcelRun()
            WriteSumPracticeFile(run)
            run.SetUnitStrings("AU4x8111", "File_SourceName_1", "Sum.xlsx", "File_DestinationName_1", "Sum.xlsx",
                               "General_Message_AO", "Close the other workbooks", "Html_Response_E", "Add B5:B10 up with SUM")
            run.StartUnits("4x8111")
            Dim excel As Xl._Application = ExcelRun.Excel
            Dim exercise As Xl.Workbook = excel.ActiveWorkbook
            ' Another workbook is opened, then the exercise made active again so the formula goes
            ' into the exercise.
            Dim other As Xl.Workbook = excel.Workbooks.Add()
            exercise.Activate()
            CType(exercise.Sheets(1), Xl.Worksheet).Range("B11").Formula = "=SUM(B5:B10)"
            ' The sum is graded at 100 while the other workbook is still open; the
            ' General_Message_AO warning is shown as well.
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Contains("Message [Warning] Close the other workbooks", run.Output.ToString())

            ' The exercise is not over: the learner closes the other workbook, opens the saved exercise again and tests.
            other.Close()
            ' The exercise is reopened from the working folder under Documents, where the first
            ' grading left it saved.
            excel.Workbooks.Open(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ExcelRun.ExerciseFolder, "Sum.xlsx"))
            ' Cleared so that the next assertions prove a second result was reported.
            run.LastResult = Nothing
            run.Manager.TestCurrentAU()
            Assert.DoesNotContain("Exception:", run.Output.ToString())
            Assert.Equal(100, run.LastResult.Score)
            ' After this grading no workbook is left open, the exercise included.
            Assert.Equal(0, excel.Workbooks.Count)
        End Using
    End Sub

    ''' <summary>AU4x8404's workbook: four rows of quarterly figures (G4:K7; AU4x8412's, five: G4:K8) and their clustered column chart.</summary>
    Private Shared Sub WriteChartPracticeFile(run As ExcelRun, Optional lastRow As Integer = 7)
        Dim excel As New Xl.ApplicationClass16()
        Try
            Dim book As Xl.Workbook = excel.Workbooks.Add()
            Dim sheet As Xl.Worksheet = CType(book.Sheets(1), Xl.Worksheet)
            sheet.Name = "Sales"
            ' One chart of 480 by 288 points at the sheet's top left; its series are added row by
            ' row below.
            Dim chart As Xl.Chart = CType(sheet.ChartObjects(), Xl.ChartObjects).Add(0, 0, 480, 288).Chart
            For r As Integer = 4 To lastRow
                sheet.Cells(r, 7).Value = "Line " & r
                For c As Integer = 8 To 11
                    ' H3:K3 hold Q1 to Q4 (c − 7 for columns 8 to 11), the chart's categories.
                    sheet.Cells(3, c).Value = "Q" & (c - 7)
                    ' Each value is 10 × row + column, so H4 holds 48 and K7 holds 81.
                    sheet.Cells(r, c).Value = 10.0 * r + c
                Next
                ' Series r − 3 takes its name from G r and its values from H r:K r; lastRow 7
                ' gives four series, lastRow 8 gives five.
                CType(chart.SeriesCollection(), Xl.SeriesCollection).NewSeries().Formula = "=SERIES('Sales'!$G$" & r & ",'Sales'!$H$3:$K$3,'Sales'!$H$" & r & ":$K$" & r & "," & (r - 3) & ")"
            Next
            book.SaveAs(Path.Combine(run.SourceFolder, "Chart.xlsx"))
        Finally
            excel.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub ChartLabelsUnit_WantsEveryPointOfTheSecondSeriesLabelled()
        Using run As New ExcelRun()
            WriteChartPracticeFile(run)
            run.SetUnitStrings("AU4x8404", "File_SourceName_1", "Chart.xlsx", "File_DestinationName_1", "Chart.xlsx",
                               "Html_Response_B", "Label every point of the series")
            run.StartUnits("4x8404")
            ' A function, so the series is looked up again after StartAgain reopens the workbook.
            Dim secondSeries = Function() CType(CType(CType(ExcelRun.Excel.ActiveWorkbook.Sheets(1), Xl.Worksheet).ChartObjects(1), Xl.ChartObject).Chart.SeriesCollection(2), Xl.Series)
            ' Only the second point gets a label, which the unit answers with Html_Response_B.
            CType(secondSeries().Points(2), Xl.Point).ApplyDataLabels()
            run.Manager.TestCurrentAU()
            Assert.Equal("Label every point of the series", run.LastResult.Message)

            run.Manager.StartAgain()
            ' Labelling the whole series earns 100.
            secondSeries().ApplyDataLabels()
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub ChartTemplateUnit_GradesTheSavedTemplateAgainWhenExcelWasBusyAtTestComplete()
        Using run As New ExcelRun()
            WriteChartPracticeFile(run, 8)
            run.SetUnitStrings("AU4x8412", "File_SourceName_1", "Chart.xlsx", "File_DestinationName_1", "Chart.xlsx",
                               "Html_Response_SRF", "Save the chart as the template JALRALOR", "Html_Response_B", "Save this chart")
            run.StartUnits("4x8412")
            Dim excel As Xl._Application = ExcelRun.Excel
            ' The learner saves the chart as a template: the chart as the workbook's file keeps it.
            Dim template As String = Path.Combine(excel.TemplatesPath, "Charts", "JALRALOR.crtx")
            Directory.CreateDirectory(Path.GetDirectoryName(template))
            ' The saved workbook loads as XML, and its first Chart element is written out as the
            ' template.
            XElement.Load(Path.Combine(run.SourceFolder, "Chart.xlsx")).Descendants("Chart").First().Save(template)
            ' Excel turns busy once the work is graded: TestComplete waits and the workbook stays open.
            Dim graded As Integer = 0
            ' Tested fires when a result is reported; on the first one Excel is marked not ready,
            ' so TestComplete finds it busy.
            AddHandler run.Manager.Tested, Sub(r As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result)
                                               graded += 1
                                               If graded = 1 Then excel.Ready = False
                                           End Sub
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            ' The busy warning is General_Message_AL from the common strings.
            Assert.Contains("Message [Warning] Excel is busy", run.Output.ToString())

            excel.Ready = True
            run.LastResult = Nothing
            ' With Excel ready again the unit grades the saved template once more and reports a
            ' new 100.
            run.Manager.TestCurrentAU()
            Assert.NotNull(run.LastResult)
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub WatchUnit_GivesFullScoreForTheOneWatchOnJ9()
        Using run As New ExcelRun()
            run.WritePracticeFile("Watch.xlsx", "Sales")
            run.SetUnitStrings("AU4x8509", "File_SourceName_1", "Watch.xlsx", "File_DestinationName_1", "Watch.xlsx",
                               "Html_Response_SRF", "Open the Watch Window")
            run.StartUnits("4x8509")
            Dim excel As Xl._Application = ExcelRun.Excel
            ' The Watch Window is shown and one watch is put on J9 of the first sheet.
            excel.CommandBars("Watch Window").Visible = True
            excel.Watches.Add(CType(excel.ActiveWorkbook.Sheets(1), Xl.Worksheet).Range("J9"))
            run.Manager.TestCurrentAU()
            Assert.DoesNotContain("Exception:", run.Output.ToString())
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub Navigation_GoesToTheNextUnit_StartsAgain_AndQuitsOnlyWhenExcelIsNotBusy()
        Using run As New ExcelRun()
            SetAnimationUnit(run, "4x888001")
            Dim excel As Xl._Application = StartGoToCellUnit(run, "4x888001")
            run.Manager.StartAgain()
            ' Split gives one piece more than there are matches; two InitCompletes are expected,
            ' the start and StartAgain.
            Assert.Equal(2, Split(run.Output.ToString(), "AU 4x8103 InitComplete: Ok").Length - 1)

            ' Excel not ready counts as busy: Quit refuses and shows General_Message_AL.
            excel.Ready = False
            Assert.False(run.Manager.Quit())
            Assert.Contains("Message [] Excel is busy", run.Output.ToString())
            excel.Ready = True

            run.Manager.GoToNextAU()
            ' GoToNextAU moves on to the unit given after 4x8103.
            Assert.Equal("4x888001", run.Manager.CurrentAU.Id)
            Assert.Contains("AU 4x888001 InitComplete: Ok", run.Output.ToString())
            ' On the animation unit, with Excel ready, Quit succeeds.
            Assert.True(run.Manager.Quit())
        End Using
    End Sub

    ''' <summary>AU4x888001 grades the animation's Bravo variable.</summary>
    Private Shared Sub SetAnimationUnit(run As ExcelRun, unit As String)
        ' The folder is named after the unit, as Var_AnimComp_Reference is, and the page has the
        ' name HtmlContainer_FileName gives.
        Directory.CreateDirectory(Path.Combine(run.AnimationFolder, unit))
        File.WriteAllText(Path.Combine(run.AnimationFolder, unit, "index.html"), "<html></html>")
        run.SetUnitStrings("AU" & unit, "Var_AnimComp_Reference", unit, "HtmlContainer_FileName", "index.html", "Title", "Excel")
    End Sub

    <Fact>
    Public Sub HtmlUnit_IsGradedFromTheAnimationsVariables()
        Using run As New ExcelRun()
            SetAnimationUnit(run, "4x888001")
            ' The unit's two messages come from the component's table.
            run.SetStrings("Component", "Html_WellDone_AnimComp", "Bravo!", "Html_Response_A_AnimComp", "Not yet")
            run.StartUnits("4x888001")
            ' Bravo set to false: the score is 0 with Html_Response_A_AnimComp.
            HtmlContainerManager.Open.InvokeMember("flash", "SetVariable", "Bravo", "false")
            run.Manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("Not yet", run.LastResult.Message)

            run.Manager.StartAgain()
            ' StartAgain opened a new container, so Open is read again before Bravo is set to
            ' true.
            HtmlContainerManager.Open.InvokeMember("flash", "SetVariable", "Bravo", "true")
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Bravo!", run.LastResult.Message)
        End Using
    End Sub

End Class
