' The rules part 006's AUs rest on: PreInit's checks of Word, a phase's error and its number, the
' user's settings that TestComplete gives back, the PreTest checks and the component's paths.
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component

''' <summary>
''' Each test starts from the state the WordRun constructor writes, changes one registry key, file
''' or Word option around the start, then checks the phase lines and messages in run.Output.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Prepends the practice file names to any extra key-value pairs, such as the
    ''' General_Message_AN text; each caller writes the practice file itself, which lets one test
    ''' leave it out.
    ''' </summary>
    Private Shared Function StartRuler(run As WordRun, ParamArray keyValues As String()) As Object
        run.SetAUStrings("AU3x8102", {"File_SourceName_1", "Ruler.docx", "File_DestinationName_1", "Ruler.docx"}.Concat(keyValues).ToArray())
        Return run.Start(WordRun.Component, {"3x8102"}, "UseWait", "False")
    End Function

    <Fact>
    Public Sub PreInit_StopsWhenWordHasNeverRun()
        Using run As New WordRun()
            run.WritePracticeFile("Ruler.docx")
            ' Removing the key that WordRun's constructor created makes Word look as if it had
            ' never run; PreInit is then expected to stop with the General_Message_H text.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\16.0\Word")
            StartRuler(run)
            Assert.Contains("AU 3x8102 PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
            Assert.Contains("Message [Warning] Word was never started", run.Output.ToString())
            ' No Word in Application.Running shows that the component opened none after refusing.
            Assert.Empty(Application.Running)
        End Using
    End Sub

    <Fact>
    Public Sub PhaseError_IsReportedWithItsErrorNumber()
        Using run As New WordRun()
            ' No practice file: Init can't copy it.
            StartRuler(run)
            Assert.Contains("AU 3x8102 PreInit: Ok", run.Output.ToString())
            Assert.Contains("Exception: [74521227]", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_GivesBackTheSettingsPreInitSaved()
        Using run As New WordRun()
            run.WritePracticeFile("Ruler.docx")
            ' The value is 1 before the start, reads 0 while the AU runs and 1 again after
            ' TestCurrentAU, so PreInit saves it and TestComplete writes it back.
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Word\Options")
                key.SetValue("SQLSecurityCheck", 1, RegistryValueKind.DWord)
            End Using
            Dim manager = StartRuler(run)
            Dim options As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Word\Options")
            Assert.Equal("0", options.GetValue("SQLSecurityCheck").ToString())
            ' The documents path Word has at the start is kept, then changed as a learner might
            ' change it; after TestComplete the saved path is expected back.
            Dim documents As String = run.Word.Options.DefaultFilePath(WdDefaultFilePath.wdDocumentsPath)
            run.Word.Options.DefaultFilePath(WdDefaultFilePath.wdDocumentsPath) = run.Folder
            manager.TestCurrentAU()
            Assert.Contains("AU 3x8102 TestComplete: Ok", run.Output.ToString())
            Assert.Equal("1", Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Word\Options").GetValue("SQLSecurityCheck").ToString())
            Assert.Equal(documents, run.Word.Options.DefaultFilePath(WdDefaultFilePath.wdDocumentsPath))
            ' The exercise's files are gone from the working folder.
            Assert.Empty(Directory.GetFiles(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "JALRALOR Exercise")))
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_GivesBackTheDictionaryListWhenTheLearnerClosedWord()
        ' The user's list of custom dictionaries, one value per entry, which the AU rewrites while
        ' it runs.
        Const dictionaries As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"
        Using run As New WordRun()
            run.WritePracticeFile("Spelling.docx")
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(dictionaries)
                ' With a single user entry, entry "1" reads JALRALOR.DIC after InitComplete and
                ' CUSTOM.DIC again once the component has quit.
                key.SetValue("1", "CUSTOM.DIC")
            End Using
            run.SetAUStrings("AU3x8309", "File_SourceName_1", "Spelling.docx", "File_DestinationName_1", "Spelling.docx")
            Dim manager = run.Start(WordRun.Component, {"3x8309"}, "UseWait", "False")
            Assert.Contains("AU 3x8309 InitComplete: Ok", run.Output.ToString())
            Assert.Equal("JALRALOR.DIC", Registry.CurrentUser.OpenSubKey(dictionaries).GetValue("1"))
            ' The learner closes Word, then leaves the exercise.
            run.Word.Quit()
            Assert.True(manager.Quit())
            Dim restored As RegistryKey = Registry.CurrentUser.OpenSubKey(dictionaries)
            ' Comparing all value names, not only entry "1", shows that no extra entry is left in
            ' the list.
            Assert.Equal({"1"}, restored.GetValueNames())
            Assert.Equal("CUSTOM.DIC", restored.GetValue("1"))
            ' The key is deleted so that later tests start without a dictionary list.
            Registry.CurrentUser.DeleteSubKeyTree(dictionaries)
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_AnswersNoneWhenTheLearnerClosedWord()
        Using run As New WordRun()
            run.WritePracticeFile("Spelling.docx")
            run.SetAUStrings("AU3x8310", "File_SourceName_1", "Spelling.docx", "File_DestinationName_1", "Spelling.docx", "Var_CustomDictionary", "JALRALOR.DIC")
            Dim manager = run.Start(WordRun.Component, {"3x8310"}, "UseWait", "False")
            Assert.Contains("AU 3x8310 InitComplete: Ok", run.Output.ToString())
            ' The learner closes Word; its process ends a moment later.
            run.Word.Quit()
            ' The sleep lets the Word process end, so TestComplete finds no Word and answers None
            ' instead of a grade.
            Threading.Thread.Sleep(500)
            Assert.True(manager.Quit())
            Assert.Contains("AU 3x8310 TestComplete: None", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub PreInit_RenumbersTheDictionariesAfterTheRemovedOneBeyondNine()
        Using run As New WordRun()
            ' With eleven entries the numbers go past nine, so renumbering the entries after the
            ' removed second one must handle two-digit names.
            CustomDictionaries.WriteElevenWithTheExercisesSecond()
            Try
                run.SetAUStrings("AU3x8310", "Var_CustomDictionary", "JALRALOR.DIC")
                ' No practice file is written; only PreInit's outcome and the renumbered list are
                ' checked.
                run.Start(WordRun.Component, {"3x8310"}, "UseWait", "False")
                Assert.Contains("AU 3x8310 PreInit: Ok", run.Output.ToString())
                CustomDictionaries.AssertTheOthersRenumbered()
            Finally
                ' Passing False stops DeleteSubKeyTree from throwing when the key is already gone,
                ' so the Finally block cannot hide the test's own failure.
                Registry.CurrentUser.DeleteSubKeyTree(CustomDictionaries.KeyName, False)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Init_KeepsTheUsersOtherRecentFilesWithTheirMetadata()
        Const fileMru As String = "Software\Microsoft\Office\16.0\Word\File MRU"
        Using run As New WordRun()
            run.WritePracticeFile("Ruler.docx")
            ' The user's recent files, as Word lists them: each path and its metadata, the helper
            ' file JALRALOR.docx between two of the user's own.
            Dim files As String() = {"C:\Letter.docx", "C:\JALRALOR Exercise\JALRALOR.docx", "C:\Report.docx"}
            RecentFiles.Write(fileMru, files)
            StartRuler(run)
            RecentFiles.AssertSecondRemoved(fileMru, files)
            Registry.CurrentUser.DeleteSubKeyTree(fileMru)
        End Using
    End Sub

    <Fact>
    Public Sub PreTest_WaitsWhileWordIsBusyOrNotInPrintLayout()
        Using run As New WordRun()
            run.WritePracticeFile("Ruler.docx")
            ' General_Message_AN is the text expected when the view is not print layout.
            Dim manager = StartRuler(run, "General_Message_AN", "Go back to print layout")
            ' In outline view PreTest returns False and waits for the learner; print view is set
            ' back before the busy check that follows.
            run.Word.ActiveWindow.View.Type = WdViewType.wdOutlineView
            Assert.False(manager.TestCurrentAU())
            Assert.Contains("AU 3x8102 PreTest: ShowDialogAndWaitForManualAction", run.Output.ToString())
            Assert.Contains("Message [Warning] Go back to print layout", run.Output.ToString())
            run.Word.ActiveWindow.View.Type = WdViewType.wdPrintView
            ' A timed dialog on a worker task keeps Word busy during the second TestCurrentAU,
            ' which returns False with "Word is busy" from SetAUStrings; the third call comes
            ' after the dialog has closed and returns True.
            Dim dialog = Threading.Tasks.Task.Run(Sub() run.Word.Dialogs(80).Show(2000))
            Threading.Thread.Sleep(300)
            Assert.False(manager.TestCurrentAU())
            Assert.Contains("Message [Warning] Word is busy", run.Output.ToString())
            dialog.Wait()
            Assert.True(manager.TestCurrentAU())
        End Using
    End Sub

    <Fact>
    Public Sub Paths_FollowTheDocumentsFolderAndWordsTemplatesOption()
        Using run As New WordRun()
            ' The shared ResourceFolder is set before the ResourceManager is built, so it reads
            ' this run's AU3x8102 table.
            TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager.ResourceFolder = run.ResourceFolder
            Dim resources As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager("AU3x8102", WordRun.Component)
            Dim paths As New Paths()
            Dim documents As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            ' The working file is Documents, then the JalralorExercise_Folder string, then the
            ' file name.
            Assert.Equal(Path.Combine(documents, "JALRALOR Exercise", "Ruler.docx"), paths.WorkingFile(resources, "Ruler.docx"))
            ' With no PersonalTemplates value, the call with False gives Documents\Custom Office
            ' Templates\JALRALOR; once the value is set, the call without that argument gives
            ' run.Folder\JALRALOR instead.
            Assert.Equal(Path.Combine(documents, "Custom Office Templates", "JALRALOR"), paths(resources, False))
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Word\Options")
                key.SetValue("PersonalTemplates", run.Folder)
            End Using
            Assert.Equal(Path.Combine(run.Folder, "JALRALOR"), paths(resources))
            ' The value is removed so later runs get the default templates path.
            Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Word\Options", True).DeleteValue("PersonalTemplates")
        End Using
    End Sub

End Class
