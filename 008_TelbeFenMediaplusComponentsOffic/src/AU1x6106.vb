' Runs one Access exercise through its lifecycle phases, in order: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit empties the working folder and stores user settings in
' savedUserParameters. Init copies the source database into that folder and opens the copy.
' InitComplete opens the exercise table and records its field names and record count, which
' PreTest passes to its checks as the baseline. Test compares the selected datasheet row with the
' expected number, and TestComplete restores the saved settings and closes the files. Every phase
' pairs DebutTrace with FinTrace, returns any non-Ok ReadyState from the component helpers
' unchanged, and wraps unexpected exceptions with a phase-specific error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports System.Diagnostics.Trace

Friend Class AU1x6106 : Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers for wrapped exceptions, one per phase and consecutive, so a logged ErrorNumber
    ''' identifies which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6106_PreInit_Error = 44506846
        AU1x6106_Init_Error = 44506847
        AU1x6106_InitComplete_Error = 44506848
        AU1x6106_PreTest_Error = 44506849
        AU1x6106_Test_Error = 44506850
        AU1x6106_TestComplete_Error = 44506851
    End Enum

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser, so the same instance must live across all phases.
    ''' </summary>
    Private savedUserParameters As New UserParameters
    Private commonTools As New Tools.Common
    Private dialogs As New DialogBox
    ''' <summary>
    ''' Field names of the exercise table, captured in InitComplete and passed to FieldTableOK in
    ''' PreTest; until InitComplete runs, this stays the empty list created here.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' Record count of the exercise table, captured in InitComplete and passed to CountRecord in
    ''' PreTest; it is 0 until InitComplete sets it.
    ''' </summary>
    Private countRecord As Integer = 0

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
    '!!//PROPERTYGET AU1x6106.Guid
    '!!//ENDPROPERTY DO NOT REMOVE THIS
        End Get
    End Property

    'Propriétés
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            ' Supplies the working folder, the source path and, through the indexer with a
            ' resource key such as "File_DestinationName_1", the full path of a copied file.
            Return pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' Runs before any document is loaded; MyBase.PreInit is reached only when every helper returns
    ''' Ok and nothing throws.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
    '!!//BEGINPREINIT 
        '!!//ENDPREINIT DO NOT REMOVE THIS
            ' Tasks to be done before loading document(s)
            Dim ready As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Each early return calls FinTrace first, so every DebutTrace keeps a matching exit
            ' trace, even when the phase stops early.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If
        '!!//BEGINCUSTOMCODE PREINIT AU1x6106.PreInit Write your custom code here
        'Tache a passer avant le preinit

            ' Condition d'exclusion
            ready = My.Component.PreInit.IsValidApplication()
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If
            ' The folder is emptied before Init copies the database into it, so the copy opened
            ' later is the only file there from this run.
            commonTools.emptyTheFolder(Paths.WorkingFolder)
            ' Settings are saved here before CommonTasks and FinalTasks run, and the same object
            ' is passed to SaveParamUser and FinalTasks, so TestComplete can restore what was
            ' saved.
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(savedUserParameters)
            My.Component.PreInit.FinalTasks(savedUserParameters)
        '!!//ENDCUSTOMCODE
        Catch e As WindowsApplicationException
            ' A WindowsApplicationException is rethrown with a bare Throw, which keeps its
            ' original ErrorNumber and stack; only other exception types get wrapped below.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            ' Unexpected errors are wrapped with the PreInit code and logged with TraceError
            ' before being thrown, so callers see a single exception type for every failure.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, e)
            exc.ErrorNumber = enuExceptionNumber.AU1x6106_PreInit_Error
            TraceError("Error : " & exc.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw exc
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only on full success; the base result becomes this phase's result.
        Return MyBase.PreInit()
    '!!//BEGINCUSTOMCODE ENDPREINIT AU1x6106.PreInit Write your custom code here

    '!!//ENDCUSTOMCODE
    End Function

    ''' <summary>
    ''' Copies the exercise database into the working folder and opens the copy in Access.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "Init")

        Dim exc1 As WindowsApplicationException
        Dim infos As FileInfos
        Dim infosFolder As FolderInfos
        Try
    '!!//BEGININIT
        '!!//ENDINIT DO NOT REMOVE THIS
            Dim ready As AssignedUnit.ReadyState
            ' Shared initialisation runs with the resource set before any file is touched, and a
            ' non-Ok state ends the phase before the copy.
            ready = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "Init")
                Return ready
            End If
        '!!//BEGINCUSTOMCODE INIT AU1x6106.Init

            ' Copie du fichier a lire si pas en edition
            ' Copie du fichier source de donnees
            infosFolder = New FolderInfos
            ' The source and destination folders come from Paths, and each FileInfos entry pairs a
            ' source file name with its destination name, both read from resources.
            infosFolder.SourceFolder = Paths.SourceFilePath
            infosFolder.DestinationFolder = Paths.WorkingFolder

            infos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            infosFolder.FileInfosList.Add(infos)
            ' The copy has to finish before OpenCurrentDatabase, because that call opens the
            ' destination path, Paths("File_DestinationName_1"), not the source.
            FileSystem.FileCopy(infosFolder, False)

            ' Ouvrir la base Access par code
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)

        '!!//ENDCUSTOMCODE
            ' Tasks to be done after loading document(s)
            My.Component.Init.FinalTasks()

        Catch e As WindowsApplicationException
            ' Kept in exc1 and then rethrown unchanged, like the other phases.
            exc1 = e
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            exc1 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            exc1.ErrorNumber = enuExceptionNumber.AU1x6106_Init_Error
            TraceError("Error : " & exc1.ToString)

            FinTrace(Me.GetType.ToString, "Init")
            Throw exc1

        Finally
            ' The Finally block clears the locals on every exit path, including the early return
            ' and both rethrows.
            infos = Nothing
            infosFolder = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Opens and selects the exercise table, then takes the baseline that PreTest checks against.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
    '!!//BEGININITCOMPLETE

        '!!//ENDINITCOMPLETE DO NOT REMOVE THIS
            ' Tasks to be done before loading document(s)
            Dim ready As AssignedUnit.ReadyState
            ' A non-Ok state from CommonTasks returns before the table is opened, so
            ' initFieldTable and countRecord keep their previous values.
            ready = My.Component.InitComplete.CommonTasks()
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "InitComplete")
                Return ready
            End If
        '!!//BEGINCUSTOMCODE INITCOMPLETE AU1x6106.InitComplete Write your custom code here

            ' Définir ici les tâches à exécuter juste avant que l'utilisateur ne commence à y travailler. 

    '!!//ENDCUSTOMCODE

            'Vérification visuelle d’une sélection 

            ' Activation de la table 
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            ' Ouverture de la table en mode table
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
            ' Récupère la liste des champs existants de la table
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)
            ' Récupère le nombre d'enregistrement de la table
            countRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount

            ' Tasks to be done after loading document(s)
            ready = My.Component.InitComplete.FinalTasks()
            ' FinalTasks runs only after the table is selected and opened and the field list and
            ' record count are stored; a non-Ok state from it is returned instead of
            ' MyBase.InitComplete.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "InitComplete")
                Return ready
            End If
        Catch e As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            exc.ErrorNumber = enuExceptionNumber.AU1x6106_InitComplete_Error
            TraceError("Error : " & exc.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exc

        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks on the Access state before the answer is read; the first check that
    ''' is not Ok is returned, and the checks after it are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreTest")
        Try
    '!!//BEGINPRETEST
        '!!//ENDPRETEST DO NOT REMOVE THIS
            ' Tasks to be done before user test
            Dim ready As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()

            ' Shared pre-test work must succeed before Access is activated and inspected.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

        '!!//BEGINCUSTOMCODE PRETEST AU1x6106.PreTest Ecrire ici votre propre code.

            ' Acivation de la fenetre d'Access
            My.Component.ApplicationManager.Activate()
            ' Teste si la base de donnee est ouverte
            ready = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' The database check comes first, because the table checks that follow only make sense
            ' once the working copy is open.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
            ' Teste si la table existe
            ready = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Existence is checked before the table is tested as opened or active, so each failure
            ' reports the earliest missing condition.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
            ' Teste si la table est ouverte
            ready = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' For example, if the table exists but was closed, this returns non-Ok, and the
            ' activation, mode, view, field and count checks do not run.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
            ' Teste si la table est active
            ready = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The table must also be the active object, because Test reads the selection from
            ' Screen.ActiveDatasheet.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
            ' Teste si l'on n'est pas en mode edition du champ
            ready = My.Component.PreTest.IsInEditMode(False)
            ' The False argument is passed to IsInEditMode as the expected state; a non-Ok result
            ' stops the chain here.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
            ' Teste si l'on n'est pas en mode modification du design de la table
            ready = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The mode check runs before the view check, so a table in the wrong mode is reported
            ' by IsValidMode rather than by isTableViewOk.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
            ' Teste si la table est ouverte en mode datasheet
            ready = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet)
            ' Datasheet view is required, because Test reads SelTop from the active datasheet.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
            ' Teste si la table contient les champs necessaires
            ready = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' The field names stored in InitComplete are passed here; if InitComplete did not run,
            ' the list passed is the empty one from the field declaration.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
            ' Teste le nombre d'enregistrement
            ready = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord)
            ' The record count stored in InitComplete is passed here, or 0 if it was never set.
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
        '!!//ENDCUSTOMCODE
            ready = My.Component.PreTest.FinalTasks
            ' Tasks to be done after user test
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' FinalTasks runs only when every check above returned Ok.
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
        Catch e As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
            exc.ErrorNumber = enuExceptionNumber.AU1x6106_PreTest_Error
            TraceError("Error : " & exc.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw exc
        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    '!!//BEGINCUSTOMCODE ENDPRETEST AU1x6106.PreTest Ecrire ici votre propre code.

    '!!//ENDCUSTOMCODE
    End Function

    ''' <summary>
    ''' Reads the user's answer; result is replaced by a new object before anything else, so no
    ''' earlier score or message carries over.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        DebutTrace(Me.GetType.ToString, "Test")
        Try
    '!!//BEGINTEST 
            ' Ecrire ici votre test.

            ' Verifie si l'enregistrement selectionne est bien celui attendu.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.SelTop <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_Number")) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong selection still returns Ok: the outcome goes into result.Message, and
                ' Score is never set on this path.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            ' resultat si egal
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

    '!!//ENDTEST

        Catch e As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, e)
            exc.ErrorNumber = enuExceptionNumber.AU1x6106_Test_Error
            TraceError("Error : " & exc.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw exc

        End Try

        ' The "Ok" detail in this trace marks the matching path; the mismatch path traces
        ' "Html_Response_A" instead.
        FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the user's settings and closes the exercise files before the result is sent.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
    '!!//BEGINTESTCOMPLETE 
        '!!//ENDTESTCOMPLETE 
            ' Tasks to be done before sending result
            Dim ready As AssignedUnit.ReadyState

            ready = My.Component.TestComplete.CommonTasks()
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Only the None state triggers closing every file in the working folder before
                ' returning; other non-Ok states return without that cleanup, and a failed close
                ' returns readyClose instead of ready.
                If ready.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    'On ferme ici tous les fichiers
                    Dim readyClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If readyClose.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyClose
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If
        '!!//BEGINCUSTOMCODE TESTCOMPLETE AU1x6106.TestComplete Write your custom code here
            My.Component.TestComplete.RestoreParamDatabase(savedUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            ready = My.Component.TestComplete.CloseOtherFiles()
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If
            ' User settings are restored only when CloseOtherFiles returned Ok; a failure there
            ' returns before this line.
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)
            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If ready.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If
            ' FinalTasks receives the working folder, after every file in it has been reported
            ' closed.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        '!!//ENDCUSTOMCODE

        Catch e As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
            exc.ErrorNumber = enuExceptionNumber.AU1x6106_TestComplete_Error
            TraceError("Error : " & exc.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exc
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only after all cleanup steps have passed.
        Return MyBase.TestComplete()
    End Function

End Class 'AU1x6106
