' Runs one graded exercise in Access as a fixed sequence of lifecycle overrides: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit saves the user's Access settings into
' userParameters and empties the working folder. Init copies the exercise database there and opens
' it. InitComplete records the clients table's field names in initFieldClientsTable, which PreTest
' compares against to detect structural edits. Test grades the saved queries in three narrowing
' passes, and TestComplete restores the settings saved earlier and closes the files. Every phase
' returns early on a non-Ok ReadyState and wraps unexpected exceptions with a phase-specific error
' number.
Option Explicit On
Option Strict On
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Friend Class AU1x8614
    Inherits AssignedUnitModel

#Region "Enumérations privées"
#Region "Enumération des numéros d'erreurs spécifique à la classe"
    ''' <summary>
    ''' Error numbers assigned to the wrapping WindowsApplicationException in each phase's generic
    ''' catch. The values are consecutive, one per lifecycle phase, so a logged number identifies
    ''' the phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8614_preinit_error = &H4739D00
        AU1x8614_init_error = &H4739D01
        AU1x8614_initcomplete_error = &H4739D02
        AU1x8614_pretest_error = &H4739D03
        AU1x8614_test_error = &H4739D04
        AU1x8614_testcomplete_error = &H4739D05
    End Enum
#End Region
#End Region

#Region "Variables privées"
    ''' <summary>
    ''' One instance is shared across phases. PreInit fills it through SaveRegistryValues and
    ''' SaveParamUser, and TestComplete reads it back through RestoreParamDatabase and
    ''' RestoreParamUser, so it must not be replaced between those calls.
    ''' </summary>
    Dim userParameters As UserParameters = New UserParameters
    Dim common As New Tools.Common
    Dim dialogbox As New DialogBox
    ''' <summary>
    ''' Replaced in InitComplete by a snapshot of the clients table's field names. PreTest's
    ''' FieldTableOK compares against it, so PreTest relies on InitComplete having run first;
    ''' otherwise it sees only the list constructed here.
    ''' </summary>
    Dim initFieldClientsTable As New MyListOfString
    Dim initFieldCommandesTable As New MyListOfString
    ''' <summary>
    ''' Used only by Test to pull HAVING text, GROUP BY and HAVING presence, and the condition text
    ''' out of each DAO QueryDef.
    ''' </summary>
    Dim myQuery As New MyQuery

#End Region

#Region "Types publiques"


#End Region

#Region "Propriétés privées"


#End Region

