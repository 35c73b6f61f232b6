' Part 007 (PowerPoint 2016) through the example host's start: the component Manager created and
' driven as the host drives it, the learner's work done on the stand-in PowerPoint or the animation's
' variables.
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Ppt = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Each test owns a PowerPointRun, whose constructor writes the first-run key and the Component
''' table and whose Dispose quits every running PowerPoint; each unit's table repeats the common
''' strings through SetUnitStrings.
''' </summary>
Public Class PowerPointTests

    ''' <summary>
    ''' PowerPoint's list of recent folders, saved by PreInit and written back by TestComplete.
    ''' </summary>
    Private Const RecentFolders As String = "Software\Microsoft\Office\16.0\PowerPoint\RecentFolderList"
    Private Const Dictionaries As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"

    ''' <summary>AU2x8117 asks the learner to run the slide show and show its third slide.</summary>
    Private Shared Sub StartSlideShowUnit(run As PowerPointRun)
        ' Five slides, so the third slide the unit asks for exists.
        run.WritePractice(5)
        ' These three responses are the unit's failure messages; with nothing done, the first
        ' grade is expected to carry Html_Response_SRF.
        run.SetUnitStrings("AU2x8117", "Html_Response_SRF", "Run the slide show", "Html_Response_B", "Show the third slide", "Html_Response_C", "Show the exercise")
        run.StartUnits("2x8117")
    End Sub

    <Fact>
    Public Sub InteractiveUnit_GivesFullScoreOnlyForTheLearnersWork()
        Using run As New PowerPointRun()
            StartSlideShowUnit(run)
            Assert.Contains("AU 2x8117 InitComplete: Ok", run.Output.ToString())
            ' Graded before any slide show has run, so the score is 0.
            run.Manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("Run the slide show", run.LastResult.Message)

            ' StartAgain comes first, so the second grade is made on a new unit; the show is run
            ' on the presentation the component opened and moved to slide 3.
            run.Manager.StartAgain()
            Dim show As Ppt.SlideShowWindow = PowerPointRun.PowerPoint.ActivePresentation.SlideShowSettings.Run()
            show.View.GotoSlide(3)
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Well done", run.LastResult.Message)
        End Using
    End Sub

    ''' <summary>AU2x888003 grades the animation's Bravo variable.</summary>
    Private Shared Sub SetAnimationUnit(run As PowerPointRun, unit As String)
        ' The unit id names both the folder under AnimationFolder and the Var_AnimComp_Reference
        ' value, and its page is the HtmlContainer_FileName written here.
        Directory.CreateDirectory(Path.Combine(run.AnimationFolder, unit))
        File.WriteAllText(Path.Combine(run.AnimationFolder, unit, "index.html"), "<html></html>")
        run.SetUnitStrings("AU" & unit, "Var_AnimComp_Reference", unit, "HtmlContainer_FileName", "index.html", "Title", "PowerPoint")
    End Sub

    <Fact>
    Public Sub HtmlUnit_IsGradedFromTheAnimationsVariables()
        Using run As New PowerPointRun()
            SetAnimationUnit(run, "2x888003")
            ' The two messages the animation unit can answer with: the Bravo text for success and
            ' Html_Response_A_AnimComp for failure.
            run.SetStrings("Component", "Html_WellDone_AnimComp", "Bravo!", "Html_Response_A_AnimComp", "Not yet")
            run.StartUnits("2x888003")
            ' The variable is set after StartUnits, on the page HtmlContainerManager.Open returns
            ' for the running unit.
            HtmlContainerManager.Open.InvokeMember("flash", "SetVariable", "Bravo", "false")
            run.Manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("Not yet", run.LastResult.Message)

            run.Manager.StartAgain()
            ' Open is read again after StartAgain, so the variable is set on the new unit's page.
            HtmlContainerManager.Open.InvokeMember("flash", "SetVariable", "Bravo", "true")
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Bravo!", run.LastResult.Message)
        End Using
    End Sub

    <Fact>
    Public Sub Navigation_GoesToTheNextUnitStartsAgainAndQuitsOnlyWhenPowerPointIsFree()
        Using run As New PowerPointRun()
            SetAnimationUnit(run, "2x888004")
            run.WritePractice(5)
            ' With no extra keys, 2x8117 gets only the common strings, which is enough for its
            ' InitComplete.
            run.SetUnitStrings("AU2x8117")
            ' The animation unit comes first, so StartAgain is checked on it and GoToNextAU moves
            ' on to 2x8117.
            run.StartUnits("2x888004", "2x8117")
            Dim first = run.Manager.CurrentAU
            run.Manager.StartAgain()
            ' A new object with the same Id: StartAgain replaces the unit but stays on it.
            Assert.NotSame(first, run.Manager.CurrentAU)
            Assert.Equal("2x888004", run.Manager.CurrentAU.Id)
            run.Manager.GoToNextAU()
            Assert.Equal("2x8117", run.Manager.CurrentAU.Id)
            Assert.Contains("AU 2x8117 InitComplete: Ok", run.Output.ToString())

            ' A dialog box open in PowerPoint keeps the learner in the exercise.
            PowerPointRun.PowerPoint.ModalDialog = "Find"
            Assert.False(run.Manager.Quit())
            Assert.Contains("Message [Warning] PowerPoint is busy", run.Output.ToString())
            PowerPointRun.PowerPoint.ModalDialog = Nothing
            Assert.True(run.Manager.Quit())
        End Using
    End Sub

    <Fact>
    Public Sub PreInit_StopsWhenPowerPointWasNeverStarted()
        Using run As New PowerPointRun()
            ' Deleting the key the constructor wrote makes PowerPoint look never started, so
            ' PreInit is expected to stop with General_Message_J and start no PowerPoint.
            Registry.CurrentUser.DeleteSubKeyTree(PowerPointRun.FirstRunKey)
            StartSlideShowUnit(run)
            Assert.Contains("AU 2x8117 PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
            Assert.Contains("Message [Warning] PowerPoint was never started", run.Output.ToString())
            Assert.Empty(Ppt.Application.Running)
        End Using
    End Sub

    <Fact>
    Public Sub PhaseError_IsWrappedWithTheUnitsErrorNumber()
        Using run As New PowerPointRun()
            ' No practice file: Init cannot copy it.
            run.SetUnitStrings("AU2x8117")
            run.StartUnits("2x8117")
            Assert.Contains("Exception: [74531530] TelbeFen.Common.Exceptions.WindowsApplicationException", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_RestoresTheFoldersPreInitSaved()
        Using run As New PowerPointRun()
            ' DeleteValue with False does not throw when PictureDir is absent, so the value is
            ' missing before the start either way.
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RecentFolders)
                key.SetValue("Default", "/home/learner/Slides")
                key.DeleteValue("PictureDir", False)
            End Using
            StartSlideShowUnit(run)
            Dim working As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), PowerPointRun.ExerciseFolder)
            ' While the unit runs, Default points at the exercise folder under Documents, and the
            ' practice file has been copied under File_DestinationName_1.
            Assert.Equal(working, Registry.CurrentUser.OpenSubKey(RecentFolders).GetValue("Default"))
            Assert.True(File.Exists(Path.Combine(working, "Exercise.pptx")))

            ' After TestCurrentAU, Default is back to the learner's path and PictureDir is still
            ' absent, so the restore adds no value that was missing before.
            run.Manager.TestCurrentAU()
            Assert.Equal("/home/learner/Slides", Registry.CurrentUser.OpenSubKey(RecentFolders).GetValue("Default"))
            Assert.Null(Registry.CurrentUser.OpenSubKey(RecentFolders).GetValue("PictureDir"))
        End Using
    End Sub

    <Fact>
    Public Sub OutlineUnit_WantsAVisibleThreePointDashedOutline()
        Using run As New PowerPointRun()
            run.WritePractice(4)
            ' Var_TagLine and the three responses set the outline the unit grades on slide 2;
            ' weight and dash are correct in both passes, and only visibility changes.
            run.SetUnitStrings("AU2x8309", "Var_TagLine", "JALRALOR1", "Html_Response_A", "Show the outline", "Html_Response_SRF", "Make it 3 points", "Html_Response_C", "Make it dashed")
            run.StartUnits("2x8309")
            ' A visible outline is expected to get "Well done" and a hidden one Html_Response_A;
            ' StartAgain at the end of each pass gives the next pass a new unit.
            For Each visible As Microsoft.Office.Core.MsoTriState In {Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse}
                ' The line is read again in each pass, after the previous StartAgain.
                Dim line As Ppt.LineFormat = PowerPointRun.PowerPoint.ActivePresentation.Slides(2).Shapes(1).Line
                line.Weight = 3
                line.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineSysDash
                line.Visible = visible
                run.Manager.TestCurrentAU()
                Assert.Equal(If(visible = Microsoft.Office.Core.MsoTriState.msoTrue, "Well done", "Show the outline"), run.LastResult.Message)
                run.Manager.StartAgain()
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PreTest_AsksToWaitWhilePowerPointIsBusyAndToStartAgainWhenSlidesWereAdded_TestCompleteClearsTheExerciseFolderOncePowerPointIsClosed()
        Using run As New PowerPointRun()
            StartSlideShowUnit(run)
            Dim presentation As Ppt.Presentation = PowerPointRun.PowerPoint.ActivePresentation
            ' A Replace dialog keeps PowerPoint busy, so PreTest waits; it is cleared before the
            ' slide-count check.
            PowerPointRun.PowerPoint.ModalDialog = "Replace"
            run.Manager.TestCurrentAU()
            Assert.Contains("AU 2x8117 PreTest: ShowDialogAndWaitForManualAction", run.Output.ToString())
            PowerPointRun.PowerPoint.ModalDialog = Nothing

            ' A sixth slide after the five written makes PreTest ask for a start again, with
            ' General_Message_B.
            presentation.Slides.Add(6, Ppt.PpSlideLayout.ppLayoutBlank)
            run.Manager.TestCurrentAU()
            Assert.Contains("AU 2x8117 PreTest: ShowDialogAndStartAgain", run.Output.ToString())
            Assert.Contains("Message [Warning] Slides were added or deleted", run.Output.ToString())

            ' The learner closes PowerPoint: TestComplete then deletes the files left in the exercise folder.
            Dim notes As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), PowerPointRun.ExerciseFolder, "Notes.txt")
            ' The notes file is created by the test, not by the unit; after PowerPoint is closed
            ' the test expects General_Message_AM, then Quit to clear the exercise folder.
            File.WriteAllText(notes, "learner's notes")
            PowerPointRun.PowerPoint.Quit()
            run.Manager.TestCurrentAU()
            Assert.Contains("Message [Warning] PowerPoint was closed", run.Output.ToString())
            Assert.True(run.Manager.Quit())
            Assert.False(File.Exists(notes))
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_RemovesTheLearnersWordFromTheUsersDictionaryAndKeepsItsLines()
        Using run As New PowerPointRun()
            ' The user's dictionary is written in UTF-16 with CRLF line ends and listed as entry
            ' "1" in the registry.
            Dim dictionary As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "UProof", "CUSTOM.DIC")
            Directory.CreateDirectory(Path.GetDirectoryName(dictionary))
            File.WriteAllText(dictionary, "Alpha" & vbCrLf & "Sliide" & vbCrLf & "Beta" & vbCrLf, Text.Encoding.Unicode)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(Dictionaries)
                key.SetValue("1", "CUSTOM.DIC")
            End Using
            Try
                run.WritePractice(5)
                ' Sliide is in the user's file and Titel is not; after Quit only the Sliide line
                ' is expected to be gone, with the other lines, their order and their line ends
                ' kept.
                run.SetUnitStrings("AU2x8114", "Var_WrongWord1", "Sliide", "Var_WrongWord2", "Titel")
                run.StartUnits("2x8114")
                Assert.Contains("AU 2x8114 InitComplete: Ok", run.Output.ToString())
                Assert.True(run.Manager.Quit())
                ' The file is read back with the encoding it was written in, so the comparison
                ' also covers the encoding.
                Assert.Equal("Alpha" & vbCrLf & "Beta" & vbCrLf, File.ReadAllText(dictionary, Text.Encoding.Unicode))
            Finally
                ' Finally removes the registry list even when an assert fails; the dictionary file
                ' itself stays where it is.
                Registry.CurrentUser.DeleteSubKeyTree(Dictionaries)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Paths_EmptyTheTemplatesFolderPowerPointsOptionsName()
        Using run As New PowerPointRun()
            Dim documents As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            ' Two templates folders: one that PowerPoint's option will name, under run.Folder, and
            ' the usual one under Documents.
            Dim personal As String = Path.Combine(run.Folder, "Templates")
            Dim usual As String = Path.Combine(documents, "Custom Office Templates", "JALRALOR")
            Directory.CreateDirectory(Path.Combine(personal, "JALRALOR"))
            Directory.CreateDirectory(usual)
            File.WriteAllText(Path.Combine(personal, "JALRALOR", "left.potx"), "")
            File.WriteAllText(Path.Combine(usual, "kept.potx"), "")
            ' With PersonalTemplates pointing at the first folder, its JALRALOR file is expected
            ' to be deleted while the usual folder's file stays, so the folder emptied follows the
            ' option.
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(PowerPointRun.FirstRunKey & "\Options")
                key.SetValue("PersonalTemplates", personal)
            End Using
            Try
                StartSlideShowUnit(run)
                Assert.False(File.Exists(Path.Combine(personal, "JALRALOR", "left.potx")))
                Assert.True(File.Exists(Path.Combine(usual, "kept.potx")))
            Finally
                ' The Options key is removed even when an assert fails, so later runs use the
                ' usual templates folder.
                Registry.CurrentUser.DeleteSubKeyTree(PowerPointRun.FirstRunKey & "\Options")
            End Try
        End Using
    End Sub

End Class
