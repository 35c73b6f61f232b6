' Part 006's jobs, through its Manager as the example host starts it: an interactive AU graded,
' an Html AU graded, and the component's navigation.
Imports System.Xml.Linq
Imports Microsoft.Office.Interop.Word

''' <summary>
''' Each test builds its own WordRun, whose constructor quits any running Word and writes the Word
''' 2016 key and the Component table, and disposes it at the end so the component and its Word are
''' closed before the next test.
''' </summary>
Public Class ComponentTests

    ''' <summary>
    ''' Writes the empty practice file that the AU table names as both source and destination, then
    ''' starts the component on the single AU 3x8102; the manager comes back typed Object, so the
    ''' calls made on it are late-bound.
    ''' </summary>
    Private Shared Function StartRuler(run As WordRun) As Object
        run.WritePracticeFile("Ruler.docx")
        ' Html_Response_SRF is the text the failing grade is expected to carry, so this table
        ' fixes what LastResult.Message reads when the ruler stays hidden.
        run.SetAUStrings("AU3x8102", "File_SourceName_1", "Ruler.docx", "File_DestinationName_1", "Ruler.docx", "Html_Response_SRF", "Show the ruler")
        Return run.Start(WordRun.Component, {"3x8102"}, "UseWait", "False")
    End Function

    <Fact>
    Public Sub InteractiveAU_ScoresTheLearnersWork()
        ' Two separate runs rather than StartAgain: the second grade starts from a new Word and a
        ' new copy of the practice file, whatever the first run left behind.
        Using run As New WordRun()
            Dim manager = StartRuler(run)
            Assert.Contains("AU 3x8102 InitComplete: Ok", run.Output.ToString())
            ' The ruler is hidden at the start: without the learner's work the AU fails.
            manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("Show the ruler", run.LastResult.Message)
        End Using
        Using run As New WordRun()
            Dim manager = StartRuler(run)
            ' run.Word is the last instance in Application.Running, so the ruler is shown in the
            ' document the component opened, before the AU is graded.
            run.Word.ActiveDocument.ActiveWindow.ActivePane.DisplayRulers = True
            manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Well done", run.LastResult.Message)
        End Using
    End Sub

    <Fact>
    Public Sub HeadingsAU_TakesTheLevelOfTheLearnersHeadingStyle()
        ' The practice file is written as this element tree under the .docx name that the AU table
        ' gives as its source and destination.
        Using run As New WordRun()
            ' Five titles, one paragraph each, bookmarked s01 to s05.
            Dim document As New XElement("Document")
            For i As Integer = 0 To 4
                document.Add(New XElement("Paragraph", New XElement("Font"), New XElement("Text", "Title " & i)))
                ' Each paragraph holds "Title i", 7 characters, plus its paragraph mark, so
                ' paragraph i starts at 8*i and its text ends at 8*i+7; for i = 2, bookmark s03
                ' spans 16 to 23.
                document.Add(New XElement("Bookmark", New XAttribute("Name", "s0" & (i + 1)), New XAttribute("Start", 8 * i), New XAttribute("End", 8 * i + 7)))
            Next
            document.Save(Path.Combine(run.SourceFolder, "Titles.docx"))
            run.SetAUStrings("AU3x8812", "File_SourceName_1", "Titles.docx", "File_DestinationName_1", "Titles.docx")
            Dim manager = run.Start(WordRun.Component, {"3x8812"}, "UseWait", "False")
            For i As Integer = 1 To 5
                ' Every title gets Heading 2 only after the component has started, so the expected
                ' 100 can come only from this styling done in Word.
                run.Word.ActiveDocument.Bookmarks("s0" & i).Range.Style = "Heading 2"
            Next
            manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
        End Using
    End Sub

    <Fact>
    Public Sub HtmlAU_ScoresTheAnimationsVariables()
        Using run As New WordRun()
            ' The animation: its archive among the practice files, its page where the client serves them.
            Directory.CreateDirectory(Path.Combine(run.SourceFolder, "Anims"))
            ' The archive, with one entry MES01/anim.swf, is the file the table names as
            ' File_SourceName_1, and its base name matches Var_MES_Reference.
            Using zip = IO.Compression.ZipFile.Open(Path.Combine(run.SourceFolder, "Anims", "MES01.zip"), IO.Compression.ZipArchiveMode.Create)
                zip.CreateEntry("MES01/anim.swf")
            End Using
            Directory.CreateDirectory(Path.Combine(run.AnimationFolder, "MES01"))
            File.WriteAllText(Path.Combine(run.AnimationFolder, "MES01", "mes.html"), "<html></html>")
            ' The {0} in each MES message is where the expected result puts the list of items
            ' taken from the animation's variables.
            run.SetStrings("Component", "ApplicationProcessName", "WINWORD", "JalralorExercise_Folder", "JALRALOR Exercise",
                           "HtmlContainer_FileName_MES", "mes.html", "Html_WellDone_MES", "Checked: {0}", "Html_Response_B_MES", "Missed: {0}")
            run.SetAUStrings("AU3x899001", "Var_MES_Reference", "MES01", "HtmlContainer_FileName_MES", "mes.html",
                             "File_SourceName_1", "MES01.zip", "File_DestinationName_1", "MES01.zip", "Title", "Styles")
            Dim manager = run.Start(WordRun.Component, {"3x899001"}, "UseWait", "False")
            Assert.Contains("AU 3x899001 InitComplete: Ok", run.Output.ToString())
            Dim animation = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.HtmlContainerManager.Open
            animation.InvokeMember("flash", "SetVariable", "Bravo", "False")
            animation.InvokeMember("flash", "SetVariable", "NoCheck", "False")
            ' The items are joined by "*"; the expected message shows them separated by ", " with
            ' &, < and > HTML-encoded, so "Title*Q&A <Heading>" becomes "Title, Q&amp;A
            ' &lt;Heading&gt;".
            animation.InvokeMember("flash", "SetVariable", "ItemsNotChecked", "Title*Q&A <Heading>")
            ' TestCurrentAU returns True although the score is 0: the answer was taken and graded
            ' as a failure, unlike the PreTest refusals that return False.
            Assert.True(manager.TestCurrentAU())
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("Missed: Title, Q&amp;A &lt;Heading&gt;", run.LastResult.Message)
            ' After StartAgain, HtmlContainerManager.Open is read again instead of reusing the
            ' earlier reference, and the variables are set anew on what it returns.
            manager.StartAgain()
            animation = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.HtmlContainerManager.Open
            ' With Bravo True, the test expects 100 and Html_WellDone_MES filled with the
            ' ItemsChecked list.
            animation.InvokeMember("flash", "SetVariable", "Bravo", "True")
            animation.InvokeMember("flash", "SetVariable", "NoCheck", "False")
            animation.InvokeMember("flash", "SetVariable", "ItemsChecked", "Title*Heading 1")
            Assert.True(manager.TestCurrentAU())
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Checked: Title, Heading 1", run.LastResult.Message)
        End Using
    End Sub

    <Fact>
    Public Sub Navigation_NextAgainAndQuitRefusedWhileWordIsBusy()
        Using run As New WordRun()
            run.WritePracticeFile("Ruler.docx")
            run.SetAUStrings("AU3x8102", "File_SourceName_1", "Ruler.docx", "File_DestinationName_1", "Ruler.docx")
            run.SetStrings("Component", "ApplicationProcessName", "WINWORD", "JalralorExercise_Folder", "JALRALOR Exercise",
                           "Custom_Office_Templates", "Custom Office Templates", "Templates_Folder", "JALRALOR",
                           "General_Message_AL", "Close the dialog box first", "MessageBox_Title_Warning", "Warning")
            ' The same AU id is listed twice, so GoToNextAU has a next AU; InitComplete is then
            ' logged three times: at start, at StartAgain and at GoToNextAU.
            Dim manager = run.Start(WordRun.Component, {"3x8102", "3x8102"}, "UseWait", "False")
            Dim first = manager.CurrentAU
            manager.StartAgain()
            ' NotSame shows that StartAgain builds a new AU object rather than resetting the old
            ' one.
            Assert.NotSame(first, manager.CurrentAU)
            manager.GoToNextAU()
            Assert.Equal(3, Text.RegularExpressions.Regex.Matches(run.Output.ToString(), "AU 3x8102 InitComplete: Ok").Count)
            ' A dialog box open in Word: the component refuses to quit, with its message.
            Dim dialog = Threading.Tasks.Task.Run(Sub() run.Word.Dialogs(80).Show(3000))
            Threading.Thread.Sleep(500)
            Assert.False(manager.Quit())
            Assert.Contains("Message [Warning] Close the dialog box first", run.Output.ToString())
            ' Once the task has ended, the dialog is closed, and the second Quit finds Word free
            ' and returns True.
            dialog.Wait()
            Assert.True(manager.Quit())
        End Using
    End Sub

End Class
