' Drives one graded Access exercise through six lifecycle steps: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. The steps depend on running in that order. PreInit validates the
' application, empties the working folder and saves user and registry settings into
' _userParameters. Init copies the source database into that folder and opens the copy, and
' InitComplete selects the exercise query, records the Clients table field names in initFieldTable
' and opens the query in design view. PreTest checks that the database, table and query are still
' in the expected state, Test grades the stored query's sorts and criteria, and TestComplete
' restores the saved settings and closes the files.
Option Explicit On
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports AccessComponent = TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports DaoQueryDefTypeEnum = Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum

''' <summary>
''' Each override returns its base implementation's result only after all of its own helper calls
''' have passed, so the base step is invoked last and is skipped on any early return or exception.
''' </summary>
Friend Class AU1x6607
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues, SaveParamUser and FinalTasks, and read back in
    ''' TestComplete by RestoreParamDatabase and RestoreParamUser, so the same instance must live
    ''' from the first step to the last.
    ''' </summary>
    Private _userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Helper used by PreInit to empty the working folder and by InitComplete to read the Clients
    ''' table's field names.
    ''' </summary>
    Private _common As New Tools.Common
    Private _dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Snapshot of the Clients table field names, taken in InitComplete before the student works.
    ''' PreTest passes it to FieldTableOK, so if InitComplete has not run, the comparison receives
    ''' the empty list created here.
    ''' </summary>
    Private initFieldTable As New MyListOfString()
    ''' <summary>
    ''' Query inspector used only by Test to read the sorts and criteria of the stored query
    ''' definition.
    ''' </summary>
    Private _myQuery As New Tools.MyQuery

#Region "Partie publique"