#Region "Propriétés publiques"

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths value. The getter's CType fails with an
    ''' InvalidCastException if pioPaths holds something that is not a Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes privées"


#End Region

#Region "Méthodes protégées"


#End Region

#Region "Méthodes publiques"
    '-------------------------------------------------'
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Each guard below stops the phase as soon as a check is not Ok. The trace is closed
            ' first, and MyBase.PreInit is not reached on those paths.
            Dim enuretour As ReadyState = My.Component.PreInit.initAU(Resources)
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuRetour
            End If

            'Vérifie si l'application est compatible avec le plugin
            enuRetour = My.Component.PreInit.IsValidApplication()
            ' The working folder is emptied only after both checks pass. This must happen before
            ' Init copies the exercise file into the same folder.
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuRetour
            End If

            ' Vidage du répertoire TEMP
            common.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarde params Access utilisateur
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'CommonTasks 
            My.Component.PreInit.CommonTasks()

            ' Sauvegarder les parametres utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)

            'Tâches finales
            My.Component.PreInit.FinalTasks(userParameters)


        Catch ex As WindowsApplicationException
            ' Exceptions already of the plugin's type are rethrown with Throw alone, which keeps
            ' their stack trace and their own error number instead of rewrapping them.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged with this phase's number. It is logged, and the trace is closed before it is
            ' thrown.
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8614_preinit_error
            Trace.TraceError("Error : " & WindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base implementation supplies the final state only when every step above completed
        ' without an early return.
        Return MyBase.PreInit()
    End Function
    '-------------------------------------------------'
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it on every exit path, including
        ' the early return and both rethrows.
        Dim fileInfos As FileInfos
        Try
            'Tâches communes
            Dim enuretour As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return enuRetour
            End If

            'Copie des fichiers
            Dim folderInfos As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath,
                                                       .DestinationFolder = Paths.WorkingFolder}
            ' The source and destination file names come from the resource keys File_SourceName_1
            ' and File_DestinationName_1. The same destination key is later used to look up the
            ' full path in Paths.
            fileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(fileInfos)
            ' After the copy, the destination path is opened as Access's current database with
            ' Exclusive set to False. Later phases rely on that file being the open database:
            ' PreTest checks it and TestComplete closes it.
            FileSystem.FileCopy(folderInfos, False)

            'Ouvre le fichier que l'on met à la disposition de l'utilisateur
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False)

            'Tâches finales
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8614_init_error
            Trace.TraceError("Error : " & WindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WindowsAppEx
        Finally
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    '-------------------------------------------------'
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Tâches communes
            Dim enuretour As ReadyState = My.Component.InitComplete.CommonTasks()
            ' On success, the next steps select the query named by var_QuerySelect in Access and
            ' snapshot the clients table's field names. Taking the snapshot right after Init opens
            ' the fresh copy gives PreTest a baseline from before any user edits.
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return enuRetour
            End If

            'Initialise le contexte du fichier
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_QuerySelect"), True)

            'Initialise la liste initFieldclientsTable : 
            initFieldClientsTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)
            'Tâches finales
            enuRetour = My.Component.InitComplete.FinalTasks()
            ' Only FinalTasks' state is checked after the snapshot. The SelectObject and getFields
            ' steps report problems only by throwing.
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return enuRetour
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8614_initcomplete_error
            Trace.TraceError("Error : " & WindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    '-------------------------------------------------'
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Tâches communes
            Dim enuretour As ReadyState = My.Component.PreTest.CommonTasks()
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuRetour
            End If
            ' Access is activated before the checks, which all inspect the live application state.
            ' Each check below runs only if the previous ones returned Ok.
            My.Component.ApplicationManager.Activate()
            'On vérifie que le bon fichier Access est ouvert
            enuRetour = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            ' Confirms that the database open in Access is the working copy at
            ' Paths.Item("File_DestinationName_1"), not some other file.
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuRetour
            End If


            'On teste si la Table Clients existe ? 
            enuRetour = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The clients table's existence is verified before the edit-mode, view-mode and
            ' structure checks, which all read that table.
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuRetour
            End If

            'S'assurer que l'onglet courant n'est pas en mode development
            enuRetour = My.Component.PreTest.IsInEditMode(False)
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuRetour
            End If

            'Vérifie le mode d'affichage 
            enuRetour = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuRetour
            End If

            'Teste si la structure de la table n'a pas été modifiée
            enuRetour = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldClientsTable)
            ' Compares the table's current fields with the InitComplete snapshot, so a user who
            ' renamed, added or removed fields gets that state returned here.
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuRetour
            End If

            'Tâches finales
            enuRetour = My.Component.PreTest.FinalTasks()


            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuRetour
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8614_pretest_error
            Trace.TraceError("Error : " & WindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    '-------------------------------------------------'
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        'Déclaration des variables 
        Dim listeQuery1 As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)
        ' Three lists form successive filters. Each stage only examines queries kept by the
        ' previous one, and an empty list ends the test with that stage's message.
        Dim listeQuery2 As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)
        Dim listeQuery3 As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)

        ' The result is created before any work, so every return path, including early ones, hands
        ' back an object with a Message. Score is set only on full success.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Étape 1 :    1- Vérifier si au moins une (1) requête comporte une fonction d’agrégat COUNT associé à une restriction sur le nombre de lignes

            For Each query As Microsoft.Office.Interop.Access.Dao.QueryDef In My.Component.ApplicationManager.Application.CurrentDb.QueryDefs
                ' Step 1 lowercases the HAVING text and needs both substrings. For example,
                ' "COUNT*>1" becomes "count*>1" and passes, while "count*>=1" fails because ">=1"
                ' does not contain ">1". And does not short-circuit, so getHavings is called
                ' twice.
                If myQuery.getHavings(query, False).ToLower().Contains("count") And myQuery.getHavings(query, False).ToLower().Contains(">1") Then
                    listeQuery1.Add(query)
                End If
            Next

            ' No candidate queries gives the SRF message with an Ok state. The phase itself
            ' succeeded even though the exercise did not.
            If listeQuery1.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            'Étape 2 :    2- Dans cette (ces) requête(s), Vérifier s’il y a une clause GROUP BY et une clause HAVING qui spécifie une selection
            'if there is at least one request
            For Each query As Microsoft.Office.Interop.Access.Dao.QueryDef In listeQuery1
                ' Step 2 is stricter than step 1. The query needs both a GROUP BY and a HAVING,
                ' and the HAVING text must contain exactly "count*>1" with no spaces or other
                ' characters in between.
                If myQuery.hasGroup(query) And myQuery.hasHaving(query) Then
                    If myQuery.getHavings(query, False).ToLower().Contains("count*>1") Then
                        listeQuery2.Add(query)
                    End If
                End If
            Next

            ' Queries found in step 1 but without that exact GROUP BY and HAVING form produce
            ' message B.
            If listeQuery2.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            'Étape 3 :    3- Dans cette (ces) requête(s), Vérifier si les champs ne comportant pas un COUNT comporte les critères imposés par l'énoncé de l'énigme
            For Each query As Microsoft.Office.Interop.Access.Dao.QueryDef In listeQuery2
                Dim condition As String
                ' The condition text is formatted and lowercased once, then each field name from
                ' the resources is lowercased for a substring comparison.
                condition = myQuery.formatSQLString(myQuery.getSQLCondition(query), False, False).ToLower
                ' A query is kept only if its condition mentions none of the seven listed fields.
                ' The check is a plain substring test, so a field name appearing inside a longer
                ' word also excludes the query.
                If condition.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name").ToLower()) = False And condition.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTitre_Name").ToLower()) = False And condition.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower()) = False And condition.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower()) = False And condition.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDepartement_Name").ToLower()) = False And condition.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower()) = False And condition.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldObservations_Name").ToLower()) = False Then
                    listeQuery3.Add(query)
                End If
            Next

            ' Message C means grouped COUNT queries exist, but every one of them filters on at
            ' least one of the excluded fields.
            If listeQuery3.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            ' Set when any remaining query matches one of the two accepted condition shapes.
            Dim RequestOK As Boolean
            RequestOK = False

            For Each query As Microsoft.Office.Interop.Access.Dao.QueryDef In listeQuery3
                Dim theCondition, sqlCondition1, sqlCondition2 As String
                ' Removes the qualifier "<clients table>." so that qualified and unqualified
                ' column references compare the same against the patterns built below.
                theCondition = myQuery.formatSQLString(myQuery.getSQLCondition(query), False, False).ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() + ".", "")

                ' Expected shape: where NAME in select NAME from TABLE as tmp group by
                ' NAME,ADDRESS having count*>1 and ADDRESS = ADDRESS. All identifiers come from
                ' resources and are lowercased.
                sqlCondition1 = "where " + My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower() + " in select " + My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower() + " from " + My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() + " as tmp group by " + My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower() + "," + My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower() + " having count*>1 and " + My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower() + " = " + My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower()
                ' The same pattern with the name and address roles swapped, so grouping by either
                ' column first is accepted. Its extra space is harmless because spaces are removed
                ' before comparing.
                sqlCondition2 = "where " + My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower() + " in select " + My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower() + " from " + My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower() + " as tmp group by " + My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower() + "," + My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower() + " having count*>1  and " + My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower() + " = " + My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower()

                ' Spaces are stripped from both sides, so only token order matters, not spacing.
                ' The first query that matches either shape ends the loop.
                If theCondition.Replace(" ", "").Contains(sqlCondition1.Replace(" ", "")) Or theCondition.Replace(" ", "").Contains(sqlCondition2.Replace(" ", "")) Then
                    RequestOK = True
                    Exit For
                End If

            Next

            'Étape 4 :    4- Si elle(s) y est (sont) toutes les deux, A vous de jouer : Mettre 100
            If RequestOK = False Then
                ' A query that passed step 3 but matches neither pattern reuses message B rather
                ' than a separate message.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            '100 si tout est bon
            result.Score = 100
            ' Full success is the only path that sets a score. It returns the well-done message
            ' together with the score of 100.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8614_test_error
            Trace.TraceError("Error : " & WindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WindowsAppEx
        End Try
        ' Unlike the other phases, Test returns its own Ok state on success and does not call
        ' MyBase.Test.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(EnuReadyState.Ok)
    End Function
    '-------------------------------------------------'
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Tâches communes
            Dim enuRetour As ReadyState = My.Component.TestComplete.CommonTasks()
            ' On a non-Ok state from CommonTasks, files in the working folder are closed only when
            ' that state is None. A failure during that close takes precedence and is returned
            ' instead. Any other non-Ok state is returned without closing anything.
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                ' Ferme tous les fichiers ouverts dans Access avant de retourner le message 
                If enuRetour.ReadyState = EnuReadyState.None Then
                    Dim enuRetourClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If enuRetourClose.ReadyState <> EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return enuRetourClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuRetour
            End If

            'Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamDatabase(userParameters)


            'Ferme le fichier Access ouvert au départ
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            'Ferme les autres fichiers
            enuRetour = My.Component.TestComplete.CloseOtherFiles()
            ' The order is fixed: restore the database settings, close the working copy, close the
            ' other files, restore the user settings, sweep the working folder, then run the final
            ' tasks. Each step uses the userParameters saved in PreInit.
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuRetour
            End If

            'Restauration de la valeur du Registre
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Ferme tous les fichiers ouverts dans Access avant de retourner le message
            enuRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' A second sweep closes any file still open from the working folder before finalTasks
            ' receives that folder.
            If enuRetour.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuRetour
            End If

            'Tâches finales
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8614_testcomplete_error
            Trace.TraceError("Error : " & WindowsAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base implementation decides the final state only when every close and restore step
        ' above completed.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
