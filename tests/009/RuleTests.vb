' The rules part 009's AUs rest on: PreInit's checks of Word 2013, a phase's error and its number,
' the user's settings that TestComplete gives back, the PreTest checks and the component's paths.
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.Component

Public Class RuleTests

    ''' <summary>
    ''' The AU's table gets the source and destination names and Var_EnvelopeEmptyLine first, then
    ''' each test's own key-value pairs after them.
    ''' </summary>
    Private Shared Function StartEnvelope(run As WordRun, ParamArray keyValues As String()) As Object
        run.SetAUStrings("AU3x6705", {"File_SourceName_1", "Envelope.docx", "File_DestinationName_1", "Envelope.docx", "Var_EnvelopeEmptyLine", "False"}.Concat(keyValues).ToArray())
        Return run.Start(WordRun.Component, {"3x6705"}, "UseWait", "False")
    End Function

    <Fact>
    Public Sub PreInit_StopsWhenWord2013IsMissingOrHasNeverRun()
        Using run As New WordRun()
            run.WritePracticeFile("Envelope.docx", "e01")
            ' Listing Word.Application.15 as unregistered makes Word 2013 look missing; the
            ' Finally takes it off again so later tests find Word.
            ComRegistry.ClassRegistry.Unregistered.Add("Word.Application.15")
            Try
                StartEnvelope(run)
            Finally
                ComRegistry.ClassRegistry.Unregistered.Remove("Word.Application.15")
            End Try
            ' PreInit ends the component at once and shows General_Message_E.
            Assert.Contains("AU 3x6705 PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
            Assert.Contains("Message [Warning] Word is missing", run.Output.ToString())
            ' No Word was started for the learner.
            Assert.Empty(Application.Running)
        End Using
        Using run As New WordRun()
            run.WritePracticeFile("Envelope.docx", "e01")
            ' Deletes the key the WordRun constructor writes as Word's first run, so PreInit
            ' reports General_Message_H instead.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\15.0\Word")
            StartEnvelope(run)
            Assert.Contains("AU 3x6705 PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
            Assert.Contains("Message [Warning] Word was never started", run.Output.ToString())
            Assert.Empty(Application.Running)
            ' The state ends the component at once: no TestComplete, nothing left to test.
            Assert.True(run.Manager.Quitted)
            Assert.DoesNotContain("TestComplete", run.Output.ToString())
            ' With the component quit there is no AU left, so TestCurrentAU returns False.
            Assert.False(run.Manager.TestCurrentAU())
        End Using
    End Sub

    <Fact>
    Public Sub PhaseError_IsReportedWithItsErrorNumber()
        Using run As New WordRun()
            ' No practice file: Init can't copy it.
            StartEnvelope(run)
            Assert.Contains("AU 3x6705 PreInit: Ok", run.Output.ToString())
            ' The failing phase's exception is logged with its error number in brackets.
            Assert.Contains("Exception: [22372326]", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_GivesBackTheSettingsPreInitSaved()
        Using run As New WordRun()
            run.WritePracticeFile("Envelope.docx", "e01")
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Word\Options")
                ' The user's own value, 1, is expected to read 0 while the exercise runs and 1
                ' again once it ends.
                key.SetValue("SQLSecurityCheck", 1, RegistryValueKind.DWord)
            End Using
            Dim manager = StartEnvelope(run)
            Assert.Equal("0", Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Word\Options").GetValue("SQLSecurityCheck").ToString())
            ' Kept to compare with after TestComplete, since the learner's Word changes it in
            ' between.
            Dim address As String = run.Word.UserAddress
            run.Word.UserAddress = "JALRALOR"
            ' Grading runs TestComplete, which puts both settings back and empties the exercise
            ' folder under Documents.
            manager.TestCurrentAU()
            Assert.Contains("AU 3x6705 TestComplete: Ok", run.Output.ToString())
            Assert.Equal("1", Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Word\Options").GetValue("SQLSecurityCheck").ToString())
            Assert.Equal(address, run.Word.UserAddress)
            ' The exercise's files are gone from the working folder.
            Assert.Empty(Directory.GetFiles(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "JALRALOR Exercise")))
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_GivesBackTheDictionaryListWhenTheLearnerClosedWord()
        Const dictionaries As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"
        Using run As New WordRun()
            run.WritePracticeFile("Spelling.docx")
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(dictionaries)
                ' One custom dictionary of the user's, under the value "1".
                key.SetValue("1", "CUSTOM.DIC")
            End Using
            run.SetAUStrings("AU3x6309", "File_SourceName_1", "Spelling.docx", "File_DestinationName_1", "Spelling.docx")
            Dim manager = run.Start(WordRun.Component, {"3x6309"}, "UseWait", "False")
            Assert.Contains("AU 3x6309 InitComplete: Ok", run.Output.ToString())
            ' While the exercise runs, the same value names the exercise's dictionary instead.
            Assert.Equal("JALRALOR.DIC", Registry.CurrentUser.OpenSubKey(dictionaries).GetValue("1"))
            ' The learner closes Word, then leaves the exercise.
            run.Word.Quit()
            Assert.True(manager.Quit())
            Dim restored As RegistryKey = Registry.CurrentUser.OpenSubKey(dictionaries)
            ' Only the one value is left, and it holds the user's dictionary again.
            Assert.Equal({"1"}, restored.GetValueNames())
            Assert.Equal("CUSTOM.DIC", restored.GetValue("1"))
            ' Deleted so the next test starts without a dictionary list.
            Registry.CurrentUser.DeleteSubKeyTree(dictionaries)
        End Using
    End Sub

    <Fact>
    Public Sub PreInit_RenumbersTheDictionariesAfterTheRemovedOneBeyondNine()
        Using run As New WordRun()
            ' Eleven dictionaries with the exercise's in second place, so nine follow it and have
            ' to be renumbered once it is removed.
            CustomDictionaries.WriteElevenWithTheExercisesSecond()
            Try
                run.SetAUStrings("AU3x6310", "Var_CustomDictionary", "JALRALOR.DIC")
                run.Start(WordRun.Component, {"3x6310"}, "UseWait", "False")
                Assert.Contains("AU 3x6310 PreInit: Ok", run.Output.ToString())
                CustomDictionaries.AssertTheOthersRenumbered()
            Finally
                ' With throwOnMissingSubKey False the cleanup does not throw when the key is gone,
                ' and so cannot hide the test's own failure.
                Registry.CurrentUser.DeleteSubKeyTree(CustomDictionaries.KeyName, False)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Init_KeepsTheUsersOtherRecentFilesWithTheirMetadata()
        Const fileMru As String = "Software\Microsoft\Office\15.0\Word\File MRU"
        Using run As New WordRun()
            run.WritePracticeFile("Envelope.docx", "e01")
            ' The user's recent files, as Word lists them: each path and its metadata, the helper
            ' file JALRALOR.docx between two of the user's own.
            Dim files As String() = {"C:\Letter.docx", "C:\JALRALOR Exercise\JALRALOR.docx", "C:\Report.docx"}
            ' Writes each path with its metadata in the order given, so the helper file is the
            ' second entry.
            RecentFiles.Write(fileMru, files)
            StartEnvelope(run)
            ' Only the second entry, the helper file, is expected to go; the two others stay with
            ' their metadata.
            RecentFiles.AssertSecondRemoved(fileMru, files)
            Registry.CurrentUser.DeleteSubKeyTree(fileMru)
        End Using
    End Sub

    <Fact>
    Public Sub PreTest_AsksForPrintLayoutAndTheExercisesBookmarks()
        Using run As New WordRun()
            ' No bookmark names, so the practice file lacks the e01 that the AU checks.
            run.WritePracticeFile("Envelope.docx")
            ' Both PreTest messages are given their own texts so the test can tell which check
            ' fired.
            Dim manager = StartEnvelope(run, "General_Message_AN", "Go back to print layout", "General_Message_D", "The exercise was changed: start again")
            run.Word.ActiveWindow.View.Type = WdViewType.wdOutlineView
            ' Outline view is refused first, with a wait for the learner rather than a new start,
            ' although the bookmark is missing too.
            Assert.False(manager.TestCurrentAU())
            Assert.Contains("AU 3x6705 PreTest: ShowDialogAndWaitForManualAction", run.Output.ToString())
            Assert.Contains("Message [Warning] Go back to print layout", run.Output.ToString())
            ' With the view fixed, the next check reached is the bookmark, which asks for a new
            ' start.
            run.Word.ActiveWindow.View.Type = WdViewType.wdPrintView
            ' The practice file has lost its bookmark e01.
            manager.TestCurrentAU()
            Assert.Contains("AU 3x6705 PreTest: ShowDialogAndStartAgain", run.Output.ToString())
            Assert.Contains("Message [Warning] The exercise was changed: start again", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub Paths_FollowTheDocumentsFolderAndWord2013sTemplatesOption()
        Using run As New WordRun()
            ' Set before the ResourceManager is built, so the AU's table is read from this run's
            ' resource folder.
            TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager.ResourceFolder = run.ResourceFolder
            Dim resources As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager("AU3x6705", WordRun.Component)
            Dim paths As New Paths()
            Dim documents As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            ' The working file sits in the JalralorExercise_Folder folder under Documents.
            Assert.Equal(Path.Combine(documents, "JALRALOR Exercise", "Envelope.docx"), paths.WorkingFile(resources, "Envelope.docx"))
            ' With the second argument False the result is Documents, then
            ' Custom_Office_Templates, then Templates_Folder.
            Assert.Equal(Path.Combine(documents, "Custom Office Templates", "JALRALOR"), paths(resources, False))
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Word\Options")
                key.SetValue("PersonalTemplates", run.Folder)
            End Using
            ' Once Word's PersonalTemplates option is set, the path is that folder followed by
            ' Templates_Folder.
            Assert.Equal(Path.Combine(run.Folder, "JALRALOR"), paths(resources))
            ' Removed so later runs see no PersonalTemplates value.
            Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Word\Options", True).DeleteValue("PersonalTemplates")
        End Using
    End Sub

End Class
