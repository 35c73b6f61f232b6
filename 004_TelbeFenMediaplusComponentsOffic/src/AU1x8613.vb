' Grades an Access exercise through the lifecycle overrides of AssignedUnitModel. PreInit saves
' the user's settings and empties the working folder, Init copies the exercise database there and
' opens it in Access, and InitComplete records the field names of the two tables. PreTest checks
' that the database is still open and intact, Test inspects its saved queries, and TestComplete
' restores the settings and closes files. The overrides share state through fields, so they rely
' on running in that order: userParameters is filled in PreInit and restored in TestComplete, and
' the field lists filled in InitComplete are handed to PreTest. Exceptions that are already
' WindowsApplicationException are rethrown as they are, while any other exception is wrapped with
' the phase's number from enuExceptionNumber and traced.
Option Strict Off
Option Explicit On

Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access
Friend Class AU1x8613
    Inherits AssignedUnitModel
    'Variables globales 
    'Saisir votre requetes et objets ici 
    Dim userParameters As New UserParameters
    Dim common As New Tools.Common
    Dim dialogbox As New DialogBox

    ''' <summary>
    ''' Holds the field names of the tables named by var_tableClients_Name and
    ''' var_tableCommandes_Name, captured in InitComplete and passed to FieldTableOK in PreTest;
    ''' until InitComplete runs they are the empty lists created here.
    ''' </summary>
    Dim initFieldClientsTable As New MyListOfString
    Dim initFieldCommandesTable As New MyListOfString
    ''' <summary>
    ''' Used only by Test, to normalise SQL text, list a query's tables and extract its condition.
    ''' </summary>
    Dim myQuery As New MyQuery
    ''' <summary>
    ''' One error number for each lifecycle phase, as six consecutive values, stored in ErrorNumber
    ''' of the WindowsApplicationException that wraps an unexpected error in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        'pre_init
        AU1x8613_preinit_error = &H4739CFA
        'init
        AU1x8613_init_error = &H4739CFB
        'init_complete
        AU1x8613_initcomplete_error = &H4739CFC
        'pre_test
        AU1x8613_pretest_error = &H4739CFD
        'Test 
        AU1x8613_test_error = &H4739CFE
        'Test_complete
        AU1x8613_testcomplete_error = &H4739CFF
    End Enum

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Guid.Empty
        End Get
    End Property
    ''' <summary>
    ''' Reads and writes pioPaths; WorkingFolder, SourceFilePath and the entries looked up by key
    ''' through Item all come from it.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Stops at the first non-Ok state from initAU or IsValidApplication, before the working folder
    ''' is touched; otherwise it clears the folder and saves the current settings into
    ''' userParameters so that TestComplete can put them back.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim preInitReadyState As AssignedUnit.ReadyState
        Try
            preInitReadyState = My.Component.PreInit.initAU(Resources)
            If preInitReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preInitReadyState
            End If
            preInitReadyState = My.Component.PreInit.IsValidApplication()
            If preInitReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preInitReadyState
            End If

            ' Clears leftovers from the working folder before Init copies a fresh database into
            ' it.
            common.emptyTheFolder(Paths.WorkingFolder)
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other error is wrapped with the pre-initialisation number so the caller can tell
            ' which phase failed, and the original is kept as the inner exception.
            Dim wwaEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wwaEx.ErrorNumber = enuExceptionNumber.AU1x8613_preinit_error
            Trace.TraceError("Error : " & wwaEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wwaEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when both checks returned Ok and nothing threw; the base class supplies the
        ' final state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the file named by the File_SourceName_1 resource from SourceFilePath into
    ''' WorkingFolder under the File_DestinationName_1 name. It then opens that copy in Access,
    ''' non-exclusively and with an empty password argument, so that all later phases act on the
    ''' copy.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fi As FileInfos
        Try
            Dim initReadyState As AssignedUnit.ReadyState
            initReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If initReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return initReadyState
            End If
            'Exemple de copie de fichier
            Dim ficlFileCopy As New FolderInfos
            ficlFileCopy.SourceFolder = Paths.SourceFilePath
            ficlFileCopy.DestinationFolder = Paths.WorkingFolder
            fi = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ficlFileCopy.FileInfosList.Add(fi)
            ' The open that follows finds the copy through Paths.Item with the same
            ' File_DestinationName_1 key, so the resource key and the path entry must stay in
            ' step.
            Client.Plugin.Base.Component.FileSystem.FileCopy(ficlFileCopy, False)

            '--> Ouverture 
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")
            ' Runs only after the copy has been opened without error.
            My.Component.Init.FinalTasks()
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wwaEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wwaEx.ErrorNumber = enuExceptionNumber.AU1x8613_init_error
            Trace.TraceError("Error : " & wwaEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wwaEx
        Finally
            ' Runs on every exit, including rethrows, and only drops the local reference.
            fi = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Selects the query named by var_QuerySelect in the database window and then records the field
    ''' names of both tables; neither happens when CommonTasks reports a non-Ok state.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim initCompleteReadyState As AssignedUnit.ReadyState
        Try
            'Exemple de tâches commune 
            initCompleteReadyState = My.Component.InitComplete.CommonTasks()
            If initCompleteReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return initCompleteReadyState
            End If
            '' Ouevrture d'objet exemple
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_QuerySelect"), True)
            '' Recupération et stockage dans une liste de champs de tables pour un traitement ulterieur 
            initFieldClientsTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), common.paramField.name, True)
            initFieldCommandesTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), common.paramField.name, True)
            initCompleteReadyState = My.Component.InitComplete.FinalTasks()
            If initCompleteReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return initCompleteReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wwaEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wwaEx.ErrorNumber = enuExceptionNumber.AU1x8613_initcomplete_error
            Trace.TraceError("Error : " & wwaEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wwaEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first non-Ok state unchanged, skipping the
    ''' rest. The chain covers common tasks, activating Access, the copy being the open database,
    ''' both tables existing, edit mode, each table's mode, each table's fields and final tasks.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim pretestReadyState As AssignedUnit.ReadyState
            pretestReadyState = My.Component.PreTest.CommonTasks()
            If pretestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretestReadyState
            End If

            'Active le logiciel
            My.Component.ApplicationManager.Activate()

            ' test présence bdd ouverte + Bdd = bBdd
            pretestReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If pretestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretestReadyState
            End If


            ' The existence of each table is checked before its mode and fields, so a missing
            ' table stops the chain here rather than in a later check.
            pretestReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If pretestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretestReadyState
            End If

            pretestReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable)
            If pretestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretestReadyState
            End If

            'teste le mode d'accès / verouillage...
            pretestReadyState = My.Component.PreTest.IsInEditMode(False)
            If pretestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretestReadyState
            End If

            pretestReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If pretestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretestReadyState
            End If
            pretestReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable)
            If pretestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretestReadyState
            End If

            ' Hands over the list captured in InitComplete; if InitComplete has not run, it is
            ' still empty.
            pretestReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldClientsTable)
            If pretestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretestReadyState
            End If

            pretestReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), initFieldCommandesTable)
            If pretestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretestReadyState
            End If

            pretestReadyState = My.Component.PreTest.FinalTasks()
            If pretestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretestReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wwaEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wwaEx.ErrorNumber = enuExceptionNumber.AU1x8613_pretest_error
            Trace.TraceError("Error : " & wwaEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wwaEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Looks for a saved query that left-joins the clients table to the orders table and filters on
    ''' the client code being null, the usual way to find clients with no matching order. Every
    ''' outcome returns Ok; the grade is carried in result, and Score is set to 100 only on success.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim myListQuery As New List(Of QueryDef)
        ' Whatever the caller passed in result is replaced by a new Result before any check runs.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Iterates the QueryDefs of CurrentDb, which is the copy opened in Init.
            For Each q As QueryDef In My.Component.ApplicationManager.Application.CurrentDb.QueryDefs

                ' The spaced text " left join " is matched after formatSQLString and lowercasing,
                ' so LEFT JOIN in any letter case counts.
                If myQuery.formatSQLString(q.SQL, False, False).ToLower.Contains(" left join ") Then
                    myListQuery.Add(q)
                End If
            Next
            ' With no left join at all, result gets the Html_Response_SRF message and no score.
            If myListQuery.Count = 0 Then
                result.Message = (My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF"))
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'teste qu'une condition simple soit positive
            'i.e : Codeclient = commande.codeclient ds une requete avec FROM Client ... LEFT JOIN Commande ... 
            Dim isConditionOK As Boolean = False
            For Each q As QueryDef In myListQuery
                Dim listeTables As List(Of String) = myQuery.getTables(q)
                ' Requires exactly two tables, and their order matters: the first must match
                ' var_tableClients_Name and the second var_tableCommandes_Name, compared without
                ' regard to case. A query that lists them the other way round is skipped.
                If listeTables.Count = 2 AndAlso (listeTables(0).ToLower = My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower And listeTables(1).ToLower = My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name").ToLower) Then
                    ' Replace removes every occurrence of "where ", not only the leading keyword.
                    ' For example, with table resource Commandes and field resource CodeCli, WHERE
                    ' Commandes.CodeCli Is Null becomes commandes.codecli is null.
                    Dim sqlCondition As String = myQuery.formatSQLString(myQuery.getSQLCondition(q), False, False).ToLower.Replace("where ", "")
                    ' Accepts either the bare field form or the table-qualified form of the null
                    ' test; the first query that matches ends the search.
                    If sqlCondition.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " is null") Or sqlCondition.Contains(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower & " is null") Then
                        isConditionOK = True
                        Exit For
                    End If
                End If
            Next
            ' Left joins exist, but none has the required tables and null test, so result gets the
            ' Html_Response_B message and no score.
            If isConditionOK = False Then
                result.Message = (My.Component.Resources.AuResources.GetStringValue("Html_Response_B"))
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when a qualifying query was found.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wwaEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wwaEx.ErrorNumber = enuExceptionNumber.AU1x8613_test_error
            Trace.TraceError("Error : " & wwaEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wwaEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' When CommonTasks reports None, files in the working folder are closed first, and a failure
    ''' there is returned in its place; any other non-Ok state is returned at once, without closing
    ''' anything. On Ok, the settings saved in PreInit are restored and the working copy and the
    ''' other files are closed before finalTasks runs on the working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim reading As AssignedUnit.ReadyState
            Dim fermeture As AssignedUnit.ReadyState
            reading = My.Component.TestComplete.CommonTasks
            If reading.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If reading.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture des fichiers en cours 
                    fermeture = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If fermeture.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return fermeture
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return reading
            End If
            ' Runs while the working copy is still open, because CloseWorkingFile comes next.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)
            reading = My.Component.TestComplete.CloseOtherFiles()
            If reading.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return reading
            End If

            'Restauration des paramétres utilisateurs 
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' A second pass over the working folder, after the user settings are restored; a
            ' non-Ok state here skips finalTasks.
            reading = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If reading.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return reading
            End If

            ' Runs only when every close step returned Ok.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wwaEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wwaEx.ErrorNumber = enuExceptionNumber.AU1x8613_testcomplete_error
            Trace.TraceError("Error : " & wwaEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wwaEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
