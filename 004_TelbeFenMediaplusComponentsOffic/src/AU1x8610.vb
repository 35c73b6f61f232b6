' Grades a learner's work on an Access query through six lifecycle steps that a plugin host calls
' in order: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the
' application, empties the working folder and saves registry values and user settings into
' myUserParameters, which TestComplete later restores. Init copies the source database into the
' working folder and opens that copy. InitComplete records the clients table's field names in
' initFieldTable, which PreTest compares against before Test reads the query's SQL and picks a
' graded message. In every step a non-Ok ReadyState ends the step early, and an unexpected
' exception is wrapped in a WindowsApplicationException that carries that step's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

#Region " Définitions des erreurs des tests "
''' <summary>Exceptions de l'unité 1x8610</summary>
Friend Class AU1x8610
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Each catch block that wraps an unexpected exception assigns one of these values to
    ''' ErrorNumber, one value per lifecycle step, so a logged number shows which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>Erreur lors de la pré-init de l'unité</summary>
        AU1x8610_preinit_error = 74685672
        ''' <summary>Erreur lors de l'init de l'unité</summary>
        AU1x8610_init_error = 74685673
        ''' <summary>Erreur lors de l'initComplete de l'unité</summary>
        AU1x8610_initcomplete_error = 74685674
        ''' <summary>Erreur lors du pre test de l'unité</summary>
        AU1x8610_pretest_error = 74685675
        ''' <summary>Erreur lors du test de l'unité</summary>
        AU1x8610_test_error = 74685676
        ''' <summary>Erreur lors du testcomplete de l'unité</summary>
        AU1x8610_testcomplete_error = 74685677
    End Enum
#End Region
#Region " Initialisation "
    'Variable user param
    Private myUserParameters As New UserParameters
    'Variable common
    Private myCommon As New Tools.Common
    'Variable dialogbox
    Private myDialogBox As New DialogBox
    'list of string
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' Used only by Test to read the query's field list, SQL text, conditions, HAVING clause and
    ''' grouping.
    ''' </summary>
    Private queryTool As New MyQuery
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>Récupère les chemins de l'unité dans une proriété spécifique</summary>
    Protected Shadows Property Paths() As Paths
        Get
            ' DirectCast does not convert, so this throws InvalidCastException if the base field
            ' pioPaths holds anything other than a Component.Paths; Shadows hides the base Paths,
            ' so code in this class gets the typed view with its string indexer.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Paths)
            ' Writes to the same base field the getter reads, so this class and the base class
            ' always see one shared Paths object.
            pioPaths = Value
        End Set
    End Property
#End Region
#Region " Méthodes du bouton Etape "
#Region " Pré-Initialisation de l'unité "
    ''' <summary>
    ''' Pré-Initialisation de l'unité
    ''' </summary>
    ''' <returns>Etat de l'unité :
    ''' - False : erreur de pré-initialisation
    ''' - True : pré-initialisation réussie</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every way out of the step, whether a return or a throw, calls FinTrace with the same
        ' name first, so each DebutTrace is closed exactly once; any new exit path must do the
        ' same.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim myAuReady As AssignedUnit.ReadyState

            'Initialisation de l'unité
            myAuReady = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state is handed back as it is, and MyBase.PreInit is not called; the
            ' remaining steps (folder emptying, registry and parameter saving) are then skipped.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myAuReady
            End If

            'vérifie la bonne utilisation de Access
            myAuReady = My.Component.PreInit.IsValidApplication()
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myAuReady
            End If

            ' Vidage du dossier 
            myCommon.emptyTheFolder(Paths.WorkingFolder)

            ' sauvegarde des clés du registre
            My.Component.PreInit.SaveRegistryValues(myUserParameters)

            'les taches communes à l'étape
            My.Component.PreInit.CommonTasks()

            ' enregistrement des paramètres de l'utilisateur
            My.Component.PreInit.SaveParamUser(myUserParameters)

            'les taches de fin à l'étape
            My.Component.PreInit.FinalTasks(myUserParameters)

        Catch ex As WindowsApplicationException
            ' Exceptions already wrapped by lower layers are rethrown with a bare Throw, which
            ' keeps their stack trace and error number instead of wrapping them a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, and the message names the runtime type of this unit.
            Dim myWindowsAppliactionException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Tags the wrapped exception with the PreInit value, so callers can tell this step's
            ' failures from those of the other steps.
            myWindowsAppliactionException.ErrorNumber = enuExceptionNumber.AU1x8610_preinit_error
            Trace.TraceError("Error : " & myWindowsAppliactionException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A new exception is thrown here, so its stack trace starts in this method; the
            ' original trace stays reachable through the inner exception.
            Throw myWindowsAppliactionException
        End Try
        ' Reached only when every step inside the Try has completed without an early return; the
        ' final state then comes from the base implementation.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function ' PreInit

#End Region
#Region " Initialisation de l'unité "

    ''' <summary>
    ''' Initialisation de l'unité
    ''' </summary>
    ''' <returns>Etat de l'unité :
    ''' - False : erreur d'initialisation
    ''' - True : initialisation réussie</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Declared outside the Try so that the Finally block can clear it, whether the copy
        ' succeeds or throws.
        Dim myFileInfo As FileInfos
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim myAuReady As AssignedUnit.ReadyState

            ' les taches communes à l'étape
            myAuReady = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return myAuReady
            End If

            ' Copy du fichier original dans le dossier De travail
            Dim myFolderInfos As New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder}
            ' The source and destination file names both come from unit resources. The destination
            ' name's key, File_DestinationName_1, is also the key used to look up the opened
            ' database's path in Paths.
            myFileInfo = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfo)
            ' The copy has to finish before OpenCurrentDatabase runs, because the database is
            ' opened from the working-folder copy and not from the source folder, so the learner
            ' never edits the source file.
            FileSystem.FileCopy(myFolderInfos, False)

            'ouverture de la base access
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            'Les traitements de fin à l'étape
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myWindowsAppliactionException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myWindowsAppliactionException.ErrorNumber = enuExceptionNumber.AU1x8610_init_error
            Trace.TraceError("Error : " & myWindowsAppliactionException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myWindowsAppliactionException
        Finally
            'nettoyage explicite des variables
            myFileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only after the copy, the database opening and FinalTasks have all run; unlike
        ' InitComplete, the state returned by FinalTasks is not checked here.
        Return MyBase.Init()
    End Function ' Init

#End Region
#Region " InitComplete "

    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns>True</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' After CommonTasks succeeds, this step selects the query, stores the clients table's
            ' field names in initFieldTable, and opens the query in design view with edit mode.
            ' Running it again replaces that snapshot.
            Dim myAuReady As AssignedUnit.ReadyState

            'traitements communs à l'étape
            myAuReady = My.Component.InitComplete.CommonTasks()
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myAuReady
            End If

            ' sélectionner la requete
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), True)

            ' récupérer les champs de la table clients
            initFieldTable = myCommon.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            ' ouvrir la requete
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(CType(My.Component.Resources.AuResources(), ResourceManager).GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            'Les traitements de fin à l'étape
            myAuReady = My.Component.InitComplete.FinalTasks
            ' FinalTasks can still stop this step with its own non-Ok state after the query has
            ' already been opened.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myAuReady
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches the one used in Init, so the InitComplete error number
            ' assigned next is what identifies this step.
            Dim myWindowsAppliactionException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myWindowsAppliactionException.ErrorNumber = enuExceptionNumber.AU1x8610_initcomplete_error
            Trace.TraceError("Error : " & myWindowsAppliactionException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myWindowsAppliactionException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function ' InitComplete

#End Region
#Region " Pré-test de l'unité "

    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns>True</returns>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Runs a fixed sequence of checks before grading; the first check that returns a non-Ok
        ' state ends the step, so the state returned always belongs to the earliest failing check.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim myAuReady As AssignedUnit.ReadyState

            ' les taches communes
            myAuReady = My.Component.PreTest.CommonTasks()
            ' Checks are ordered from general to specific: the application and open database
            ' first, then that the objects exist, then their open, active and edit states, and
            ' finally the query's type, source and the table's fields.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

            'activation de l'appli
            My.Component.ApplicationManager.Activate()

            'Vérifier que la bd Access est ouverte et correspond à la bd ciblée
            myAuReady = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' The expected database is the working copy that Init opened under the key
            ' File_DestinationName_1, and the whole Paths object is passed along with it.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

            ' l'existence de la table Clients
            myAuReady = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The table must exist before the query checks below, which name it as the query's
            ' source and compare its fields.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

            ' l'existence de la requete
            myAuReady = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

            ' la monoposition de la requete
            myAuReady = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            ' Passes the query name with the acQuery object type, the same pair used for the
            ' existence and activation checks around it.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

            ' l'activation de la requete
            myAuReady = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

            '  La base de données ni ses objets ne sont pas en cours de modification
            myAuReady = My.Component.PreTest.IsInEditMode(False)
            ' False is passed as the expected value; a database or object still in edit mode stops
            ' grading here.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

            ' Propriétés de la requête est valide
            myAuReady = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The table is checked first and the query second, each with its own Access object
            ' type, and both must be valid.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If
            myAuReady = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

            ' vérifier si la requete est srf
            myAuReady = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect)
            ' The expected query type passed in is DAO's dbQSelect, the select-query type.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

            ' la requete est bien en cours sur la table client
            myAuReady = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            ' Passes both the query name and the clients table name, so the query's source is
            ' checked against that specific table.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

            ' verifier que les champs n'ont pas été modifier
            myAuReady = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            ' Compares against the field names that InitComplete recorded. If InitComplete has not
            ' run, initFieldTable is still the empty list made by the field initializer.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

            'Les traitements propres à l'étape
            myAuReady = My.Component.PreTest.FinalTasks
            ' The step's own FinalTasks runs only after every check above has passed, and it can
            ' still stop the step.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myAuReady
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myWindowsAppliactionException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myWindowsAppliactionException.ErrorNumber = enuExceptionNumber.AU1x8610_pretest_error
            Trace.TraceError("Error : " & myWindowsAppliactionException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myWindowsAppliactionException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' As in the other steps, the base implementation gives the final state once all local
        ' checks have passed.
        Return MyBase.PreTest()
    End Function ' PreTest

#End Region
#Region " Test de l'unité "

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result">Result</param>
    ''' <returns>True</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The Result object is created before the Try, so the ByRef argument holds a new Result
        ' even when a later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' récupération de la requete
            Dim myQuerydef As Microsoft.Office.Interop.Access.Dao.QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"))

            ' récupération des champs de la requete
            Dim myListField As List(Of String) = queryTool.getFields(myQuerydef)

            ' réponse B : si la requete ne comporte pas de champ
            If (myListField.Count = 0) Then
                ' Grading outcomes travel in result.Message, and the returned state stays Ok. A
                ' query with no fields gets response B before any SQL inspection.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' réponse B : si la requete ne commpte pas le nombre de client
            If (Not queryTool.formatSQLString(myQuerydef.SQL, False, False).ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower() & " as ") And Not queryTool.formatSQLString(myQuerydef.SQL, False, False).ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower() & " as ")) Then
                ' The check above lowercases the normalised SQL and looks for "count" joined
                ' directly to either the qualified or the bare code field, then " as ". With table
                ' T and field F the needles are "countt.f as " and "countf as "; response B is
                ' given only when neither one appears.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' réponse A : si un autre champ est un champ sommait
            For Each field As String In myListField
                ' Reached only after the count check passes. Each field is matched by lowercase
                ' substring against seven resource field names, so a field whose name merely
                ' contains one of them also matches, and the first such field gives response A.
                If (field.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTitre_Name").ToLower()) Or field.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower()) Or field.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower()) Or field.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower()) Or field.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower()) Or field.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower()) Or field.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldObservations_Name").ToLower())) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' réponse srf : vérifier que la requete ne comporte pas de condition et/ou having
            If (queryTool.hasCondition(myQuerydef) Or queryTool.hasHaving(myQuerydef)) Then
                ' Or is not short-circuiting, so both hasCondition and hasHaving run; either a
                ' condition or a HAVING clause gives response SRF.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' réponse D : vérifier que la requete comporte un regroupement par departement
            If (Not queryTool.hasGroup(myQuerydef)) Then
                ' A query with no grouping at all gets response D without the group list being
                ' read.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf (Not queryTool.getGroups(myQuerydef).Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower()) And Not queryTool.getGroups(myQuerydef).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower())) Then
                ' The group list must contain the department field in lowercase, either as
                ' "table.field" or bare; getGroups is called twice, once for each form.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' réponse E : vérifier que la requete comporte le champ departement
            If (Not myListField.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name"))) Then
                ' Unlike the lowercase checks above, List.Contains compares exact strings, so the
                ' department field must appear in the field list with the same case as the
                ' resource value.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' réponse Ok 
            result.Score = 100 'note
            ' Score is set to 100 only here, once every earlier check has passed; the other
            ' outcomes only set the message.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone 'commentaire 

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myWindowsAppliactionException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myWindowsAppliactionException.ErrorNumber = enuExceptionNumber.AU1x8610_test_error
            Trace.TraceError("Error : " & myWindowsAppliactionException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myWindowsAppliactionException
        End Try
        ' The trace ends with "Ok", while the early returns end theirs with the name of the
        ' response they chose.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function ' Test

#End Region
#Region " TestComplete de l'unité "

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns>True</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' les taches communes
            Dim myAuReady As AssignedUnit.ReadyState
            ' CommonTasks decides whether cleanup goes ahead; any non-Ok state skips the registry,
            ' database and parameter restoration below.
            myAuReady = My.Component.TestComplete.CommonTasks()
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' A None state also closes the files in the working folder before returning; if
                ' that closing itself fails, its state is returned in place of None.
                If (myAuReady.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim myCloseReady As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If (myCloseReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return myCloseReady
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myAuReady
            End If

            ' restauration des clés du registre
            My.Component.TestComplete.RestoreParamDatabase(myUserParameters)

            ' fermeture de la bd Access en cours
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' fermeture des bds Access non sauvegarder
            myAuReady = My.Component.TestComplete.CloseOtherFiles
            ' Runs after the working file has been closed, and a non-Ok state here returns before
            ' user parameters are restored.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myAuReady
            End If

            ' restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(myUserParameters)

            ' Vérifier que tous les objets Access sont dans la liste des objets de l'unité
            myAuReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' On the normal path the working folder's files are closed only after user parameters
            ' have been restored, and a failure here stops the step before finalTasks runs.
            If (myAuReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myAuReady
            End If

            ' Les traitements de l'étape
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myWindowsAppliactionException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myWindowsAppliactionException.ErrorNumber = enuExceptionNumber.AU1x8610_testcomplete_error
            Trace.TraceError("Error : " & myWindowsAppliactionException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myWindowsAppliactionException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached once parameters have been restored and files closed; the final state comes from
        ' the base implementation.
        Return MyBase.TestComplete()
    End Function ' TestComplete
#End Region

#End Region

End Class ' AU1x8610
