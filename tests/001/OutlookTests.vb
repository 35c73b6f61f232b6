' Part 001 (Outlook 2013) through the example host's start: the component Manager created and driven
' as the host drives it, the learner's work done on the stand-in Outlook or the animation's variables.
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Public Class OutlookTests

    ''' <summary>AU7x6101 asks the learner to show the Sent Items folder.</summary>
    Private Shared Sub StartSentItemsUnit(run As OutlookRun)
        ' The unit's table is named "AU" plus the unit id, while StartUnits takes the bare id:
        ' unit 7x6101 reads table AU7x6101.
        run.SetUnitStrings("AU7x6101", "Html_Response_A", "Show the sent items")
        run.StartUnits("7x6101")
    End Sub

    ''' <summary>An animation unit (graded from the animation's Bravo variable): its page and its table.</summary>
    Private Shared Sub SetAnimationUnit(run As OutlookRun, unit As String)
        ' The page for unit 7x688003 goes in AnimationFolder\7x688003\index.html, the same folder
        ' and file name that its table gives through Var_AnimComp_Reference and
        ' HtmlContainer_FileName.
        Directory.CreateDirectory(Path.Combine(run.AnimationFolder, unit))
        File.WriteAllText(Path.Combine(run.AnimationFolder, unit, "index.html"), "<html></html>")
        run.SetUnitStrings("AU" & unit, "Var_AnimComp_Reference", unit, "HtmlContainer_FileName", "index.html", "Title", "Outlook")
    End Sub

    <Fact>
    Public Sub HtmlUnit_IsGradedFromTheAnimationsVariables()
        Using run As New OutlookRun()
            SetAnimationUnit(run, "7x688003")
            ' The two messages the grading is expected to report: the response string when Bravo
            ' is false, the well-done string when Bravo is true.
            run.SetStrings("Component", "Html_WellDone_AnimComp", "Bravo!", "Html_Response_A_AnimComp", "Not yet")
            run.StartUnits("7x688003")
            ' Bravo is set on the open HTML container before TestCurrentAU, so the first grading
            ' sees "false" and should give 0 with "Not yet".
            HtmlContainerManager.Open.InvokeMember("flash", "SetVariable", "Bravo", "false")
            run.Manager.TestCurrentAU()
            Assert.Equal(0, run.LastResult.Score)
            Assert.Equal("Not yet", run.LastResult.Message)

            ' The second grading follows StartAgain with Bravo set to "true", and should give 100
            ' with "Bravo!".
            run.Manager.StartAgain()
            HtmlContainerManager.Open.InvokeMember("flash", "SetVariable", "Bravo", "true")
            run.Manager.TestCurrentAU()
            Assert.Equal(100, run.LastResult.Score)
            Assert.Equal("Bravo!", run.LastResult.Message)
        End Using
    End Sub

    <Fact>
    Public Sub Navigation_GoesToTheNextUnitStartsAgainAndQuitsWhenOutlookIsFree()
        Using run As New OutlookRun()
            SetAnimationUnit(run, "7x688003")
            SetAnimationUnit(run, "7x688004")
            run.StartUnits("7x688003", "7x688004")
            Dim first = run.Manager.CurrentAU
            run.Manager.StartAgain()
            ' StartAgain is expected to give a new unit object for the same id, not the object it
            ' had before.
            Assert.NotSame(first, run.Manager.CurrentAU)
            Assert.Equal("7x688003", run.Manager.CurrentAU.Id)
            run.Manager.GoToNextAU()
            Assert.Equal("7x688004", run.Manager.CurrentAU.Id)
            ' The log line shows that the second unit got through InitComplete after GoToNextAU.
            Assert.Contains("AU 7x688004 InitComplete: Ok", run.Output.ToString())

            ' Quitting empties the working folder.
            Dim working As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), OutlookRun.ExerciseFolder)
            Directory.CreateDirectory(working)
            ' The file is put in Documents\JALRALOR Exercise just before Quit, so its absence
            ' afterwards shows that Quit emptied the folder.
            File.WriteAllText(Path.Combine(working, "left.txt"), "")
            Assert.True(run.Manager.Quit())
            Assert.False(File.Exists(Path.Combine(working, "left.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub PreInit_StopsWhenOutlookHasNeverRun()
        Using run As New OutlookRun()
            ' This removes the key that the OutlookRun constructor wrote, so there is no default
            ' profile, and PreInit is expected to warn with General_Message_E and exit at once.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\15.0\Outlook")
            StartSentItemsUnit(run)
            Assert.Contains("Message [Warning] No Outlook profile", run.Output.ToString())
            Assert.Contains("AU 7x6101 PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub PhaseError_IsWrappedWithItsErrorNumber()
        Using run As New OutlookRun()
            ' Without the working folder's name, PreInit's common tasks fail.
            run.SetStrings("AU7x6101", "ApplicationProcessName", "OUTLOOK")
            ' SetStrings, unlike SetUnitStrings, leaves the common strings out of the unit's
            ' table, and the log should carry error number 42506798 with the exception type.
            run.StartUnits("7x6101")
            Assert.Contains("Exception: [42506798] TelbeFen.Common.Exceptions.WindowsApplicationException", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_RestoresTheQuickSearchSettingPreInitChanged()
        Const options As String = "Software\Microsoft\Office\15.0\Outlook\Options\General"
        ' The Options\General key is created empty before the run, so PONT_STRING is absent at
        ' first: PreInit is expected to write "60," and leaving the unit to remove it again.
        Registry.CurrentUser.CreateSubKey(options).Close()
        Using run As New OutlookRun()
            StartSentItemsUnit(run)
            Assert.Equal("60,", Registry.CurrentUser.OpenSubKey(options).GetValue("PONT_STRING"))
            ' The unit didn't start (PreInit stops at FindWindow here), so it isn't tested; leaving it completes it.
            Assert.False(run.Manager.TestCurrentAU())
            run.Manager.GoToNextAU()
            Assert.Null(Registry.CurrentUser.OpenSubKey(options).GetValue("PONT_STRING"))
        End Using
    End Sub

    <Fact>
    Public Sub PreInit_EmptiesTheWorkingFolderInTheDocuments()
        Dim working As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), OutlookRun.ExerciseFolder)
        Directory.CreateDirectory(working)
        ' A leftover file is made before the run starts, so only starting the unit can remove it.
        File.WriteAllText(Path.Combine(working, "previous.msg"), "")
        Using run As New OutlookRun()
            StartSentItemsUnit(run)
            Assert.False(File.Exists(Path.Combine(working, "previous.msg")))
        End Using
    End Sub

End Class
