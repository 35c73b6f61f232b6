' Grades an exercise in which the user edits a select query on a clients table in an Access
' database so that it filters on a date field. PreInit and Init prepare the run: they empty the
' working folder, save registry values, then copy the exercise database and open it. InitComplete
' selects the query, records the table's field names and opens the query in design view. PreTest
' confirms the workspace is still as expected, Test maps the query's SQL condition to a response
' message, and TestComplete restores saved settings and closes files. Two fields carry state
' between phases: savedUserParameters goes from PreInit to TestComplete, and initFieldTable goes
' from InitComplete to PreTest, so those phases must run in that relative order. Each phase
' returns the first non-Ok ReadyState from a helper, rethrows WindowsApplicationException, and
' wraps any other exception with a phase-specific error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports System.Globalization
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

''' <summary>
''' Overrides each AssignedUnitModel phase; every phase except Test ends by returning the base
''' implementation's result when no early return or exception occurred.
''' </summary>
Friend Class AU1x6603
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit; TestComplete passes the same
    ''' instance to RestoreParamDatabase and RestoreParamUser, so the values saved at the start are
    ''' the ones restored at the end.
    ''' </summary>
    Private savedUserParameters As UserParameters = New UserParameters
    ''' <summary>
    ''' Used to empty the working folder in PreInit and to read the table's field names in
    ''' InitComplete.
    ''' </summary>
    Private commonTools As Tools.Common = New Tools.Common
    Private dialogBoxTools As DialogBox = New DialogBox
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete; PreTest hands it to FieldTableOK,
    ''' so if InitComplete has not run, the baseline is this empty list.
    ''' </summary>
    Private initFieldTable As MyListOfString = New MyListOfString
    ''' <summary>
    ''' Parses the query's SQL condition in Test: presence of a condition, its text, operators and
    ''' criteria, and formatting.
    ''' </summary>
    Private queryTools As MyQuery = New MyQuery
#Region " Guid & Private enum"

    ' Guid Au
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths; the getter uses CType, so a value of an
    ''' incompatible type throws InvalidCastException, while Nothing comes back as Nothing. Indexing
    ''' it by the key File_DestinationName_1 gives the file that Init opens and that PreTest and
    ''' TestComplete check and close.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ' Exception numbers
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One number per lifecycle phase, set on the WindowsApplicationException that wraps an
        ''' unexpected exception in that phase; the values run consecutively in phase order from
        ''' PreInit to TestComplete.
        ''' </summary>
        AU1x6603_PreInit_Error = 44507249
        AU1x6603_Init_Error = 44507250
        AU1x6603_InitComplete_Error = 44507251
        AU1x6603_PreTest_Error = 44507252
        AU1x6603_Test_Error = 44507253
        AU1x6603_TestComplete_Error = 44507254
    End Enum

#End Region

#Region " PreInit"

    ''' <summary>
    ''' Validates the assigned unit and host, then empties the working folder so Init copies into a
    ''' clean location, stores registry values and user parameters in savedUserParameters for
    ''' TestComplete to restore, and runs the common and final pre-init tasks.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path of this and the other phases calls FinTrace before leaving, whether by
        ' early return, catch branch or normal end, so each DebutTrace has a matching close.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            '_____________________________________________________________________________________________
            ' initialisation de me.oCollectorAU
            '_____________________________________________________________________________________________
            Dim state As ReadyState = My.Component.PreInit.initAU(Resources)

            ' initAU acts as a gate: any state other than Ok is handed straight back to the caller
            ' and none of the later steps run, including the folder cleanup and the registry save.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return state
            End If

            '_____________________________________________________________________________________________
            ' Verification de la validité de l'application hôte 
            '_____________________________________________________________________________________________
            state = My.Component.PreInit.IsValidApplication()

            ' Second gate on the host application; a non-Ok state returns before the working
            ' folder is touched, so nothing has to be undone.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return state
            End If


            '_____________________________________________________________________________________________
            'Cette subroutine vide de son contenu le répertoire de travail défini dans le paramètre 
            ' Paths.strJalralorWorkingFolder
            ' des exemples de cette utilisation sont : 
            ' _1_f_3300.pPreTest 
            ' _1_f_3309.pPreTest 
            ' _1_b_6508.pTest 
            ' _1_d_5501.pTestComplete 
            '_____________________________________________________________________________________________
            commonTools.emptyTheFolder(Paths.WorkingFolder)
            '_____________________________________________________________________________________________
            ' Sauvegarde des clés de la base de registres à modifier
            '_____________________________________________________________________________________________
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)

            '_____________________________________________________________________________________________
            ' Lancement des traitements OnPreInit spécifiques aux exercices
            '_____________________________________________________________________________________________
            My.Component.PreInit.CommonTasks()

            '_____________________________________________________________________________________________
            ' Enregistrement des différentes clés des paramètres de l'utilisateur
            '_____________________________________________________________________________________________
            My.Component.PreInit.SaveParamUser(savedUserParameters)

            '_____________________________________________________________________________________________
            ' Lancement des taches de fin d'onpreinit
            '_____________________________________________________________________________________________
            My.Component.PreInit.FinalTasks(savedUserParameters)

        Catch CurrentException As WindowsApplicationException

            ' ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' ' lance l'exception
            Throw

            ' Traitement spécifique des autres Exceptions
        Catch CurrentException As Exception
            ' Any exception other than WindowsApplicationException is wrapped with the phase
            ' message, keeping the original as the inner argument, so callers see one exception
            ' type with a phase-specific number.
            Dim oCurrentError As WindowsApplicationException = New _
                            WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), CurrentException)
            oCurrentError.ErrorNumber = enuExceptionNumber.AU1x6603_PreInit_Error
            ' The wrapped error is logged here; WindowsApplicationException in the branch above is
            ' rethrown without this log line.
            Trace.TraceError("Error : " + oCurrentError.ToString())
            ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' lance l'exception
            Throw oCurrentError

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when no gate failed; the base PreInit result becomes the phase result.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init"

    ''' <summary>
    ''' Copies the exercise database from the source path into the working folder emptied in
    ''' PreInit, then opens the copy as Access's current database.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            '_____________________________________________________________________________________________
            ' Lancement des traitements OnInit communs à tous les exercices
            '_____________________________________________________________________________________________
            Dim state As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            ' A non-Ok state from the common init tasks returns before any file is copied or
            ' opened.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return state
            End If

            '_____________________________________________________________________________________________
            ' Copie des fichiers requis pour l'exercice
            '_____________________________________________________________________________________________
            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' A single file pair is copied; its source and destination names come from the
            ' resource keys File_SourceName_1 and File_DestinationName_1, and its folders come
            ' from Paths.SourceFilePath and Paths.WorkingFolder.
            Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder

            fileInfos =
                New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(
                    My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                    My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            ' The list holds exactly one entry here, so FileCopy handles only this file.
            folderInfos.FileInfosList.Add(fileInfos)

            ' The copy must finish before the next statement opens the file through
            ' Paths("File_DestinationName_1"). The False passed to OpenCurrentDatabase opens it
            ' non-exclusively. PreTest and TestComplete use the same key, so the opened, checked
            ' and closed files match.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)
            '_____________________________________________________________________________________________
            ' ouvre la base de données
            '_____________________________________________________________________________________________
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)
            '_____________________________________________________________________________________________
            ' lancement des traitements de fin d'onInit 
            '_____________________________________________________________________________________________
            My.Component.Init.FinalTasks()

        Catch CurrentException As WindowsApplicationException

            ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            ' lance l'exception
            Throw CurrentException

            ' Traitement spécifique des autres Exceptions
        Catch CurrentException As Exception
            ' Same wrapping as in PreInit, but with the Init message and error number; the
            ' WindowsApplicationException branch above rethrows the caught object itself.
            Dim oCurrentError As WindowsApplicationException = _
                New WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(),
                CurrentException)
            oCurrentError.ErrorNumber = enuExceptionNumber.AU1x6603_Init_Error
            Trace.TraceError("Error : " + oCurrentError.ToString())

            ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            ' lance l'exception
            Throw oCurrentError

        Finally

        End Try

        ' The empty Finally block adds nothing; tracing is closed here or inside each catch
        ' branch.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete"

    ''' <summary>
    ''' Prepares the user's workspace: it selects the query in the database window, records the
    ''' table's field names as a baseline, and opens the query in design view for editing.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            Dim state As ReadyState = My.Component.InitComplete.CommonTasks()

            ' A non-Ok state from the common tasks returns before the query is touched, leaving
            ' initFieldTable as the empty list.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return state
            End If

            ' The True argument selects the query in the Access database window rather than in an
            ' open object window.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(
                Microsoft.Office.Interop.Access.AcObjectType.acQuery,
                My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"),
                True)

            ' Takes a snapshot of the table's fields, selected by paramField.name, before the user
            ' acts; this replaces the empty initial list and becomes the baseline that
            ' FieldTableOK compares against in PreTest.
            initFieldTable = commonTools.getFields(
                My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"),
                Tools.Common.paramField.name, True)

            ' Opens the query in design view with acEdit so the user can change its criteria;
            ' PreTest later requires this query to still be open and active.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"),
                                                           Microsoft.Office.Interop.Access.AcView.acViewDesign,
                                                           Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            state = My.Component.InitComplete.FinalTasks()

            ' The final tasks may also refuse readiness; their state is returned as is instead of
            ' the base result.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return state
            End If

        Catch CurrentException As WindowsApplicationException

            ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            ' lance l'exception
            Throw

            ' Traitement spécifique des autres Exceptions
        Catch CurrentException As Exception
            ' Wraps any other exception with the InitComplete error number; the message text is
            ' the same as in Init, so only the number tells the two phases apart.
            Dim oCurrentError As WindowsApplicationException =
                    New WindowsApplicationException(
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(),
                    CurrentException)
            oCurrentError.ErrorNumber = enuExceptionNumber.AU1x6603_InitComplete_Error
            Trace.TraceError("Error : " + oCurrentError.ToString())
            ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            ' lance l'exception
            Throw oCurrentError

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        ' Reached only when both the common and final tasks returned Ok.
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest"

    ''' <summary>
    ''' Runs an ordered chain of checks before grading and returns the first non-Ok state. Grading
    ''' needs an open working database, an existing table and select query, a query that is open,
    ''' active and built on the table, and table fields that are unchanged.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            Dim state As ReadyState = My.Component.PreTest.CommonTasks()

            ' The common pre-test tasks run first; a failure there skips every later check.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' Activates the application manager before the checks that inspect which objects are
            ' open and active.
            My.Component.ApplicationManager.Activate()

            ' Confirms that the file opened in Init, looked up through the same Paths key, is
            ' still the open database.
            state = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' The clients table named in resources must still exist; the query and field checks
            ' below depend on it.
            state = My.Component.PreTest.isObjectExist(
                My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"),
                Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' The query must still exist before anything can test whether it is open, active or of
            ' the right type.
            state = My.Component.PreTest.isObjectExist(
                My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"),
                Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' InitComplete opened this query in design view; a user who has closed it is stopped
            ' here.
            state = My.Component.PreTest.isObjectOpened(
                My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"),
                Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' Besides being open, the query must be the active object.
            state = My.Component.PreTest.isObjectActivated(
                My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"),
                Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' Edit-mode check, with False passed as its argument; it comes after the open and
            ' active checks.
            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' Mode checks run on the table first and then on the query, after both were shown to
            ' exist.
            state = My.Component.PreTest.IsValidMode(
                My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"),
                Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsValidMode(
                My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"),
                Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' The query must still be a DAO select query (dbQSelect); changing it to another query
            ' type stops grading here.
            state = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"),
                                                       Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' The query must still use the clients table as its source, which the table-prefix
            ' stripping in Test relies on.
            state = My.Component.PreTest.SourceQueryOK(
                My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"),
                My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' The query must include the date field, because Test searches the condition text for
            ' that field name.
            state =
                My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"),
                                            My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name"))
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' Compares the table's current fields with the list captured in InitComplete, so a
            ' change to the table's structure is caught before grading.
            state =
                My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"),
                                               initFieldTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' Last gate; its state replaces the base result if it is not Ok.
            state = My.Component.PreTest.FinalTasks()

            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

        Catch CurrentException As WindowsApplicationException

            ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            ' lance l'exception
            Throw

            ' Traitement spécifique des autres Exceptions
        Catch CurrentException As Exception
            ' Wraps any other exception with the PreTest message and error number.
            Dim oCurrentError As WindowsApplicationException =
                    New WindowsApplicationException(
                    "Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(),
                    CurrentException)
            oCurrentError.ErrorNumber = enuExceptionNumber.AU1x6603_PreTest_Error
            Trace.TraceError("Error : " + oCurrentError.ToString())
            ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            ' lance l'exception
            Throw oCurrentError
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test"

    ''' <summary>
    ''' Grades the query by inspecting its SQL condition text. Every verdict, pass or fail, returns
    ''' an Ok ReadyState, and the verdict is carried in testResult: Message gets the chosen response
    ''' text and Score is set only on success. A non-Ok outcome from this phase can come only as an
    ''' exception.
    ''' </summary>
    Public Overrides Function Test(ByRef testResult As Result) As AssignedUnit.ReadyState
        ' testResult is replaced before the Try, so the caller holds a fresh Result even when an
        ' exception escapes; failing branches leave Score at Result's default.
        testResult = New Result()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            ' Looks the query up by name in the current database's QueryDefs; this depends on the
            ' database opened in Init still being current, as PreTest checked.
            Dim myQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef =
                    My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(
                        My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"))
            Dim mySqlString, mySqlCondition As String
            Dim myDate, userDate As DateTime
            Dim isDateOK As Boolean


            '_____________________________________________________________________________________________
            ' aucun critère n'est renseigné : "Erreur : aucune condition n'a été renseignée dans la requête"
            '_____________________________________________________________________________________________
            If Not queryTools.hasCondition(myQueryDef) Then
                ' A query with no condition at all gets response key A, the same key as a
                ' condition that lacks the date field.
                testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            '_____________________________________________________________________________________________
            ' condition sur la date absente: "Erreur : la condition sur la date doit apparaître dans la requête"
            '_____________________________________________________________________________________________
            mySqlCondition = queryTools.getSQLCondition(myQueryDef)

            ' Either search succeeding is enough, and any text that contains the table-qualified
            ' form also contains the bare field name, so a condition passes when its lowercased
            ' text mentions the date field anywhere.
            If Not mySqlCondition.ToLower().Contains(
                    My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() + "." +
                    My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower()) And
                Not mySqlCondition.ToLower().Contains(
                    My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower()) Then
                testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            '_____________________________________________________________________________________________
            ' Erreur : plusieurs critères sont renseignés dans la requête ou erreur de formule : "Erreur : seulement un critère (avec une condition sur la date) doit être renseigné dans la requête"
            '_____________________________________________________________________________________________
            If queryTools.hasOperatorInCondition(mySqlCondition) Or
               (queryTools.getCriteriasInCondition(mySqlCondition)).Count > 0 Then


                ' A condition that MyQuery reports as containing an operator, or that yields any
                ' criteria, gets response key F before any date parsing is tried.
                testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Lowercases the formatted condition, removes the lowercased table name plus dot, and
            ' removes every occurrence of where. With table T and field F, a formatted WHERE
            ' T.F>=value becomes f>=value. The later searches for the field name directly followed
            ' by =, < or > only match when no space separates the name from the operator.
            mySqlString =
                    queryTools.formatSQLString(mySqlCondition, False, False).ToLower().Replace(
                        My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() + ".", "").Replace(
                            "where", "")


            '_____________________________________________________________________________________________
            'Erreur : la date saisie n'est pas valide : "Erreur : cette date ne correspond pas à une date valide"
            '_____________________________________________________________________________________________
            isDateOK =
                DateTime.TryParse(
                    mySqlString.Replace("=", "").Replace("<", "").Replace(">", "").Replace(
                        My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower(), ""),
                    New MyCultureInfo(1033),
                    DateTimeStyles.None,
                    userDate)
            ' The value is isolated by deleting every =, < and > and every occurrence of the field
            ' name, then parsed with the culture MyCultureInfo builds from 1033 and
            ' DateTimeStyles.None; any other leftover text that the parser rejects makes TryParse
            ' fail and gives response key E.
            If Not isDateOK Then
                testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The target date is the first day of the month read from var_DateYear and
            ' var_DateMonth, with the day fixed at 1; CInt on non-numeric text, or a month outside
            ' 1 to 12, throws and is wrapped as a Test error.
            myDate = New DateTime(CInt(My.Component.Resources.AuResources.GetStringValue("var_DateYear")),
                                  CInt(My.Component.Resources.AuResources.GetStringValue("var_DateMonth")),
                                  1)

            '_____________________________________________________________________________________________
            ' Erreur : le jour de la date est égale au jour du traitement mais la condition sélectionnée n'est pas 'Le'
            '_____________________________________________________________________________________________

            If Date.Compare(myDate, userDate) = 0 And
               (Not mySqlString.IndexOf(
                    My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower() + "=") = -1) Then
                ' Response key B: the parsed date equals the target and the text has the field
                ' name directly followed by =, which is plain equality; f>= and f<= do not contain
                ' f= because the comparison character sits between them.
                testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            '_____________________________________________________________________________________________
            ' Erreur : le jour de la date est égale au jour du traitement mais la condition sélectionnée n'est pas 'Avant'
            '_____________________________________________________________________________________________
            If Date.Compare(myDate, userDate) = 0 And
               (Not mySqlString.IndexOf(
                    My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower() + "<") = -1) And
               mySqlString.IndexOf("=") = -1 Then
                ' Response key C: strictly less than the target date, meaning the field is
                ' directly followed by < and no = appears anywhere, so f<= is not caught here.
                testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '_____________________________________________________________________________________________
            ' Erreur : le jour de la date est égale au jour du traitement mais la condition sélectionnée n'est pas 'Après'
            '_____________________________________________________________________________________________
            If Date.Compare(myDate, userDate) = 0 And
               (Not mySqlString.IndexOf(
                    My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower() + ">") = -1) And
               mySqlString.IndexOf("=") = -1 Then
                ' Response key D: strictly greater than the target date itself, meaning the field
                ' is followed by > with no = anywhere. The day-before form accepted next is not
                ' caught here because its date differs from the target.
                testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '_____________________________________________________________________________________________
            ' Erreur : la date du traitement est supérieur à que la date saisie (a<x) : "Erreur : la date doit être supérieure ou égale à la date (xxx) de demande"
            '_____________________________________________________________________________________________
            If Not (Date.Compare(myDate, userDate) = 0 And
                    (Not mySqlString.IndexOf(
                        My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower() + ">=") = -1) Or
                    Date.Compare(myDate.AddDays(-1), userDate) = 0 And
                    (Not mySqlString.IndexOf(
                        My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower() + ">") = -1) And
                    mySqlString.IndexOf("=") = -1) Then
                ' VB evaluates And before Or, so exactly two answers pass: the target date with
                ' field>=, or the target minus one day with field> and no = anywhere. Since the
                ' target is always day 1, minus one day means the last day of the previous month,
                ' and AddDays crosses month and year boundaries correctly. Every other date and
                ' operator pairing gets response key E.
                testResult.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when no branch above returned; this is the only place Score is set to
            ' 100.
            testResult.Score = 100
            testResult.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch CurrentException As WindowsApplicationException


            ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            ' lance l'exception
            Throw

            ' Traitement spécifique des autres Exceptions
        Catch CurrentException As Exception
            ' Covers failures such as a missing QueryDef or a bad year or month resource, wrapping
            ' them with the Test error number.
            Dim oCurrentError As WindowsApplicationException =
                    New WindowsApplicationException(
                    "Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(),
                    CurrentException)
            oCurrentError.ErrorNumber = enuExceptionNumber.AU1x6603_Test_Error
            Trace.TraceError("Error : " + oCurrentError.ToString())
            ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            ' lance l'exception
            Throw oCurrentError
        End Try

        ' The Ok tag in the closing trace marks a pass, while failing branches log their response
        ' key instead.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Unlike the other phases, Test returns its own Ok state and never calls MyBase.Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete"

    ''' <summary>
    ''' Tears down in a fixed order: restore database settings from savedUserParameters, close the
    ''' working database, close other files, restore user registry parameters, close anything still
    ''' open in the working folder, then run the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim state As ReadyState = My.Component.TestComplete.CommonTasks()

            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still closes all files in the working folder
                ' before the state is returned; if that close fails, its own state is returned
                ' instead of the original one.
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeResult
                    End If
                End If
                ' Any other non-Ok state is returned without closing files or restoring the saved
                ' parameters.
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            '_____________________________________________________________________________________________
            ' Cloture du fichier de travail
            '_____________________________________________________________________________________________
            My.Component.TestComplete.RestoreParamDatabase(savedUserParameters)

            ' Any result of CloseWorkingFile is not checked; only an exception stops the sequence
            ' at this step.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' Closing other files comes after the working database is closed and before the
            ' registry restore; a failure here skips RestoreParamUser.
            state = My.Component.TestComplete.CloseOtherFiles()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            '_____________________________________________________________________________________________
            ' Restauration des clés de la base de registre utilisateur
            '_____________________________________________________________________________________________
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)

            ' Final sweep of the working folder after the restore; PreInit empties this same
            ' folder at the start of the next run.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            '_____________________________________________________________________________________________
            ' Lancement des traitements communs de fin d'onTestComplete
            '_____________________________________________________________________________________________
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch CurrentException As WindowsApplicationException

            ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            ' lance l'exception
            Throw

            ' Traitement spécifique des autres Exceptions
        Catch CurrentException As Exception
            ' Wraps any other exception with the TestComplete error number; earlier restore steps
            ' that already ran are not undone.
            Dim oCurrentError As WindowsApplicationException = New _
                WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), CurrentException)
            oCurrentError.ErrorNumber = enuExceptionNumber.AU1x6603_TestComplete_Error
            Trace.TraceError("Error : " + oCurrentError.ToString())
            ' Cloture de la fonction avec log erreur
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            ' lance l'exception
            Throw oCurrentError

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only when every closing step returned Ok or raised no exception.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
