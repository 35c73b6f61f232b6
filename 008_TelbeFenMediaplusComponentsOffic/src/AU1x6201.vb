''' <summary>
''' Checks the structure of one table in an Access database copied into a working folder, spread
''' over the plugin's lifecycle phases PreInit, Init, InitComplete, PreTest, Test and TestComplete,
''' each overriding the AssignedUnitModel base and delegating most work to the My.Component helpers.
''' PreInit clears the working folder and saves settings into userParameters. Init copies the source
''' database there and opens it in Access, InitComplete selects the table, and PreTest confirms the
''' copy is open and usable. Test reads the table's fields, their DAO types and its primary key, and
''' fills result. TestComplete closes files and restores what PreInit saved from the same
''' userParameters instance. Every phase pairs DebutTrace with FinTrace on each exit path, returns
''' any non-Ok ready state from a helper at once, rethrows WindowsApplicationException unchanged and
''' wraps any other exception with a phase-specific error number.
''' </summary>
Friend Class AU1x6201
    Inherits AssignedUnitModel

    ''' <summary>
    ''' State shared across phases: PreInit fills it through SaveRegistryValues and SaveParamUser,
    ''' and TestComplete passes the same instance to RestoreParamDatabase and RestoreParamUser, so
    ''' whatever PreInit stored is what gets restored.
    ''' </summary>
    Private userParameters As New Tools.UserParameters()
    ''' <summary>
    ''' Used here only in PreInit, to empty the working folder before the run starts.
    ''' </summary>
    Private common As New Tools.Common()
    Private dialogbox As New Tools.DialogBox()
    ''' <summary>
    ''' One error number per phase; each is set on the WindowsApplicationException that wraps an
    ''' unexpected failure in that phase, so a logged number tells which phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6201_PreInit_Error = 44506945
        AU1x6201_Init_Error = 44506946
        AU1x6201_InitComplete_Error = 44506947
        AU1x6201_PreTest_Error = 44506948
        AU1x6201_Test_Error = 44506949
        AU1x6201_TestComplete_Error = 44506950
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        'A définir obligatoirement par le créateur
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base pioPaths field; WorkingFolder, SourceFilePath and the path looked up by
    ''' resource key through its indexer all come from this object.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the setup steps in a fixed order and stops at the first helper that does not report Ok,
    ''' returning that state to the caller instead of the base result.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iobjReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim exception As Common.Exceptions.WindowsApplicationException

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' Initialisation from the resources comes first; if it or the application check fails,
            ' the working folder is left untouched and no settings are saved.
            iobjReadyState = My.Component.PreInit.initAU(resources)
            If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return iobjReadyState
            End If
            iobjReadyState = My.Component.PreInit.IsValidApplication()
            If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return iobjReadyState
            End If

            ' Emptied before Init copies the database in, so the working folder holds only files
            ' produced by this run.
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Saving into userParameters happens before CommonTasks and FinalTasks so the settings
            ' captured are the ones in place before those steps run; TestComplete restores them
            ' from this object.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number, logged with
            ' Trace.TraceError and thrown in place of the original, which stays as the inner
            ' exception.
            exception = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x6201_PreInit_Error
            Trace.TraceError("Error : " & exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exception
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded; the base class then supplies the returned state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise database from the source folder into the working folder and opens the
    ''' copy as the current Access database, so later phases act on the copy, never on the source
    ''' file.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iobjReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iobjFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim iobjFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim exception As Common.Exceptions.WindowsApplicationException

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            iobjReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return iobjReadyState
            End If

            'copier le fichier de la base du dossier source vers le dossier travail.

            iobjFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' One FolderInfos describes the copy: source and destination folders plus a list of
            ' source/destination file name pairs, here a single pair read from the resources.
            iobjFolderInfos.SourceFolder = Paths.SourceFilePath
            iobjFolderInfos.DestinationFolder = Paths.WorkingFolder

            iobjFileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                                                                    My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            iobjFolderInfos.FileInfosList.Add(iobjFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(iobjFolderInfos, False)

            ' Opens the copied file in shared (non-exclusive) mode; the path is read from Paths
            ' with the same resource key as the destination name used for the copy, and PreTest
            ' and TestComplete use that key again.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' Runs only after the database is open; a failure in the copy or the open throws and
            ' skips it.
            My.Component.Init.FinalTasks()

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            exception = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x6201_Init_Error
            Trace.TraceError("Error : " & exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exception
        Finally
            ' The Finally block clears both locals on every exit, including the rethrow paths.
            iobjFileInfos = Nothing
            iobjFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the Access window once initialisation is done: after the common tasks pass, it
    ''' selects the target table so it is highlighted when the user starts working.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iobjReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim exception As Common.Exceptions.WindowsApplicationException

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            iobjReadyState = My.Component.InitComplete.CommonTasks()
            If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return iobjReadyState
            End If

            'sélectionner la table "Commandes"
            My.Component.ApplicationManager.Application.DoCmd.SelectObject( _
                    Microsoft.Office.Interop.Access.AcObjectType.acTable, _
                    My.Component.Resources.AuResources.GetBaseStringValue("var_TableSelected"), _
                    True)

            ' Unlike the selection step, FinalTasks reports its own ready state, and a non-Ok
            ' result is returned without calling the base InitComplete.
            iobjReadyState = My.Component.InitComplete.FinalTasks()
            If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return iobjReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            exception = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x6201_InitComplete_Error
            Trace.TraceError("Error : " & exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks just before the test that Access is active, the working copy is the open database and
    ''' nothing is being edited; any non-Ok state is returned as is.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iobjReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim exception As Common.Exceptions.WindowsApplicationException

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            iobjReadyState = My.Component.PreTest.CommonTasks()
            If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iobjReadyState
            End If

            ' Brings the Access application forward before the open-database and edit-mode checks
            ' run against it.
            My.Component.ApplicationManager.Activate()

            iobjReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iobjReadyState
            End If

            iobjReadyState = My.Component.PreTest.IsInEditMode(False)
            If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iobjReadyState
            End If
            ' The mode check runs only when the table exists; a missing table is not a PreTest
            ' failure, because Test reports it with its own message.
            If Tools.Common.getObjectInCurrentDb(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable) IsNot Nothing Then
                iobjReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), _
                                                                Microsoft.Office.Interop.Access.AcObjectType.acTable)
                If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return iobjReadyState
                End If
            End If

            iobjReadyState = My.Component.PreTest.FinalTasks()
            If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iobjReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            exception = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x6201_PreTest_Error
            Trace.TraceError("Error : " & exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Validates the table step by step and stops at the first failed check, putting that check's
    ''' resource message into result and still returning an Ok ready state, so a wrong answer is a
    ''' normal result, not an error; only a full pass sets the score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        #Region "variables déclarations Tests"
        Dim iobjReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim exception As Common.Exceptions.WindowsApplicationException
        Dim listOfFieldNames As New List(Of String)
        Dim listOfindex As New List(Of Microsoft.Office.Interop.Access.Dao.Index)
        Dim indexCollection As List(Of Microsoft.Office.Interop.Access.Dao.Index)
        Dim fields As Microsoft.Office.Interop.Access.Dao.IndexFields
        ' A fresh Result is assigned to the ByRef parameter before any check, so the caller never
        ' sees a previous object, even when a check fails early.
        result = New Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        #End Region

        Try

        #Region "Tests"
            'tester que la table "Commandes" existe.
            If Tools.Common.getObjectInCurrentDb(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), _
                                                                Microsoft.Office.Interop.Access.AcObjectType.acTable) Is Nothing Then
                ' Response A: the table is absent from the current database.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Safe to index TableDefs by name here because the existence check above returned
            ' otherwise.
            Dim iobjTable As Microsoft.Office.Interop.Access.Dao.TableDef = _
                My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"))

            'tester qu'elle contient bien deux champs.
            If iobjTable.Fields.Count() <> 2 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            For Each objField As Microsoft.Office.Interop.Access.Dao.Field In iobjTable.Fields
                ' Names are stored lowercased and compared with lowercased resource values, making
                ' the name check case-insensitive.
                listOfFieldNames.Add(objField.Name.ToLower)
            Next

            'tester que les deux champs ont les noms "NumCom" et "DateCom"
            If listOfFieldNames.Contains(My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name").ToLower) = False _
                Or listOfFieldNames.Contains(My.Component.Resources.AuResources.GetStringValue("var_FieldDateCom_Name").ToLower) = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Both fields are known to exist, compared case-insensitively, from the check just
            ' above.
            Dim objFieldNum As Microsoft.Office.Interop.Access.Dao.Field = iobjTable.Fields(My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name"))
            Dim objFieldDate As Microsoft.Office.Interop.Access.Dao.Field = iobjTable.Fields(My.Component.Resources.AuResources.GetStringValue("var_FieldDateCom_Name"))

            'tester que le type de données de chacun des deux champs "NumCom" et "DateCom" sont valides
            'pour le type de données du champ, utiliser le type "enumDataTypeEnum" du dao
            If objFieldNum.Type <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbByte _
                    And objFieldNum.Type <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbInteger _
                    And objFieldNum.Type <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbLong _
                    And objFieldNum.Type <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbSingle _
                    And objFieldNum.Type <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDouble _
                    And objFieldNum.Type <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbGUID _
                    And objFieldNum.Type <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDecimal _
                    Or objFieldDate.Type <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDate Then
                ' And binds tighter than Or, so this fires when the number field matches none of
                ' the seven listed DAO types, or when the date field is not dbDate. Example:
                ' NumCom dbText with DateCom dbDate gives True Or False, so response D; NumCom
                ' dbLong with DateCom dbText gives False Or True, also D.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' DAO Indexes is copied into a List so that FindAll can be used with a predicate.
            For Each objindex As Microsoft.Office.Interop.Access.Dao.Index In iobjTable.Indexes
                listOfindex.Add(objindex)
            Next

            ' Keeps only indexes whose Primary flag is set; zero or more than one such index both
            ' lead to response E below.
            indexCollection = listOfindex.FindAll(AddressOf findPrimaryIndex)

            'tester que la clé primaire de la table "Commandes" est uniquement composée du champ "NumCom"
            If indexCollection.Count <> 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The single primary index's field collection is cast so its count and first field can
            ' be read.
            fields = CType(indexCollection(0).Fields, Microsoft.Office.Interop.Access.Dao.IndexFields)
            ' OrElse stops before Item(0) is read when the primary index does not have exactly one
            ' field. The key field name is compared case-insensitively, as with the field names above.
            If fields.Count <> 1 OrElse CType(fields.Item(0), Microsoft.Office.Interop.Access.Dao.Field).Name.ToLower() <> My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name").ToLower() Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
        #End Region

            ' Reached only when every check passed: full score plus the success message from the
            ' resources.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            exception = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x6201_Test_Error
            Trace.TraceError("Error : " & exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Test returns a new Ok state directly rather than the base Test result used in the other
        ' phases.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after the test: closes the working copy and other files, restores the database and
    ''' user settings saved in PreInit, then runs the final tasks on the working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iobjReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim exception As Common.Exceptions.WindowsApplicationException

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            iobjReadyState = My.Component.TestComplete.CommonTasks()
            ' None from the common tasks leads to an extra close of the files in the working
            ' folder before going on, Ok goes straight on, and any other state is returned at
            ' once.
            Select Case iobjReadyState.ReadyState
                Case Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None
                    iobjReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return iobjReadyState
                    End If
                Case Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok
                Case Else
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return iobjReadyState
            End Select

            ' Database settings are restored before the working file is closed, and user settings
            ' only after the other files are closed; the order follows the helper calls as
            ' written.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            iobjReadyState = My.Component.TestComplete.CloseOtherFiles()
            If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iobjReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Files in the working folder are closed again after the restores, so nothing is left
            ' open when finalTasks receives the folder.
            iobjReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If iobjReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iobjReadyState
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            exception = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x6201_TestComplete_Error
            Trace.TraceError("Error : " & exception.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
    ''' <summary>
    ''' Predicate for List.FindAll in Test; it keeps an index only when its DAO Primary flag is
    ''' True.
    ''' </summary>
    Private Function findPrimaryIndex(ByVal index As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        Return index.Primary
    End Function

End Class
