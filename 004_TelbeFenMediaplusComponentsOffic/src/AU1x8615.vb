' Runs one assigned unit through its lifecycle against Access, where each phase is a chain of
' helper checks. PreInit stores registry and user settings in mUserParameters and empties the
' working folder. Init copies the exercise database into that folder and opens it, and
' InitComplete opens a named query in design view. PreTest checks that the database, query and
' table are in the expected state, Test grades the query by its DAO type, and TestComplete
' restores the stored settings and closes files. Every phase returns the first non-Ok ReadyState a
' helper gives, otherwise falls through to the base implementation, and wraps unexpected
' exceptions with a phase-specific error number.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao


''' <summary>
''' Each phase pairs DebutTrace at entry with FinTrace on every exit path, including early returns
''' and catch blocks, so any new exit added to a phase needs its own FinTrace call.
''' </summary>
Class AU1x8615
    Inherits AssignedUnitModel

#Region " Déclaration des variables "

#Region " Instanciation des objets complexes de la classe"
    ''' <summary>
    ''' Shared across phases: PreInit fills it through SaveRegistryValues and SaveParamUser, and
    ''' TestComplete hands the same instance to RestoreParamDatabase and RestoreParamUser, so it
    ''' must not be replaced between those calls.
    ''' </summary>
    Dim mUserParameters As New UserParameters
    ''' <summary>
    ''' Used in PreInit to empty the working folder before the database copy is placed there.
    ''' </summary>
    Dim mCommon As New Tools.Common
    Dim mDialogBox As New DialogBox
    Dim initFieldClientsTable As New MyListOfString
    Dim initFieldCommandesTable As New MyListOfString
    Dim mQuery As New MyQuery
