' Drives one Access exercise through the AssignedUnitModel phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, and each phase hands its work to the matching My.Component
' helper. PreInit empties the working folder and saves registry and user settings. Init copies two
' resource-named files there and opens the first copy as the current database. InitComplete
' records the contacts table's fields, which PreTest later checks. Test grades by the table's
' record count, and TestComplete restores the saved settings and closes files. Every phase returns
' early with the first non-Ok ReadyState, rethrows WindowsApplicationException unchanged, and
' wraps any other exception with that phase's error number.
Option Explicit On
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access

''' <summary>
''' Each overridden phase ends by calling the matching base member, except Test, which builds its
''' own ReadyState, so base behaviour runs only after this class's own steps succeed.
''' </summary>
Friend Class AU1x8210
    Inherits AssignedUnitModel

#Region "Enum"
    ''' <summary>
    ''' Each phase wraps unexpected exceptions with its own member of this enum, so the ErrorNumber
    ''' of a wrapped exception shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8210_preinit_error = 74685368 'Valeur par défaut: 261-74685368 / JALRALOR-74685368
        AU1x8210_init_error = 74685369 'Valeur par défaut: 261-74685369 / JALRALOR-74685369
        AU1x8210_initcomplete_error = 74685370 'Valeur par défaut: 261-74685370 / JALRALOR-74685370
        AU1x8210_pretest_error = 74685371 'Valeur par défaut: 261-74685371 / JALRALOR-74685371
        AU1x8210_test_error = 74685372 'Valeur par défaut: 261-74685372 / JALRALOR-74685372
        AU1x8210_testcomplete_error = 74685373 'Valeur par défaut: 261-74685373 / JALRALOR-74685373
    End Enum
#End Region

#Region "Variables privées"
    ''' <summary>
    ''' One instance lives for the whole run: PreInit fills it through SaveRegistryValues and
    ''' SaveParamUser, and TestComplete reads it back, so replacing it between phases would lose the
    ''' saved settings.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Filled in InitComplete from the contacts table and compared in PreTest by FieldTableOK, so
    ''' InitComplete must run before PreTest or the comparison uses an empty list.
    ''' </summary>
    Private InitFieldTable As New Tools.MyListOfString
#End Region

#Region "Propriétés publiques"
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property
#End Region

#Region "Propriétés privées"
    ''' <summary>
    ''' Reads and writes the inherited pioPaths, so every phase resolves WorkingFolder,
    ''' SourceFilePath and the keyed file entries from the same object.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Test"
    ''' <summary>
    ''' Stops at the first failed readiness check, then changes the environment in a fixed order: it
    ''' clears the folder, saves settings, runs the shared tasks and finishes.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim RdyState As Plugin.Base.AssignedUnit.ReadyState

            ' Loads this unit's Resources first, because the later phases read every file and
            ' table name from AuResources.
            RdyState = My.Component.PreInit.initAU(Resources)
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return RdyState
            End If

            ' A non-Ok state here is returned before anything on disk or in the registry is
            ' touched.
            RdyState = My.Component.PreInit.IsValidApplication
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return RdyState
            End If


            ' Clears the working folder so Init later copies into an empty folder.
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Registry values are saved before CommonTasks, so TestComplete can put back the
            ' settings that were there before the shared tasks ran.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            My.Component.PreInit.CommonTasks()

            ' User parameters go into the same userParameters object, which RestoreParamUser reads
            ' in TestComplete.
            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)

        Catch wex As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' FinTrace runs on every exit path, including rethrows, so each DebutTrace entry is
            ' closed.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            'rethrow de l'exception d'origine
            Throw

        Catch ex As Exception
            'Création d'une WindowsApplicationException avec deux parametres
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
             & Me.GetType().ToString(), ex)
            'Positionnement du numéro de l'exception
            newEx.ErrorNumber = enuExceptionNumber.AU1x8210_preinit_error
            'Trace Error
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            'Throw de la nouvelle exception
            Throw newEx


        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Only reached when every step above returns Ok and nothing throws.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear it whichever way the Try ends.
        Dim fi As Plugin.Base.Component.FileInfos
        Try

            'Mise à jour des ressources utilisées
            Dim RdyState As Plugin.Base.AssignedUnit.ReadyState

            ' Refreshes the resources before the file names below are read from AuResources.
            RdyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return RdyState
            End If

            ' Copie des fichiers
            Dim fini As New Plugin.Base.Component.FolderInfos
            ' Both source/destination pairs come from resources and are copied together from
            ' SourceFilePath into the folder that PreInit emptied.
            fini.SourceFolder = Paths.SourceFilePath
            fini.DestinationFolder = Paths.WorkingFolder
            fi = New Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fini.FileInfosList.Add(fi)
            fi = New Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_2"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_2"))
            fini.FileInfosList.Add(fi)
            Plugin.Base.Component.FileSystem.FileCopy(fini, False)

            ' Opens the first copied file by looking up its resource key in Paths, with Exclusive
            ' set to False; later phases rely on it being the current database.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch wex As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            'rethrow de l'exception d'origine
            Throw

        Catch ex As Exception
            'Création d'une WindowsApplicationException avec deux parametres
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " _
             & Me.GetType().ToString(), ex)
            'Positionnement du numéro de l'exception
            newEx.ErrorNumber = enuExceptionNumber.AU1x8210_init_error
            'Trace Error
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            'Throw de la nouvelle exception
            Throw newEx

        Finally
            ' Runs on success and on failure alike and drops the last FileInfos reference.
            fi = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Needs the database opened in Init, because it selects a table and reads fields through the
    ''' current Access application.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            Dim RdyState As Plugin.Base.AssignedUnit.ReadyState

            RdyState = My.Component.InitComplete.CommonTasks
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return RdyState
            End If

            ' Selects the resource-named table in the database window; the final True is Access's
            ' InDatabaseWindow argument.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, _
            My.Component.Resources.AuResources.GetStringValue("var_TableSelected"), True)
            ' The contacts table's field list is captured here as the reference for PreTest's
            ' FieldTableOK check.
            InitFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), Tools.Common.paramField.name, True)
            RdyState = My.Component.InitComplete.FinalTasks
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return RdyState
            End If


        Catch wex As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            'rethrow de l'exception d'origine
            Throw

        Catch ex As Exception
            'Création d'une WindowsApplicationException avec deux parametres
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " _
             & Me.GetType().ToString(), ex)
            'Positionnement du numéro de l'exception
            newEx.ErrorNumber = enuExceptionNumber.AU1x8210_initcomplete_error
            'Trace Error
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            'Throw de la nouvelle exception
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs six readiness checks in a fixed order and returns the first non-Ok state, so a later
    ''' check never runs against a database an earlier check rejected.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim RdyState As Plugin.Base.AssignedUnit.ReadyState

            RdyState = My.Component.PreTest.CommonTasks()
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return RdyState
            End If

            ' Activates the application before the checks that inspect the open database.
            My.Component.ApplicationManager.Activate()

            ' Checks that the working copy opened in Init is still the open database before
            ' anything looks at its objects.
            RdyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return RdyState
            End If

            RdyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)

            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return RdyState
            End If

            ' Runs after the table is known to exist and before the mode and field checks, which
            ' inspect that table.
            RdyState = My.Component.PreTest.IsInEditMode(False)
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return RdyState
            End If

            RdyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return RdyState
            End If

            ' Compares the table's current fields with the list captured in InitComplete.
            RdyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), InitFieldTable)
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return RdyState
            End If

            RdyState = My.Component.PreTest.FinalTasks()
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return RdyState
            End If

        Catch wex As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            'rethrow de l'exception d'origine
            Throw

        Catch ex As Exception
            'Création d'une WindowsApplicationException avec deux parametres
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré-test de la classe : " _
             & Me.GetType().ToString(), ex)
            'Positionnement du numéro de l'exception
            newEx.ErrorNumber = enuExceptionNumber.AU1x8210_pretest_error
            'Trace Error
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            'Throw de la nouvelle exception
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Grades only by the number of records in the contacts table. Both outcomes return an Ok
    ''' ReadyState, and the grade travels in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' A new Result is made on every call, so nothing from an earlier run leaks into this one.
        result = New Plugin.Interfaces.AssignedUnit.Result()

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' Test 3
            Dim nbRecord As Integer
            ' Opens the contacts table by its resource name in the current database.
            Dim rsContacts = My.Component.ApplicationManager.Application.CurrentDb().OpenRecordset(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"))
            Try
                nbRecord = rsContacts.RecordCount
            Finally
                ' Closing in Finally releases the recordset even when reading RecordCount throws,
                ' and the count has already been copied to nbRecord.
                rsContacts.Close()
            End Try
            ' Any count other than 63 fails. With 62 or 64 records, for example, only the failure
            ' message is set, and Score stays as the new Result left it.
            If nbRecord <> 63 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                ' A failed grade still returns Ok, because the outcome is carried by result and
                ' not by the ReadyState.
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the table holds exactly 63 records.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch wex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Trace

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            'rethrow de l'exception d'origine
            Throw

        Catch ex As Exception
            'Création d'une windowsApplicationException
            'Le message doit être unique pour tous les Test/preinit/init/initcomplete/pretest/test/testcomplete
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase du test de la classe : " _
             & Me.GetType().ToString(), ex)
            'Positionnement du numéro de l'exception
            'Le numéro doit être le même que défini dans le fichier de ressource du projet
            newEx.ErrorNumber = enuExceptionNumber.AU1x8210_test_error
            'Trace Error
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            'Throw de la nouvelle exception
            Throw newEx

        End Try

        ' The extra "Ok" argument marks the passing exit in the trace, just as the failing exit
        ' passes its resource key.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Test Ok
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes down in a fixed order: it restores database settings, closes the working file and the
    ''' other files, restores user settings, closes every file in the working folder, then runs the
    ''' final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim RdyState As Plugin.Base.AssignedUnit.ReadyState

            RdyState = My.Component.TestComplete.CommonTasks()

            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None, the working folder's files are still closed
                ' first. A close failure is returned in place of the original state, and otherwise
                ' the original None is returned.
                If RdyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim RdyStateClose As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If RdyStateClose.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return RdyStateClose
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return RdyState
            End If


            ' Database parameters are restored before the working file is closed, while it is
            ' still the open database.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' Closes the copy that Init opened, found by the same resource key.
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            RdyState = My.Component.TestComplete.CloseOtherFiles()
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return RdyState
            End If

            ' Uses the userParameters object filled by SaveParamUser in PreInit.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Runs again after the other closes, so any file still open in the working folder is
            ' closed before finalTasks.
            RdyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If RdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return RdyState
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)


        Catch wex As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            'rethrow de l'exception d'origine
            Throw

        Catch ex As Exception

            'Création d'une WindowsApplicationException avec deux parametres
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " _
             & Me.GetType().ToString(), ex)
            'Positionnement du numéro de l'exception
            newEx.ErrorNumber = enuExceptionNumber.AU1x8210_testcomplete_error
            'Trace Error
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            'Throw de la nouvelle exception
            Throw newEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region


End Class
