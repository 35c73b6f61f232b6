' Runs a graded Access exercise through a fixed lifecycle: PreInit, Init, InitComplete, PreTest,
' Test, then TestComplete. PreInit empties the working folder and saves the user's settings into
' userParameters, and TestComplete restores them. Init copies the exercise database into the
' working folder and opens it. InitComplete records the table's field names in initFieldTable and
' opens the table in design view, and PreTest later checks the table against that snapshot. Test
' grades the primary key and validation settings of the order-number field, and every phase wraps
' unexpected errors in a WindowsApplicationException carrying that phase's number.
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access

Friend Class AU1x8204
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per lifecycle phase, copied into ErrorNumber when a phase wraps an
    ''' unexpected exception.
    ''' </summary>
    Private Enum enuExceptionNumber


        AU1x8204_preinit_error = 74685332
        AU1x8204_init_error = 74685333
        AU1x8204_initcomplete_error = 74685334
        AU1x8204_pretest_error = 74685335
        AU1x8204_test_error = 74685336
        AU1x8204_testcomplete_error = 74685337

    End Enum 'enuExceptionNumber

#Region "Variables privées"

    ''' <summary>
    ''' Filled by the save calls in PreInit and read back by the restore calls in TestComplete, so
    ''' the same instance must live across the whole lifecycle.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters()

    Dim common As New Tools.Common()
    Dim dialogbox As New Tools.DialogBox()
    ''' <summary>
    ''' Field names of the orders table, captured in InitComplete before the user edits anything and
    ''' compared in PreTest by FieldTableOK.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString()

