' Checks an Access select query that the user edits: its WHERE clause must keep exactly one town
' value and a date window from the first to the fifteenth of a month, all read from resources,
' combined only with AND. The plugin host calls the overridden phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete in turn. Each phase runs its My.Component helper group's common
' tasks first and final tasks last, and stops at the first ReadyState that is not Ok. Two fields
' carry state across phases: userParameters from PreInit to TestComplete, and initFieldTable from
' InitComplete to PreTest.
Imports System.IO

Imports office = Microsoft.Office.Core
Imports Access = Microsoft.Office.Interop.Access.Dao
Imports VB = Microsoft.VisualBasic

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Every override except Test ends by returning the matching AssignedUnitModel implementation after
''' its own work succeeds; Test builds its own Ok ReadyState and reports the grade through the
''' result argument instead.
''' </summary>
Friend Class AU1x6606
    Inherits AssignedUnitModel

#Region " Jalralor.Helper.Declarations :: Région reservée à la déclaration des COMMENTAIRES..et des CONSTANTES "

    ''' <summary>
    ''' Liste des exceptions utilisée par cette classe
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's generic catch stamps its wrapped exception with one of these six
        ''' consecutive numbers, so ErrorNumber alone tells which phase failed. Exceptions that are
        ''' already WindowsApplicationException keep whatever number they carried.
        ''' </summary>
        AU1x6606_PreInit_Error = 44507267
        AU1x6606_Init_Error = 44507268
        AU1x6606_InitComplete_Error = 44507269
        AU1x6606_PreTest_Error = 44507270
        AU1x6606_Test_Error = 44507271
        AU1x6606_TestComplete_Error = 44507272
    End Enum
#End Region

