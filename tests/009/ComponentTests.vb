' Part 009's jobs, through its Manager as the example host starts it: an interactive AU graded,
' an Html AU graded, and the component's navigation.
Imports System.Xml.Linq
Imports Microsoft.Office.Interop.Word

Public Class ComponentTests

    ''' <summary>
    ''' Writes the practice file with its bookmark e01, fills AU3x6705's table and starts the
    ''' component on that one AU; the manager comes back as Object, so the calls the tests make on
    ''' it are bound late.
    ''' </summary>
    Private Shared Function StartEnvelope(run As WordRun) As Object
        run.WritePracticeFile("Envelope.docx", "e01")
        ' The Var_ values are what the learner's envelope must hold (the second run below types
        ' the same name, lines, return address and size), and Html_Response_A is the message the
        ' untouched document is expected to get.
        run.SetAUStrings("AU3x6705", "File_SourceName_1", "Envelope.docx", "File_DestinationName_1", "Envelope.docx",
                         "Var_EnvelopeEmptyLine", "False", "Var_EnvelopeName", "Ann Lee", "Var_EnvelopeAddress", "1 High Street",
                         "Var_EnvelopeTown", "Leeds", "Var_EnvelopeUser", "JALRALOR", "Var_EnvelopeSize", "DL",
                         "Html_Response_A", "Add the envelope")
        ' UseWait set to False keeps the wait dialog from opening while the AU starts.
        Return run.Start(WordRun.Component, {"3x6705"}, "UseWait", "False")
    End Function

    <Fact>
    Public Sub InteractiveAU_ScoresTheLearnersWork()
        Using run As New WordRun()
            Dim manager = StartEnvelope(run)
            ' Grading only means something once Init has finished, so the run first checks that
            ' InitComplete was reported as Ok.
            Assert.Contains("AU 3x6705 InitComplete: Ok", run.Output.ToString())
            ' No envelope in the document yet: the AU fails.
            manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("Add the envelope", run.LastResult.Message)
        End Using
        ' A new run, so the envelope goes into a freshly copied practice file; the WordRun
        ' constructor quits any Word the first run left.
        Using run As New WordRun()
            Dim manager = StartEnvelope(run)
            With run.Word.ActiveDocument.Envelope
                ' The address joins the three Var_ values with carriage returns, Word's paragraph
                ' mark, and the return address is the Var_EnvelopeUser value.
                .Insert(Address:="Ann Lee" & vbCr & "1 High Street" & vbCr & "Leeds", ReturnAddress:="JALRALOR")
                .DefaultSize = "DL"
            End With
            manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Well done", run.LastResult.Message)
        End Using
    End Sub

    ''' <summary>AU3x6811 has no Test of its own (PreTest checks the work): two sections and six pages, from five.</summary>
    <Fact>
    Public Sub AUWithoutItsOwnTest_ScoresWhatItsPreTestAccepts()
        ' Each case gets its own run and practice file, so the first case's untouched document
        ' cannot carry into the second.
        For Each learnerWorks As Boolean In {False, True}
            Using run As New WordRun()
                Dim root As New XElement("Document")
                ' A ChrW(12) form feed, Word's page break, opens four of the six paragraphs, so
                ' the document starts with five pages: "Notes" and "Info" share the fifth.
                For Each text As String In {"Irish poets", ChrW(12) & "MacNeice", ChrW(12) & "O'Brien", ChrW(12) & "Yeats", ChrW(12) & "Notes", "Info"}
                    root.Add(New XElement("Paragraph", New XElement("Font"), New XElement("Text", text)))
                Next
                Dim names As String() = {"s01", "s02", "MacNeice", "OBrien", "Yeats", "Info"}
                For i As Integer = 0 To names.Length - 1
                    ' Bookmark i starts at i * 5 and ends three characters later, so MacNeice, the
                    ' third, covers 10 to 13.
                    root.Add(New XElement("Bookmark", New XAttribute("Name", names(i)), New XAttribute("Start", i * 5), New XAttribute("End", i * 5 + 3)))
                Next
                root.Add(New XElement("Section"), New XElement("Section"))
                ' CheckCharacters is off because the form feed is not a legal XML 1.0 character
                ' and the writer would otherwise throw while saving.
                Using writer = Xml.XmlWriter.Create(Path.Combine(run.SourceFolder, "Poets.docx"), New Xml.XmlWriterSettings With {.CheckCharacters = False})
                    root.Save(writer)
                End Using
                run.SetAUStrings("AU3x6811", "File_SourceName_1", "Poets.docx", "File_DestinationName_1", "Poets.docx", "HtmlWellDone", "Well done",
                                 "General_Message_D", "Two sections and six pages", "General_Message_AN", "Print layout", "General_Message_AM", "Word is hidden")
                Dim manager = run.Start(WordRun.Component, {"3x6811"}, "UseWait", "False")
                If learnerWorks Then
                    Dim document As Document = run.Word.ActiveDocument
                    ' Paragraphs are numbered from 1, so paragraph 6 is "Info"; a page break at
                    ' its start gives it a page of its own, six pages in all.
                    Dim at As Integer = document.Paragraphs(6).Range.Start
                    document.Range(at, at).Text = ChrW(12)
                End If
                ' TestCurrentAU is expected to return False when PreTest rejects the work and True
                ' once the work is graded.
                Assert.Equal(learnerWorks, manager.TestCurrentAU())
                If learnerWorks Then
                    Assert.Equal(100, run.LastResult.Score)
                    Assert.Equal("Well done", run.LastResult.Message)
                Else
                    ' On rejection PreTest shows General_Message_D and asks for a new start, and
                    ' no result is reported at all.
                    Assert.Contains("AU 3x6811 PreTest: ShowDialogAndStartAgain", run.Output.ToString())
                    Assert.Contains("Message [Warning] Two sections and six pages", run.Output.ToString())
                    Assert.Null(run.LastResult)
                End If
            End Using
        Next
    End Sub

    <Fact>
    Public Sub HtmlAU_ScoresTheAnimationsVariables()
        Using run As New WordRun()
            ' The animation: its archive among the practice files, its page where the client serves them.
            Directory.CreateDirectory(Path.Combine(run.SourceFolder, "Anims"))
            ' The archive is the AU's source file (File_SourceName_1), so Init has something to
            ' copy; its single entry is empty.
            Using zip = IO.Compression.ZipFile.Open(Path.Combine(run.SourceFolder, "Anims", "MES16.zip"), IO.Compression.ZipArchiveMode.Create)
                zip.CreateEntry("MES16/anim.swf")
            End Using
            ' The page sits in the folder that Var_MES_Reference names and has the name
            ' HtmlContainer_FileName_MES gives.
            Directory.CreateDirectory(Path.Combine(run.AnimationFolder, "MES16"))
            File.WriteAllText(Path.Combine(run.AnimationFolder, "MES16", "mes.html"), "<html></html>")
            ' The component's table holds both messages, each with a {0} that grading fills with
            ' the item list.
            run.SetStrings("Component", "ApplicationProcessName", "WINWORD", "JalralorExercise_Folder", "JALRALOR Exercise",
                           "HtmlContainer_FileName_MES", "mes.html", "Html_WellDone_MES", "Checked: {0}", "Html_Response_B_MES", "Missed: {0}")
            run.SetAUStrings("AU3x699016", "Var_MES_Reference", "MES16", "HtmlContainer_FileName_MES", "mes.html",
                             "File_SourceName_1", "MES16.zip", "File_DestinationName_1", "MES16.zip", "Title", "Envelopes")
            Dim manager = run.Start(WordRun.Component, {"3x699016"}, "UseWait", "False")
            Assert.Contains("AU 3x699016 InitComplete: Ok", run.Output.ToString())
            ' Open is the container the AU showed; the test sets the animation's variables through
            ' it.
            Dim animation = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.HtmlContainerManager.Open
            animation.InvokeMember("flash", "SetVariable", "Bravo", "False")
            animation.InvokeMember("flash", "SetVariable", "NoCheck", "False")
            animation.InvokeMember("flash", "SetVariable", "ItemsNotChecked", "Address*Size & <Weight>")
            ' True means the AU was graded, even though the score is 0 because Bravo is False.
            Assert.True(manager.TestCurrentAU())
            Assert.Equal(0, run.LastResult.Score)
            ' The '*'-separated items come back joined by ", " and HTML-encoded, so "Address*Size
            ' & <Weight>" becomes "Address, Size &amp; &lt;Weight&gt;".
            Assert.Equal("Missed: Address, Size &amp; &lt;Weight&gt;", run.LastResult.Message)
            ' Its TestComplete closes the explorer windows open on the exercise folder and goes on.
            Assert.Contains("AU 3x699016 TestComplete: Ok", run.Output.ToString())
            ' StartAgain opens a new container, so Open has to be fetched again before the
            ' variables are set.
            manager.StartAgain()
            animation = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.HtmlContainerManager.Open
            animation.InvokeMember("flash", "SetVariable", "Bravo", "True")
            animation.InvokeMember("flash", "SetVariable", "NoCheck", "False")
            animation.InvokeMember("flash", "SetVariable", "ItemsChecked", "Address*Size")
            Assert.True(manager.TestCurrentAU())
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Checked: Address, Size", run.LastResult.Message)
        End Using
    End Sub

    <Fact>
    Public Sub Navigation_NextAgainAndQuitRefusedWhileWordIsBusy()
        Using run As New WordRun()
            run.WritePracticeFile("Envelope.docx", "e01")
            run.SetAUStrings("AU3x6705", "File_SourceName_1", "Envelope.docx", "File_DestinationName_1", "Envelope.docx")
            ' The same AU twice, so GoToNextAU has a next AU to go to.
            Dim manager = run.Start(WordRun.Component, {"3x6705", "3x6705"}, "UseWait", "False")
            Dim first = manager.CurrentAU
            manager.StartAgain()
            ' StartAgain replaces the current AU with a new instance instead of reusing the old
            ' one.
            Assert.NotSame(first, manager.CurrentAU)
            manager.GoToNextAU()
            ' Three InitCompletes: the first start, the new start and the second AU.
            Assert.Equal(3, Text.RegularExpressions.Regex.Matches(run.Output.ToString(), "AU 3x6705 InitComplete: Ok").Count)
            ' A dialog box open in Word: the component refuses to quit, with its message.
            Dim dialog = Threading.Tasks.Task.Run(Sub() run.Word.Dialogs(80).Show(3000))
            ' Gives the dialog time to open before Quit looks at Word.
            Threading.Thread.Sleep(500)
            Assert.False(manager.Quit())
            ' The text is General_Message_AL from the component's table, not the AU table's "Word
            ' is busy".
            Assert.Contains("Message [Warning] Close the dialog box first", run.Output.ToString())
            ' Once the dialog has closed, the same Quit succeeds.
            dialog.Wait()
            Assert.True(manager.Quit())
        End Using
    End Sub

End Class
