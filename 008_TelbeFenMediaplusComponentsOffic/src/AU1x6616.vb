Imports System.Diagnostics
Imports TelbeFen.Common.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Common.DAO
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.ServerCommon
Imports Microsoft.Office.Interop.Access
Imports Toolkit = TelbeFen.Mediaplus.Tools.Toolkit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports Tools = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component

''' <summary>
''' Grading unit for one step of an Access exercise. Each phase override returns the first
''' non-Ready state it meets. Each phase also wraps unexpected errors in a
''' WindowsApplicationException that carries that phase's number from enuExceptionNumber.
''' </summary>
Friend Class AU1x6616
    Inherits AssignedUnitModel

    ''' <summary>
    ''' PreInit fills this through SaveRegistryValues and SaveParamUser, and TestComplete reads
    ''' it back to restore the settings. The same instance must therefore live for the whole run
    ''' of this unit.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    Private initFieldClientsTable As New Tools.MyListOfString
    Private initFieldCommandesTable As New Tools.MyListOfString

    '### Déclaration instance Tools
    Private myQuery As New Tools.MyQuery

    ' -------------------------------------------------------------------------
    '   Code de l'unité affectée : VT-M6616
    ' -------------------------------------------------------------------------

    ' Enum listing the different exceptions
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' There is one number per phase, so a logged error shows which phase failed. Wrapped
        ''' exceptions carry the number in ErrorNumber.
        ''' </summary>
        AU1x6616_PreInit_Error = 44507327
        AU1x6616_Init_Error = 44507328
        AU1x6616_InitComplete_Error = 44507329
        AU1x6616_PreTest_Error = 44507330
        AU1x6616_Test_Error = 44507331
        AU1x6616_TestComplete_Error = 44507332
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    '-----------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        '### Code à appeler au début de chaque fonction / sub
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Order matters here. The working folder is emptied before Init copies the practice
        ' file into it. The registry values and user parameters are saved before the common
        ' and final tasks run, so TestComplete can restore them from userParameters.
        Try

            '### Tests d'erreurs dans script
            '===============================================================================================================
            '----- On initialise l'unité affectée
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            '----- On vérifie que l'application est conforme à nos attentes
            readyState = My.Component.PreInit.IsValidApplication()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return readyState
            End If

            '----- On vide le dossier App_WorkingFolder
            common.emptyTheFolder(Paths.WorkingFolder)

            '----- On sauvegarde la base de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            '----- Tâches communes
            My.Component.PreInit.CommonTasks()

            '----- On sauvegarde les paramètres utilisateurs
            My.Component.PreInit.SaveParamUser(userParameters)

            '----- On exécute la gestion des Alertes et Messages de Log,
            '----- les Messages à afficher à l'utilisateur
            '----- Et la fermeture d'Access
            My.Component.PreInit.FinalTasks(userParameters)

            '----- Erreur topée : Coder ici la gestion d'erreur personnalisée (message + Trace, etc...)
        Catch exWinApp As WindowsApplicationException
            'traitement spécifique

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A WindowsApplicationException from a helper already carries its own ErrorNumber,
            ' and Throw without an argument rethrows it unchanged with its stack trace. This
            ' Catch must stay ahead of the general one, which would otherwise wrap it a second
            ' time.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number, and the original is kept
            ' as the inner exception.
            Dim exWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x6616_PreInit_Error
            Trace.TraceError("Error : " + exWinApp.ToString)

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw exWinApp

        End Try

        ' On appelle la fonction FinTrace avant de sortir de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' This is reached only when every step above succeeded, and the final state then comes
        ' from the base class.
        Return MyBase.PreInit

        '&&& End of code

    End Function

    '------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        '### Code à appeler au début de chaque fonction / sub
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim foldersInfos As FolderInfos
        Dim fileInfos As FileInfos

        Try

            '### Tests d'erreurs dans script
            '-----------------------------------------------------------------------------
            'Vérification des resources
            Dim readyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Return readyState
            End If

            '----- Copy File Bdd in Work Folder
            foldersInfos = New FolderInfos

            ' The practice file is copied from the source folder into the working folder
            ' emptied in PreInit. The database opened below is the copy in the working folder.
            ' False opens it in shared rather than exclusive mode.
            foldersInfos.SourceFolder = Paths.SourceFilePath
            foldersInfos.DestinationFolder = Paths.WorkingFolder

            ' Ajout d'un fichier
            fileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            foldersInfos.FileInfosList.Add(fileInfos)

            'Lancement de la copy
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos, False)

            'Ouvrir la base
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            '#####################################################################################
            My.Component.Init.FinalTasks()
            '#####################################################################################
            '----- Erreur topée : Coder ici la gestion d'erreur personnalisée (message + Trace, etc...)
        Catch exWinApp As WindowsApplicationException

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception
            Dim exWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x6616_Init_Error
            Trace.TraceError("Error : " + exWinApp.ToString)

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw exWinApp
        Finally
            fileInfos = Nothing
            foldersInfos = Nothing
        End Try

        ' On appelle la fonction FinTrace avant de sortir de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

        '&&& End of code

    End Function

    '-----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        '### Code à appeler au début de chaque fonction / sub
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            '### Tests d'erreurs dans script
            '=============================================================================================================== 
            Dim readyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Return readyState
            End If

            '----- Instructions de base de l'unité affectée
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), True)
            ' The query is first selected in the navigation pane, then opened in design view
            ' for editing. PreTest later checks that it is still open, active and in a valid
            ' mode before grading.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            '#####################################################################################
            readyState = My.Component.InitComplete.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Return readyState
            End If
            '#####################################################################################

            '----- Erreur topée : Coder ici la gestion d'erreur personnalisée (message + Trace, etc...)
        Catch exWinApp As WindowsApplicationException

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception
            Dim exWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x6616_InitComplete_Error
            Trace.TraceError("Error : " + exWinApp.ToString)

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw exWinApp

        End Try

        ' On appelle la fonction FinTrace avant de sortir de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

        '&&& End of code

    End Function

    '------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        '### Code à appeler au début de chaque fonction / sub
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            '### Tests d'erreurs dans script
            '=============================================================================================================== 
            '----- Tâches communes
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return readyState
            End If

            '-----------------------------------------------------------------------------
            'Activate ACCESS application
            ApplicationManager.Activate()

            '----- La base de données App_WorkingFolder\File_DestinationName_1 est ouverte ?
            readyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return readyState
            End If

            '----- La requête Clients existe ?
            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            ' Test reads the query through QueryDefs.Item, which raises an error when the name
            ' is missing. This check stops the run earlier with a ready state instead.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return readyState
            End If


            '----- La requête Clients est ouverte ?
            readyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If


            '-----Vérifier l'activation de la requête
            readyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return readyState
            End If


            '----- prendre la main sur le ruban
            readyState = My.Component.PreTest.IsInEditMode(False)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return readyState

            End If

            ' The Clients table and the Clients query must both pass IsValidMode before the
            ' source of the query is checked.
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If


            '-----------------------------------------------------------------------------
            'Vérification de la source de la requête
            readyState = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            ' The query has to be based on the Clients table, otherwise PreTest returns the
            ' failing state here.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '#####################################################################################
            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return readyState
            End If
            '#####################################################################################

            '----- Erreur topée : Coder ici la gestion d'erreur personnalisée (message + Trace, etc...)
        Catch exWinApp As WindowsApplicationException

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception
            Dim exWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x6616_PreTest_Error
            Trace.TraceError("Error : " + exWinApp.ToString)

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw exWinApp

        End Try

        ' On appelle la fonction FinTrace avant de sortir de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

        '&&& End of code

    End Function

    '------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

        '### Déclaration de variables locales
        Dim resultat As String = String.Empty
        ' The ByRef result is replaced before the Try, so the caller gets a new Result even
        ' when an exception is thrown.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        '### Code à appeler au début de chaque fonction / sub
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            '## type de requete:creation ,selection ...
            Dim myqueryDef As Dao.QueryDef
            ' The query is read through DAO from CurrentDb, so its type and SQL are those of
            ' the saved definition.
            myqueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Item(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"))

            ' These values are the DAO QueryDefTypeEnum constants: 0 select, 16 crosstab, 32
            ' delete, 48 update, 64 append, 80 make-table, 96 data-definition, 112
            ' pass-through, 128 union and 240 action. Every type except make-table produces
            ' Html_Response_A, with #1 replaced by the name of the type found.
            Select Case myqueryDef.Type
                Case Dao.QueryDefTypeEnum.dbQSelect
                    resultat = My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_selection_Type"))
                Case Dao.QueryDefTypeEnum.dbQCrosstab
                    resultat = My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_analyse_Type"))
                Case Dao.QueryDefTypeEnum.dbQDelete
                    resultat = My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_delete_Type"))
                Case Dao.QueryDefTypeEnum.dbQUpdate
                    resultat = My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_update_Type"))
                Case Dao.QueryDefTypeEnum.dbQAppend
                    resultat = My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_add_Type"))
                ' Make-table is the expected type. It goes on to the SQL checks below, so no
                ' message is set here.
                Case Dao.QueryDefTypeEnum.dbQMakeTable
                    resultat = ""
                Case Dao.QueryDefTypeEnum.dbQDDL
                    resultat = My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_data_Type"))
                Case Dao.QueryDefTypeEnum.dbQSQLPassThrough
                    resultat = My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_direct_Type"))
                Case Dao.QueryDefTypeEnum.dbQSetOperation
                    resultat = My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_union_Type"))
                Case Dao.QueryDefTypeEnum.dbQAction
                    resultat = My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_action_Type"))
                ' A value not listed above is reported with the unknown type name.
                Case Else
                    resultat = My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", My.Component.Resources.AuResources.GetStringValue("var_unknown_Type"))
            End Select

            ' A wrong query type ends the test with a message but still returns Ready. A wrong
            ' answer is a normal outcome, not an error, and Score is left as the new Result
            ' holds it.
            If myqueryDef.Type <> Dao.QueryDefTypeEnum.dbQMakeTable Then
                result.Message = resultat
                ' Fin de fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Lower-casing here and on the table name below makes both checks
            ' case-insensitive.
            Dim mySQL As String = myQuery.formatSQLString(myqueryDef.SQL, False, False).ToLower()
            ' Only the text before the first " from" is searched, so an IN in a WHERE clause
            ' cannot change the grade. For example, "select nom into clientsbis from clients
            ' where id in (1, 2)" keeps only "select nom into clientsbis". When the SQL holds
            ' no " from", IndexOf returns -1 and Substring throws, and the error is then
            ' wrapped as a Test error.
            Dim mySQLSelect As String = mySQL.Substring(0, mySQL.IndexOf(" from"))

            ' Without " into " followed by the expected table name, the query does not create
            ' that table, so the answer is Html_Response_B.
            If Not (mySQLSelect.EndsWith(" into " & My.Component.Resources.AuResources.GetStringValue("var_tableCreate_Name").ToLower()) OrElse mySQLSelect.Contains(" into " & My.Component.Resources.AuResources.GetStringValue("var_tableCreate_Name").ToLower() & " ")) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf mySQLSelect.Contains(" in ") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only a make-table query into the expected table, with no IN before FROM, reaches
            ' this point. It is the only path that sets Score.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

            '----- Erreur topée : Coder ici la gestion d'erreur personnalisée (message + Trace, etc...)
        Catch exWinApp As WindowsApplicationException

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            ' The same rule applies as in PreInit: helper exceptions pass through unchanged,
            ' and everything else is wrapped with the Test number.
            Throw

        Catch ex As Exception
            Dim exWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x6616_Test_Error
            Trace.TraceError("Error : " + exWinApp.ToString)

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw exWinApp
        End Try

        ' This is reached only after full marks. Each early return above ends its trace with
        ' the name of the response it sent.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        '&&&End of code

    End Function

    '------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        '### Code à appeler au début de chaque fonction / sub
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' Clean-up runs in this order. Database parameters are restored while the working
        ' database is still open, then the working database and the other files are closed.
        ' User parameters are restored next, and finally everything left in the working folder
        ' is closed before finalTasks.
        Try

            '### Tests d'erreurs dans script
            '=============================================================================================================== 
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Gestion de cas particulier permettant de renvoyer un ReadyState personnalisé
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On NotReady the files in the working folder are still closed before
                    ' leaving. If closing fails, its state is returned instead of the original
                    ' one. Other non-Ready states return without closing anything.
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        ' On appelle la fonction FinTrace avant de sortir de la fonction
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return closeState
                    End If
                End If

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return readyState
            End If


            '-----------------------------------------------------------------------------
            '----- On restaure les paramètres de la base
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            '-----------------------------------------------------------------------------
            '----- On ferme la base de travail
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            '-----------------------------------------------------------------------------
            ' On ferme les autres fichiers
            readyState = My.Component.TestComplete.CloseOtherFiles()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return readyState
            End If


            '-----------------------------------------------------------------------------
            '----- On restaure les paramètre utilisateurs
            My.Component.TestComplete.RestoreParamUser(userParameters)

            '-----------------------------------------------------------------------------
            ' On ferme tous les fichiers
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' A failed close stops the phase here, so finalTasks runs only once every file in
            ' the working folder has been closed.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On appelle la fonction FinTrace avant de sortir de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return readyState
            End If


            '#####################################################################################
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
            '#####################################################################################

            '----- Erreur topée : Coder ici la gestion d'erreur personnalisée (message + Trace, etc...)
        Catch exWinApp As WindowsApplicationException

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception
            Dim exWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU1x6616_TestComplete_Error
            Trace.TraceError("Error : " + exWinApp.ToString)

            ' On appelle la fonction FinTrace avant de sortir de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw exWinApp

        End Try

        ' On appelle la fonction FinTrace avant de sortir de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

        '&&& End of code

    End Function

End Class
