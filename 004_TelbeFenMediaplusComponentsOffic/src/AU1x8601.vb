' Drives one graded Access exercise through the plugin lifecycle, checking that the user built a
' specific select query on the clients table. PreInit saves user settings into userParams. Init
' copies the exercise database into the working folder and opens it. InitComplete records the
' clients table's field names in initFieldTable, and PreTest compares the table against that list.
' Test grades the current query, and TestComplete restores userParams and closes files. In each
' phase a non-Ok state from a helper stops the phase and is returned as is. Other exceptions are
' wrapped with that phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Friend Class AU1x8601
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Built once per instance and passed to the save helpers in PreInit and the restore helpers in
    ''' TestComplete, so the same object must live across every phase in between.
    ''' </summary>
    Private userParams As New UserParameters
    Private commonTool As New Tools.Common
    Private dialogBoxTool As New DialogBox
    ''' <summary>
    ''' Starts as an empty list from this initializer. It is filled only in InitComplete, so a
    ''' PreTest run without InitComplete compares the table against an empty list.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' Holds the query inspection helpers; only Test uses them, to read tables, fields, conditions,
    ''' sorts and groups from a QueryDef.
    ''' </summary>
    Private queryTool As New MyQuery

    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Only this member has an explicit value. Each following member is one more than the one
        ''' before, so the sixth, testcomplete_error, equals this value plus five.
        ''' </summary>
        AU1x8601_preinit_error = 74685618
        AU1x8601_init_error
        AU1x8601_initcomplete_error
        AU1x8601_pretest_error
        AU1x8601_test_error
        AU1x8601_testcomplete_error
    End Enum

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with a typed view over the same pioPaths field, so both views read and
    ''' write one store. CType throws InvalidCastException if pioPaths holds an object that is not a
    ''' Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the base PreInit state only after every step has succeeded. The two checks return
    ''' early, and the steps after them run without checking return values.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim oStateResult As AssignedUnit.ReadyState

            ' Pré-initialisation de l'UA
            oStateResult = My.Component.PreInit.initAU(Me.Resources)
            ' A non-Ok state from initAU is handed back unchanged, so the application check and
            ' the working folder cleanup do not run.
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oStateResult
            End If

            ' On vérifie si l'application dans laquelle on se trouve est la bonne
            oStateResult = My.Component.PreInit.IsValidApplication()
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oStateResult
            End If


            'On nettoie les fichiers hérités d'éventuels tests antérieurs
            commonTool.emptyTheFolder(Paths.WorkingFolder)

            ' Enregistrement des clefs de registre
            Call My.Component.PreInit.SaveRegistryValues(userParams)

            ' Effectue les tâches communes
            My.Component.PreInit.CommonTasks()

            ' Sauvegarde des paramètres Utilisateur
            My.Component.PreInit.SaveParamUser(userParams)

            ' Effectue les tâches de finalisation du Pré-Initialisation
            My.Component.PreInit.FinalTasks(userParams)

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type keep their own error number and message; only the
            ' end of the trace is written before rethrowing.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged with the preinit number, and is also logged through Trace.
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8601_preinit_error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw excep
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when no step returned early or threw.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Declared outside the Try block so that the Finally clause can reach it on both the
        ' success path and the error path.
        Dim oFileInfos As BaseComponent.FileInfos
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Dim oStateResult As AssignedUnit.ReadyState

            ' Initialisation de l'UA
            oStateResult = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return oStateResult
            End If

            'Copie du fichier source dans le répertoire de travail
            Dim oFolderInfos As New BaseComponent.FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths.WorkingFolder
            }
            ' Both names come from resources. The destination key is passed to Paths.Item later in
            ' this method and again in PreTest and TestComplete to locate the same file.
            oFileInfos = New BaseComponent.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                                                     My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before OpenCurrentDatabase runs just below, which opens the
            ' copied file non-exclusively with an empty password.
            BaseComponent.FileSystem.FileCopy(oFolderInfos, False)

            'Ouverture du fichier pour travailler dessus
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(
                                        Paths.Item("File_DestinationName_1"), False, "")

            ' Effectue les tâches de finalisation de l'Initialisation
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8601_init_error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw excep
        Finally
            oFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The field list is captured after the common tasks and after selecting the table,
            ' before FinalTasks. PreTest passes this snapshot to FieldTableOK, so the baseline is
            ' the table as it stood when the exercise opened.
            Dim oStateResult As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oStateResult
            End If

            'on ouvre la table
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_TableSelected"), True)

            'Affichage des champs attendus
            initFieldTable = commonTool.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            ' Effectue les tâches de finalisation de l'UA
            oStateResult = My.Component.InitComplete.FinalTasks()
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oStateResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8601_initcomplete_error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw excep
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a fixed series of guards in order. The first one that returns non-Ok ends the phase
    ''' with that state, so later checks can count on the database being open and the clients table
    ''' existing.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oStateResult As AssignedUnit.ReadyState

            ' Effectue les tâches de début de Pré-test de l'UA
            oStateResult = My.Component.PreTest.CommonTasks()
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateResult
            End If
            'Mise en avant de l'application dans laquelle on se trouve
            My.Component.ApplicationManager.Activate()

            'Vérifie si la base est bien ouverte
            oStateResult = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateResult
            End If

            'Vérifie que la table existe
            oStateResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateResult
            End If

            'Vérifie qu'on n'est pas en édition
            oStateResult = My.Component.PreTest.IsInEditMode(False)
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateResult
            End If

            'Le mode doit être celui défini
            oStateResult = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"),
                                                            Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateResult
            End If

            'Si on est dans une requête on doit être dans le bon objet, dans le bon mode
            If My.Component.ApplicationManager.Application.CurrentObjectType = Microsoft.Office.Interop.Access.AcObjectType.acQuery Then
                ' Only when a query is the current object is that query's own mode checked; with
                ' any other object type current, this check is skipped entirely.
                oStateResult = My.Component.PreTest.IsValidMode(My.Component.ApplicationManager.Application.CurrentObjectName,
                                                                My.Component.ApplicationManager.Application.CurrentObjectType)
                If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oStateResult
                End If
            End If

            'Vérifie la table
            oStateResult = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            ' Compares the clients table against the snapshot taken in InitComplete.
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateResult
            End If

            ' Effectue les tâches finales de Pré-test de l'UA
            oStateResult = My.Component.PreTest.FinalTasks()
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateResult
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8601_pretest_error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw excep
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Each failed check writes a resource message into result and still returns Ok. Ok here means
    ''' the test ran, while result carries the verdict. Score is set only when every check passes.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' A fresh Result on every call, so nothing from a previous Test run carries over.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'Vérifie si on est dans une requete
            If My.Component.ApplicationManager.Application.CurrentObjectType <> Microsoft.Office.Interop.Access.AcObjectType.acQuery Then
                ' Any current object other than a query, such as the clients table, gets the SRF
                ' message at once.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que la requete est bien ouverte
            Dim objectState As Integer = CInt(My.Component.ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, My.Component.ApplicationManager.Application.CurrentObjectType, My.Component.ApplicationManager.Application.CurrentObjectName))
            ' A new query that was never saved has the acObjStateNew bit.
            If objectState = 0 OrElse (objectState And CInt(Microsoft.Office.Interop.Access.AcObjState.acObjStateNew)) <> 0 Then
                ' SysCmd with acSysCmdGetObjectState returns 0 when the object is not open.
                ' Example: open plus dirty is 1+2=3, and 3 And 4 is 0, so the check passes. Open
                ' plus new is 1+4=5, and 5 And 4 is 4, which gives SRF.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie si elle est en mode création
            If My.Component.ApplicationManager.Application.CurrentData.AllQueries(My.Component.ApplicationManager.Application.CurrentObjectName).CurrentView <> Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDesign Then
                ' Datasheet or SQL view gives message A, so grading goes on only while the query
                ' is in design view.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The QueryDef is looked up by the current object's name; new unsaved queries were
            ' already turned away by the object state check above.
            Dim qdf As Microsoft.Office.Interop.Access.Dao.QueryDef = My.Component.ApplicationManager.Application.CurrentDb().QueryDefs(My.Component.ApplicationManager.Application.CurrentObjectName)
            'Vérifie si la requete est une requete sélection
            If qdf.Type <> Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect Then
                ' Any query type other than a select query gives message H.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie si une seule table est sélectionné
            Dim listTable As List(Of String)
            listTable = queryTool.getTables(qdf)
            ' No table at all gives B. More than one table, or a single table whose name differs
            ' from the configured name other than in letter case, gives C.
            If listTable.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf listTable.Count <> 1 OrElse listTable.Item(0).ToLower <> My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie si les bons champs sont sélectionnés
            Dim listField As List(Of String)
            listField = queryTool.getFields(qdf)
            ' Exactly six fields are required before the names are compared. Five or seven fields
            ' give message D even if every expected field is present.
            If listField.Count <> 6 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The six expected names are read from resources, so the expected field set changes
            ' with the resource file, not the code.
            Dim listTestField As New List(Of String)
            listTestField.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldCodeCli_Name"))
            listTestField.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name"))
            listTestField.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name"))
            listTestField.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name"))
            listTestField.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name"))
            listTestField.Add(My.Component.Resources.AuResources.GetStringValue("var_fieldDateContact_Name"))
            Dim fieldError As String
            fieldError = queryTool.compareFieldsList(listField, listTestField)

            ' Any non-empty text returned by compareFieldsList counts as a mismatch and replaces
            ' the #1 placeholder in the E message.
            If fieldError <> "" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E").Replace("#1", fieldError)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie s'il y a des condition ou bien du tri ou bien des groupes
            If queryTool.hasCondition(qdf) Or queryTool.hasSort(qdf) Or queryTool.hasGroup(qdf) Then
                ' Any criteria, any sort order or any grouping in the query gives message F,
                ' because the exercise expects a plain projection of the six fields.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after every check above has passed.
            result.Score = 100

            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8601_test_error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw excep
        End Try
        ' Unlike the early exits, the trace ends with "Ok" so a full pass can be told apart in the
        ' log.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oStateResult As AssignedUnit.ReadyState

            ' Effectue les tâches pour la fermeture propre de l'UA
            oStateResult = My.Component.TestComplete.CommonTasks()
            ' A None state from the common tasks first closes the files in the working folder. If
            ' that close fails, its state is returned in place of None. Other non-Ok states return
            ' without any cleanup.
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                If oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If CType(Not oCloseResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oStateResult
            End If

            ' Restauration des paramètres de la base
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            ' Fermeture de l'application Access
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' Fermeture des fichiers associés qui auraient pu être ouverts
            oStateResult = My.Component.TestComplete.CloseOtherFiles()
            ' By this point database settings have been restored while the working file was still
            ' open. User settings are restored only after the other files are closed.
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oStateResult
            End If

            ' Restauration des paramètres User
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Suppression de tous les fichiers dans le répertoire de travail
            oStateResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' The working folder is cleared last, after every restore, so a failure here leaves
            ' both parameter sets already restored.
            If CType(Not oStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok, Boolean) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oStateResult
            End If

            ' Effectue les tâches de finalisation du testcomplete
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8601_testcomplete_error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw excep
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

End Class
