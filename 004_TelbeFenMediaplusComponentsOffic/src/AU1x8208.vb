' Drives one graded Access exercise through the plugin lifecycle PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each overriding the base model; all phases but Test return the
' base version's result when their own steps succeed. PreInit empties the working folder and saves
' settings into userParams; Init copies the source database into that folder and opens the copy in
' Access; InitComplete snapshots the articles table's field names and primary-key fields and opens
' the table in design view. PreTest checks the user's state against that snapshot, Test looks for
' an index named after the family-code field, and TestComplete restores the saved settings and
' closes the files. Every phase stops at the first helper returning a non-Ok ReadyState and wraps
' unexpected exceptions in a WindowsApplicationException carrying that phase's error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao

Friend Class AU1x8208
    Inherits AssignedUnitModel

    ''' <summary>
    ''' PreInit passes this to the helpers that save registry values and user parameters, and
    ''' TestComplete passes it to the helpers that restore database and user parameters, so the same
    ''' instance must live on the object between those phases.
    ''' </summary>
    Dim userParams As New Tools.UserParameters
    Dim commonTools As New Tools.Common
    Dim dialogTools As New Tools.DialogBox
    ''' <summary>
    ''' Stays Nothing until InitComplete fills it with the primary-key fields of the articles table;
    ''' PreTest hands it to IsValidPrimaryKey, so InitComplete must run first.
    ''' </summary>
    Dim ListFieldIndexInit As Tools.MyListOfString
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the table's field names as first
    ''' read; PreTest hands it to FieldTableOK to compare with the table as the user left it.
    ''' </summary>
    Dim InitFieldTable As New Tools.MyListOfString

    ''' <summary>
    ''' One error number per lifecycle phase, consecutive from preinit to testcomplete, set on the
    ''' wrapping exception so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8208_preinit_error = 74685356
        AU1x8208_init_error = 74685357
        AU1x8208_initcomplete_error = 74685358
        AU1x8208_pretest_error = 74685359
        AU1x8208_test_error = 74685360
        AU1x8208_testcomplete_error = 74685361
    End Enum

#Region "Constructeur(s) publics"
#End Region

#Region "Propriétés publiques"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New Guid()
        End Get

    End Property

#End Region

