' The rules part 003's exercises rest on: PreInit's checks, the error numbers of a failing phase, the
' user settings PreInit changes and TestComplete puts back, the PreTest checks and the Paths.
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports Xl = Microsoft.Office.Interop.Excel
Imports AuResources = TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

Public Class RuleTests

    <Fact>
    Public Sub PreInit_StopsWhenExcel2013IsNotInstalledOrHasNeverBeenStarted()
        Using run As New Excel2013Run()
            run.SetSubtractStrings()
            ' Listing the Excel 2013 ProgID as unregistered brings up the not-installed message.
            ' It is removed in Finally so that a throwing start does not leave it listed for other
            ' tests.
            ComRegistry.ClassRegistry.Unregistered.Add("Excel.Application.15")
            Try
                run.StartUnits("4x6110")
            Finally
                ComRegistry.ClassRegistry.Unregistered.Remove("Excel.Application.15")
            End Try
            Assert.Contains("AU 4x6110 PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
            Assert.Contains("Message [Warning] Excel 2013 is not installed", run.Output.ToString())
            ' The manager is disposed so that the next start runs PreInit again from the
            ' beginning.
            run.Manager.Dispose()

            ' Deleting the Excel key that SetFirstRunKey wrote triggers the never-started message.
            ' Neither stopped start leaves an Excel running.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\15.0\Excel")
            run.StartUnits("4x6110")
            Assert.Contains("Message [Warning] Excel 2013 has never been started", run.Output.ToString())
            Assert.Empty(Xl._Application.Running)
        End Using
    End Sub

    <Fact>
    Public Sub FailingPhase_IsReportedWithTheUnitsErrorNumber()
        Using run As New Excel2013Run()
            run.SetSubtractStrings()
            run.StartUnits("4x6110")
            ' No practice file in the source folder: Init can't copy it.
            Assert.Contains("Exception: [12360281] TelbeFen.Common.Exceptions.WindowsApplicationException", run.Output.ToString())
            Assert.DoesNotContain("AU 4x6110 Init:", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_PutsBackTheScreenTipsAndCommentIndicatorPreInitFound()
        Using run As New Excel2013Run()
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Common\Toolbars")
                ' The user's value is set before the start. While the unit runs it reads 0, and
                ' after grading it reads 2 again.
                key.SetValue("ScreenTipScheme", 2, RegistryValueKind.DWord)
            End Using
            run.WritePracticeFile()
            run.SetSubtractStrings()
            run.StartUnits("4x6110")
            Dim toolbars As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars")
            Assert.Equal(0, CInt(toolbars.GetValue("ScreenTipScheme")))
            ' The learner's change to the comment indicator does not outlast grading: it reads
            ' xlCommentIndicatorOnly again after TestCurrentAU.
            Excel2013Run.Excel.DisplayCommentIndicator = Xl.XlCommentDisplayMode.xlNoIndicator

            run.Manager.TestCurrentAU()
            Assert.Equal(2, CInt(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars").GetValue("ScreenTipScheme")))
            Assert.Equal(Xl.XlCommentDisplayMode.xlCommentIndicatorOnly, Excel2013Run.Excel.DisplayCommentIndicator)
            ' Grading also closes the exercise, so no workbook is left open.
            Assert.Equal(0, Excel2013Run.Excel.Workbooks.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PreTest_WaitsWhileExcelIsBusy_AndRefusesAnAmountThatIsNoLongerANumber()
        Using run As New Excel2013Run()
            run.WritePracticeFile()
            run.SetSubtractStrings()
            ' The unit's table gets General_Message_D, the message the assertions below expect
            ' when an amount is not a number.
            run.SetUnitStrings("AU4x6110", "File_SourceName_1", Excel2013Run.PracticeFile, "File_DestinationName_1", Excel2013Run.PracticeFile,
                               "General_Message_D", "B5 and C5 must hold numbers")
            run.StartUnits("4x6110")
            Dim excel As Xl._Application = Excel2013Run.Excel
            excel.Ready = False
            ' With Excel busy, PreTest asks the learner to wait and gives no grade.
            run.Manager.TestCurrentAU()
            Assert.Contains("AU 4x6110 PreTest: ShowDialogAndWaitForManualAction", run.Output.ToString())
            Assert.Contains("Message [Warning] Excel is busy", run.Output.ToString())

            excel.Ready = True
            ' Text in C5 makes PreTest restart the exercise instead of grading it, so LastResult
            ' stays Nothing.
            CType(excel.ActiveWorkbook.Sheets(1), Xl.Worksheet).Range("C5").Value = "four hundred"
            run.Manager.TestCurrentAU()
            Assert.Contains("AU 4x6110 PreTest: ShowDialogAndStartAgain", run.Output.ToString())
            Assert.Contains("Message [Warning] B5 and C5 must hold numbers", run.Output.ToString())
            Assert.Null(run.LastResult)
        End Using
    End Sub

    <Fact>
    Public Sub Paths_PlaceTheWorkInTheDocumentsAndTheTemplatesInExcel2013sPersonalTemplates()
        Using run As New Excel2013Run()
            run.SetSubtractStrings()
            ' The resource folder is set so that an AuResources built directly, with no started
            ' component, reads the table SetSubtractStrings wrote.
            TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager.ResourceFolder = run.ResourceFolder
            Dim resources As New AuResources("AU4x6110", GetType(Paths).Assembly)
            Dim documents As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            Dim paths As New Paths()
            ' With no PersonalTemplates value, the template folder is Documents, then the
            ' Custom_Office_Templates string, then the Templates_Folder string.
            Assert.Equal(Path.Combine(documents, Excel2013Run.ExerciseFolder), paths(resources))
            Assert.Equal(Path.Combine(documents, Excel2013Run.ExerciseFolder, "Subtract.xlsx"), paths.WorkingFile(resources, "Subtract.xlsx"))
            Assert.Equal(Path.Combine(documents, "Custom Office Templates", "Templates"), paths.TemplateFolder(resources))

            ' Once Excel's Options key names a personal templates folder, Templates_Folder is
            ' appended to that folder instead. The key is deleted afterwards so later tests see
            ' the default again.
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Excel\Options")
                key.SetValue("PersonalTemplates", Path.Combine(run.Folder, "Mine"))
            End Using
            Assert.Equal(Path.Combine(run.Folder, "Mine", "Templates"), paths.TemplateFolder(resources))
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\15.0\Excel\Options")
        End Using
    End Sub

End Class