#End Region
#End Region
#Region "Exception Number"
    ''' <summary>
    ''' One error number per lifecycle phase, in phase order; the matching value is set on
    ''' ErrorNumber when a phase wraps an unexpected exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8615_preinit_error = 74685702
        AU1x8615_init_error = 74685703
        AU1x8615_initcomplete_error = 74685704
        AU1x8615_pretest_error = 74685705
        AU1x8615_test_error = 74685706
        AU1x8615_testcomplete_error = 74685707
    End Enum
#End Region
#Region " Méthodes génériques de la classe "
#Region "Proprietes de la classe"
#Region "Getters/Setters"
#Region "Getter Guid"
    'Initialise le GUID de l'AU
    Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
#End Region 'Getter Guid
#Region "Getter/Setter Paths"
    ''' <summary>
    ''' Hides the inherited Paths and reads and writes the inherited pioPaths directly. It is used
    ''' both through members (WorkingFolder, SourceFilePath) and by a string key such as
    ''' "File_DestinationName_1".
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get


        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region
#End Region
#End Region
#Region " Initialisation / Traitement / Finalisation "
#Region "Regle de gestion #1 : "
    ''' <summary>
    ''' Steps stop at the first helper result that is not Ok, and that result is returned as is; the
    ''' base PreInit only runs when every step passed.
    ''' </summary>
    Overrides Function PreInit() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim lsResult As Client.Plugin.Base.AssignedUnit.ReadyState

            'effectue les opérateurs relatifs à l'init
            lsResult = My.Component.PreInit.initAU(Resources)
            ' initAU must succeed before anything else, since the later steps read resources and
            ' paths it prepares.
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return lsResult
            End If

            'vérifie que le file au contenant l'énoncé est bien dans le bon context
            lsResult = My.Component.PreInit.IsValidApplication()
            ' A failing application-context check returns before the working folder is emptied or
            ' any registry value is touched, so nothing needs restoring in that case.
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                FinTrace(Me.GetType().ToString(), "PreInit")
                Return lsResult

            End If

            'Empty the folder
            mCommon.emptyTheFolder(Paths.WorkingFolder)
            'on sauvegarde dans la base de registre les valeurs qui nous intéressent, puis on les modifie
            My.Component.PreInit.SaveRegistryValues(mUserParameters)

            ' By this point the folder is empty and the original registry values are already held
            ' in mUserParameters, so TestComplete can put them back even if these tasks change
            ' them.
            My.Component.PreInit.CommonTasks()

            'on sauvegarde dans le fichier ini user les valeurs qui nous intéressent
            My.Component.PreInit.SaveParamUser(mUserParameters)

            ' FinalTasks receives the same mUserParameters instance after both registry and
            ' user-ini values have been stored in it.
            My.Component.PreInit.FinalTasks(mUserParameters)

        Catch e As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch e As Exception
            ' Any other exception is wrapped with the original as inner exception, tagged with the
            ' PreInit error number and logged before being thrown.
            Dim ae As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), e)
            ae.ErrorNumber = enuExceptionNumber.AU1x8615_preinit_error
            Trace.TraceError("Error : " & ae.ToString())
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ae
        End Try
        FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Regle de gestion #2 : "
    ''' <summary>
    ''' liFileInfos is declared outside the Try so the Finally block can clear it whatever path the
    ''' method leaves by.
    ''' </summary>
    Overrides Function Init() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "Init")
        Dim liFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            Dim lsResult As Client.Plugin.Base.AssignedUnit.ReadyState

            'AssignedUnitModel's common tasks
            lsResult = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                FinTrace(Me.GetType().ToString(), "Init")
                Return lsResult

            End If

            'Copy the file
            Dim liFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            ' The copy reads from the source path and writes into the working folder that PreInit
            ' emptied.
            liFolderInfos.SourceFolder = Paths.SourceFilePath
            liFolderInfos.DestinationFolder = Paths.WorkingFolder

            ' Both file names come from resource keys; the destination key is the same one later
            ' used as Paths("File_DestinationName_1") to open, check and close the copy, so the
            ' resource and path entries must stay in step.
            liFileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            liFolderInfos.FileInfosList.Add(liFileInfos)

            ' The database has to be copied before it is opened, because Access opens the
            ' working-folder copy, not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(liFolderInfos, False)

            'ouverture du fichier
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))


            'final tasks
            My.Component.Init.FinalTasks()


        Catch e As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch e As Exception
            Dim ae As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), e)
            ae.ErrorNumber = enuExceptionNumber.AU1x8615_init_error
            Trace.TraceError("Error : " & ae.ToString())
            FinTrace(Me.GetType().ToString(), "Init")
            Throw ae
        Finally
            ' Runs on success, early return and exception alike.
            liFileInfos = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "Init")
        ' Reached only when the common tasks returned Ok and the copy and open did not throw.
        Return MyBase.Init()

    End Function
#End Region 'Init
#Region "Regle de gestion #3 : "
    Overrides Function InitComplete() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            Dim lsResult As Client.Plugin.Base.AssignedUnit.ReadyState

            'AssignedUnitModel's common tasks
            lsResult = My.Component.InitComplete.CommonTasks()
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                FinTrace(Me.GetType().ToString(), "InitComplete")
                Return lsResult

            End If

            ' Selecting the query first and then opening it in design view with edit access leaves
            ' it open and active. PreTest later requires both of these states.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            'final tasks
            lsResult = My.Component.InitComplete.FinalTasks()
            ' FinalTasks is checked like CommonTasks; a non-Ok result is returned before the base
            ' InitComplete runs.
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                FinTrace(Me.GetType().ToString(), "InitComplete")
                Return lsResult

            End If

        Catch e As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch e As Exception
            Dim ae As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), e)
            ae.ErrorNumber = enuExceptionNumber.AU1x8615_initcomplete_error
            Trace.TraceError("Error : " & ae.ToString())
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ae
        End Try

        FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region 'InitComplete
#Region "Regle de gestion #4 : "
    ''' <summary>
    ''' The checks run in a fixed order from broad to narrow: application and database first, then
    ''' the query's existence, open and active states, edit state and object modes, and finally the
    ''' query's link to the client table.
    ''' </summary>
    Overrides Function PreTest() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim lsResult As Client.Plugin.Base.AssignedUnit.ReadyState

            'common tasks
            lsResult = My.Component.PreTest.CommonTasks()
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lsResult
            End If

            'on active l'application
            My.Component.ApplicationManager.Activate()

            'on vérifie que le bon fichier est ouvert 
            lsResult = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Checks against the working copy opened in Init, through the same path key.
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lsResult
            End If

            'on verifie que la requête existe
            lsResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), AcObjectType.acQuery)
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lsResult
            End If

            'on verifie que la requête est ouverte 
            lsResult = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), AcObjectType.acQuery)
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lsResult
            End If
            'on verifie que la requête est activée 
            lsResult = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), AcObjectType.acQuery)
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lsResult
            End If

            'on verifie que l'on est dans l'état ou les états pour passer les requetes SQL du test
            lsResult = My.Component.PreTest.IsInEditMode(False)
            ' IsInEditMode is called with False; a non-Ok result stops the test before any
            ' SQL-related check.
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lsResult
            End If

            'on verifie que le ou les objets sont dans le bon mode
            lsResult = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            ' Both the client table and the query are checked for mode, each under its own object
            ' type.
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lsResult
            End If

            'on verifie que le ou les objets sont dans le bon mode
            lsResult = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), AcObjectType.acQuery)
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lsResult
            End If

            ' Takes the query name and the client table name from resources. A non-Ok result means
            ' the query's source does not match and the test does not proceed.
            lsResult = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lsResult
            End If

            'final tasks
            lsResult = My.Component.PreTest.FinalTasks()
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lsResult
            End If

        Catch e As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch e As Exception
            Dim ae As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), e)
            ae.ErrorNumber = enuExceptionNumber.AU1x8615_pretest_error
            Trace.TraceError("Error : " & ae.ToString())
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ae
        End Try

        FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region 'PreTest