#Region "Informations sur l'unité Affectée"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths to expose the inherited pioPaths as AccessComponent.Paths, which
    ''' offers WorkingFolder, SourceFilePath and lookup by resource key such as
    ''' File_DestinationName_1. The getter converts through Object, so it throws
    ''' InvalidCastException if pioPaths holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As AccessComponent.Paths
        Get
            Return CType(CObj(pioPaths), AccessComponent.Paths)
        End Get
        Set(ByVal value As AccessComponent.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Initialisation "

    ' Etape 1 / PREINIT ************************************************************************************************************************************
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit from each step, whether normal, early or by exception, ends with a FinTrace
        ' that pairs with its DebutTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim _readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Initialisation de l'unité affectée
            _readyState = My.Component.PreInit.initAU(Resources)
            ' initAU runs first, with the unit's Resources. Any non-Ok state stops the step and is
            ' returned to the caller unchanged, and the same pattern follows every helper below.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return _readyState
            End If

            ' Test de l'application
            _readyState = My.Component.PreInit.IsValidApplication()
            ' The application is validated before the working folder is emptied, so an application
            ' that fails this check leaves the folder and the user's settings untouched.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return _readyState
            End If

            ' Vidage du dossier de travail
            _common.emptyTheFolder(Paths.WorkingFolder)

            ' Sauvegarde des paramètres de l'utilisateur
            My.Component.PreInit.SaveRegistryValues(_userParameters)
            ' Registry values are saved into _userParameters before CommonTasks runs and the user
            ' parameters after it. TestComplete later restores both from this same object.
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(_userParameters)

            ' Tâches finales
            My.Component.PreInit.FinalTasks(_userParameters)

        Catch ex As WindowsApplicationException
            ' An exception already of the application's own type is rethrown with a bare Throw,
            ' which keeps its stack trace and error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ' Renvoi de l'erreur
        Catch ex As Exception
            ' Any other exception is wrapped so that callers see a single exception type. The
            ' wrapper is tagged with this step's code from enuExceptionNumber and logged through
            ' Trace.TraceError before it is thrown.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6607_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every helper returned Ok. The base class then supplies the final
        ' state.
        Return (MyBase.PreInit)

    End Function

    ' Etape 2 / INIT ************************************************************************************************************************************
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim _fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim _folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            Dim _readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes
            _readyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return _readyState
            End If

            ' Copie du fichier de travail
            _folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' One folder pair holding one file pair: the file named by resource File_SourceName_1
            ' in SourceFilePath is copied into WorkingFolder under the name given by
            ' File_DestinationName_1.
            _folderInfos.SourceFolder = Paths.SourceFilePath
            _folderInfos.DestinationFolder = Paths.WorkingFolder

            _fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            _folderInfos.FileInfosList.Add(_fileInfos)

            ' The copy lands in the folder that PreInit emptied. The copied file, found again
            ' through Paths("File_DestinationName_1"), is then opened non-exclusively as the
            ' current database, so the student works on the copy rather than on the source.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(_folderInfos, False)

            ' Ouverture de la base de travail
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' Tâches finales
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ' Renvoi de l'erreur
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6607_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Both locals are cleared on every path, including after an exception.
            _fileInfos = Nothing
            _folderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return (MyBase.Init)

    End Function

    ' Etape 3 / INITCOMPLETE ************************************************************************************************************************************
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim _readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes
            _readyState = My.Component.InitComplete.CommonTasks()
            ' Once the common tasks succeed, three things happen in order. The exercise query is
            ' selected in the database window, the Clients field names are recorded in
            ' initFieldTable, and the query is opened in design view for editing. The snapshot is
            ' therefore taken before the student can change the table.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return _readyState
            End If

            ' Sélection de la requête
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), True)

            ' Mémorisation de la structure de la table Clients
            initFieldTable = _common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            ' Ouverture de la requête en mode Création
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            ' Tâches finales
            _readyState = My.Component.InitComplete.FinalTasks()
            ' FinalTasks is checked like CommonTasks: a non-Ok state returns early and the base
            ' InitComplete is skipped.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return _readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ' Renvoi de l'erreur
        Catch ex As Exception
            ' The message text is the same as Init's, so the InitComplete_Error number is what
            ' tells the two steps apart in the log.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6607_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return (MyBase.InitComplete)

    End Function

#End Region

#Region "Tests "

    ' Etape 4 / PRETEST ************************************************************************************************************************************
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim _readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tests communs
            _readyState = My.Component.PreTest.CommonTasks()
            If (_readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            ' The Access window is brought to the front before its state is inspected. The checks
            ' below run in a fixed order and the first non-Ok result is returned, so each later
            ' check only runs once all earlier ones have passed.
            My.Component.ApplicationManager.Activate()

            ' Test existence base fichier source
            _readyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Confirms that the working copy opened in Init, looked up through the same resource
            ' key, is still the open database.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            ' Test de préparation à l'exercice (table Clients existante)
            _readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            ' Test de préparation à l'exercice (requête AUXILIAIRE existante)
            _readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            ' The query is checked for existence, then for being open, then for being active. Each
            ' check narrows the previous one, so a missing query reports the existence failure
            ' rather than the open one.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            ' Test de préparation à l'exercice (requête AUXILIAIRE ouverte)
            _readyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            ' Test de préparation à l'exercice (requête AUXILIAIRE activée)
            _readyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            '' Test de préparation à l'exercice (avec la requête active : la base est ouverte en mode d'édition)
            _readyState = My.Component.PreTest.IsInEditMode(False)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            '' Test préparation à l'exercice (table Clients n'est pas ouverte en mode Formulaire)
            _readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' IsValidMode is applied first to the table and then to the query, each with its own
            ' Access object type.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            '' Test préparation à l'exercice (requête AUXILIAIRE est ouverte en mode Feuille de données)
            _readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            '' Test préparation à l'exercice : La requête AUXILIAIRE est une requête SELECT
            _readyState = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), DaoQueryDefTypeEnum.dbQSelect)
            ' The query must still be a DAO select query (dbQSelect) whose source is the Clients
            ' table, because Test inspects it as such.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If


            '' Test préparation à l'exercice : La SOURCE de la requête AUXILIAIRE est bien la table Clients
            _readyState = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If


            '' La requête AUXILIAIRE comprend bien la champ "Date_contact"
            _readyState = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name"))
            ' The query must still include the field named by var_fieldDate_Name, which is the
            ' field Test looks for among the sorts.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            '' Vérification de la structure de la table CLientsJalralor
            _readyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            ' Compares the table's current field names with the initFieldTable snapshot from
            ' InitComplete, so a structure changed since then can be reported before grading.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            ' Tâches finales
            _readyState = My.Component.PreTest.FinalTasks()
            If (_readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ' Renvoi de l'erreur
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6607_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return (MyBase.PreTest)

    End Function

    '' Etape 5 / TEST ************************************************************************************************************************************
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' result is replaced before anything else, so the caller receives a fresh Result object
        ' even when an exception escapes later.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            Dim _queryDef As Microsoft.Office.Interop.Access.Dao.QueryDef
            ' The query definition is read from CurrentDb by its resource name. The checks below
            ' form a ladder: the first failed condition sets the message and ends the method.
            _queryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"))

            '' Verifie s'il possede un tri
            If _myQuery.hasSort(_queryDef) = False Then
                ' Having no sort at all gives Html_Response_A. Every grading outcome still returns
                ' Ok, because the grade travels only in result, and only the final branch sets
                ' Score.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Recuperer les sorts
            Dim sortList As List(Of String()) = _myQuery.getSorts(_queryDef)

            '' Verifier s’il possede un tri sur le champs de type date
            Dim item As String() = sortList.Find(AddressOf findDateContactSort)
            If item Is Nothing Then
                ' Sorts exist but none matches findDateContactSort, which earns the same message
                ' as having no sort. Each sort entry is used as a pair: index 0 holds the sorted
                ' field text and index 1 the direction. Find returns the first match or Nothing.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Verifier s’il est en ordre décroissant
            If item(1).ToLower = "asc" Then
                ' The matched sort's direction is lowercased and compared to "asc", so "ASC" or
                ' "Asc" both give Html_Response_B, while any other text, such as "desc", moves on
                ' to the next check.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Verifier s'il y a d'autre tris
            If sortList.Count() > 1 Then
                ' The date sort must be the only sort. For example, the sorts {other field, "asc"}
                ' and {date field, "desc"} pass the two checks above but give a count of 2, and so
                ' Html_Response_C.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Verifier s’il ya condition
            If _myQuery.hasCondition(_queryDef) Then
                ' Even a single descending date sort fails here with Html_Response_D when the
                ' query also has a condition.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only a query with exactly one sort, on the date field, in a direction other than
            ' "asc", and with no condition reaches this point and scores 100.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ' Renvoi de l'erreur
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6607_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '' Etape 6 / TESTCOMPLETE ************************************************************************************************************************************
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim _readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes
            _readyState = My.Component.TestComplete.CommonTasks()
            ' A non-Ok state from CommonTasks ends the step. When that state is None, the files in
            ' the working folder are closed first. A failed close is returned in place of the
            ' original state; otherwise the None state itself is returned.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If _readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim _closeState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    _closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If _closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return _closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _readyState
            End If

            ' Restauration des paramètres de la base
            My.Component.TestComplete.RestoreParamDatabase(_userParameters)

            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' Fermeture des autres fichiers
            _readyState = My.Component.TestComplete.CloseOtherFiles()
            ' Database settings are restored and the working file is closed before the other
            ' files. A non-Ok close of the other files stops the step before the user settings are
            ' restored.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _readyState
            End If

            ' Restauration des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(_userParameters)

            ' Fermeture des fichiers du dossier de travail
            _readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' User parameters saved in PreInit are restored only after the other files close. All
            ' files in the working folder are then closed before finalTasks receives that folder.
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _readyState
            End If

            ' Tâches finales
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ' Renvoi de l'erreur
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6607_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return (MyBase.TestComplete)

    End Function

    ''' <summary>
    ''' Predicate for List.Find over the sort pairs. It is true when the field text at index 0
    ''' contains the lowercased var_fieldDate_Name value. Only the resource value is lowercased, and
    ''' String.Contains compares ordinally and case-sensitively. Because the test is containment,
    ''' field text that wraps the name, such as with brackets or a table prefix, also matches.
    ''' </summary>
    Private Function findDateContactSort(ByVal item As String()) As Boolean
        If item(0).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower) = True Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#End Region


#Region "Constantes Internes"
    ''' <summary>
    ''' One error number per lifecycle step. It is assigned to ErrorNumber when an exception of
    ''' another type is wrapped, so a logged error identifies the step that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6607_PreInit_Error = 44507273
        AU1x6607_Init_Error = 44507274
        AU1x6607_InitComplete_Error = 44507275
        AU1x6607_PreTest_Error = 44507276
        AU1x6607_Test_Error = 44507277
        AU1x6607_TestComplete_Error = 44507278
    End Enum
#End Region


End Class
