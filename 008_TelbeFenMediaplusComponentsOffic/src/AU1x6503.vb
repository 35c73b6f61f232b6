' Drives one graded Access exercise. It copies a database into the working folder and opens the
' copy, then opens a report in design view for the user. It checks that the environment is still
' as expected, and then grades whether the report is grouped on a given field. Each life-cycle
' step calls helper tasks and stops at the first ReadyState that is not Ok, handing that value
' back. Later steps rely on earlier ones: userParameters is filled in PreInit and restored in
' TestComplete, initFieldTable is captured in InitComplete and compared in PreTest, and Test reads
' the report that InitComplete opened.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AULifeCycleTools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools


''' <summary>
''' Every override brackets its work with DebutTrace and FinTrace, and FinTrace is repeated before
''' each early return and throw, so every start trace gets a matching end trace.
''' </summary>
Friend Class AU1x6503
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one for each step, so an ErrorNumber shows which
    ''' step failed without reading the message.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6503_PreInit_Error = 44507201
        AU1x6503_Init_Error = 44507202
        AU1x6503_InitComplete_Error = 44507203
        AU1x6503_PreTest_Error = 44507204
        AU1x6503_Test_Error = 44507205
        AU1x6503_TestComplete_Error = 44507206
    End Enum

    ''' <summary>
    ''' Filled with registry and user settings in PreInit and handed back in TestComplete for
    ''' restoring, so the same instance must live across the whole run.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Helper used to empty the working folder in PreInit and to read a table's field list in
    ''' InitComplete.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Field names of the clients table captured in InitComplete and passed to FieldTableOK in
    ''' PreTest, so PreTest depends on InitComplete having run first.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Hides the base member and exposes the base's pioPaths under this name; the code uses
    ''' WorkingFolder, SourceFilePath and the default indexer, keyed by resource names such as
    ''' File_DestinationName_1.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#Region "Steps"
    ''' <summary>
    ''' Prepares things before the database exists: it loads resources, checks the application,
    ''' empties the working folder and saves settings that TestComplete restores. The two checks
    ''' return their non-Ok result directly and skip the rest.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Resources must be initialised first, because every later step reads object names and
            ' messages from them.
            Dim pResult = My.Component.PreInit.initAU(Me.Resources)

            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pResult
            End If

            pResult = My.Component.PreInit.IsValidApplication()

            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pResult
            End If

            'vider le dossier de travaill
            common.emptyTheFolder(Paths.WorkingFolder)

            'sauvegarde des parametres base de registre 
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'sauvegarde des parametres utilisateurs
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)


        Catch eApp As WindowsApplicationException
            ' An exception that is already of the application type is rethrown unchanged with
            ' Throw, which keeps its error number and stack instead of wrapping it a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            ' Any other exception is wrapped with the original as the inner exception, given this
            ' step's number and logged before it is thrown; every step repeats this pattern.
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), e)
            eApp.ErrorNumber = enuExceptionNumber.AU1x6503_PreInit_Error
            Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw eApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every task succeeded; the final ReadyState comes from the base
        ' implementation.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the source database into the working folder under its destination name and opens that
    ''' copy in Access, so the exercise runs on the copy and not on the source file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside Try so that the Finally block can clear them.
        Dim pFiles As Base.Component.FileInfos
        Dim pFolder As Base.Component.FolderInfos
        Dim pResult As ReadyState

        Try
            'Ecritures des parametres de la base 
            pResult = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return pResult
            End If

            'Ouverture de la base
            pFolder = New Base.Component.FolderInfos
            pFolder.SourceFolder = Paths.SourceFilePath
            pFolder.DestinationFolder = Paths.WorkingFolder

            ' The folder description carries the source and destination folders plus a list
            ' holding this single pair of file names, both read from resources, and FileCopy
            ' receives the whole description.
            pFiles = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                                                  My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            pFolder.FileInfosList.Add(pFiles)
            'Copie de la base 
            Base.Component.FileSystem.FileCopy(pFolder, False)
            ' The path comes from Paths indexed by the same resource key used as the destination
            ' name; PreTest and TestComplete look up the working file with that key again.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))


            My.Component.Init.FinalTasks()

        Catch eApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), e)
            eApp.ErrorNumber = enuExceptionNumber.AU1x6503_Init_Error
            Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw eApp
        Finally
            ' Only the local references are cleared; the opened database stays open for the
            ' following steps.
            pFiles = Nothing
            pFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Sets up the user's starting point. It selects the report in the database window, records the
    ''' clients table's field names, opens the report in design view and makes sure the Grouping
    ''' control is not pressed.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim pResult As ReadyState = My.Component.InitComplete.CommonTasks()
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return pResult
            End If

            'saisie a faire par l'utilisateur 
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, _
                                                                            My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), True)
            'Identification du champ: name
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            'ouvrir le rapport en mode creation
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign)

            ' GetPressedMso returns the toggle state of the Grouping ribbon control, and its text
            ' is compared in lower case; when it is pressed, ExecuteMso runs it once more to
            ' release it, so the user starts with it off.
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("Grouping").ToString.ToLower = "true" Then
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("Grouping")
            End If

            pResult = My.Component.InitComplete.FinalTasks()
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return pResult
            End If

        Catch eApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), e)
            eApp.ErrorNumber = enuExceptionNumber.AU1x6503_InitComplete_Error
            Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw eApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Checks in a fixed order that grading is still possible. The application must be active and
    ''' the working database open; the table and report must exist; the report must be open and
    ''' active; no edit may be in progress; both objects must be in a valid view; the table's fields
    ''' must match InitComplete; and the report must use the table. The first failed check's
    ''' ReadyState is returned, so the order decides which problem is reported.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim pResult As ReadyState = My.Component.PreTest.CommonTasks()

            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If

            My.Component.ApplicationManager.Activate()
            'Tester que la base est ouverte
            pResult = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)

            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If

            'Test si la table clients existe
            pResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), _
                                                         Microsoft.Office.Interop.Access.AcObjectType.acTable)

            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If

            'Test si le rapport existe
            pResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), _
                                                         Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If

            'Test si le rapport est ouvert 
            pResult = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), _
                                                          Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If

            'Test si le rapport est activé 
            pResult = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), _
                                                             Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If

            'Test si la base n'est pas en mode edition 
            'Supposer que la base n'est pas en mode edition 
            pResult = My.Component.PreTest.IsInEditMode(False)
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If

            'Test si le mode de la vue est normal 
            pResult = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), _
                                                       Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If

            'Test si le mode de la vue est normal 
            pResult = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), _
                                                       Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If

            'Vérification de l'exixtence des champs de l'table 
            pResult = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)

            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If

            'Vérification que le rapport source application l'table comme source 
            pResult = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), _
                                                          My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))

            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If

            pResult = My.Component.PreTest.FinalTasks()
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If


        Catch eApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), e)
            eApp.ErrorNumber = enuExceptionNumber.AU1x6503_PreTest_Error
            Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw eApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Grades the report by the first rule that fails: there must be at least one group level, no
    ''' level may have a header or footer, and some level must group ascending on the expected
    ''' field. Every graded outcome returns an Ok ReadyState, so a wrong answer shows only in
    ''' result. Example: one ascending level on that field with no header or footer gives a count of
    ''' 1, passes both loops and scores 100; the same level with a header gives Html_Response_C even
    ''' though the field is right.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        Dim cpt As Integer
        Dim isStringExist As Boolean = False

        ' result is replaced before anything else, so the caller gets a fresh Result even if an
        ' exception follows.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Application.Reports holds only open reports, so the lookup by name relies on
        ' InitComplete having opened the report and PreTest having confirmed it is open.
        Try
            'Verification
            'creation du report 
            Dim pReportDep As Microsoft.Office.Interop.Access.Report = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"))
            'Count de nombre de niveau
            Dim nBrlvls As Integer = countGroupLevels(pReportDep)

            'Vérification de l'existence de la regroupement sur le rapport 
            If (nBrlvls = 0) Then
                ' No grouping at all: message A is set and Score is left untouched.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return (New ReadyState(ReadyState.EnuReadyState.Ok))
            End If

            'Vérifciation de l'existence du regroupement sur le rapport 
            For cpt = 0 To nBrlvls - 1

                ' Or on Booleans evaluates both properties; a header or footer on any level fails
                ' the unit before the field is even looked at.
                If (pReportDep.GroupLevel(cpt).GroupHeader Or pReportDep.GroupLevel(cpt).GroupFooter) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return (New ReadyState(ReadyState.EnuReadyState.Ok))
                End If
            Next

            'Vérification du champ de regroupement 
            '"var_reportFieldVille_Name"
            For cpt = 0 To nBrlvls - 1

                ' Both sides are lowered, so the field name matches without regard to case;
                ' ControlSource holds what the level groups on.
                If (pReportDep.GroupLevel(cpt).ControlSource.ToLower = My.Component.Resources.AuResources.GetStringValue("var_reportFieldVille_Name").ToLower) Then

                    ' In Access, a SortOrder of False means ascending, so a descending level on
                    ' the right field does not count.
                    If (pReportDep.GroupLevel(cpt).SortOrder = False) Then
                        isStringExist = True
                        Exit For
                    End If
                End If
            Next

            'Vérification de la condition 
            If (isStringExist = False) Then

                ' Grouping exists without headers or footers, but no level groups ascending on the
                ' expected field.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return (New ReadyState(ReadyState.EnuReadyState.Ok))
            End If

            ' Reached only after all three rules hold.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch eApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), e)
            eApp.ErrorNumber = enuExceptionNumber.AU1x6503_Test_Error
            Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw eApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return (New ReadyState(ReadyState.EnuReadyState.Ok))

    End Function

    ''' <summary>
    ''' Undoes the run. It restores the saved database settings, closes the working database and any
    ''' other open files, restores the user settings, then closes everything in the working folder.
    ''' It stops at the first non-Ok result from CommonTasks, CloseOtherFiles or
    ''' CloseAllFilesInJalralorFolders.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim pResult As ReadyState = My.Component.TestComplete.CommonTasks()
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                ' A None result from CommonTasks still leads to closing the files in the working
                ' folder before returning, and if that close fails its result is returned instead
                ' of None. Any other non-Ok result returns at once.
                If pResult.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim pResultClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If Not (pResultClose.ReadyState = ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pResultClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pResult
            End If

            ' Database settings are put back from the values saved in PreInit, and this is done
            ' before the working file is closed.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            'fermer la base de travail 
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            pResult = My.Component.TestComplete.CloseOtherFiles()
            'Fermer toutes les autres bases non fermées 
            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pResult
            End If

            ' User settings are restored only after the other files are closed; if CloseOtherFiles
            ' fails, this restore and the cleanup below are skipped.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            pResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            If Not (pResult.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pResult
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch eApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim eApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), e)
            eApp.ErrorNumber = enuExceptionNumber.AU1x6503_TestComplete_Error
            Trace.TraceError("Error : " & eApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw eApp

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region
    ''' <summary>
    ''' Counts group levels by reading GroupLevel(0), GroupLevel(1) and so on until a read throws,
    ''' then returns how many reads succeeded. cpt rises only after a successful read: with two
    ''' levels, reads 0 and 1 succeed, cpt becomes 2, GroupLevel(2) throws and 2 is returned. The
    ''' loop stops after index 9, so the result is at most 10, and a report without grouping gives
    ''' 0.
    ''' </summary>
    Private Function countGroupLevels(ByVal report As Microsoft.Office.Interop.Access.Report) As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString, "countGroupLevels")
        Dim cpt As Integer
        Try
            'Count de nombre de niveau
            cpt = 0

            'Vérification des niveaux de regroupement 10 MAX
            Do
                Dim Level As Microsoft.Office.Interop.Access.GroupLevel = report.GroupLevel(cpt)
                cpt = cpt + 1
            Loop While (cpt <= 9)

            TraceHelp.FinTrace(Me.GetType.ToString, "countGroupLevels")
            Return cpt

        Catch ex As Exception
            ' An exception here is the normal end of the count, so it is neither logged nor
            ' rethrown.
            TraceHelp.FinTrace(Me.GetType.ToString, "countGroupLevels")
            Return cpt

        End Try
    End Function

End Class