#End Region

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes pioPaths under the Access component's Paths type. It supplies the source and working
    ''' folders and, through its indexer, the full path of the copied database file.
    ''' </summary>
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Each helper returning a non-Ok state stops the phase at once and hands that state back, so
    ''' later steps such as emptying the folder run only after both checks pass.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' Loads this unit's resources first, because every later phase reads table, field and
            ' message names from AuResources.
            Dim initAUresult As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If Not initAUresult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return initAUresult
            End If

            Dim ValidApplicationResult As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication()
            If Not ValidApplicationResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ValidApplicationResult
            End If

            'Il est recommandé de vider le dossier DOSSIERTRAVAIL
            common.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarde des paramétres de l'utilisateur
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Chargement de l'application
            My.Component.PreInit.CommonTasks()

            'Sauvegarde des paramétres de la base de données
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Runs only after the registry values and database settings are stored in
            ' userParameters, so TestComplete has something to restore.
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other error is wrapped with the PreInit number, logged, and thrown after the
            ' trace is closed.
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8204_preinit_error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded, so the caller gets the base class result.
        Return MyBase.PreInit
    End Function 'PreInit

    ''' <summary>
    ''' Copies a fresh copy of the exercise database into the working folder, which PreInit emptied,
    ''' and opens it as the current Access database.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim FileInfos As FileInfos
        Try
            Dim retour As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not retour.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return retour
            End If

            ' Builds a single copy job: the source file named by File_SourceName_1 in
            ' SourceFilePath goes to WorkingFolder under the name File_DestinationName_1.
            Dim folderToCopy As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder}
            FileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderToCopy.FileInfosList.Add(FileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderToCopy, False)

            ' Opens the copy, not the source file, with exclusive access turned off and no
            ' password. PreTest and TestComplete later look up the same path through
            ' Paths("File_DestinationName_1").
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            'Tasks final
            My.Component.Init.FinalTasks()

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8204_init_error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx
        Finally
            ' Runs on success, early return and exception alike, dropping the reference to the
            ' copy descriptor.
            FileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function 'Init

    ''' <summary>
    ''' Prepares the user's workspace: selects the orders table, records its fields, and opens it in
    ''' design view for editing.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Dim retour As AssignedUnit.ReadyState

        Try
            retour = My.Component.InitComplete.CommonTasks()
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return retour
            End If

            ' The last argument selects the table in the database navigation pane rather than in
            ' an open object window.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), True)

            'Recuperation des champs de la table
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Tools.Common.paramField.name, True)

            ' Opens the table in design view in edit mode, the view where the user can set the
            ' primary key and validation properties that Test grades.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            'Tâches Finales
            retour = My.Component.InitComplete.FinalTasks()
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return retour
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8204_initcomplete_error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Guards the grading: every check must return Ok, in order, or its state goes back to the
    ''' caller and Test should not run.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            Dim result As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' Brings Access to the front before the checks inspect which database and objects are
            ' open and active.
            My.Component.ApplicationManager.Activate()

            ' Confirms that the copied database from Init is still the one open.
            result = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' vérifie si la Tables existe dans la base
            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' Vérifie si la Tables est ouverte
            result = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' Beyond existing and being open, the orders table must also be the active object.
            result = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsInEditMode(False)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' Nombre de champs
            result = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), initFieldTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            'Tasks Finals
            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8204_pretest_error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the orders table. A failed criterion stops at the first miss, puts that resource
    ''' message in result and still returns Ok, so the outcome travels in result, not in the
    ''' returned state. Only a full pass sets Score to 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' The DAO Indexes collection is copied into a generic list so FindAll can filter it with
        ' the findPrimaryIndex predicate.
        Dim arrIndexesList As New List(Of Microsoft.Office.Interop.Access.Dao.Index)
        ' result is ByRef and replaced here, so the caller never sees a message or score left over
        ' from an earlier run.
        result = New AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' A missing table or field makes these DAO lookups raise an error, which the general
            ' catch turns into the Test error number.
            Dim tableCommandes As Microsoft.Office.Interop.Access.Dao.TableDef = My.Component.ApplicationManager.Application.CurrentDb().TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"))
            Dim fieldNumCom As Microsoft.Office.Interop.Access.Dao.Field = tableCommandes.Fields(My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name"))

            For Each objIndex As Microsoft.Office.Interop.Access.Dao.Index In tableCommandes.Indexes
                arrIndexesList.Add(objIndex)
            Next

            Dim arrIndexes As List(Of Microsoft.Office.Interop.Access.Dao.Index) = arrIndexesList.FindAll(AddressOf findPrimaryIndex)

            ' Exactly one primary index must exist. Zero primary indexes, for example a table with
            ' no key, gives Html_Response_D.
            If arrIndexes.Count <> 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim arrIndexFields As Microsoft.Office.Interop.Access.Dao.IndexFields = arrIndexes.Item(0).Fields

            ' The key must be made of one field only, matched by name without regard to case. A
            ' composite key, or a key on another field, also gives Html_Response_D.
            If arrIndexFields.Count <> 1 OrElse arrIndexFields.Item(0).Name.ToLower() <> My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name").ToLower() Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The order-number field must be a Long Integer. Any other DAO type, Text for example,
            ' gives Html_Response_E.
            If fieldNumCom.Type <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbLong Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' An empty validation rule gets its own message, before the rule's content is checked.
            If fieldNumCom.ValidationRule = "" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' And binds tighter than Or, so this reduces to the three listed rules or to a rule
            ' that is neither ">0" nor ">=1". Only ">0" or ">=1" pass. For example, ">=0" and ">5"
            ' both give Html_Response_B.
            If fieldNumCom.ValidationRule = "<0" _
                Or fieldNumCom.ValidationRule = "<=0" _
                Or fieldNumCom.ValidationRule = ">=0" _
                Or fieldNumCom.ValidationRule <> ">0" _
                And fieldNumCom.ValidationRule <> ">=1" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The validation text is checked only after a correct rule, so a field with neither
            ' gets the rule message.
            If fieldNumCom.ValidationText = "" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every criterion above passed.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8204_test_error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        End Try
        ' Returns Ok like every graded miss, and the message set above tells the caller which case
        ' was met.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading: restores the database and user settings saved in PreInit, closes
    ''' the working and other files, and runs the final tasks on the working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim returnState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers closing the files in the
                ' working folder. None is then returned unless closing itself fails, in which case
                ' that failure state is returned instead.
                If returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim returnState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If returnState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return returnState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnState
            End If

            ' The database settings are restored while the working file is still open, before
            ' CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            returnState = My.Component.TestComplete.CloseOtherFiles()
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnState
            End If

            ' User settings are restored only after the other files are closed.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' The working folder is closed out before finalTasks receives the same folder.
            returnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnState
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8204_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' FindAll predicate used in Test, keeping only indexes flagged as the primary key.
    ''' </summary>
    Private Function findPrimaryIndex(ByVal index As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        Return index.Primary
    End Function

End Class
