' Part 002 (Outlook 2016) through the example host's start: the component Manager created and driven
' as the host drives it, the learner's work done on the stand-in Outlook or the animation's variables.
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Ol = Microsoft.Office.Interop.Outlook

Public Class OutlookTests

    ''' <summary>AU7x8102 (interactive) asks the learner to show the reading pane again.</summary>
    Private Shared Sub StartReadingPaneUnit(run As OutlookRun)
        ' The unit's table is named "AU" plus the unit id, while StartUnits takes the bare id:
        ' unit 7x8102 reads table AU7x8102.
        run.SetUnitStrings("AU7x8102", "Html_Response_SRF", "Show the reading pane")
        run.StartUnits("7x8102")
    End Sub

    ''' <summary>Where Outlook keeps the user's signatures (HKCU Common\General "Signatures").</summary>
    Private Shared ReadOnly Signatures As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Signatures")

    ''' <summary>AU7x8211 (interactive, needs no prepared item) asks the learner to create the JALRALOR signature.</summary>
    Private Shared Function StartSignatureUnit(run As OutlookRun) As Ol._Application
        ' Signatures left by an earlier run are deleted, so the unit always starts with no
        ' signature folder at all.
        If Directory.Exists(Signatures) Then Directory.Delete(Signatures, True)
        run.SetUnitStrings("AU7x8211", "Html_Response_SRF", "Create the signature", "var_directoryinfo", "files",
                           "General_Message_D", "The signature has no text")
        run.StartUnits("7x8211")
        ' OutlookRun.Outlook takes the last entry in the running instances, which is the Outlook
        ' that StartUnits just brought up; it is Nothing if none is running.
        Return OutlookRun.Outlook
    End Function

    ''' <summary>An animation unit (graded from the animation's Bravo variable): its page and its table.</summary>
    Private Shared Sub SetAnimationUnit(run As OutlookRun, unit As String)
        ' The page for unit 7x888003 goes in AnimationFolder\7x888003\index.html, the same folder
        ' and file name that its table gives through Var_AnimComp_Reference and
        ' HtmlContainer_FileName.
        Directory.CreateDirectory(Path.Combine(run.AnimationFolder, unit))
        File.WriteAllText(Path.Combine(run.AnimationFolder, unit, "index.html"), "<html></html>")
        run.SetUnitStrings("AU" & unit, "Var_AnimComp_Reference", unit, "HtmlContainer_FileName", "index.html", "Title", "Outlook")
    End Sub

    <Fact>
    Public Sub HtmlUnit_IsGradedFromTheAnimationsVariables()
        Using run As New OutlookRun()
            SetAnimationUnit(run, "7x888003")
            ' The two messages the grading is expected to report: the response string when Bravo
            ' is false, the well-done string when Bravo is true.
            run.SetStrings("Component", "Html_WellDone_AnimComp", "Bravo!", "Html_Response_A_AnimComp", "Not yet")
            run.StartUnits("7x888003")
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
            SetAnimationUnit(run, "7x888003")
            SetAnimationUnit(run, "7x888004")
            run.StartUnits("7x888003", "7x888004")
            Dim first = run.Manager.CurrentAU
            run.Manager.StartAgain()
            ' StartAgain is expected to give a new unit object for the same id, not the object it
            ' had before.
            Assert.NotSame(first, run.Manager.CurrentAU)
            Assert.Equal("7x888003", run.Manager.CurrentAU.Id)
            run.Manager.GoToNextAU()
            Assert.Equal("7x888004", run.Manager.CurrentAU.Id)
            Assert.Contains("AU 7x888004 InitComplete: Ok", run.Output.ToString())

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
    Public Sub PreInit_StopsWhenOutlook2016IsMissingOrHasNeverRun()
        Using run As New OutlookRun()
            ' Listing the ProgID as unregistered makes Outlook 2016 look uninstalled, so PreInit
            ' should warn with General_Message_E ("Outlook 2016 is not installed").
            ComRegistry.ClassRegistry.Unregistered.Add("Outlook.Application.16")
            Try
                StartReadingPaneUnit(run)
            Finally
                ' The ProgID is removed in Finally, so it comes back even if the start throws, and
                ' later runs still find Outlook 2016 registered.
                ComRegistry.ClassRegistry.Unregistered.Remove("Outlook.Application.16")
            End Try
            Assert.Contains("Message [Warning] Outlook 2016 is not installed", run.Output.ToString())
            Assert.Contains("AU 7x8102 PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
        End Using
        ' A second, separate run has Outlook registered but the profile key deleted, so the
        ' warning expected here is General_Message_H ("No Outlook profile").
        Using run As New OutlookRun()
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\16.0\Outlook")
            StartReadingPaneUnit(run)
            Assert.Contains("Message [Warning] No Outlook profile", run.Output.ToString())
            Assert.Contains("AU 7x8102 PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub PhaseError_IsWrappedWithItsErrorNumber()
        Using run As New OutlookRun()
            ' Without the working folder's name, PreInit's common tasks fail.
            run.SetStrings("AU7x8102", "ApplicationProcessName", "OUTLOOK")
            ' SetStrings, unlike SetUnitStrings, leaves the common strings out of the unit's
            ' table, so the folder name is missing and the log should carry error number 74541688.
            run.StartUnits("7x8102")
            Assert.Contains("Exception: [74541688] TelbeFen.Common.Exceptions.WindowsApplicationException", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TestComplete_RestoresTheQuickSearchSettingWhenTheLearnerClosedOutlook()
        Const options As String = "Software\Microsoft\Office\16.0\Outlook\Options\General"
        ' The Options\General key is created empty before the run, so PONT_STRING is absent at
        ' first: the unit's start is expected to write "60," and Quit to remove it again.
        Registry.CurrentUser.CreateSubKey(options).Close()
        Using run As New OutlookRun()
            ' Quitting the component's Outlook right after the start stands for the learner
            ' closing it; Manager.Quit is still expected to return True and restore the setting.
            StartSignatureUnit(run).Quit()
            Assert.Equal("60,", Registry.CurrentUser.OpenSubKey(options).GetValue("PONT_STRING"))
            Assert.True(run.Manager.Quit())
            Assert.Null(Registry.CurrentUser.OpenSubKey(options).GetValue("PONT_STRING"))
        End Using
    End Sub

End Class