#Region "Propriétés protégées"

    ''' <summary>
    ''' Shadows rather than Overrides: code holding this object as an AssignedUnitModel reaches the
    ''' base member, while Me.Paths inside this class goes through this accessor, which reads and
    ''' writes pioPaths directly.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes publiques"

    ''' <summary>
    ''' The resource and application checks can stop the run early; only after both pass is the
    ''' working folder emptied and the current settings saved into userParams for TestComplete to
    ''' restore.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim state As ReadyState

            'Phase de pré-initialisation :

            '#R10
            state = My.Component.PreInit.initAU(Me.Resources)
            ' A non-Ok state is handed back unchanged so the caller decides what follows; FinTrace
            ' is written before every return and throw so each DebutTrace stays paired.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            '#R11
            state = My.Component.PreInit.IsValidApplication
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            '#R12
            commonTools.emptyTheFolder(Me.Paths.WorkingFolder)

            '#R13
            My.Component.PreInit.SaveRegistryValues(userParams)

            '#R14
            My.Component.PreInit.CommonTasks()

            '#R15
            My.Component.PreInit.SaveParamUser(userParams)

            '#R16
            My.Component.PreInit.FinalTasks(userParams)


        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the application type are rethrown with Throw, keeping their
            ' error number and stack trace; only other exceptions are wrapped below.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim appException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType.ToString), ex)
            ' Tags the wrapper with the PreInit code; the original exception stays reachable as
            ' the inner exception.
            appException.ErrorNumber = enuExceptionNumber.AU1x8208_preinit_error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", appException.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when no step returned a non-Ok state or threw; the base result becomes this
        ' phase's result.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Works on a copy: the source database is copied into the working folder emptied by PreInit
    ''' and that copy is opened in Access.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it however the method leaves.
        Dim sourceFileInfos As FileInfos

        Try
            Dim state As ReadyState
            Dim copyFolderInfos As FolderInfos

            '#R20
            state = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            '#R21
            copyFolderInfos = New FolderInfos()
            copyFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            copyFolderInfos.DestinationFolder = Me.Paths.WorkingFolder

            ' Both names come from resource keys; the destination key is also the key later used
            ' to look up the copied file in Paths.
            sourceFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            copyFolderInfos.FileInfosList.Add(sourceFileInfos)

            ' The copy must finish before the database is opened, because the path opened next is
            ' the destination inside the working folder.
            FileSystem.FileCopy(copyFolderInfos, False)
            '#R22
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False)
            '#R23
            My.Component.Init.FinalTasks()


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim appException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType.ToString), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8208_init_error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", appException.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appException
        Finally
            ' Runs on success, on an early return and on an exception alike.
            sourceFileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Records the articles table's field names and primary-key fields before the table is opened
    ''' for the user in design view; PreTest later compares the live table against these snapshots.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim state As ReadyState
            Dim tableToCheck As TableDef

            '#R30
            state = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            '#R31
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), True)
            '#R32
            InitFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)
            ' Reads the table definition through DAO from the database opened in Init, so the key
            ' fields reflect the schema before the user changes anything.
            tableToCheck = My.Component.ApplicationManager.Application.CurrentDb().TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"))
            ListFieldIndexInit = commonTools.getListOfPrimaryFields(tableToCheck)

            '#R33
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)
            '#R34
            state = My.Component.InitComplete.FinalTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim appException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType.ToString), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8208_initcomplete_error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", appException.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first non-Ok state: database opened, table
    ''' present, table open or activated state, edit and table mode, fields, primary key, then the
    ''' final tasks. Later checks never run once an earlier one fails.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim state As ReadyState

            '#R40
            state = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '#R41
            My.Component.ApplicationManager.Activate()

            '#R42
            state = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            ' Uses the same Paths key as Init, so the check targets the copied file in the working
            ' folder.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '#R43
            '------------------------------------------------------------------
            'Vérification de la présence de la table principale Articles :
            '------------------------------------------------------------------
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '#R44
            '------------------------------------------------------------------
            'Vérification que la table principale n'est pas déjà ouverte :
            '------------------------------------------------------------------
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '#R45
            '------------------------------------------------------------------
            'Vérification que la table principale n'est pas déjà activée :
            '------------------------------------------------------------------
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '#R46
            '------------------------------------------------------------------
            'Vérification que l'on est pas en mode édition :
            '------------------------------------------------------------------
            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '#R47
            '------------------------------------------------------------------
            'Vérification que l'on est pas en mode 'Ajout' de la table :
            '------------------------------------------------------------------
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '#R48
            '------------------------------------------------------------------
            'Vérification de la présence de tous les champs de la table :
            '------------------------------------------------------------------
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), InitFieldTable)
            ' InitFieldTable is the InitComplete snapshot; had InitComplete not run it would still
            ' be the empty list from the field initializer.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '#R49
            '------------------------------------------------------------------
            'Vérification que la clé primaire de la table est correcte:
            '------------------------------------------------------------------

            state = My.Component.PreTest.IsValidPrimaryKey(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), ListFieldIndexInit)
            ' ListFieldIndexInit is Nothing here unless InitComplete has run.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '#R4a
            '------------------------------------------------------------------
            'Vérification finale avant de passer à la phase de test :
            '------------------------------------------------------------------
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim appException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré-test de la classe : {0}", Me.GetType.ToString), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8208_pretest_error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", appException.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores the exercise by whether the articles table has an index whose name equals the
    ''' family-code field name, ignoring case. The outcome goes into result; the returned state is
    ''' Ok for both pass and fail, and only an exception signals a fault.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        ' A fresh Result replaces whatever the caller passed in, so a failed check leaves Score at
        ' the value of a new Result.
        result = New Result()
        Dim fieldExist As Boolean = False

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            '#R50
            Dim indexes As TableDef = My.Component.ApplicationManager.Application.CurrentDb().TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"))

            ' Matches on index name, not on the fields an index covers: an index named "ABC"
            ' matches a resource value "abc", but an index on that field under another name does
            ' not.
            For Each oIndex As Dao.Index In indexes.Indexes
                If oIndex.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_FieldCodeFamily_Name").ToLower Then
                    fieldExist = True
                    ' Stops at the first match; later indexes are not examined.
                    Exit For
                End If
            Next

            ' No matching index: the failure message is set and Score keeps its initial value.
            If Not fieldExist Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' 100 is the only score this method ever sets.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim appException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du test de la classe : {0}", Me.GetType.ToString), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8208_test_error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", appException.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the session: restores database parameters and the user settings saved in PreInit,
    ''' closes the working file and any others, then closes whatever is still open in the working
    ''' folder before the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim state As ReadyState

            '#R60
            state = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state gets extra cleanup: files still open in the working folder are
                ' closed first, and if that fails its state is returned instead of the original;
                ' any other non-Ok state is returned without that step.
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    '#t60
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            '#R61
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            '#R62
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)

            '#R63
            state = My.Component.TestComplete.CloseOtherFiles()
            ' Returning here skips restoring the user parameters and closing the working-folder
            ' files.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            '#R64
            My.Component.TestComplete.RestoreParamUser(userParams)


            '#R65
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If


            '#R66
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim appException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du testcomplete de la classe : {0}", Me.GetType.ToString), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8208_testcomplete_error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", appException.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every cleanup step returned Ok; the base result becomes this phase's
        ' result.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Méthodes privées"
#End Region

End Class
