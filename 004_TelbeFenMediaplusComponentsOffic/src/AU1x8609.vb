' Grades one exercise in Access: the learner must turn a given query into a select query on the
' clients table that counts the client-code field per department, for a single department value.
' The class steps through the lifecycle overrides PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, each calling shared My.Component helpers in a fixed order. Any non-Ok state from a
' helper stops the phase at once. userParams carries the saved registry and user settings from
' PreInit to TestComplete, and initFieldTable carries the table's field list from InitComplete to
' PreTest. Test writes the grade into a Result, while its ReadyState only reports that grading
' ran.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports System.IO
Imports Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' Assigned unit for one query exercise. Every phase follows the same pattern: trace entry and
''' exit, run helpers in order, return the first non-Ok state, and hand off to the base
''' implementation only if every step succeeded.
''' </summary>
Friend Class AU1x8609

    Inherits AssignedUnitModel

    ''' <summary>
    ''' Saved in PreInit by SaveRegistryValues and SaveParamUser, then read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser, so the machine's settings can be put back after
    ''' the exercise. The same instance must last for the whole lifecycle.
    ''' </summary>
    Private userParams As New UserParameters
    ''' <summary>
    ''' Used to empty the working folder in PreInit and to read the table's field names in
    ''' InitComplete.
    ''' </summary>
    Private commonTool As New Tools.Common
    Private dialogTool As New DialogBox
    ''' <summary>
    ''' liste des champs de la table
    ''' </summary>
    ''' <remarks></remarks>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' Reads fields, SQL text, WHERE conditions, GROUP BY entries and HAVING clauses out of the DAO
    ''' QueryDef that Test grades.
    ''' </summary>
    Private queryTool As New MyQuery

    ''' <summary>
    ''' Each phase has its own error number. It is set on the WindowsApplicationException that wraps
    ''' an unexpected failure, so the caller can tell which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8609_preinit_error = &H4739CE2
        AU1x8609_init_error = &H4739CE3
        AU1x8609_initcomplete_error = &H4739CE4
        AU1x8609_pretest_error = &H4739CE5
        AU1x8609_test_error = &H4739CE6
        AU1x8609_testcomplete_error = &H4739CE7
    End Enum

#Region "Perimetre Assigned Unit"

#Region "Propriete(s)"
#Region "Shared"

#End Region
#End Region

#Region "Methode(s)"

#Region "Shared Nested"

#End Region
#End Region
#End Region

#Region "Perimetre Assigned Unit Model"

#Region "Propriete(s)"
#Region "Shared"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region
#End Region

#End Region

#Region "Perimetre ServiceObjects"
#Region "Propriete(s)"
#Region "Shared"

    ''' <summary>
    ''' Shadows the base Paths and reads and writes pioPaths, so every phase sees the same working
    ''' folder, source path and named file entries. Init reads the copy source and destination from
    ''' it, and PreTest and TestComplete look up the working file through it.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#End Region
#Region "Methode(s)"
#Region "Shared Nested"

#End Region
#End Region
#End Region


#Region "Perimetre IObject"

#Region "Propriete(s)"

#End Region