#Region " Jalralor.Helper.Variables "

    ''' <summary>
    ''' Receives the values saved in PreInit by SaveRegistryValues, SaveParamUser and FinalTasks,
    ''' and is read back in TestComplete by RestoreParamDatabase and RestoreParamUser. The same
    ''' instance must survive between those phases, or the restore works from an empty object.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder in PreInit and to list the table's field
    ''' names in InitComplete.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Overwritten in InitComplete with the table's field names as they stood right after the
    ''' database opened. PreTest hands this snapshot to FieldTableOK, so PreTest gives meaningful
    ''' results only after InitComplete has run on the same instance.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Used only by Test to pull the WHERE condition out of the stored QueryDef, normalise it and
    ''' split it into connector and criterion pairs.
    ''' </summary>
    Dim myQuery As New Tools.MyQuery

#End Region

#Region "Jalralor.Helper.Properties"

    ''' <summary>
    ''' Identifiant unique du composant (guid)
    ''' </summary>
    ''' <value>[string] read only</value>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Proprietary Paths
    ''' </summary>
    ''' <value>[Paths]</value>
    ''' <returns>Paths</returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Casts the base class's pioPaths to the component-specific Paths type, which exposes
            ' WorkingFolder, SourceFilePath and the string indexer used with resource keys such as
            ' "File_DestinationName_1".
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' Writes straight into the base field, so this view and the base class always see the
            ' same Paths object.
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Jalralor.Helper.Methods"

    ''' <summary>
    ''' Pré - initialisation:
    '''     - Contrôles systèmes et applicatifs
    '''     - Initialisation des variables d'instance
    ''' </summary>
    ''' <returns>Un code retour</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState

        ' Every exit path below, including both catch blocks, calls FinTrace with the same phase
        ' name, so each DebutTrace has a matching end entry in the trace.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            'Initialiser la classe
            Dim rs As ReadyState = My.Component.PreInit.initAU(Resources)
            ' Stops before any files or registry values are touched if resource initialisation did
            ' not return Ok, and hands that ReadyState back to the host unchanged.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rs
            End If

            ' Vérifier que l'application est paramétrée correctement
            rs = My.Component.PreInit.IsValidApplication()
            ' Application validation runs before the working folder is emptied, so a badly
            ' configured machine leaves its files and settings as they were.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rs
            End If

            'Empty Working folder
            common.emptyTheFolder(Paths.WorkingFolder)

            'Save registry access 97 module parameters
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Ferme l'application et vide tous les dossiers
            My.Component.PreInit.CommonTasks()

            'Save user parameters
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Tâches finales : à mettre dans tous les preinit, toujours appelé en dernier dans try
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Errors already wrapped by a helper are rethrown as they are, keeping their own error
            ' number and stack trace instead of being wrapped a second time.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception

            ' Déclaration de l'exception
            Dim wex As Common.Exceptions.WindowsApplicationException

            ' Construction de l'exception
            wex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            ' Any other exception is wrapped with the PreInit number and written to the trace
            ' listeners before it propagates, so the host always receives a
            ' WindowsApplicationException.
            wex.ErrorNumber = enuExceptionNumber.AU1x6606_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " + wex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Renvoi de l'exception
            Throw wex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded; the base implementation supplies the final
        ' ReadyState.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation du composant (ici instanciation et copies de fichiers)
    ''' </summary>
    ''' <returns>ReadyState contenant le code retour et le message</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState

        ' Init copies the prepared database into the working folder and opens the copy in Access,
        ' so the user never edits the source file.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Déclaration des objets de recopies de fichiers
        Dim fis As Client.Plugin.Base.Component.FileInfos
        ' fis and fos are declared outside the Try so the Finally block can still reach them when
        ' the copy or the open throws.
        Dim fos As Client.Plugin.Base.Component.FolderInfos

        Try
            'Clôture de l'application et vidage des dossiers
            Dim rs As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' CommonTasks receives the unit's resource set; a non-Ok result returns before
            ' anything is copied.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return rs
            End If

            ' recopie du fichier de travail
            fos = New Client.Plugin.Base.Component.FolderInfos()
            ' The copy goes from SourceFilePath to WorkingFolder, the folder PreInit emptied and
            ' TestComplete later clears of open files.
            fos.SourceFolder = Paths.SourceFilePath
            fos.DestinationFolder = Paths.WorkingFolder
            ' The file name is renamed on the way: the source name and the destination name come
            ' from two separate resource keys, and only the destination key is used afterwards to
            ' find the copy.
            fis = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fos.FileInfosList.Add(fis)
            ' All the FileInfos in the folder list are copied together; here the list holds the
            ' single database file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(fos, False)

            'open file in Access
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' Tâches finales : à mettre dans tous les init, toujours appelé en dernier dans try
            My.Component.Init.FinalTasks()

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception

            ' Déclaration de l'exception
            Dim wex As Common.Exceptions.WindowsApplicationException

            ' Construction de l'exception
            wex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x6606_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " + wex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            ' Renvoi de l'exception
            Throw wex

        Finally

            ' Libération des objets de recopies de fichiers
            fis = Nothing
            ' Runs on success and on failure alike, dropping the references to the copy
            ' descriptors.
            fos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' The copied database is left open as Access's current database for InitComplete to work
        ' on.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Initialisation complémentaire du composant (ici ouverture de requête ou table)
    ''' </summary>
    ''' <returns>ReadyState contenant le code retour et le message</returms>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

        ' InitComplete prepares the user's starting point: the query is selected, the table's
        ' fields are recorded, and the query is opened in design view.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Réalisation des tâches communes à tous les InitComplete, à appeler systématiquement en premier
            Dim rs As ReadyState = My.Component.InitComplete.CommonTasks()
            ' The helper's common tasks must run first; a non-Ok result aborts before the database
            ' is touched.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rs
            End If

            ' Select a database object : here a query
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), True)

            'get fields to modify
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            ' The query name is the same resource used for SelectObject above, so the object
            ' selected in the navigation pane is the one opened in design view with editing
            ' allowed.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)
            ' Tâches finales : à mettre dans tous les InitComplete, toujours appelé en dernier dans try
            rs = My.Component.InitComplete.FinalTasks()
            ' Unlike Init and PreInit, a non-Ok result from FinalTasks here is returned to the
            ' host instead of being ignored.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rs
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            ' Déclaration de l'exception
            Dim wex As Common.Exceptions.WindowsApplicationException

            ' Construction de l'exception
            wex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x6606_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + wex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            ' Renvoi de l'exception
            Throw wex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pré - test du composant: vérifier que le travail nécessaire pour pouvoir valider le test a été réalisé.
    ''' </summary>
    ''' <returns>ReadyState contenant le code retour et le message</returms>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState

        ' PreTest checks that the environment is still usable for grading. Each check returns its
        ' first non-Ok ReadyState, so the order decides which problem the user is told about.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' Réalisation des tâches communes à tous les PreTest, à appeler systématiquement en premier
            Dim rs As ReadyState = My.Component.PreTest.CommonTasks()
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'check Access active window
            My.Component.ApplicationManager.Activate()

            'check database is opened
            rs = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Confirms that the copied file, found through the same resource key Init used, is
            ' still the open database before any object inside it is checked.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'check object exist
            rs = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            ' The table and the query are checked for existence before their state, mode or
            ' structure, so the later checks never look up a missing object.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'check object exist
            rs = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'check object is opened
            rs = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            ' The query must still be open, then it is activated again so the mode checks that
            ' follow apply to its window.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            're-activate cursor window
            rs = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' Check mode edition
            rs = My.Component.PreTest.IsInEditMode(False)
            ' IsInEditMode is given False; any non-Ok answer stops the pre-test here.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' Check mode normal
            rs = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' Check mode normal
            rs = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'check query def type
            rs = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Dao.QueryDefTypeEnum.dbQSelect)
            ' The query must still be a select query, and its source must still be the configured
            ' table; Test reads its SQL on that assumption.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'Check if the query source table is the good one
            rs = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'Check if the query has needed fields
            rs = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name"))
            ' Both the date field and the town field must be present in the query, since Test's
            ' date and town criteria depend on them.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'Check if the query has needed fields
            rs = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name"))
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'Check fields' format and type
            rs = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            ' Compares the table's current fields with the snapshot taken in InitComplete,
            ' catching changes the user made to the table's structure.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' Tâches finales : à mettre dans tous les PreTest, toujours appelé en dernier dans try
            rs = My.Component.PreTest.FinalTasks()
            ' A non-Ok result from the final tasks is returned just like the checks above.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception

            ' Déclaration de l'exception
            Dim wex As Common.Exceptions.WindowsApplicationException

            ' Construction de l'exception
            wex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x6606_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " + wex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            ' Renvoi de l'exception
            Throw wex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test du composant: vérifier que le travail a été réalisé correctement pour pouvoir valider le test du composant.
    ''' </summary>
    ''' <param name="result">Result Object (should contain score ant message)</param>
    ''' <returns>child classes return job status (ReadyState) to the parent classes</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        ' result is replaced with a fresh Result before anything else, so on every graded outcome
        ' the caller sees only the message set below. Score is set only on full success.
        result = New Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' The condition is read from the stored QueryDef through DAO, so only criteria that
            ' have been saved in the query are graded.
            Dim curDB As Dao.Database = My.Component.ApplicationManager.Application.CurrentDb
            Dim QueryDef As Dao.QueryDef = curDB.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"))
            ' The WHERE condition is normalised by formatSQLString before any comparison. The
            ' exact text it produces, for spacing, quoting and date literals, must match the
            ' strings built below, because Test 5 compares whole strings.
            Dim baseString As String = myQuery.formatSQLString(myQuery.getSQLCondition(QueryDef), False, False)
            ' The reference month comes from var_DateYear and var_DateMonth. A non-numeric value
            ' fails CType, and a month outside 1 to 12 makes the Date constructor throw; either is
            ' wrapped as the Test error.
            Dim aDate As New Date(CType(My.Component.Resources.AuResources.GetStringValue("var_DateYear"), Integer), CType(My.Component.Resources.AuResources.GetStringValue("var_DateMonth"), Integer), 1)
            ' Date literals are written month/day/year between # signs with no zero padding. For
            ' month 5 of year Y this gives "#5/1/Y#" for the first of the month.
            Dim one As String = "#" & aDate.Month & "/" & aDate.Day & "/" & aDate.Year & "#"
            ' Day before the first, used for the strict lower bound: month 5 gives "#4/30/Y#", and
            ' month 1 gives "#12/31/" with the previous year.
            aDate = aDate.AddDays(-1)
            Dim one_min As String = "#" & aDate.Month & "/" & aDate.Day & "/" & aDate.Year & "#"
            aDate = New Date(CType(My.Component.Resources.AuResources.GetStringValue("var_DateYear"), Integer), CType(My.Component.Resources.AuResources.GetStringValue("var_DateMonth"), Integer), 15)
            ' The window's inclusive upper bound, the fifteenth. Month 5 gives "#5/15/Y#".
            Dim ambiguousDateMin As String = "#" & aDate.Month & "/" & aDate.Day & "/" & aDate.Year & "#"
            ' The day after, used for the strict upper bound. Month 5 gives "#5/16/Y#".
            aDate = aDate.AddDays(1)
            Dim ambiguousDateMax As String = "#" & aDate.Month & "/" & aDate.Day & "/" & aDate.Year & "#"


            'Test 1 : check if town condition is good
            If baseString.ToLower.IndexOf(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """") = -1 Then
                ' Test 1 looks for the exact lowercase substring town field, equals sign and
                ' quoted criterion, with no spaces around "=". Its absence returns message A;
                ' every graded outcome still returns an Ok ReadyState.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'get all the condition lines
            Dim list As List(Of String()) = myQuery.getCriteriasInCondition(baseString)

            'Test 2 check if field are ok
            For Each parts As String() In list
                ' Test 2 works on each criterion's text, parts(1). Any criterion that mentions one
                ' of these seven other fields gets message B. The match is a substring test, so a
                ' criterion whose text merely contains one of the names also triggers it.
                If parts(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower) Or _
                parts(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTitre_Name").ToLower) Or _
                parts(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower) Or _
                parts(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower) Or _
                parts(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower) Or _
                parts(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower) Or _
                parts(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldObservations_Name").ToLower) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")

                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            'Test 3 town condition
            Dim townConditions As Long = 0
            ' Test 3 counts the criteria that mention the town field. Test 1 already guaranteed at
            ' least one, so a count above one means the town is filtered more than once and gets
            ' message A.
            For Each parts As String() In list
                If parts(1).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower) Then
                    townConditions += 1
                End If
            Next
            If townConditions > 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Test 4 logic condition
            For Each parts As String() In list
                ' Test 4 treats parts(0) as the connector before each criterion; any "or" gets
                ' message C.
                If parts(0).ToLower = "or" Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")

                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next
            ' Exactly three criteria are required: the town and two date bounds. A Between
            ' criterion is also expected to split into three parts, since Test 5 accepts Between
            ' forms. Checking the count first keeps the list(1) and list(2) lookups below in
            ' range.
            If Not (list.Count = 3) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' The second and third connectors must both be "and"; the first entry's connector is
            ' not examined.
            If Not (list(1)(0).ToLower = "and" And list(2)(0).ToLower = "and") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Test 5 : date and territory criterias are right
            baseString = baseString.ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower & ".", "").Replace("where ", "")

            ' Test 5 first strips every "table." prefix and every "where " from the lowercased
            ' text, then requires the whole remaining string to equal one accepted form exactly.
            ' For the >= and <= pair, town field T, criterion c, date field D and month 5, one
            ' accepted form is t="c" and d>=#5/1/Y# and d<=#5/15/Y#. Each block accepts four
            ' orders: the town first or last, and the two date bounds in either order.
            Dim case_ge_le_a As Boolean = (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & one & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & ambiguousDateMin)
            Dim case_ge_le_b As Boolean = case_ge_le_a Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & ambiguousDateMin & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & one)
            Dim case_ge_le_c As Boolean = case_ge_le_b Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & one & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & ambiguousDateMin & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")
            Dim case_ge_le As Boolean = case_ge_le_c Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & ambiguousDateMin & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & one & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")

            ' Same four orders, with the upper bound written as strictly before the sixteenth:
            ' d<#5/16/Y# in the example month.
            Dim case_ge_lt_a As Boolean = (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & one & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & ambiguousDateMax)
            Dim case_ge_lt_b As Boolean = case_ge_lt_a Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & ambiguousDateMax & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & one)
            Dim case_ge_lt_c As Boolean = case_ge_lt_b Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & one & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & ambiguousDateMax & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")
            Dim case_ge_lt As Boolean = case_ge_lt_c Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & ambiguousDateMax & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">=" & one & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")

            ' Lower bound written as strictly after the last day of the previous month,
            ' d>#4/30/Y#, with the inclusive fifteenth as the upper bound.
            Dim case_gt_le_a As Boolean = (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & one_min & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & ambiguousDateMin)
            Dim case_gt_le_b As Boolean = case_gt_le_a Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & ambiguousDateMin & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & one_min)
            Dim case_gt_le_c As Boolean = case_gt_le_b Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & one_min & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & ambiguousDateMin & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")
            Dim case_gt_le As Boolean = case_gt_le_c Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<=" & ambiguousDateMin & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & one_min & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")

            ' Both bounds strict: after the previous month's last day and before the sixteenth.
            ' For values without a time part, all four operator pairs select the first through the
            ' fifteenth.
            Dim case_gt_lt_a As Boolean = (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & one_min & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & ambiguousDateMax)
            Dim case_gt_lt_b As Boolean = case_gt_lt_a Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & ambiguousDateMax & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & one_min)
            Dim case_gt_lt_c As Boolean = case_gt_lt_b Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & one_min & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & ambiguousDateMax & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")
            Dim case_gt_lt As Boolean = case_gt_lt_c Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & "<" & ambiguousDateMax & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & ">" & one_min & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")

            ' Between forms accept the two bounds in either order, with the town criterion before
            ' or after the date criterion; the literal " between " must carry single spaces.
            Dim case_between_a As Boolean = (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & " between " & one & " and " & ambiguousDateMin)
            Dim case_between_b As Boolean = case_between_a Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """ and " & My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & " between " & ambiguousDateMin & " and " & one)
            Dim case_between_c As Boolean = case_between_b Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & " between " & one & " and " & ambiguousDateMin & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")
            Dim case_between As Boolean = case_between_c Or (baseString.ToLower = My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower & " between " & ambiguousDateMin & " and " & one & " and " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "=""" & My.Component.Resources.AuResources.GetStringValue("var_townCriteria").ToLower & """")

            ' Failing all twenty accepted strings gets message C. Any extra space, parenthesis or
            ' differently formatted date literal lands here.
            If Not (case_ge_le Or case_ge_lt Or case_gt_le Or case_gt_lt Or case_between) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when all five tests pass.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception

            ' Déclaration de l'exception
            Dim wex As Common.Exceptions.WindowsApplicationException
            ' Construction de l'exception
            wex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            ' Exceptions from DAO, resource conversion or date construction are wrapped with the
            ' Test number.
            wex.ErrorNumber = enuExceptionNumber.AU1x6606_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " + wex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            ' Renvoi de l'exception
            Throw wex
        End Try

        ' The trace records "Ok" here, while early returns record the response key they chose.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete du composant:
    '''     - Tâches postérieures au test
    '''     - Restaurer l'environnement
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState

        ' TestComplete restores the environment whether or not grading succeeded.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' Avertir que l'on vient de terminer le testcomplete
            Dim rs = My.Component.TestComplete.CommonTasks()
            ' When the common tasks fail, no parameter is restored.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a None result still closes the files in the working folder first. If that
                ' close fails, its ReadyState is returned instead of the one from the common
                ' tasks.
                If rs.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim rsClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If rsClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return rsClose
                    End If
                End If

                ' Any other non-Ok result is returned without closing files.
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If

            'restore registry access 97 user parameters
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'close the working file in jalralor fold
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Me.Paths)

            'close other files
            rs = My.Component.TestComplete.CloseOtherFiles()
            ' The database parameters are restored and the working copy closed before other open
            ' files are closed, and the user parameters are restored only after that succeeds.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If

            'restore registry access 97 user parameters
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'close other files in jalralor folder
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' The working folder is cleared of open files last, after the registry values saved in
            ' PreInit have been written back.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If

            ' Libération des objets COM
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Same rethrow-or-wrap pattern as the other phases, using the TestComplete number.
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            ' Déclaration de l'exception
            Dim wex As Common.Exceptions.WindowsApplicationException

            ' Construction de l'exception
            wex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x6606_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + wex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            ' Renvoi de l'exception
            Throw wex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only after every close and restore step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
