' Runs one Access exercise through six lifecycle steps that the method summaries order as PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit empties the working folder and saves
' user settings into userParameters, Init copies three source files there and opens the first copy
' as the current database, and InitComplete records the field names of two tables. PreTest checks
' the user's database against those recorded names, Test grades it by the record counts of the two
' tables, and TestComplete restores the settings held in userParameters and closes the files. Each
' of the six methods returns at the first non-Ok ready state, passes WindowsApplicationException
' through, and wraps any other exception with its own error number.
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

''' <summary>
''' Classe de gestion de l'exercice 
''' </summary>
''' <remarks></remarks>
Friend Class AU1x6308
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Variables Globales 
    ''' </summary>
    ''' <remarks></remarks>
    Dim userParameters As UserParameters = New UserParameters
    ''' <summary>
    ''' Helper whose emptyTheFolder and getFields calls are used in PreInit and InitComplete.
    ''' </summary>
    Dim common As Tools.Common = New Tools.Common
    Dim dialogbox As DialogBox = New DialogBox

    ''' <summary>
    ''' Field names of the Var_TableCommandes table, filled in InitComplete and passed to
    ''' FieldTableOK in PreTest as the reference list. The list stays set across repeated PreTest
    ''' and Test calls and is cleared only at the end of a TestComplete that reaches its last lines.
    ''' </summary>
    Private initFieldTable1 As MyListOfString = New MyListOfString
    ''' <summary>
    ''' Same role as initFieldTable1, for the Var_TableLignesCommandes table.
    ''' </summary>
    Private initFieldTable2 As MyListOfString = New MyListOfString

    ''' <summary>
    ''' Enumeration des erreurs
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One value per lifecycle phase, set as ErrorNumber on the WindowsApplicationException
        ''' built in the method of the same phase name. The trailing comments give the resource
        ''' identifiers that go with each number.
        ''' </summary>
        AU1x6308_PreInit_Error = 44507053 'IDS_PrEINIT_ERROR
        AU1x6308_Init_Error = 44507054 'IDS_INIT_ERROR
        AU1x6308_InitComplete_Error = 44507055 'IDS_INITCOMPLETE_ERROR
        AU1x6308_PreTest_Error = 44507056 'IDS_PRETEST_ERROR
        AU1x6308_Test_Error = 44507057 'IDS_TEST_ERROR
        AU1x6308_TestComplete_Error = 44507058 'IDS_TESTCOMPLETE_ERROR
    End Enum

    ''' <summary>
    ''' Guid de l'exercice
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Propriété déclarant les chemins sources et cible du projet
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            ' Every folder and file path used by the lifecycle methods is read through this
            ' property, which reads and writes pioPaths.
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' procedure executée lors de la pre-initialisation de la classe (avant Init()) 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Trace start and end are paired, so FinTrace is called on every exit path below,
        ' including early returns and both catch blocks.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'initialisation de l'AU
            Dim lrsReadyStateResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' initAU must succeed before the application check runs. A non-Ok state is returned
            ' unchanged, so the folder cleanup and the parameter saves are skipped.
            If lrsReadyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lrsReadyStateResult
            End If

            'test si l'AU est lance a partir du bon logiciel  
            lrsReadyStateResult = My.Component.PreInit.IsValidApplication()
            ' This is reached only when initAU returned Ok. A non-Ok result here also stops before
            ' the working folder is touched.
            If lrsReadyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lrsReadyStateResult
            End If

            'nettoyage des dossiers jalralor
            common.emptyTheFolder(Paths.WorkingFolder)

            'sauvegarde des parametres
            My.Component.PreInit.SaveRegistryValues(userParameters)
            ' SaveRegistryValues runs before CommonTasks and SaveParamUser runs after it, and the
            ' same userParameters instance goes to FinalTasks. TestComplete later passes that
            ' instance to RestoreParamDatabase and RestoreParamUser, so the saves must happen
            ' here, before Init opens the exercise database.
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number. It is rethrown with Throw so its stack trace is preserved, and only the
            ' trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, which carries the class name in its message. The new
            ' exception is tagged with the PreInit error number and logged through
            ' Trace.TraceError before it is thrown.
            Dim newException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6308_PreInit_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the result comes from the base class's PreInit rather than from initAU.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' procedure executée lors de l'initialisation de la classe (apres PreInit()) 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Init depends on PreInit having emptied the working folder and validated the application.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear them whatever path leaves
        ' the method.
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Try
            '' ''resultat de l' initialistion 
            Dim lrsReadyStateResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' A non-Ok state from the common init tasks stops the method before any file is
            ' copied.
            If lrsReadyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return lrsReadyStateResult
            End If

            'creation du nom du dossier
            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' Files are copied from Paths.SourceFilePath into the working folder that PreInit
            ' emptied.
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder

            'creation du nom du fichier SOURCE et DESTINATION
            fileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' The _1 destination is the file that is then opened as the current database, and
            ' PreTest and TestComplete refer to it by the key File_DestinationName_1.
            folderInfos.FileInfosList.Add(fileInfos)

            fileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_2"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_2"))
            folderInfos.FileInfosList.Add(fileInfos)

            fileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_3"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_3"))
            folderInfos.FileInfosList.Add(fileInfos)

            'copie des fichiers a ouvrir
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            'ouverture de la BDD pour Access 2007 et superieur
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            ' FinalTasks runs only after the copy has been made and the database has been opened
            ' without an exception.
            My.Component.Init.FinalTasks()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' gérerles exceptions
            Dim newException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6308_Init_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newException
        Finally
            ' The Finally block runs on success, on the early return and on both rethrows, so the
            ' locals are cleared on every exit.
            fileInfos = Nothing
            folderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' On success the result comes from the base class's Init.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' procedure executée lors de l'initialisation de la classe (apres Init() et le demarrage du logiciel)
    ''' =====> ne rien modifier 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The summary says this runs after Access has started, so the database opened in Init is
        ' current here.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' A non-Ok state from the common tasks skips the table selection and the field
            ' capture, leaving both field lists as they were.
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If
            ' Selects the configured table in the database window; the third argument, True, asks
            ' for the selection there. The table name is read with GetBaseStringValue, unlike the
            ' other names, which use GetStringValue.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetBaseStringValue("var_TableSelected"), True)

            ' The names are recorded here, before PreTest runs, so that FieldTableOK compares the
            ' user's tables against this state. Calling InitComplete again replaces the lists with
            ' the current fields.
            initFieldTable1 = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), Tools.Common.paramField.name, True)
            initFieldTable2 = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), Tools.Common.paramField.name, True)

            ' FinalTasks runs after both lists are filled, and its non-Ok state is returned as it
            ' is.
            readyState = My.Component.InitComplete.FinalTasks()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' gérerles exceptions
            Dim newException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6308_InitComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' procedure executée lors de la pre-verification de l'exercice (avant Test())
    ''' =====> ici, différence suivant le type d'exercice
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The checks below form a chain: the first non-Ok ready state is returned, and the checks
        ' after it are skipped.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' The later checks run only when the common pre-test tasks report Ok.
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'mettre la fenetre du logiciel au premier plan
            My.Component.ApplicationManager.Activate()

            'test si le fichier de l'utilisateur existe 
            readyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            ' Stops when the copied _1 database is not reported as open, before either table is
            ' looked up.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'test de presence des tables   
            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), AcObjectType.acTable)
            ' Each of the two tables must exist before its mode and its fields are checked further
            ' down.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState

            End If

            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), AcObjectType.acTable)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState

            End If

            ' This check runs after both tables are found and before the mode of each table is
            ' checked.
            readyState = My.Component.PreTest.IsInEditMode(False)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'ajout verification des modes suites aux nouvelelles réponses 
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), AcObjectType.acTable)
            ' The mode is checked separately for each table, Var_TableCommandes first.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), AcObjectType.acTable)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Uses the list filled in InitComplete, so InitComplete must have run before PreTest
            ' for this comparison to have a reference.
            readyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), initFieldTable1)

            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' The second table is compared only when the first table's fields were accepted.
            readyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), initFieldTable2)

            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' FinalTasks is reached only when every earlier check returned Ok.
            readyState = My.Component.PreTest.FinalTasks()

            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' gérerles exceptions
            Dim newException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6308_PreTest_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Fonction de test de la concordance des données attendues et des données utilisateurs
    ''' </summary>
    ''' <param name="result">result: informations fonctionnelles </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' result is ByRef and is replaced before the Try. The caller therefore gets a new Result
        ' object even when an exception is thrown later in the method.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try


            'test de la table Commandes
            If My.Component.ApplicationManager.Application.CurrentDb().TableDefs.Item(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes")).RecordCount <> 25 Then
                ' Reached when the Commandes table does not hold exactly 25 records; 24 or 26, for
                ' example, both lead here. The message is set, Score is not set here, and the
                ' second table is not checked.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                ' modif suite à nouvelles réponses (on fait une sortie le retour arrière n'étant pas possible)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Ok reports that the test ran; the outcome of the grading is carried by
                ' result.Message and result.Score, not by the ready state.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'test de la table LignesCommandes
            If My.Component.ApplicationManager.Application.CurrentDb().TableDefs.Item(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes")).RecordCount <> 34 Then
                ' Reached only when Commandes holds exactly 25 records and LignesCommandes does
                ' not hold exactly 34.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                'modif suite à nouvelles réponses (on fait une sortie le retour arrière n'étant pas possible)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' Returns Ok for the same reason as the first check: the failure is reported
                ' through the message.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'le travail est cense etre correct
            result.Score = 100
            ' Score 100 and the well-done message are set only when both counts match exactly, 25
            ' and 34.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6308_Test_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The success path builds its own Ok state and does not call the base class's Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' procedure executée lors de la fin de la verification de l'exercice
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Cleanup runs in a fixed order: restore the database parameters, close the working file,
        ' close the other files, restore the user parameters, then close every file in the working
        ' folder.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' The ready state from the common tasks decides whether the normal cleanup runs at
            ' all.
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' true, false ou crash
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' erreur (false) ou crash 
                ' il  peut y avoir echeqcomplet
                If readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Only the None state closes the files in the working folder before returning.
                    ' If that close fails, its own state is returned in place of the None state,
                    ' and any other non-Ok state is returned without closing anything.
                    Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' After an early return the saved user parameters have not been restored, and both
                ' field lists remain set.
                Return readyState
            End If

            ' IT SEEMS To Be OK

            'restauration de la base utilisateur
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            'fermeture des autres fichiers utilises pour la correction
            readyState = My.Component.TestComplete.CloseOtherFiles()
            ' A failure here returns before RestoreParamUser, after the database parameters have
            ' already been restored.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            'restauration des parametres utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Fermeture de tous les fichiers des dossier JALRALOR
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' This close comes after both restores, so a failure here still leaves the user
            ' settings restored.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Receives the same working folder that PreInit emptied and Init filled.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' As in the other phases, a WindowsApplicationException keeps its own error number,
            ' and any other exception is wrapped with the TestComplete number.
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' gérerles exceptions
            Dim newException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6308_TestComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        initFieldTable1 = Nothing
        initFieldTable2 = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base class's TestComplete result is returned only after the field lists have been
        ' released.
        Return MyBase.TestComplete()
    End Function

End Class