#Region "Methode(s)"

    ''' <summary>
    ''' Prepares the machine before any file is copied. The order matters: the working folder is
    ''' emptied here so that Init's copy is the only file in it, and settings are saved here before
    ''' common tasks can change them, so that TestComplete can restore them.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace with the same name, including early returns and
        ' both catch blocks, so entry and exit traces stay paired.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        ' A WindowsApplicationException from a helper is rethrown unchanged. Any other exception
        ' is wrapped with this phase's error number.
        Try
            Dim previousState As AssignedUnit.ReadyState

            '*************************************************
            'initialisation des commandes externes
            '*************************************************
            previousState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state from initAU is returned as the phase result, and none of the later
            ' steps run.
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return previousState
            End If

            '*************************************************
            'on vérifie que l'application target est utilisable
            '*************************************************
            previousState = My.Component.PreInit.IsValidApplication()
            ' If the target application cannot be used, the phase stops here, before the working
            ' folder is emptied or any registry value is saved.
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return previousState
            End If

            '*************************************************
            '' On vide tout le répertoire de travail
            '*************************************************
            commonTool.emptyTheFolder(Paths.WorkingFolder)

            '*************************************************
            'on sauvegarde des clé de base registry
            '*************************************************
            My.Component.PreInit.SaveRegistryValues(userParams)

            '*************************************************
            ' Commun à tous les AUs
            '*************************************************
            My.Component.PreInit.CommonTasks()

            '*************************************************
            ' on sauvegarde les paramètres utilisateurs
            '*************************************************
            My.Component.PreInit.SaveParamUser(userParams)

            '*************************************************
            ' Commun à tous les AUs
            '*************************************************
            My.Component.PreInit.FinalTasks(userParams)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            objNewException.ErrorNumber = enuExceptionNumber.AU1x8609_preinit_error
            Trace.TraceError("Error : " & objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw objNewException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every step succeeded. The final ready state is whatever the base
        ' PreInit returns.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise database from the source path into the working folder and opens the copy
    ''' in Access. The learner therefore works on a duplicate, and the source file is never opened.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        ' Declared outside the Try so that the Finally block can release it on both success and
        ' failure.
        Dim currentFileInfos As FileInfos

        Try
            Dim previousState As AssignedUnit.ReadyState

            '*************************************************
            ' on initialise les commandes externes liées au aus
            '*************************************************
            previousState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' A failure of the common Init tasks ends the phase before any file is copied or
            ' opened.
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return previousState
            End If

            '*************************************************
            ' uniquement dans le cas où l'ouverture du fichier 
            ' mdb se fait avec la commande open file
            ' On dupplique le fichier dans le repertoire des fichiers
            ' en travail
            '*************************************************

            Dim copyInfos As FolderInfos

            ' One copy job: the source folder comes from SourceFilePath and the destination is the
            ' working folder that PreInit emptied.
            copyInfos = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder}
            ' The source and destination file names are read from the unit's resources under
            ' File_SourceName_1 and File_DestinationName_1, so the destination file may have a
            ' different name from the source.
            currentFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            copyInfos.FileInfosList.Add(currentFileInfos)
            ' Performs the copy described by copyInfos, with the flag passed as False.
            FileSystem.FileCopy(copyInfos, False)

            '*************************************************
            ' on ouvre le fichier ACCESS
            ' -> commande OpenCurrentDatabase
            '*************************************************
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            '*************************************************
            ' Commun à tous les AUs
            '*************************************************
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            objNewException.ErrorNumber = enuExceptionNumber.AU1x8609_init_error
            Trace.TraceError("Error : " & objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw objNewException

        Finally

            ' Clears the local reference whether or not the copy and open succeeded.
            currentFileInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        ' The final ready state comes from the base Init once the database is open.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Sets up the starting point of the exercise. It selects the query, takes a snapshot of the
    ''' clients table's field names, and opens the query in Design view, where the learner edits it.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            Dim previousState As AssignedUnit.ReadyState


            '*************************************************
            ' Commun à tous les AUs
            '*************************************************
            previousState = My.Component.InitComplete.CommonTasks()
            ' A failure of the common tasks stops the phase before any object is selected or
            ' opened.
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return previousState
            End If

            '*************************************************
            ' on sélectionne la table "compteurDept"
            ' Commande DBEngine.SelectObject
            '*************************************************
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), True)

            '*************************************************
            ' on initialise la liste des champs initiaux
            '*************************************************
            initFieldTable = commonTool.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            '*************************************************
            ' ouverture du querydef compteurDept
            ' Commande OpenQuery
            '*************************************************
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            '*************************************************
            ' Commun à tous les AUs
            '*************************************************
            previousState = My.Component.InitComplete.FinalTasks()
            ' The state from the common final tasks is returned when it is not Ok. Otherwise the
            ' phase goes on to the base InitComplete.
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return previousState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            objNewException.ErrorNumber = enuExceptionNumber.AU1x8609_initcomplete_error
            Trace.TraceError("Error : " & objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw objNewException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        ' Reached only when both common steps returned Ok.
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a chain of guards before grading. Each returns the first non-Ok state, so Test only
    ''' runs when the working database is open, both objects exist, and the query is open, active,
    ''' not in edit mode, and still a select query on the clients table with all its original
    ''' fields.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            Dim previousState As AssignedUnit.ReadyState


            '*************************************************
            ' Commun à tous les AUs
            '*************************************************
            previousState = My.Component.PreTest.CommonTasks()
            ' When the common pre-test tasks fail, their state is returned unchanged.
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If


            '*************************************************
            ' on renvoit le focus à l'application
            ' Commande Activate
            '*************************************************
            My.Component.ApplicationManager.Activate()

            '*************************************************
            'on vérifie que le fichier mdb est ouvert standard
            '*************************************************
            previousState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

            '*************************************************
            ' on vérifie que la table "tableClients" existe
            ' enumDbEngineObjectType.Table
            '*************************************************
            previousState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

            '*************************************************
            ' on vérifie que le querrydef "compteurdept" existe
            '*************************************************
            previousState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

            '*************************************************
            ' on vérifie que le querrydef "compteurdept" est ouvert
            '*************************************************
            previousState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

            '*************************************************
            ' on verifie que l'objet est bien activé
            '*************************************************
            previousState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

            '*************************************************
            ' on verifie que l'objet n'est pas en mode modification
            ' uniquement pour les querydef
            '*************************************************
            previousState = My.Component.PreTest.IsInEditMode(False)
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

            '*************************************************
            ' on vérifie que l'on a les droits nécessaires sur l'objet "tableClients"
            '*************************************************
            previousState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

            '*************************************************
            ' on vérifie que l'on a les droits nécessaires sur le querydef "compteurDept"
            '*************************************************
            previousState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

            '*************************************************
            ' on vérifie si le type de querydef "compteurDept" est OK
            '*************************************************
            previousState = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect)
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

            '*************************************************
            ' on vérifie si la source du querydef est OK
            '*************************************************
            previousState = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

            '*************************************************
            ' on vérifie que les champs initiaux sont TOUJOURS
            ' présents dans la table
            '*************************************************
            previousState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

            '*************************************************
            ' Commun à tous les AUs
            '*************************************************
            previousState = My.Component.PreTest.FinalTasks()
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return previousState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            objNewException.ErrorNumber = enuExceptionNumber.AU1x8609_pretest_error
            Trace.TraceError("Error : " & objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw objNewException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' Grading happens only after all the guards above return Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the learner's query. Checks run in a fixed order and the first failing check sets
    ''' result.Message to a resource response key and returns. Only a complete pass sets Score to
    ''' 100. Every return, pass or fail, is an Ok ReadyState, so callers must read the grade from
    ''' result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' result is ByRef and replaced at the start, so no message or score from an earlier call
        ' survives, even when an exception is thrown later.
        result = New AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try

            '*************************************************
            ' on vérifie que seul le champ "codeCli" est présent dans
            ' le querrydef "compteurDept":
            '*************************************************
            Dim query As Microsoft.Office.Interop.Access.Dao.QueryDef
            Dim listOfFields As List(Of String)

            ' Reads the saved definition from CurrentDb.QueryDefs. The grade is therefore based on
            ' the query as stored in the database.
            query = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryCompteDept_Name"))

            listOfFields = queryTool.getFields(query)

            ' More than two output fields gives response A. For example, a query that outputs the
            ' department, the count and one extra column has three fields and fails here. Queries
            ' with one or two fields go on to the next checks.
            If listOfFields.Count > 2 Then

                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A query with no output field gets response SRF.
            If listOfFields.Count = 0 Then

                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim sqlCode As String
            ' The first formatting of the SQL, with flags True and False, is used only for the
            ' alias check that follows.
            sqlCode = queryTool.formatSQLString(query.SQL, True, False)

            '*************************************************
            ' on verifie que la requete contient un alias
            ' du champs "codeCli" de la table "clients"
            '*************************************************
            If Not sqlCode.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & ") as ") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '*************************************************
            ' on vérifie que la fonction "Count" a bien été utilisée
            ' sur le champs "codeCli" de la table "clients"
            '*************************************************
            sqlCode = queryTool.formatSQLString(query.SQL, False, False)

            ' Either form passes: "count" directly followed by the field name and " as ", or
            ' "count" followed by table.field and " as ". Anything else gives response C. The
            ' match depends on the text produced by the second formatting.
            If Not sqlCode.ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") And Not sqlCode.ToLower.Contains("count" & My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '*************************************************
            ' on verifie qu'aucun critère d'extraction n'a été enregistré
            '*************************************************
            Dim criteria As String
            ' Reads the query's condition text. The checks below treat it as the extraction
            ' criteria.
            criteria = queryTool.getSQLCondition(query)

            ' Response D is given when the criteria contain an equality test on the department
            ' field, or when the raw SQL contains the department field followed by ") as ". Or
            ' evaluates both sides, so both lookups always run.
            If criteria.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=") Or query.SQL.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & ") as ") Then

                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '*************************************************
            ' on verifie qu'un critère de regroupement a été enregistré
            '*************************************************
            If queryTool.hasGroup(query) = False Then

                ' The criteria must contain field="value" (checked on the formatted text) or
                ' table.field="value" (checked on the lowercased raw text). The value comes from
                ' var_departementCriteria and is wrapped in double quotes. If neither is found,
                ' the response is F.
                If Not queryTool.formatSQLString(criteria, False, False).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_departementCriteria") & """") And Not criteria.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_departementCriteria") & """") Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' sqlCode here is the second formatting of the whole statement, so an OR anywhere
                ' in it gives response F, not only an OR in the criteria.
                If sqlCode.ToLower.Contains(" or ") Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' A HAVING anywhere in the statement, or an AND in the criteria, gives response G.
                If sqlCode.ToLower.Contains(" having ") Or criteria.ToLower.Contains(" and ") Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' A full pass in the branch without grouping. The method returns here and never
                ' reaches the grouping checks.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '*************************************************
            ' on recherche le champ de regroupement des enregistrements
            '*************************************************
            Dim listOfGroups As List(Of String)
            Dim havings As String

            ' With a GROUP BY, the department field must be among the group entries, either bare
            ' or qualified as table.field. List.Contains uses exact string equality with the
            ' lowercased names.
            listOfGroups = queryTool.getGroups(query)
            If Not listOfGroups.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) And Not listOfGroups.Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '*************************************************
            ' on verifie si un critere "having" a ete rentre
            ' (pas obligatoire a la reponse, mais il ne peut
            ' pas y avoir un critere d'extraction a la place
            ' du having)
            '*************************************************
            If queryTool.hasHaving(query) = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '*************************************************
            ' on verifie que le critere having est suffisant
            '*************************************************
            havings = queryTool.getHavings(query, False)

            ' Response G is given when the HAVING clause combines conditions with OR or AND. Only
            ' a single condition passes.
            If havings.Contains(" or ") Or havings.Contains(" and ") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The single HAVING condition must be department="value" or table.department="value",
            ' using the same value resource as the criteria check. Otherwise the response is F.
            If Not havings.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_departementCriteria") & """") And Not havings.Contains(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_departementCriteria") & """") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' si tout est OK, on valide
            result.Score = 100
            ' A full pass in the grouped branch. Control leaves the Try and reaches the final
            ' trace and the Ok return below.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            ' Any failure while reading or parsing the query is reported with the test error
            ' number, instead of as a grade.
            objNewException.ErrorNumber = enuExceptionNumber.AU1x8609_test_error
            Trace.TraceError("Error : " & objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw objNewException

        End Try

        ' Reached only by the grouped path that passed every check. Every other outcome returns
        ' earlier.
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the setup after grading. It restores the database parameters, closes the working file
    ''' and any other files, restores the user parameters, closes Office files left open in the
    ''' working folder, and releases objects. If the common tasks fail, it still tries to close
    ''' files when their state is None.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            Dim previousState As AssignedUnit.ReadyState
            Dim currentState As AssignedUnit.ReadyState

            '*************************************************
            ' Commun à tous les AUs
            '*************************************************
            previousState = My.Component.TestComplete.CommonTasks()
            ' A non-Ok state from the common tasks ends the phase, but the state None gets a
            ' cleanup attempt first.
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If previousState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    '*************************************************
                    'on ferme tous les fichiers MS OFFICE ouverts
                    'dans les répertoires JALRALOR
                    '*************************************************
                    currentState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return currentState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                ' After the None cleanup, or for any other non-Ok state, the original common-task
                ' state is returned.
                Return previousState
            End If

            '*************************************************
            ' on remet c'est paramètres database à leurs valeurs
            ' initiales
            '*************************************************
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            '*************************************************
            ' on ferme le fichier mdb
            '*************************************************
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            '*************************************************
            ' on ferme tous les autres fichiers
            '*************************************************
            previousState = My.Component.TestComplete.CloseOtherFiles()
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return previousState
            End If

            '*************************************************
            ' on remet les paramètres utilisateur originaux
            ' s'il y en a
            '*************************************************
            My.Component.TestComplete.RestoreParamUser(userParams)

            '*************************************************
            ' on va ferme d'eventuel fichier MS OFFICE ouvert
            ' qui ne remontent pas via les objets 
            '*************************************************
            previousState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If previousState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return previousState
            End If

            '*************************************************
            ' on libère tous les objets
            '*************************************************
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            objNewException.ErrorNumber = enuExceptionNumber.AU1x8609_testcomplete_error
            Trace.TraceError("Error : " & objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw objNewException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' The final ready state comes from the base TestComplete once cleanup is done.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