#Region "Regle de gestion #5 : "
    ''' <summary>
    ''' Grades the query named by var_querySupClients_Name from its DAO QueryDef type. Only a delete
    ''' query earns a score; every other type gets a message naming the type it actually has.
    ''' </summary>
    Overloads Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim Message As String = ""
        ' result is always replaced with a new object, so any value passed in by the caller is
        ' discarded.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Dim qdfAssignedUnit As QueryDef
        DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' Reads the query through DAO CurrentDb.QueryDefs on the database opened in Init.
            qdfAssignedUnit = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_querySupClients_Name"))

            ' Each branch fills the "#1" placeholder of the Html_Response_SRF template with a type
            ' label from resources. For example, an update query gets the template with "#1"
            ' replaced by the var_update_Type text.
            Select Case qdfAssignedUnit.Type

                Case QueryDefTypeEnum.dbQSelect   'Sélection 
                    Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_selection_Type"))

                Case QueryDefTypeEnum.dbQCrosstab   'Analyse croisée 
                    Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_analyse_Type"))

                Case QueryDefTypeEnum.dbQDelete   'Suppression 
                    Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_delete_Type"))

                Case QueryDefTypeEnum.dbQUpdate   'Mise à jour 
                    Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_update_Type"))

                Case QueryDefTypeEnum.dbQAppend   'Ajout 
                    Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_add_Type"))

                Case QueryDefTypeEnum.dbQMakeTable   'Création 
                    Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_create_Type"))

                Case QueryDefTypeEnum.dbQDDL   'Définition des données 
                    Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_data_Type"))

                Case QueryDefTypeEnum.dbQSQLPassThrough   'Directe 
                    Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_direct_Type"))

                Case QueryDefTypeEnum.dbQSetOperation   'Union 
                    Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_union_Type"))

                ' dbQAction is matched only after every more specific type above it.
                Case QueryDefTypeEnum.dbQAction
                    Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_action_Type"))

                ' Any type value not listed, such as a query type added by DAO later, falls back
                ' to the var_unknown_Type label.
                Case Else
                    Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_unknown_Type"))
            End Select

            ' For non-delete types the type message is returned with an Ok ReadyState and the
            ' score left at the new Result's default. The third FinTrace argument records which
            ' outcome was taken.
            If (qdfAssignedUnit.Type <> QueryDefTypeEnum.dbQDelete) Then
                result.Message = Message
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Delete query: full score of 100, and the well-done message replaces the type
                ' message built above.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If


        Catch e As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim ae As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            ae.ErrorNumber = enuExceptionNumber.AU1x8615_test_error
            Trace.TraceError("Error : " & ae.ToString())
            FinTrace(Me.GetType().ToString(), "Test")
            Throw ae
        End Try
        ' Reached only on the delete path, which is traced with "Ok" to tell it apart from the
        ' type-message exit.
        FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region 'Test
#Region "Regle de gestion #6 : "
    ''' <summary>
    ''' Undoes what PreInit and Init set up: restores registry and user settings from
    ''' mUserParameters, then closes the working file, other open files and everything in the
    ''' working folder.
    ''' </summary>
    Overrides Function TestComplete() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim lsResult As Client.Plugin.Base.AssignedUnit.ReadyState

            'common tasks
            lsResult = My.Component.TestComplete.CommonTasks()
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' A None result from the common tasks still triggers closing the files in the
                ' working folder. If that close fails, its result is returned instead of the None
                ' result; other non-Ok results return without closing anything.
                If (lsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim lsCloseResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If (lsCloseResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return lsCloseResult
                    End If
                End If
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lsResult
            End If

            'restaure la base de registre
            My.Component.TestComplete.RestoreParamDatabase(mUserParameters)

            'close the working file
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            'vérifie que les fichiers annexes sont bien fermés sinon on les ferme
            lsResult = My.Component.TestComplete.CloseOtherFiles()
            ' The registry has already been restored by this point, so an early return here still
            ' leaves those settings restored, but the user settings below are not.
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lsResult
            End If

            'restaure la valeur de windows sous user
            My.Component.TestComplete.RestoreParamUser(mUserParameters)

            'close all files in Jalralor folders
            lsResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' Closing all files runs after the user settings are restored; a failure here skips
            ' finalTasks on the working folder.
            If (lsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lsResult
            End If

            'final tasks
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch e As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim ae As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ae.ErrorNumber = enuExceptionNumber.AU1x8615_testcomplete_error
            Trace.TraceError("Error : " & ae.ToString())
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ae
        End Try
        ' The base TestComplete runs only after every restore and close step above succeeded.
        FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region 'TestComplete

#End Region
#End Region

End Class
