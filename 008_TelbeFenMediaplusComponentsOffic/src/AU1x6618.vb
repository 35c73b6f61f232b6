Option Strict On
Option Explicit On
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Friend Class AU1x6618
    Inherits AssignedUnitModel

#Region " Exceptions Enumeration "
    ''' <summary>
    ''' There is one error number per lifecycle phase, consecutive from PreInit to TestComplete.
    ''' Each wrapping Catch block uses the number of its own phase.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU1x6618_PreInit_Error = 44507339
        AU1x6618_Init_Error = 44507340
        AU1x6618_InitComplete_Error = 44507341
        AU1x6618_PreTest_Error = 44507342
        AU1x6618_Test_Error = 44507343
        AU1x6618_TestComplete_Error = 44507344

    End Enum
#End Region

#Region " Common "
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    Private initFieldCommandesTable As New Tools.MyListOfString
    Private initFieldContactsTable As New Tools.MyListOfString
    Private myQuery As New Tools.MyQuery
    Private sqlInitString As String

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' The getter casts the shared pioPaths to the Access component's Paths type. A value of any
    ''' other type makes every access here throw an InvalidCastException.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " PreInit "
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Démarrage de la trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim rs As ReadyState 'Ready State

            'Initialisation des valeurs
            rs = My.Component.PreInit.initAU(Me.Resources)
            If rs.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If
            'Contrôle du contexte d'exécution
            rs = My.Component.PreInit.IsValidApplication()
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If

            'Vidage du repertoire de travail
            common.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarde des paramètres utilisateurs
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Taches supplémentaires
            My.Component.PreInit.CommonTasks()

            'Sauvegarde des paramètres spécifiques à la base de données
            My.Component.PreInit.SaveParamUser(userParameters)

            'Taches supplémentaires finales
            My.Component.PreInit.FinalTasks(userParameters)

        Catch oExceptionAppli As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            'Erreur applicative
            Throw

        Catch oException As Exception

            Dim oExceptionWinApp As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Erreur interne
            oExceptionWinApp = New TelbeFen.Common.Exceptions.WindowsApplicationException _
                        ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, oException)
            oExceptionWinApp.ErrorNumber = enuExceptionNumber.AU1x6618_PreInit_Error

            'Tracage de l erreur interne
            Trace.TraceError("Error : " + oExceptionWinApp.ToString)

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw oExceptionWinApp

        End Try

        'Fin de la trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Démarrage de la trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            Dim rs As ReadyState 'Ready State

            'Taches supplémentaires (/!\ A appeler en premier dans la fonction Init() /!\ )
            rs = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return rs
            End If

            'Creation de la structure permettant la copie des fichiers nécessaires au bon déroulement de l'unité assignée
            oFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.WorkingFolder
            oFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The working folder was emptied in PreInit, so this copy lands in a clean folder.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            'Ouverture de la base de données qui sera testée durant ce module
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

            'Taches supplémentaires finales
            My.Component.Init.FinalTasks()

        Catch oExceptionAppli As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            'Erreur applicative
            Throw

        Catch oException As Exception

            Dim oExceptionWinApp As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Erreur interne
            oExceptionWinApp = New TelbeFen.Common.Exceptions.WindowsApplicationException _
                        ("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, oException)
            oExceptionWinApp.ErrorNumber = enuExceptionNumber.AU1x6618_Init_Error

            'Tracage de l erreur interne
            Trace.TraceError("Error : " + oExceptionWinApp.ToString)

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw oExceptionWinApp

        Finally
            ' The Finally block also runs on the early Return, so these references are released on
            ' every exit path.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        'Fin de la trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Démarrage de la trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim rs As ReadyState 'Ready State
            rs = My.Component.InitComplete.CommonTasks()

            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rs
            End If

            'selection du module queryCommandes créé par Access par défaut en tant que requete 
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_QuerySelect"), True)

            'récupération des champs devant se trouver dans la requete queryCommandes
            initFieldCommandesTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Tools.Common.paramField.name, True)
            initFieldContactsTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), Tools.Common.paramField.name, True)

            'récupération de la requete SQL du module queryCommandes créée par Access par défaut et dont le mode est Requete
            sqlInitString = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryCommandes_Name")).SQL

            'Taches supplémentaires finales
            rs = My.Component.InitComplete.FinalTasks()
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rs
            End If

        Catch oExceptionAppli As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            'Erreur applicative
            Throw

        Catch oException As Exception

            Dim oExceptionWinApp As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Erreur interne
            oExceptionWinApp = New TelbeFen.Common.Exceptions.WindowsApplicationException _
                        ("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, oException)
            oExceptionWinApp.ErrorNumber = enuExceptionNumber.AU1x6618_InitComplete_Error

            'Tracage de l erreur interne
            Trace.TraceError("Error : " + oExceptionWinApp.ToString)

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw oExceptionWinApp

        End Try

        'Fin de la trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Démarrage de la trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim rs As ReadyState 'Ready State
            'Taches supplémentaires
            rs = My.Component.PreTest.CommonTasks()

            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            'Activation de la fenetre de l'application
            My.Component.ApplicationManager.Activate()

            'Test si la base de données est ouverte
            rs = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            'Test d'existence (requete et tables) et contrôle de leur mode d'affichage
            rs = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            'Test si la base de données est en mode EditMode
            rs = My.Component.PreTest.IsInEditMode(False)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            'Test si la requetes et les tables sont ouvertes
            rs = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            'vérification si les champs requis devant être présents dans chaque table des champs a bien ete ajoutés
            rs = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), initFieldCommandesTable)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            rs = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), initFieldContactsTable)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            'verification que la requete queryCommandes est differente de la requete SQL fournie par Access
            rs = My.Component.PreTest.SQLQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCommandes_Name"), sqlInitString)
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            'Taches supplémentaires finales
            rs = My.Component.PreTest.FinalTasks()
            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

        Catch oExceptionAppli As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            'Erreur applicative
            Throw

        Catch oException As Exception

            Dim oExceptionWinApp As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Erreur interne
            oExceptionWinApp = New TelbeFen.Common.Exceptions.WindowsApplicationException _
                        ("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, oException)
            oExceptionWinApp.ErrorNumber = enuExceptionNumber.AU1x6618_PreTest_Error

            'Tracage de l erreur interne
            Trace.TraceError("Error : " + oExceptionWinApp.ToString)

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw oExceptionWinApp

        End Try

        'Fin de la trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' Grading outcome travels in result, not in the returned state. Every mismatch path still
    ''' returns ReadySucceeded with only a message set, and Score is set to 100 only once every
    ''' check has passed.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim liste As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef) 'permet de stocker dans une liste toutes les requetes analyse croisée de la base
        Dim list As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)
        Dim creerCommandesVendeurGroupeMois As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        'Démarrage de la trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'implémentation de la liste des requetes
            For Each tmpQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef In My.Component.ApplicationManager.Application.CurrentDb.QueryDefs
                ' Queries are picked by their DAO type, not by name, so the learner's crosstab is
                ' found whatever it was called.
                If tmpQueryDef.Type = Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQCrosstab Then
                    liste.Add(tmpQueryDef)
                End If
            Next

            'verification:on test si la liste des requetes n'est pas vide, le test continue. sinon un return de la fonction pour sortir de cette derniere
            If liste.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(enuReadyState.Ok)
            End If

            'implementation de la liste contenant toutes les requetes basées uniquement sur la table commandes
            For Each tmpQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef In liste
                'on ajoute la requete à notre liste si la requete est basée sur une seule table, la table commandes
                If myQuery.getTables(tmpQueryDef).Count = 1 AndAlso _
                    myQuery.getTables(tmpQueryDef)(0).ToLower = My.Component.Resources.AuResources.GetStringValue("var_queryCommandes_Name").ToLower() Then

                    list.Add(tmpQueryDef)

                End If
            Next

            'verification:on test si la liste contenant toutes les requetes basées uniquement sur la table commandes n'est pas vide, le test continue. sinon un return de la fonction pour sortir de cette derniere
            If list.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(enuReadyState.Ok)
            End If

            'implementation de la liste de la requete qui regroupe les donnée sur le champ vendeur
            For Each tmpQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef In list
                'on ajoute la requete à notre liste si la requete est appliquée sur le champ vendeur
                If myQuery.getGroups(tmpQueryDef).Count = 1 AndAlso _
                    (myQuery.getGroups(tmpQueryDef)(0).ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldVendeur_Name").ToLower() _
                     Or myQuery.getGroups(tmpQueryDef)(0).ToLower = My.Component.Resources.AuResources.GetStringValue("var_queryCommandes_Name").ToLower() + "." + My.Component.Resources.AuResources.GetStringValue("var_fieldVendeur_Name").ToLower()) Then

                    creerCommandesVendeurGroupeMois.Add(tmpQueryDef)
                End If
            Next

            'verification:on test si la liste sur le champ vendeur n'est pas vide, le test continue. sinon un return de la fonction pour sortir de cette derniere
            If creerCommandesVendeurGroupeMois.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(enuReadyState.Ok)
            End If

            'création et initialisation de boolean(le Pivot est une colonne, la transformation est appliquée à une valeur de champ)
            Dim PivotMonth As Boolean = False
            Dim Transform As Boolean = False

            'on test l'existence du Pivot et la Transformation dans chaque requete issue de la liste creerCommandesVendeurGroupeMois
            For Each tmpQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef In creerCommandesVendeurGroupeMois

                ' This is a substring test on the normalized SQL text, not a parse of the query.
                ' The pivot may name the month field bare or qualified by the source name.
                If myQuery.formatSQLString(tmpQueryDef.SQL, False, False).ToLower.Contains("pivot " + My.Component.Resources.AuResources.GetStringValue("var_fieldMois_Name").ToLower) _
                    Or myQuery.formatSQLString(tmpQueryDef.SQL, False, False).ToLower.Contains("pivot " + My.Component.Resources.AuResources.GetStringValue("var_queryCommandes_Name").ToLower + "." + My.Component.Resources.AuResources.GetStringValue("var_fieldMois_Name").ToLower) Then

                    PivotMonth = True
                End If

                ' The expected text has no space between "transform count" and the field name.
                ' Matching therefore depends on how formatSQLString lays out the SQL, not on the
                ' raw text the learner typed.
                If myQuery.formatSQLString(tmpQueryDef.SQL, False, False).ToLower.Contains("transform count" + My.Component.Resources.AuResources.GetStringValue("var_fieldNumCom_Name").ToLower) _
                    Or myQuery.formatSQLString(tmpQueryDef.SQL, False, False).ToLower.Contains("transform count" + My.Component.Resources.AuResources.GetStringValue("var_queryCommandes_Name").ToLower + "." + My.Component.Resources.AuResources.GetStringValue("var_fieldNumCom_Name").ToLower) Then

                    Transform = True
                End If


            Next

            'verification de l'existence du pivot sur le champ mois
            If PivotMonth = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(enuReadyState.Ok)
            End If

            'si pivot le mois existe effectivement, on verifie alors l'existance de la fonction de regroupememt COUNT
            If Transform = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(enuReadyState.Ok)
            Else 'si la Transfomation existe effectivement
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch oExceptionAppli As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            'Erreur applicative
            Throw

        Catch oException As Exception

            Dim oExceptionWinApp As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Erreur interne
            oExceptionWinApp = New TelbeFen.Common.Exceptions.WindowsApplicationException _
                        ("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, oException)
            oExceptionWinApp.ErrorNumber = enuExceptionNumber.AU1x6618_Test_Error

            'Tracage de l erreur interne
            Trace.TraceError("Error : " + oExceptionWinApp.ToString)

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw oExceptionWinApp

        End Try

        'Fin de la trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(enuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Démarrage de la trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim rs As ReadyState 'Ready State
            rs = My.Component.TestComplete.CommonTasks()

            If rs.ReadyState <> enuReadyState.Ok Then
                ' Only a ReadyFailed state triggers closing files in the working folder before
                ' returning. Other non-success states return straight away.
                If rs.ReadyState = enuReadyState.None Then
                    Dim rsClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    ' If closing fails, its state is returned in place of the original CommonTasks
                    ' state.
                    If rsClose.ReadyState <> enuReadyState.Ok Then
                        'Fin de la trace
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rsClose
                    End If
                End If
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            'Restauration des paramètres de la base de données
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            rs = My.Component.TestComplete.CloseOtherFiles()

            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            'Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Files in the working folder are closed before finalTasks receives that folder.
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            If rs.ReadyState <> enuReadyState.Ok Then
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            'Taches supplémentaires finales
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch oExceptionAppli As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            'Erreur applicative
            Throw

        Catch oException As Exception

            Dim oExceptionWinApp As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Erreur interne
            oExceptionWinApp = New TelbeFen.Common.Exceptions.WindowsApplicationException _
                        ("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, oException)
            oExceptionWinApp.ErrorNumber = enuExceptionNumber.AU1x6618_TestComplete_Error

            'Tracage de l erreur interne
            Trace.TraceError("Error : " + oExceptionWinApp.ToString)

            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw oExceptionWinApp

        End Try

        'Fin de la trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

End Class
