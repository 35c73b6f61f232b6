' Part 011 (PowerPoint 2013) through the example host's start: the component Manager created and
' driven as the host drives it, the learner's work done on the stand-in PowerPoint or the animation's
' variables.
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Ppt = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Every test builds its own PowerPoint2013Run inside a Using block and reads what the component
''' did from run.Output and run.LastResult.
''' </summary>
Public Class PowerPoint2013Tests

    ''' <summary>
    ''' PreInit points this key's Default value at the working folder, and TestComplete restores the
    ''' values that were there before.
    ''' </summary>
    Private Const RecentFolders As String = "Software\Microsoft\Office\15.0\PowerPoint\RecentFolderList"
    ''' <summary>
    ''' Lists the user's custom dictionary files; the dictionary test registers CUSTOM.DIC under the
    ''' value name "1".
    ''' </summary>
    Private Const Dictionaries As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"

    ''' <summary>AU2x6117 asks the learner to run the slide show and show its third slide.</summary>
    Private Shared Sub StartSlideShowUnit(run As PowerPoint2013Run)
        ' Five practice slides, so the third slide the unit asks for exists.
        run.WritePractice(5)
        run.SetUnitStrings("AU2x6117", "Html_Response_A", "Run the slide show", "Html_Response_B", "Show the third slide", "Html_Response_C", "Show the exercise")
        run.StartUnits("2x6117")
    End Sub

    <Fact>
    Public Sub InteractiveUnit_GivesFullScoreOnlyForTheLearnersWork()
        Using run As New PowerPoint2013Run()
            StartSlideShowUnit(run)
            Assert.Contains("AU 2x6117 InitComplete: Ok", run.Output.ToString())
            run.Manager.TestCurrentAU()
            ' Before the learner does anything, the unit scores 0 with Html_Response_A.
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("Run the slide show", run.LastResult.Message)

            run.Manager.StartAgain()
            ' After StartAgain, the slide show is run on the restarted presentation, and its third
            ' slide gives 100 with HtmlWellDone's text.
            Dim show As Ppt.SlideShowWindow = PowerPoint2013Run.PowerPoint.ActivePresentation.SlideShowSettings.Run()
            show.View.GotoSlide(3)
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Well done", run.LastResult.Message)
        End Using
    End Sub

    ''' <summary>AU2x688003 grades the animation's Bravo variable.</summary>
    Private Shared Sub SetAnimationUnit(run As PowerPoint2013Run, unit As String)
        ' The animation's page sits in a folder named after the unit, and Var_AnimComp_Reference
        ' names that folder.
        Directory.CreateDirectory(Path.Combine(run.AnimationFolder, unit))
        File.WriteAllText(Path.Combine(run.AnimationFolder, unit, "index.html"), "<html></html>")
        run.SetUnitStrings("AU" & unit, "Var_AnimComp_Reference", unit, "HtmlContainer_FileName", "index.html", "Title", "PowerPoint")
    End Sub

    <Fact>
    Public Sub HtmlUnit_IsGradedFromTheAnimationsVariables()
        Using run As New PowerPoint2013Run()
            SetAnimationUnit(run, "2x688003")
            ' Grading messages for animation units are read from the Component table, not from the
            ' unit's table.
            run.SetStrings("Component", "Html_WellDone_AnimComp", "Bravo!", "Html_Response_A_AnimComp", "Not yet")
            run.StartUnits("2x688003")
            ' The learner's result reaches the component only through the animation's Bravo
            ' variable; "false" gives 0 with "Not yet".
            HtmlContainerManager.Open.InvokeMember("flash", "SetVariable", "Bravo", "false")
            run.Manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("Not yet", run.LastResult.Message)

            run.Manager.StartAgain()
            ' After StartAgain, Bravo set to "true" gives 100 with "Bravo!".
            HtmlContainerManager.Open.InvokeMember("flash", "SetVariable", "Bravo", "true")
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Bravo!", run.LastResult.Message)
        End Using
    End Sub

    <Fact>
    Public Sub UnitIdNamingNoClass_IsRunByTheFactorysModelUnit()
        Using run As New PowerPoint2013Run()
            run.WritePractice(3)
            ' The table is written under "_AUModel", because the unit id 2x9999 has no class of
            ' its own.
            run.SetUnitStrings("_AUModel")
            run.StartUnits("2x9999")
            Assert.Contains("AU 2x9999 InitComplete: Ok", run.Output.ToString())
            run.Manager.TestCurrentAU()
            ' The model unit reaches InitComplete and scores 100 without any action by the
            ' learner.
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub Navigation_GoesToTheNextUnitStartsAgainAndQuitsOnlyWhenPowerPointIsFree()
        Using run As New PowerPoint2013Run()
            SetAnimationUnit(run, "2x688004")
            run.WritePractice(5)
            run.SetUnitStrings("AU2x6117")
            run.StartUnits("2x688004", "2x6117")
            Dim first = run.Manager.CurrentAU
            run.Manager.StartAgain()
            ' StartAgain builds a new unit object with the same id rather than resetting the old
            ' one.
            Assert.NotSame(first, run.Manager.CurrentAU)
            Assert.Equal("2x688004", run.Manager.CurrentAU.Id)
            run.Manager.GoToNextAU()
            Assert.Equal("2x6117", run.Manager.CurrentAU.Id)
            Assert.Contains("AU 2x6117 InitComplete: Ok", run.Output.ToString())

            ' A dialog box open in PowerPoint keeps the learner in the exercise.
            PowerPoint2013Run.PowerPoint.ModalDialog = "Find"
            Assert.False(run.Manager.Quit())
            Assert.Contains("Message [Warning] PowerPoint is busy", run.Output.ToString())
            PowerPoint2013Run.PowerPoint.ModalDialog = Nothing
            Assert.True(run.Manager.Quit())
        End Using
    End Sub

    <Fact>
    Public Sub PreInit_StopsWhenPowerPoint2013IsNotInstalledOrWasNeverStarted()
        Using run As New PowerPoint2013Run()
            ' Unregistering the 2013 ProgID makes PreInit find PowerPoint not installed; Finally
            ' re-registers it even if the start throws, so the second block and later tests see it
            ' again.
            ComRegistry.ClassRegistry.Unregistered.Add("PowerPoint.Application.15")
            Try
                StartSlideShowUnit(run)
            Finally
                ComRegistry.ClassRegistry.Unregistered.Remove("PowerPoint.Application.15")
            End Try
            Assert.Contains("AU 2x6117 PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
            Assert.Contains("Message [Warning] PowerPoint is not installed", run.Output.ToString())
        End Using
        Using run As New PowerPoint2013Run()
            Registry.CurrentUser.DeleteSubKeyTree(PowerPoint2013Run.FirstRunKey)
            StartSlideShowUnit(run)
            Assert.Contains("AU 2x6117 PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
            Assert.Contains("Message [Warning] PowerPoint was never started", run.Output.ToString())
            Assert.Empty(Ppt.Application.Running)
        End Using
    End Sub

    <Fact>
    Public Sub PhaseError_IsWrappedWithTheUnitsErrorNumber()
        Using run As New PowerPoint2013Run()
            ' No practice file: Init cannot copy it.
            run.SetUnitStrings("AU2x6117")
            run.StartUnits("2x6117")
            ' Without WritePractice, Init has nothing to copy, and the phase's exception is
            ' reported wrapped with the unit's number.
            Assert.Contains("Exception: [22492506] TelbeFen.Common.Exceptions.WindowsApplicationException", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_RestoresTheFoldersPreInitSaved()
        Using run As New PowerPoint2013Run()
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RecentFolders)
                key.SetValue("Default", "/home/learner/Slides")
                key.DeleteValue("PictureDir", False)
            End Using
            StartSlideShowUnit(run)
            Dim working As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), PowerPoint2013Run.ExerciseFolder)
            ' After the start, Default points at the working folder, where Init copied the
            ' practice as File_DestinationName_1.
            Assert.Equal(working, Registry.CurrentUser.OpenSubKey(RecentFolders).GetValue("Default"))
            Assert.True(File.Exists(Path.Combine(working, "Exercise.pptx")))

            run.Manager.TestCurrentAU()
            Assert.Equal("/home/learner/Slides", Registry.CurrentUser.OpenSubKey(RecentFolders).GetValue("Default"))
            Assert.Null(Registry.CurrentUser.OpenSubKey(RecentFolders).GetValue("PictureDir"))
        End Using
    End Sub

    <Fact>
    Public Sub FinalUnit_WantsThePresentationMarkedFinalAndRestoresTheFolders()
        Using run As New PowerPoint2013Run()
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RecentFolders)
                key.SetValue("Default", "/home/learner/Slides")
            End Using
            run.WritePractice(5)
            run.SetUnitStrings("AU2x6610", "Html_Response_A", "Mark it as final")
            run.StartUnits("2x6610")
            ' Marking the presentation final is enough for 100, and the test still restores the
            ' Default folder.
            PowerPoint2013Run.PowerPoint.ActivePresentation.Final = True
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("/home/learner/Slides", Registry.CurrentUser.OpenSubKey(RecentFolders).GetValue("Default"))
        End Using
    End Sub

    <Fact>
    Public Sub OutlineUnit_WantsAVisibleThreePointDashedOutline()
        Using run As New PowerPoint2013Run()
            run.WritePractice(4)
            run.SetUnitStrings("AU2x6309", "Var_TagLine", "JALRALOR1", "Html_Response_A", "Show the outline", "Html_Response_B", "Make it 3 points", "Html_Response_C", "Make it dashed")
            run.StartUnits("2x6309")
            ' Same weight and dash on both passes; only a visible outline passes, and a hidden one
            ' gives Html_Response_A.
            For Each visible As Microsoft.Office.Core.MsoTriState In {Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse}
                ' The line is read inside the loop so the second pass works on the presentation
                ' current after StartAgain.
                Dim line As Ppt.LineFormat = PowerPoint2013Run.PowerPoint.ActivePresentation.Slides(2).Shapes(1).Line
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
    Public Sub PreTest_AsksToWaitWhilePowerPointIsBusyAndToStartAgainWhenSlidesWereAdded()
        Using run As New PowerPoint2013Run()
            StartSlideShowUnit(run)
            Dim presentation As Ppt.Presentation = PowerPoint2013Run.PowerPoint.ActivePresentation
            ' A modal dialog makes PreTest show its dialog and wait for the learner.
            PowerPoint2013Run.PowerPoint.ModalDialog = "Replace"
            run.Manager.TestCurrentAU()
            Assert.Contains("AU 2x6117 PreTest: ShowDialogAndWaitForManualAction", run.Output.ToString())
            PowerPoint2013Run.PowerPoint.ModalDialog = Nothing

            ' A sixth slide on the five-slide practice makes PreTest ask for a fresh start with
            ' General_Message_B.
            presentation.Slides.Add(6, Ppt.PpSlideLayout.ppLayoutBlank)
            run.Manager.TestCurrentAU()
            Assert.Contains("AU 2x6117 PreTest: ShowDialogAndStartAgain", run.Output.ToString())
            Assert.Contains("Message [Warning] Slides were added or deleted", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub PreTest_AsksToStartAgainUntilTheThemeIsFacette()
        Using run As New PowerPoint2013Run()
            run.WritePractice(5)
            run.SetUnitStrings("AU2x6202", "General_Message_F", "Apply the Facet theme")
            run.StartUnits("2x6202")
            run.Manager.TestCurrentAU()
            Assert.Contains("Message [Warning] Apply the Facet theme", run.Output.ToString())

            Dim fonts = PowerPoint2013Run.PowerPoint.ActivePresentation.SlideMaster.Theme.ThemeFontScheme
            fonts.MajorFont(Microsoft.Office.Core.MsoFontLanguageIndex.msoThemeLatin).Name = "Trebuchet MS"
            fonts.MinorFont(Microsoft.Office.Core.MsoFontLanguageIndex.msoThemeLatin).Name = "Trebuchet MS"
            ' Only output written after this point is checked, because the first test's warning is
            ' already in the output.
            Dim before As Integer = run.Output.ToString().Length
            run.Manager.TestCurrentAU()
            Assert.Contains("AU 2x6202 PreTest", run.Output.ToString().Substring(before))
            Assert.DoesNotContain("Apply the Facet theme", run.Output.ToString().Substring(before))
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_RemovesTheLearnersWordFromTheUsersDictionaryAndKeepsItsLines()
        Using run As New PowerPoint2013Run()
            Dim dictionary As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "UProof", "CUSTOM.DIC")
            Directory.CreateDirectory(Path.GetDirectoryName(dictionary))
            ' UTF-16 text with the learner's word between two other entries, so the test shows
            ' that only that line goes and the trailing line break stays.
            File.WriteAllText(dictionary, "Alpha" & vbCrLf & "Sliide" & vbCrLf & "Beta" & vbCrLf, Text.Encoding.Unicode)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(Dictionaries)
                key.SetValue("1", "CUSTOM.DIC")
            End Using
            Try
                run.WritePractice(5)
                run.SetUnitStrings("AU2x6114", "Var_WrongWord1", "Sliide", "Var_WrongWord2", "Titel")
                run.StartUnits("2x6114")
                Assert.Contains("AU 2x6114 InitComplete: Ok", run.Output.ToString())
                ' The dictionary is cleaned by the time Quit returns True.
                Assert.True(run.Manager.Quit())
                Assert.Equal("Alpha" & vbCrLf & "Beta" & vbCrLf, File.ReadAllText(dictionary, Text.Encoding.Unicode))
            Finally
                ' Runs whether or not the assertions pass, so the dictionary list does not reach
                ' later tests.
                Registry.CurrentUser.DeleteSubKeyTree(Dictionaries)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Paths_EmptyTheTemplatesFolderPowerPointsOptionsName()
        Using run As New PowerPoint2013Run()
            Dim documents As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            Dim personal As String = Path.Combine(run.Folder, "Templates")
            Dim usual As String = Path.Combine(documents, "Custom Office Templates", "JALRALOR")
            Directory.CreateDirectory(Path.Combine(personal, "JALRALOR"))
            Directory.CreateDirectory(usual)
            File.WriteAllText(Path.Combine(personal, "JALRALOR", "left.potx"), "")
            File.WriteAllText(Path.Combine(usual, "kept.potx"), "")
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(PowerPoint2013Run.FirstRunKey & "\Options")
                ' PowerPoint's PersonalTemplates option names run.Folder\Templates, so the start
                ' must empty its JALRALOR subfolder and leave the one under Documents untouched.
                key.SetValue("PersonalTemplates", personal)
            End Using
            Try
                StartSlideShowUnit(run)
                Assert.False(File.Exists(Path.Combine(personal, "JALRALOR", "left.potx")))
                Assert.True(File.Exists(Path.Combine(usual, "kept.potx")))
            Finally
                ' Removes the option so later runs use the default template location.
                Registry.CurrentUser.DeleteSubKeyTree(PowerPoint2013Run.FirstRunKey & "\Options")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TemplateUnit_CountsTheSlidesOfTheSavedTemplateInItsMessage()
        Using run As New PowerPoint2013Run()
            run.WritePractice(5)
            run.SetUnitStrings("AU2x6601", "File_DestinationName_3", "Mine", "Html_Response_A", "Save the template", "Html_Response_D", "Keep one slide, not #1")
            run.StartUnits("2x6601")
            ' File_DestinationName_3 "Mine" names the template the unit looks for under
            ' Documents\Custom Office Templates\JALRALOR.
            Dim template As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Custom Office Templates", "JALRALOR", "Mine.potx")
            ' The learner saves a template whose single slide isn't the exercise's.
            Dim saved As New Ppt.Presentation()
            saved.Designs.Add("Office Theme")
            saved.Slides.Add(1, Ppt.PpSlideLayout.ppLayoutTitle)
            saved.SaveAs(template)
            run.Manager.TestCurrentAU()
            ' The test expects "#1" to come out as "1", the one slide the saved template holds.
            Assert.Equal("Keep one slide, not 1", run.LastResult.Message)
        End Using
    End Sub

    <Fact>
    Public Sub TwoDesignsUnit_AsksToStartAgainWhenTheFirstDesignsLayoutsAreReordered()
        Using run As New PowerPoint2013Run()
            ' The practice: five slides on two designs whose layouts all have a shape to tag (no blank one).
            Dim practice As New Ppt.Presentation()
            For Each theme As String In {"Office Theme", "Facet"}
                ' ToArray takes a copy of the layouts first, so deleting a shapeless layout does
                ' not disturb the loop.
                For Each layout As Ppt.CustomLayout In practice.Designs.Add(theme).SlideMaster.CustomLayouts.Cast(Of Ppt.CustomLayout).ToArray()
                    If layout.Shapes.Count = 0 Then layout.Delete()
                Next
            Next
            For i As Integer = 1 To 5
                practice.Slides.Add(i, Ppt.PpSlideLayout.ppLayoutTitle)
            Next
            practice.SaveAs(Path.Combine(run.SourceFolder, "Practice.pptx"))
            run.SetUnitStrings("AU2x6506")
            run.StartUnits("2x6506")
            ' The learner swaps the first two layouts of the first design.
            Dim layouts As Ppt.CustomLayouts = PowerPoint2013Run.PowerPoint.ActivePresentation.Designs(1).SlideMaster.CustomLayouts
            layouts(1).Shapes(1).Tags.Add("Identite", "JALRALOR2")
            ' Swapping the two tag values makes the first two layouts look reordered, so PreTest
            ' asks for a fresh start.
            layouts(2).Shapes(1).Tags.Add("Identite", "JALRALOR1")
            run.Manager.TestCurrentAU()
            Assert.Contains("AU 2x6506 PreTest: ShowDialogAndStartAgain", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub OutlineUnit_IsTestedAgainOnceTheLearnerHasClosedAnotherPresentation()
        Using run As New PowerPoint2013Run()
            run.WritePractice(4)
            run.SetUnitStrings("AU2x6309", "Var_TagLine", "JALRALOR1", "General_Message_AO", "Close the other presentations")
            run.StartUnits("2x6309")
            Dim exercise As Ppt.Presentation = PowerPoint2013Run.PowerPoint.ActivePresentation
            Dim other As Ppt.Presentation = PowerPoint2013Run.PowerPoint.Presentations.Add()
            ' A second open presentation makes the unit warn with General_Message_AO even though
            ' the exercise window is active.
            exercise.Windows(1).Activate()
            run.Manager.TestCurrentAU()
            Assert.Contains("Message [Warning] Close the other presentations", run.Output.ToString())
            ' The exercise is not over: the learner closes the other presentation, opens the exercise again and tests.
            other.Close()
            ' Reopened from the working folder, where Init placed Exercise.pptx; the second test
            ' must then run without any exception in the output.
            PowerPoint2013Run.PowerPoint.Presentations.Open(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), PowerPoint2013Run.ExerciseFolder, "Exercise.pptx"))
            run.Manager.TestCurrentAU()
            Assert.DoesNotContain("Exception:", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub HyperlinkUnit_WantsALinkOnTheTextToTheLastSlide()
        Using run As New PowerPoint2013Run()
            run.WritePractice(5)
            run.SetUnitStrings("AU2x6416", "Var_TextLinkSlide1", "Slide 1", "Var_TextSlide5", "Slide 5",
                               "Html_Response_A", "Link the text", "Html_Response_B", "Keep the text", "Html_Response_C", "Link to the last slide", "Html_Response_D", "Add a link")
            run.StartUnits("2x6416")
            Assert.Contains("AU 2x6416 InitComplete: Ok", run.Output.ToString())
            run.Manager.TestCurrentAU()
            ' With no link at all, the message is Html_Response_D.
            Assert.Equal("Add a link", run.LastResult.Message)

            ' A link on the whole shape is not a link on its text.
            run.Manager.StartAgain()
            Dim slides As Ppt.Slides = PowerPoint2013Run.PowerPoint.ActivePresentation.Slides
            Dim onShape As Ppt.ActionSetting = slides(1).Shapes(1).ActionSettings(Ppt.PpMouseActivation.ppMouseClick)
            onShape.Action = Ppt.PpActionType.ppActionHyperlink
            ' The SubAddress names the last slide as its SlideID, its index and its title,
            ' separated by commas.
            onShape.Hyperlink.SubAddress = slides(5).SlideID & ",5,Slide 5"
            run.Manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            ' A link on the shape scores 0 with Html_Response_A, since the unit looks at the
            ' text's link.
            Assert.Equal("Link the text", run.LastResult.Message)

            run.Manager.StartAgain()
            ' Slides is read again because StartAgain came after the first read.
            slides = PowerPoint2013Run.PowerPoint.ActivePresentation.Slides
            Dim onText As Ppt.ActionSetting = slides(1).Shapes(1).TextFrame.TextRange.ActionSettings(Ppt.PpMouseActivation.ppMouseClick)
            onText.Action = Ppt.PpActionType.ppActionHyperlink
            onText.Hyperlink.SubAddress = slides(5).SlideID & ",5,Slide 5"
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

End Class
