' Part 008 (Access 2013), started as the example host starts it (tests/Shared/ComponentRun.vb): the
' component's Manager drives the assigned units; the tests act as the learner on the running Access
' stand-in (ApplicationClass.Running) or on the HTML container's variables. The machine has Access 2013
' installed (OFFICE_VERSION 15.0); a practice database is an SQLite file (stubs/Office/Access/Dao.vb).
Imports Microsoft.Win32
Imports Mono.Data.Sqlite
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

''' <summary>
''' Each test gets its own instance, which xUnit creates for that test and disposes after it, so the
''' constructor's setup and Dispose bracket every single test.
''' </summary>
Public Class AccessTests
    Implements IDisposable

    ''' <summary>
    ''' Used as both source and destination name of unit 1x6101, so the copy the component makes
    ''' keeps the practice file's name and WorkingDatabase can be built from it.
    ''' </summary>
    Private Const DatabaseName As String = "JALRALOR_Test1.accdb"
    ''' <summary>
    ''' Folder under the user's Personal folder that receives the working copy; the unit strings and
    ''' WorkingDatabase both name it.
    ''' </summary>
    Private Const ExerciseFolder As String = "JALRALOR Exercise"
    ''' <summary>
    ''' Holds the strings, folders, output and last result that every test reads; one per test
    ''' instance, released in Dispose.
    ''' </summary>
    Private ReadOnly run As New ComponentRun()
    ''' <summary>
    ''' Read by the field initializer before the constructor body overwrites the variable, so
    ''' Dispose can put the machine's own value back.
    ''' </summary>
    Private ReadOnly installedOffice As String = Environment.GetEnvironmentVariable("OFFICE_VERSION")

    Public Sub New()
        ' Fixes the version the component looks for, whatever the machine reports.
        Environment.SetEnvironmentVariable("OFFICE_VERSION", "15.0")
        ' Clears any Office 15.0 settings an earlier test left; passing False means no exception
        ' when the key is absent, as on a clean machine.
        Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\15.0", False)
        ' Access 2013 has run once for the user: its first-run key is there.
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Access").Close()
        ' Strings shared by every unit, given as a section then name, value pairs: the busy-Access
        ' warning Quit shows and the HTML unit's messages.
        run.SetStrings("Component", "General_Message_AL", "Access est occupé", "MessageBox_Title_Warning", "Attention",
                       "Html_WellDone_AnimComp", "Bravo !", "Html_Response_A_AnimComp", "Pas encore", "var_TableSelected", "T1")
        ' Unit 1x6101's strings; General_Message_E and General_Message_H are the PreInit dialogs
        ' the two PreInit tests look for, and Html_Response_A and B are the messages for no
        ' database open and the wrong database.
        run.SetStrings("AU1x6101", "File_SourceName_1", DatabaseName, "File_DestinationName_1", DatabaseName,
                       "JalralorExercise_Folder", ExerciseFolder, "HtmlWellDone", "Bien joué",
                       "Html_Response_A", "Ouvrez la base", "Html_Response_B", "Ce n'est pas la bonne base",
                       "Html_Response_C", "Il manque des tables", "General_Message_AK", "Enregistrez votre saisie",
                       "General_Message_E", "Access 2013 n'est pas installé", "General_Message_H", "Access n'a jamais été lancé",
                       "MessageBox_Title_Warning", "Attention")
        ' The practice database: 15 tables, a form, and its catalog (a system table, the 16th).
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(run.SourceFolder, DatabaseName) & ";Version=3")
            ' Opening the connection creates the file in the source folder, so Init has a practice
            ' file to copy; PhaseError_IsWrappedWithThePhasesNumber deletes it to make Init fail.
            connection.Open()
            ' Tables T1 to T15; T1 is the one the form, totals and query tests use.
            For i As Integer = 1 To 15
                ' SQLite accepts Access-style type names such as COUNTER and TEXT(50) through its
                ' type affinity rules, so this DDL runs unchanged.
                Execute(connection, "CREATE TABLE T" & i & " (Id COUNTER PRIMARY KEY, Nom TEXT(50))")
            Next
            ' Its catalog lists its form (Type 2, acForm).
            Execute(connection, "CREATE TABLE MSysObjects (Type INTEGER, Name TEXT, DateCreate TEXT, DateUpdate TEXT, Definition TEXT, Flags INTEGER)")
            ' The doubled quotes give literal quotes in the stored definition; F_Saisie is bound
            ' to T1, and the busy and unsaved-record tests open it.
            Execute(connection, "INSERT INTO MSysObjects (Type, Name, Definition) VALUES (2, 'F_Saisie', '<Form RecordSource=""T1"" />')")
        End Using
    End Sub

    ''' <summary>
    ''' Runs one statement on a connection the caller opened and owns; only the command is disposed
    ''' here.
    ''' </summary>
    Private Shared Sub Execute(ByVal connection As SqliteConnection, ByVal sql As String)
        Using command As New SqliteCommand(sql, connection)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Starts the component from the assembly holding its Manager, with UseWait set to False, and
    ''' returns the manager the tests drive; the ids are the assigned units in order, so the same id
    ''' twice gives GoToNextAU a next unit.
    ''' </summary>
    Private Function Start(ByVal ParamArray ids As String()) As TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Manager
        Return run.Start(GetType(TelbeFen.Mediaplus.Components.Office.V2013.Access.Manager).Assembly, ids, "UseWait", "False")
    End Function

    ''' <summary>The Access the component runs, as the learner sees it.</summary>
    Private Shared ReadOnly Property Access As ApplicationClass
        Get
            ' Last() takes the most recently started instance and throws when none runs, so tests
            ' read this only after Start has launched Access.
            Return ApplicationClass.Running.Last()
        End Get
    End Property

    ''' <summary>
    ''' Personal folder, then exercise folder, then database name: the path the tests expect the
    ''' component to copy to and later delete.
    ''' </summary>
    Private ReadOnly Property WorkingDatabase As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ExerciseFolder, DatabaseName)
        End Get
    End Property

    ''' <summary>What the learner leaves in Access: the exercise's database open, as it opens it.</summary>
    Private Function OpenWorkingDatabase() As ApplicationClass
        ' Opens the exercise's copy, not the source file; Paths_TheDatabaseMustBeTheExercisesCopy
        ' scores the difference.
        Access.OpenCurrentDatabase(WorkingDatabase)
        ' Returned so callers can chain DoCmd on the same instance.
        Return Access
    End Function

    <Fact>
    Public Sub InteractiveAU_ScoresTheWorkingCopyTheLearnerOpens()
        Dim manager = Start("1x6101")
        ' The run's output is the failure message, so a failing assertion shows what the component
        ' logged.
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        ' Tested before the learner opens anything: score 0 with Html_Response_A.
        Assert.Equal(0, run.LastResult.Score)
        Assert.Equal("Ouvrez la base", run.LastResult.Message)

        ' Restarts the unit, so the second score reflects only what the learner does next.
        manager.StartAgain()
        OpenWorkingDatabase()
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        Assert.Equal(100, run.LastResult.Score)
        Assert.Equal("Bien joué", run.LastResult.Message)
        ' TestComplete closed Access and emptied the exercise folder.
        Assert.Empty(ApplicationClass.Running)
        Assert.False(File.Exists(WorkingDatabase))
    End Sub

    <Fact>
    Public Sub HtmlAU_ScoresTheAnimationsVariable()
        ' The container reference names the folder under the animation folder and
        ' HtmlContainer_FileName the page in it, giving anim\index.html.
        run.SetStrings("AU1x688001", "Var_AnimComp_Reference", "anim", "HtmlContainer_FileName", "index.html", "Title", "Animation")
        Directory.CreateDirectory(Path.Combine(run.AnimationFolder, "anim"))
        ' The page must exist for the container to open it; its content does not matter to the
        ' score.
        File.WriteAllText(Path.Combine(run.AnimationFolder, "anim", "index.html"), "<html></html>")
        Dim manager = Start("1x688001")
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        ' Before the variable is set, the unit scores 0 with the shared Html_Response_A_AnimComp
        ' message.
        Assert.Equal(0, run.LastResult.Score)
        Assert.Equal("Pas encore", run.LastResult.Message)

        manager.StartAgain()
        ' Acts as the learner's side: sets the Bravo variable to true through the open container,
        ' which the next test reads.
        HtmlContainerManager.Open.InvokeMember("flash", "SetVariable", "Bravo", "true")
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        Assert.Equal(100, run.LastResult.Score)
        ' The success message comes from the shared Component section, not the unit's own strings.
        Assert.Equal("Bravo !", run.LastResult.Message)
    End Sub

    <Fact>
    Public Sub Navigation_QuitIsRefusedWhileAccessIsBusy()
        ' The same unit twice, so GoToNextAU has a next unit and the start counts below add up to
        ' three.
        Dim manager = Start("1x6101", "1x6101")
        ' The learner has a dialog form open: Access is busy.
        OpenWorkingDatabase().DoCmd.OpenForm("F_Saisie", WindowMode:=AcWindowMode.acDialog)
        ' Quit is refused while the form is open, and the warning is built from the shared title
        ' and message strings.
        Assert.False(manager.Quit())
        Assert.Contains("Message [Attention] Access est occupé", run.Output.ToString())

        ' Closing the dialog frees Access before the restart.
        Access.DoCmd.Close(AcObjectType.acForm, "F_Saisie")
        manager.StartAgain()
        ' After StartAgain the working copy exists again.
        Assert.True(File.Exists(WorkingDatabase), run.Output.ToString())
        manager.GoToNextAU()
        ' Started three times: at the start, again, and as the next assigned unit.
        Assert.Equal(3, run.Output.ToString().Split({"AU 1x6101 InitComplete: Ok"}, StringSplitOptions.None).Length - 1)
        ' With Access idle, Quit succeeds and leaves no Access running.
        Assert.True(manager.Quit())
        Assert.Empty(ApplicationClass.Running)
    End Sub

    <Fact>
    Public Sub PreInit_StopsWhenAccess2013IsNotInstalled()
        ' Marking the class as unregistered makes the component's install check fail; Finally
        ' removes it even if Start throws, so later tests see Access registered again.
        ComRegistry.ClassRegistry.Unregistered.Add("Access.Application.15")
        Try
            Start("1x6101")
        Finally
            ComRegistry.ClassRegistry.Unregistered.Remove("Access.Application.15")
        End Try
        ' PreInit stops the run at once after its dialog, so no unit starts and no Access is
        ' launched.
        Assert.Contains("PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
        Assert.Contains("Message [Attention] Access 2013 n'est pas installé", run.Output.ToString())
        Assert.Empty(ApplicationClass.Running)
    End Sub

    <Fact>
    Public Sub PreInit_StopsWhenAccessHasNeverRun()
        ' Removes the first-run key the constructor created, as if Access had never been run by
        ' this user.
        Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\15.0\Access")
        Start("1x6101")
        Assert.Contains("PreInit: ShowDialogAndImmediateExit", run.Output.ToString())
        Assert.Contains("Message [Attention] Access n'a jamais été lancé", run.Output.ToString())
        Assert.Empty(ApplicationClass.Running)
    End Sub

    <Fact>
    Public Sub PhaseError_IsWrappedWithThePhasesNumber()
        ' Without the practice file, Init cannot copy it and fails.
        File.Delete(Path.Combine(run.SourceFolder, DatabaseName))
        Start("1x6101")
        ' AU1x6101_Init_Error
        Assert.Contains("[44511169]", run.Output.ToString())
        ' The unit never reports InitComplete once Init has failed.
        Assert.DoesNotContain("InitComplete", run.Output.ToString())
    End Sub

    <Fact>
    Public Sub TestComplete_RestoresTheScreenTipsPreInitSaved()
        ' The user's own ScreenTipScheme, set to 2 before the component starts.
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Common\Toolbars")
            key.SetValue("ScreenTipScheme", 2, RegistryValueKind.DWord)
        End Using
        Dim manager = Start("1x6101")
        ' After Start the value reads 0, so PreInit has replaced the user's setting.
        Assert.Equal(0, Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Common\Toolbars", "ScreenTipScheme", Nothing))
        OpenWorkingDatabase()
        manager.TestCurrentAU()
        ' Scoring the unit puts the user's 2 back.
        Assert.Equal(2, Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Common\Toolbars", "ScreenTipScheme", Nothing))
    End Sub

    <Fact>
    Public Sub PreTest_RefusesARecordBeingEdited()
        Dim manager = Start("1x6101")
        ' Opened normally this time, not as a dialog, so Access is not busy.
        OpenWorkingDatabase().DoCmd.OpenForm("F_Saisie")
        ' Dirty marks an unsaved record on the form.
        Access.Forms("F_Saisie").Dirty = True
        ' TestCurrentAU returns False while the record is unsaved.
        Assert.False(manager.TestCurrentAU())
        Assert.Contains("PreTest: ShowDialogAndWaitForManualAction", run.Output.ToString())
        Assert.Contains("Message [Attention] Enregistrez votre saisie", run.Output.ToString())
        ' No result is recorded, because PreTest stops before scoring.
        Assert.Null(run.LastResult)
    End Sub

    <Fact>
    Public Sub Paths_TheDatabaseMustBeTheExercisesCopy()
        Dim manager = Start("1x6101")
        ' The learner opens the practice file itself, not the copy in the exercise folder.
        Access.OpenCurrentDatabase(Path.Combine(run.SourceFolder, DatabaseName))
        manager.TestCurrentAU()
        ' Opening the wrong file scores 0 with Html_Response_B.
        Assert.Equal(0, run.LastResult.Score)
        Assert.Equal("Ce n'est pas la bonne base", run.LastResult.Message)
    End Sub

    <Fact>
    Public Sub TotalsRowAU_ScoresTheTotalsRowSavedWithTheTable()
        ' Var_Table names T1 as the table whose totals row is scored.
        run.SetStrings("AU1x6114", "File_SourceName_1", DatabaseName, "File_DestinationName_1", DatabaseName,
                       "JalralorExercise_Folder", ExerciseFolder, "HtmlWellDone", "Bien joué", "Var_Table", "T1",
                       "Html_Response_A", "Affichez les totaux")
        Dim manager = Start("1x6114")
        ' The learner shows the table's totals row, hides it again, and shows the table as a PivotTable.
        Access.CommandBars.ExecuteMso("RecordsTotals")
        Access.CommandBars.ExecuteMso("RecordsTotals")
        ' Switching to PivotTable view leaves the datasheet with no totals row showing.
        Access.DoCmd.OpenTable("T1", AcView.acViewPivotTable)
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        ' With the row hidden, the score is 0 with the unit's Html_Response_A.
        Assert.Equal(0, run.LastResult.Score)
        Assert.Equal("Affichez les totaux", run.LastResult.Message)

        manager.StartAgain()
        ' One toggle after the restart leaves the totals row shown.
        Access.CommandBars.ExecuteMso("RecordsTotals")
        Access.DoCmd.OpenTable("T1", AcView.acViewPivotTable)
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        ' The same PivotTable switch now scores 100, so only the totals row state differs between
        ' the two attempts.
        Assert.Equal(100, run.LastResult.Score)
        Assert.Equal("Bien joué", run.LastResult.Message)
    End Sub

    <Fact>
    Public Sub PreInit_KeepsTheUsersOtherRecentFilesWithTheirMetadata()
        ' The user's recent files, as Access lists them: each path and its metadata, the exercise's
        ' database between two of the user's own.
        Dim files As String() = {"C:\Budget.accdb", "C:\JALRALOR Exercise\" & DatabaseName, "C:\Stock.accdb"}
        ' Writes each path with its metadata into the Access MRU key, the exercise's database
        ' second of three.
        RecentFiles.Write("Software\Microsoft\Office\15.0\Access\File MRU", files)
        Start("1x6101")
        ' Checks the list left after Start against the written files, with the second entry, the
        ' exercise's database, removed.
        RecentFiles.AssertSecondRemoved("Software\Microsoft\Office\15.0\Access\File MRU", files)
    End Sub

    <Fact>
    Public Sub SubFormAU_WantsBothLinkFields()
        ' Strings of unit 1x6306; the #1 in General_Message_L, M and N is a placeholder filled in
        ' by the component.
        run.SetStrings("AU1x6306", "File_SourceName_1", "Commandes.accdb", "File_DestinationName_1", "Commandes.accdb",
                       "JalralorExercise_Folder", ExerciseFolder, "HtmlWellDone", "Bien joué", "MessageBox_Title_Warning", "Attention",
                       "Html_Response_A", "Insérez le sous-formulaire", "Html_Response_B", "Liez les champs",
                       "Var_Form", "F_Clients", "Var_SubForm", "F_Commandes", "Var_SourceForm", "Clients", "Var_SourceSubForm", "Commandes",
                       "Var_TableClients", "Clients", "Var_TableCommandes", "Commandes", "Var_FieldCode", "CodeClient",
                       "General_Message_L", "Gardez les contrôles de #1", "General_Message_M", "Gardez la source de #1", "General_Message_N", "Gardez les contrôles de #1")
        ' The practice database: clients and their orders, each with its form; the clients' form holds
        ' the orders' form as a subform, not yet linked.
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(run.SourceFolder, "Commandes.accdb") & ";Version=3")
            connection.Open()
            Execute(connection, "CREATE TABLE Clients (CodeClient TEXT(10) PRIMARY KEY, Nom TEXT(50))")
            Execute(connection, "CREATE TABLE Commandes (NumCommande COUNTER PRIMARY KEY, CodeClient TEXT(10))")
            Execute(connection, "CREATE TABLE MSysObjects (Type INTEGER, Name TEXT, DateCreate TEXT, DateUpdate TEXT, Definition TEXT, Flags INTEGER)")
            ' F_Clients holds a control named F_Commandes whose source object is the F_Commandes
            ' form; no link fields are set yet.
            Execute(connection, "INSERT INTO MSysObjects (Type, Name, Definition) VALUES (2, 'F_Clients', '<Form RecordSource=""Clients""><Control ControlType=""112"" Name=""F_Commandes"" SourceObject=""F_Commandes"" /></Form>')")
            Execute(connection, "INSERT INTO MSysObjects (Type, Name, Definition) VALUES (2, 'F_Commandes', '<Form RecordSource=""Commandes"" />')")
        End Using
        Dim manager = Start("1x6306")
        ' The learner links the subform on the child field only.
        CType(Access.Forms("F_Clients").Controls("F_Commandes"), SubForm).LinkChildFields = "CodeClient"
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        ' One link field is not enough: score 0 with Html_Response_B.
        Assert.Equal(0, run.LastResult.Score)
        Assert.Equal("Liez les champs", run.LastResult.Message)

        manager.StartAgain()
        ' After the restart both fields are linked on CodeClient.
        Dim subForm As SubForm = CType(Access.Forms("F_Clients").Controls("F_Commandes"), SubForm)
        subForm.LinkChildFields = "CodeClient"
        subForm.LinkMasterFields = "CodeClient"
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        ' With both link fields set, the unit scores 100.
        Assert.Equal(100, run.LastResult.Score)
    End Sub

    <Fact>
    Public Sub GroupQueryAU_PreTestCanBeRetriedAfterItsWarning()
        ' Unit 1x6611's strings; each Ouvrez #1 message gets its #1 replaced by the query name, so
        ' Ouvrez #1 becomes Ouvrez R_Compte.
        run.SetStrings("AU1x6611", "File_SourceName_1", DatabaseName, "File_DestinationName_1", DatabaseName,
                       "JalralorExercise_Folder", ExerciseFolder, "MessageBox_Title_Warning", "Attention",
                       "var_tableClients_Name", "T1", "var_queryCompteDept_Name", "R_Compte", "Html_Response_A", "Regroupez",
                       "General_Message_B", "Ouvrez #1", "General_Message_J", "Ouvrez #1", "General_Message_Q", "Ouvrez #1", "General_Message_U", "Ouvrez #1")
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(run.SourceFolder, DatabaseName) & ";Version=3")
            connection.Open()
            ' Adds the R_Compte row to the catalog table the constructor created, so this file
            ' needs no table of its own.
            Execute(connection, "INSERT INTO MSysObjects (Type, Name, Definition, Flags) VALUES (1, 'R_Compte', 'SELECT Nom FROM T1;', 0)")
        End Using
        ' The exercise opens R_Compte when it starts.
        Dim manager = Start("1x6611")
        ' The learner closes the query that the exercise opened, is asked to open it, and opens it.
        Access.DoCmd.Close(AcObjectType.acQuery, "R_Compte")
        ' With the query closed, PreTest warns and TestCurrentAU returns False without a score.
        Assert.False(manager.TestCurrentAU())
        Assert.Contains("Message [Attention] Ouvrez R_Compte", run.Output.ToString())
        ' Reopening the query in design view meets the warning's condition.
        Access.DoCmd.OpenQuery("R_Compte", AcView.acViewDesign)
        ' The retry runs through to a result; only its message is checked, Html_Response_A.
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        Assert.Equal("Regroupez", run.LastResult.Message)
    End Sub

    <Fact>
    Public Sub TableAU_WantsTheKeyFieldAloneAsPrimaryKey()
        ' Unit 1x6201's strings; Html_Response_E is the message for a wrong primary key.
        run.SetStrings("AU1x6201", "File_SourceName_1", DatabaseName, "File_DestinationName_1", DatabaseName,
                       "JalralorExercise_Folder", ExerciseFolder, "HtmlWellDone", "Bien joué", "var_tableCommandes_Name", "Commandes",
                       "var_FieldNumCom_Name", "NumCom", "var_FieldDateCom_Name", "DateCom", "Html_Response_E", "La clé est NumCom seul")
        ' The learner's table: both fields, and a primary key of both.
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(run.SourceFolder, DatabaseName) & ";Version=3")
            connection.Open()
            ' The primary key spans NumCom and DateCom, not NumCom alone.
            Execute(connection, "CREATE TABLE Commandes (NumCom LONG, DateCom DATETIME, PRIMARY KEY (NumCom, DateCom))")
        End Using
        Dim manager = Start("1x6201")
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        Assert.Equal(0, run.LastResult.Score)
        ' The two-field key scores 0 with Html_Response_E.
        Assert.Equal("La clé est NumCom seul", run.LastResult.Message)
    End Sub

    <Fact>
    Public Sub DuplicatesQueryAU_ExaminesEveryGroupedQuery()
        ' Unit 1x6614's strings; var_QuerySelect names R_Compte, and each var_field name maps to a
        ' column of Clients.
        run.SetStrings("AU1x6614", "File_SourceName_1", "Clients.accdb", "File_DestinationName_1", "Clients.accdb",
                       "JalralorExercise_Folder", ExerciseFolder, "HtmlWellDone", "Bien joué", "MessageBox_Title_Warning", "Attention",
                       "Html_Response_A", "Comptez les doublons", "Html_Response_B", "Regroupez", "Html_Response_C", "Ne filtrez pas ces champs",
                       "var_QuerySelect", "R_Compte", "var_tableClients_Name", "Clients", "var_fieldName_Name", "Nom", "var_fieldAddress_Name", "Adresse",
                       "var_fieldCodeCli_Name", "CodeClient", "var_fieldTitre_Name", "Titre", "var_fieldCp_Name", "CodePostal", "var_fieldTown_Name", "Ville",
                       "var_fieldDepartement_Name", "Departement", "var_fieldDate_Name", "DateCreation", "var_fieldObservations_Name", "Observations")
        ' The learner's two grouped queries: the first filters on the town, the second finds the duplicates.
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(run.SourceFolder, "Clients.accdb") & ";Version=3")
            connection.Open()
            Execute(connection, "CREATE TABLE Clients (CodeClient TEXT(10) PRIMARY KEY, Nom TEXT(50), Adresse TEXT(50), Ville TEXT(50))")
            Execute(connection, "CREATE TABLE MSysObjects (Type INTEGER, Name TEXT, DateCreate TEXT, DateUpdate TEXT, Definition TEXT, Flags INTEGER)")
            ' Groups by Ville and filters Ville on Is Not Null.
            Execute(connection, "INSERT INTO MSysObjects (Type, Name, Definition, Flags) VALUES (1, 'R_Compte', 'SELECT Ville, Count(*) AS Nombre FROM Clients WHERE Ville Is Not Null GROUP BY Ville HAVING Count(*)>1;', 0)")
            ' Finds the duplicates with a subquery grouped on Nom and Adresse, correlated on
            ' Adresse.
            Execute(connection, "INSERT INTO MSysObjects (Type, Name, Definition, Flags) VALUES (1, 'R_Doublons', 'SELECT Clients.Nom, Clients.Adresse FROM Clients WHERE (((Clients.Nom) In (SELECT [Nom] FROM [Clients] As Tmp GROUP BY [Nom],[Adresse] HAVING Count(*)>1  And [Adresse] = [Clients].[Adresse]))) ORDER BY Clients.Nom, Clients.Adresse;', 0)")
        End Using
        Dim manager = Start("1x6614")
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        ' Both queries stand in the file and the unit scores 100 with HtmlWellDone.
        Assert.Equal(100, run.LastResult.Score)
        Assert.Equal("Bien joué", run.LastResult.Message)
    End Sub

    <Fact>
    Public Sub EndWordAU_TakesTheWordWithNoSpaceWhenNoneIsAskedFor()
        ' Both Var_Space flags are False, so the expected word has no space on either side.
        run.SetStrings("AU1x6109", "File_SourceName_1", "Clients.accdb", "File_DestinationName_1", "Clients.accdb",
                       "JalralorExercise_Folder", ExerciseFolder, "HtmlWellDone", "Bien joué", "MessageBox_Title_Warning", "Attention",
                       "Html_Response_A", "Affichez l'adresse", "Html_Response_B", "Remplacez xxx", "Html_Response_C", "Écrivez bis", "Html_Response_D", "Vérifiez les espaces",
                       "Var_Table", "Clients", "Var_FieldAdress", "Adresse", "Var_TextInit", "xxx", "Var_TextEnd", "bis", "Var_SpaceBefore", "False", "Var_SpaceAfter", "False")
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(run.SourceFolder, "Clients.accdb") & ";Version=3")
            connection.Open()
            Execute(connection, "CREATE TABLE Clients (CodeClient TEXT(10) PRIMARY KEY, Adresse TEXT(50))")
            ' The address starts as 12xxx, so replacing xxx leaves 12 followed directly by the new
            ' word.
            Execute(connection, "INSERT INTO Clients VALUES ('C1', '12xxx')")
        End Using
        Dim manager = Start("1x6109")
        ' The learner writes the word in place of xxx, with no space on either side, and shows the table again.
        Access.CurrentDb.Execute("UPDATE Clients SET Adresse = '12bis' WHERE CodeClient = 'C1'")
        ' Closing and reopening the table shows the updated row.
        Access.DoCmd.Close(AcObjectType.acTable, "Clients")
        Access.DoCmd.OpenTable("Clients")
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        Assert.Equal(100, run.LastResult.Score)
        Assert.Equal("Bien joué", run.LastResult.Message)
    End Sub

    <Fact>
    Public Sub CountQueryAU_ReadsTheCountBesideASubdatasheet()
        ' The date strings give year 2014 and month 2, and the expected count for Paris is 2.
        run.SetStrings("AU1x6612", "File_SourceName_1", "Clients.accdb", "File_DestinationName_1", "Clients.accdb",
                       "JalralorExercise_Folder", ExerciseFolder, "HtmlWellDone", "Bien joué", "MessageBox_Title_Warning", "Attention",
                       "Html_Response_A", "Revoyez la requête", "Html_Response_B", "Affichez la feuille de données", "Html_Response_C", "Revoyez le paramètre",
                       "var_queryCompteDept_Name", "R_CompteDept", "var_tableClients_Name", "Clients", "var_fieldCodeCli_Name", "CodeCli",
                       "var_fieldDate_Name", "DateCreation", "var_fieldDepartement_Name", "Departement", "var_fieldCount_Name", "NbClients",
                       "var_DateYear", "2014", "var_DateMonth", "2", "var_deptName", "Paris", "var_countDept", "2")
        ' The learner's query counts the clients of the department it asks for, created since 5 February 2014, and
        ' shows their orders as a subdatasheet.
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(run.SourceFolder, "Clients.accdb") & ";Version=3")
            connection.Open()
            Execute(connection, "CREATE TABLE Clients (CodeCli TEXT(10) PRIMARY KEY, Departement TEXT(50), DateCreation DATETIME)")
            ' C1 and C2 are in Paris and both created after 5 February 2014, and C3 is in Lyon, so
            ' Paris counts 2, the var_countDept value.
            Execute(connection, "INSERT INTO Clients VALUES ('C1', 'Paris', '2014-03-01'), ('C2', 'Paris', '2014-04-01'), ('C3', 'Lyon', '2014-03-01')")
            Execute(connection, "CREATE TABLE Commandes (NumCommande COUNTER PRIMARY KEY, CodeCli TEXT(10))")
            Execute(connection, "CREATE TABLE MSysObjects (Type INTEGER, Name TEXT, DateCreate TEXT, DateUpdate TEXT, Definition TEXT, Flags INTEGER)")
            ' The PARAMETERS clause declares the prompt, and HAVING compares the department group
            ' with its answer.
            Execute(connection, "INSERT INTO MSysObjects (Type, Name, Definition, Flags) VALUES (1, 'R_CompteDept', 'PARAMETERS [Quel département ?] Text ( 255 ); SELECT Count(Clients.CodeCli) AS NbClients FROM Clients WHERE (((Clients.DateCreation)>=#2/5/2014#)) GROUP BY Clients.Departement HAVING (((Clients.Departement)=[Quel département ?]));', 0)")
            Execute(connection, "CREATE TABLE MSysProperties (Object TEXT, Field TEXT, Name TEXT, Value)")
            ' The SubdatasheetName property names table Commandes as the query's subdatasheet.
            Execute(connection, "INSERT INTO MSysProperties VALUES ('R_CompteDept', '', 'SubdatasheetName', 'Table.Commandes')")
        End Using
        Dim manager = Start("1x6612")
        ' The learner leaves the design view for the datasheet and answers the prompt.
        Access.DoCmd.Close(AcObjectType.acQuery, "R_CompteDept")
        ' Answers the prompt ahead as a quoted string expression, so the query opens without
        ' asking.
        Access.DoCmd.SetParameter("Quel département ?", "'Paris'")
        ' With no view given, the query opens as a datasheet.
        Access.DoCmd.OpenQuery("R_CompteDept")
        Assert.True(manager.TestCurrentAU(), run.Output.ToString())
        Assert.Equal(100, run.LastResult.Score)
        Assert.Equal("Bien joué", run.LastResult.Message)
    End Sub

    <Fact>
    Public Sub Paths_TakeTheSkyDriveAddressOfTheSignedInAccount()
        ' Started first, so the Paths object below is built while the component runs.
        Start("1x6101")
        Dim documents As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Const Office As String = "Software\Microsoft\Office\15.0\Common\"
        Registry.CurrentUser.CreateSubKey(Office & "Internet").Close()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\SkyDrive")
            ' SkyDrive's local folder is the user's Documents folder, so each SkyDrive address
            ' maps under it.
            key.SetValue("UserFolder", documents)
        End Using
        ' Two accounts on the machine, each with its identity and its SkyDrive address.
        For Each account As String In {"a1", "b2"}
            ' Each account has a ProviderId equal to its name, matched by the cache key below.
            Registry.CurrentUser.CreateSubKey(Office & "Identity\Identities\" & account & "_LiveId").SetValue("ProviderId", account)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(Office & "ServicesManagerCache\Identities\" & account & "_LiveId\SkyDrive")
                key.SetValue("ServiceUserId", account)
                ' Each account's SkyDrive address ends with its own name.
                key.SetValue("ConnectionUrl", "https://d.docs.live.net/" & account)
            End Using
        Next
        Try
            For Each account As String In {"a1", "b2"}
                ' Each pass signs in a different account; both must map to the same local file.
                Registry.CurrentUser.CreateSubKey(Office & "Identity").SetValue("SkyDriveClientIdentity", account)
                ' Expects the lower-cased Documents path plus base.accdb, from an address that
                ' ends with the account and base.accdb.
                Assert.Equal(Path.Combine(documents, "base.accdb").ToLower(), New TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths().formatLocalSkyDrivePath("https://d.docs.live.net/" & account & "/base.accdb"))
            Next
        Finally
            ' Removes the SkyDrive key even on failure; the Office keys go when the next
            ' constructor deletes the 15.0 tree.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Windows\CurrentVersion\SkyDrive")
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Releases the run first, then quits any Access still running, so the next test starts
        ' with an empty Running list.
        run.Dispose()
        For Each left As ApplicationClass In ApplicationClass.Running
            left.Quit()
        Next
        ' Puts back the value read at construction; if it was Nothing, the variable is removed.
        Environment.SetEnvironmentVariable("OFFICE_VERSION", installedOffice)
    End Sub

End Class
