' Part 003 (Excel 2013) through the example host's start: the component Manager created and driven
' as the host drives it, the learner's work done on the stand-in Excel.
Imports Xl = Microsoft.Office.Interop.Excel

Public Class Excel2013Tests

    ''' <summary>
    ''' Writes the practice workbook before SetSubtractStrings and the start, because Init copies
    ''' the file from the source folder when the unit starts. Any extra ids come after 4x6110, so
    ''' the subtraction unit is the one the component runs first. The Excel returned is read only
    ''' after the start, as the last running instance.
    ''' </summary>
    Private Shared Function StartSubtractUnit(run As Excel2013Run, ParamArray nextUnits As String()) As Xl._Application
        run.WritePracticeFile()
        run.SetSubtractStrings()
        run.StartUnits({"4x6110"}.Concat(nextUnits).ToArray())
        Return Excel2013Run.Excel
    End Function

    <Fact>
    Public Sub InteractiveUnit_GivesFullScoreOnlyForTheLearnersFormula()
        Using run As New Excel2013Run()
            Dim excel As Xl._Application = StartSubtractUnit(run)
            ' This first test comes before the learner types anything, so D5 is still empty and
            ' the grade is 0 with the empty-cell response.
            run.Manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("D5 is empty", run.LastResult.Message)

            ' Graded, the exercise is closed: the learner starts it again and types a formula that divides by an empty cell.
            run.Manager.StartAgain()
            ' Sheets(1) is the Sales sheet that WritePracticeFile wrote, and C6 holds nothing. The
            ' formula is therefore a real formula that yields a division error, which selects the
            ' error response rather than the empty or not-a-formula ones.
            CType(excel.ActiveWorkbook.Sheets(1), Xl.Worksheet).Range("D5").Formula = "=B5/C6"
            run.Manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("D5 gives an error", run.LastResult.Message)

            run.Manager.StartAgain()
            ' The sheet is looked up again after StartAgain, because the restart reopened the
            ' exercise. =B5-C5 gives 1200 - 450 = 750, which earns 100 and the common HtmlWellDone
            ' string.
            Dim sales As Xl.Worksheet = CType(excel.ActiveWorkbook.Sheets(1), Xl.Worksheet)
            sales.Range("D5").Formula = "=B5-C5"
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Well done", run.LastResult.Message)
        End Using
    End Sub

    ''' <summary>AU4x6111's workbook: two sheets; in B5:B10 of the first, the six amounts the learner adds up in B11.</summary>
    Private Shared Sub WriteSumPracticeFile(run As Excel2013Run)
        Dim excel As New Xl.Application()
        Try
            Dim book As Xl.Workbook = excel.Workbooks.Add()
            Dim sales As Xl.Worksheet = CType(book.Sheets(1), Xl.Worksheet)
            sales.Name = "Sales"
            For r As Integer = 5 To 10
                ' Row r gets 100 × r, so B5:B10 hold 500 through 1000 and their SUM is 4500.
                sales.Range("B" & r).Value = 100.0 * r
            Next
            CType(book.Sheets.Add(After:=book.Sheets(1)), Xl.Worksheet).Name = "Costs"
            book.SaveAs(Path.Combine(run.SourceFolder, "Sum.xlsx"))
        Finally
            ' Excel is quit in Finally so that a failed SaveAs leaves no extra instance in the
            ' running list, which Excel2013Run.Excel reads from its end.
            excel.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub SumUnit_GradesTheSumAgainOnceTheLearnerHasClosedAnotherWorkbook()
        Using run As New Excel2013Run()
            WriteSumPracticeFile(run)
            run.SetUnitStrings("AU4x6111", "File_SourceName_1", "Sum.xlsx", "File_DestinationName_1", "Sum.xlsx",
                               "General_Message_AO", "Close the other workbooks", "Html_Response_E", "Add B5:B10 up with SUM")
            run.StartUnits("4x6111")
            Dim excel As Xl._Application = Excel2013Run.Excel
            Dim exercise As Xl.Workbook = excel.ActiveWorkbook
            ' A second workbook is added while the exercise is open. The exercise is then
            ' activated again so the formula lands in it and the grading sees both books open.
            Dim other As Xl.Workbook = excel.Workbooks.Add()
            exercise.Activate()
            CType(exercise.Sheets(1), Xl.Worksheet).Range("B11").Formula = "=SUM(B5:B10)"
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            ' The score is still 100, yet the warning to close the other workbooks is written to
            ' the output, so the extra book does not block the grade.
            Assert.Contains("Message [Warning] Close the other workbooks", run.Output.ToString())

            ' The exercise is not over: the learner closes the other workbook, opens the saved exercise again and tests.
            other.Close()
            ' This reopens the exercise's copy under Documents, not the source file. LastResult is
            ' cleared so the asserts below read only this second test.
            excel.Workbooks.Open(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Excel2013Run.ExerciseFolder, "Sum.xlsx"))
            run.LastResult = Nothing
            run.Manager.TestCurrentAU()
            Assert.DoesNotContain("Exception:", run.Output.ToString())
            Assert.Equal(100, run.LastResult.Score)
            ' After this second grading, Excel is left with no workbook open.
            Assert.Equal(0, excel.Workbooks.Count)
        End Using
    End Sub

    <Fact>
    Public Sub FrozenPanesUnit_WantsColumnsAAndBFrozen_NoneHidden_AndTheViewAtColumnK()
        Using run As New Excel2013Run()
            run.WritePracticeFile()
            run.SetUnitStrings("AU4x6309", "File_SourceName_1", Excel2013Run.PracticeFile, "File_DestinationName_1", Excel2013Run.PracticeFile,
                               "Html_Response_A", "Show the hidden columns", "Html_Response_D", "Freeze two columns",
                               "General_Message_AO", "Close the other workbooks")
            run.StartUnits("4x6309")
            Dim excel As Xl._Application = Excel2013Run.Excel
            ' The learner removes the row split, freezes the panes from a cell and scrolls to column K.
            Dim freezeFrom = Sub(cell As String)
                                 ' Split is turned off first so that FreezePanes splits afresh at
                                 ' the selected cell. Freezing from C1 fixes columns A and B, and
                                 ' from B1 only column A. ScrollColumn 11 puts column K at the
                                 ' left edge of the view.
                                 excel.ActiveWindow.Split = False
                                 excel.Range(cell).Select()
                                 excel.ActiveWindow.FreezePanes = True
                                 excel.ActiveWindow.ScrollColumn = 11
                             End Sub
            ' Columns C through J are hidden while the freeze at C1 is right, and the
            ' hidden-columns response is the one chosen.
            CType(excel.ActiveWorkbook.Sheets(1), Xl.Worksheet).Columns("C:J").Hidden = True
            freezeFrom("C1")
            run.Manager.TestCurrentAU()
            Assert.Equal("Show the hidden columns", run.LastResult.Message)

            run.Manager.StartAgain()
            ' Freezing from B1 fixes only column A, which selects the two-column response.
            freezeFrom("B1")
            run.Manager.TestCurrentAU()
            Assert.Equal("Freeze two columns", run.LastResult.Message)

            run.Manager.StartAgain()
            ' After StartAgain, freezing from C1 satisfies the unit, as the score of 100 below
            ' shows.
            freezeFrom("C1")
            ' Another workbook open: TestComplete asks to close it, and the learner tests once more.
            Dim exercise As Xl.Workbook = excel.ActiveWorkbook
            Dim other As Xl.Workbook = excel.Workbooks.Add()
            exercise.Activate()
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Contains("Message [Warning] Close the other workbooks", run.Output.ToString())
            other.Close()
            excel.Workbooks.Open(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Excel2013Run.ExerciseFolder, Excel2013Run.PracticeFile))
            ' A second test after reopening the copy must write no exception to the output.
            run.Manager.TestCurrentAU()
            Assert.DoesNotContain("Exception:", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub Navigation_GoesToTheNextUnit_StartsAgain_AndQuitsOnlyWhenExcelIsNotBusy()
        Using run As New Excel2013Run()
            run.SetUnitStrings("AU4x6111", "File_SourceName_1", Excel2013Run.PracticeFile, "File_DestinationName_1", Excel2013Run.PracticeFile)
            ' Two ids are started, 4x6110 and then 4x6111. The 4x6111 table is written first so
            ' that the next unit can start.
            Dim excel As Xl._Application = StartSubtractUnit(run, "4x6111")
            run.Manager.StartAgain()
            ' Splitting the output on the InitComplete line and subtracting one counts its
            ' occurrences: one from the start plus one from StartAgain gives 2.
            Assert.Equal(2, Split(run.Output.ToString(), "AU 4x6110 InitComplete: Ok").Length - 1)

            ' While Ready is False, Quit returns False and the busy message from the common table
            ' is shown. Ready is set back so that the later steps and Dispose can go on.
            excel.Ready = False
            Assert.False(run.Manager.Quit())
            Assert.Contains("Excel is busy", run.Output.ToString())
            excel.Ready = True

            run.Manager.GoToNextAU()
            Assert.Equal("4x6111", run.Manager.CurrentAU.Id)
            Assert.Contains("AU 4x6111 InitComplete: Ok", run.Output.ToString())
            Assert.True(run.Manager.Quit())
        End Using
    End Sub

End Class
