' Runs one assigned unit through its lifecycle phases against a Microsoft Access database. PreInit
' checks resources and the application and stores the user parameters, Init copies a source file
' into the working folder and opens it, and InitComplete opens the form and records the table's
' field names and the form's controls. PreTest runs a chain of checks, including a comparison with
' what InitComplete recorded, and TestComplete restores parameters and closes files. Each phase
' returns the first non-Ok ReadyState it gets from a My.Component helper, or the base class result
' if every step passes. The phases share userParameters, initFieldTable and initControlForm, so
' they must run on the same instance, with InitComplete before PreTest.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports Microsoft.Office.Interop.Access

Friend Class AU1x8305
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The same instance is given to SaveRegistryValues, SaveParamUser and FinalTasks in PreInit,
    ''' and to RestoreParamDatabase and RestoreParamUser in TestComplete, so it must stay alive
    ''' between those phases.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Replaced in InitComplete by the table's field names, then handed to FieldTableOK in PreTest
    ''' as the reference list.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Each entry is a two-element array of control name then runtime type name, appended in
    ''' InitComplete and read by ControlFormOK in PreTest; nothing here clears it, so a second
    ''' InitComplete call on the same instance adds the controls again.
    ''' </summary>
    Private initControlForm As New List(Of String())

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ' Should be used inside Each AssignedUnit 
    Protected Property Paths() As Paths
        Get
            ' Reads the base class's pioPaths through this typed view; DirectCast throws
            ' InvalidCastException if pioPaths holds an object that is not a Paths, and passes
            ' Nothing through unchanged.
            Return DirectCast(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            ' Writes back into the shared base field, so the base class and this class see the
            ' same Paths object.
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "Public"

    ''' <summary>
    ''' Steps run in a fixed order: resources, application state, clearing the working folder, then
    ''' saving and final tasks with userParameters. The working folder is emptied only after both
    ''' checks pass.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim myReadyState As ReadyState

            ' Initilisation des ressources
            myReadyState = My.Component.PreInit.initAU(Me.Resources)

            ' A failed resource load stops the phase before the application check, and that
            ' failing state is returned to the caller as it is.
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState

            End If

            ' Etat de l'application
            myReadyState = My.Component.PreInit.IsValidApplication

            ' An invalid application state returns before the working folder is emptied and before
            ' any user parameter is saved.
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState

            End If

            ' purge le répertoire temporaire
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Sauvegarde des paramètres utilisateur dans la base de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Tâches communes
            My.Component.PreInit.CommonTasks()

            ' Sauvegarde des paramètres utilisateurs dans la table des paramètres 
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Tâches finales
            My.Component.PreInit.FinalTasks(userParameters)

        Catch architectureEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A bare Throw keeps the original stack trace, and exceptions already of the
            ' architecture type are passed up unwrapped so their own ErrorNumber is kept.
            Throw

        Catch frameworkEx As Exception

            ' Any other exception is wrapped with the original as InnerException, so callers only
            ' ever receive WindowsApplicationException from this phase.
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, frameworkEx)
            ' The phase-specific number lets a handler tell which lifecycle phase failed without
            ' parsing the message.
            exception.ErrorNumber = enuExceptionNumber.AU1x8305_preinit_error

            ' Logged before the end trace and rethrow, so the error appears in the trace output
            ' even if the caller swallows it.
            Trace.TraceError("Error : " & exception.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw exception

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' On success the final state comes from the base class, not from the helper calls above.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the file named by resource File_SourceName_1 from Paths.SourceFilePath into
    ''' Paths.WorkingFolder under the name File_DestinationName_1, then opens that copy in Access.
    ''' The database is opened only after the copy, so the working copy is what gets used.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim myFileInfos As FileInfos

        Try

            Dim myReadyState As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return myReadyState

            End If

            'Copy the file form the source folder to the working one
            Dim myFolderInfos As New FolderInfos With {.SourceFolder = Paths.SourceFilePath,
                                           .DestinationFolder = Paths.WorkingFolder}

            ' The source and destination names come from the unit's resources, so changing which
            ' file is used needs no code change here.
            myFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            ' The folder pair carries a list of files, and this unit adds exactly one.
            myFolderInfos.FileInfosList.Add(myFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos, False)

            ' Paths is indexed with the same key used for the destination resource name, and the
            ' database found there is opened as the current Access database.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

            My.Component.Init.FinalTasks()

        Catch architectureEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch frameworkEx As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, frameworkEx)
            exception.ErrorNumber = enuExceptionNumber.AU1x8305_init_error

            Trace.TraceError("Error : " & exception.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw exception

        Finally

            ' Finally runs on success, early return and throw alike, so the local reference is
            ' dropped on every exit path.
            myFileInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Opens the form named by Var_Form, then records the field names of the Var_Table table and
    ''' every control of the open form. PreTest compares against these records, so they describe the
    ''' state right after initialisation.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Dim myForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim myControl As Microsoft.Office.Interop.Access.Control = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim myReadyState As ReadyState = My.Component.InitComplete.CommonTasks()

            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Return myReadyState

            End If

            'Open the Form 
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            ' The form must be open before Forms.Item can find it below, because that collection
            ' only holds open forms.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcFormView.acNormal)

            'Fields list of the table
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.NAME, True)

            'Controls list of the form
            myForm = My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            ' The index runs from 0 to Count - 1; a form with no controls leaves initControlForm
            ' unchanged. For example, a form with three controls adds three entries.
            For index = 0 To myForm.Controls.Count - 1
                myControl = myForm.Controls.Item(index)

                ' Stores the name and the runtime type name as a pair, e.g. one array per control,
                ' which ControlFormOK later matches against the live form.
                initControlForm.Add(New String() {myControl.Name, myControl.GetType.Name})
            Next

            ' Runs only after both records are filled, so a failure here still leaves the captured
            ' lists in place.
            myReadyState = My.Component.InitComplete.FinalTasks()
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Return myReadyState

            End If

        Catch architectureEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch frameworkEx As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, frameworkEx)
            exception.ErrorNumber = enuExceptionNumber.AU1x8305_initcomplete_error

            Trace.TraceError("Error : " & exception.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw exception

        Finally

            ' Both COM references are released on every exit path, including when a check returns
            ' early.
            myForm = Nothing
            myControl = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Checks run in order and stop at the first failure: window activation, open database, table
    ''' and form existence, form open and active, edit mode, view mode of form and table, form
    ''' source, then the table fields and form controls recorded in InitComplete. Later checks rely
    ''' on earlier ones; an object cannot be checked for being opened or activated before it is
    ''' known to exist.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim myReadyState As ReadyState = My.Component.PreTest.CommonTasks()

            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

            'passage en mode fenêtre
            My.Component.ApplicationManager.Activate()

            ' Uses the same Paths key as Init, so it checks that the database Init opened is still
            ' the open one.
            myReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

            'Table 
            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If


            'Form exists
            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

            'Form opened
            myReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

            'Activate the form
            myReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

            'Mode edition ?
            myReadyState = My.Component.PreTest.IsInEditMode(False)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

            'Form Mode 
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

            ' The table's mode is checked after the form's, so a form problem is reported first
            ' when both fail.
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

            'Form comparison (name, caption, source object, pk field, pusn field)

            myReadyState = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SourceForm"))
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

            ' Compares the live table with initFieldTable, so the result is only meaningful if
            ' InitComplete ran earlier on this instance.
            myReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

            ' Same reliance on InitComplete: initControlForm holds the control name/type pairs
            ' recorded there.
            myReadyState = My.Component.PreTest.ControlFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), initControlForm)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

            myReadyState = My.Component.PreTest.FinalTasks()
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState

            End If

        Catch architectureEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch frameworkEx As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, frameworkEx)
            exception.ErrorNumber = enuExceptionNumber.AU1x8305_pretest_error

            Trace.TraceError("Error : " & exception.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw exception

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Restores the database parameters, closes the working database, closes other files, restores
    ''' user parameters, closes all files in the working folder, then runs final tasks. The working
    ''' database is closed only after the database parameters are restored.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'common tasks
            Dim myReadyState As ReadyState = My.Component.TestComplete.CommonTasks()
            ' A non-Ok state from the common tasks skips every restore and close step below.
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                ' Only a None state triggers a clean-up of the files in the working folder before
                ' returning; other non-Ok states return at once.
                If myReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    'close all files in JALRALOR_Tools before exiting
                    'close all office files contained in JALRALOR_ToolsX
                    Dim myReadyState2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    ' If the clean-up itself fails, its state is returned in place of the original
                    ' None state.
                    If Not myReadyState2.ReadyState = ReadyState.EnuReadyState.Ok Then

                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return myReadyState2

                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                ' Reached for any non-Ok state other than a failed clean-up, and returns the
                ' common-tasks state unchanged.
                Return myReadyState

            End If

            'restore user params
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'Close the work form
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            'Close all other forms
            myReadyState = My.Component.TestComplete.CloseOtherFiles()
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return myReadyState

            End If

            ' User parameters are restored only after the other files are closed successfully.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'close all files in JALRALOR_Tools before exiting
            'close all office files contained in JALRALOR_ToolsX
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return myReadyState

            End If

            ' Gets the same working folder that PreInit emptied and Init copied the file into.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch architectureEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch frameworkEx As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, frameworkEx)
            exception.ErrorNumber = enuExceptionNumber.AU1x8305_testcomplete_error

            Trace.TraceError("Error : " & exception.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw exception

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

#End Region

#Region "Enum"

    ''' <summary>
    ''' One distinct error number per lifecycle phase, set as ErrorNumber on wrapped exceptions so
    ''' logs and callers can tell which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU1x8305_preinit_error = 74685404
        AU1x8305_init_error = 74685405
        AU1x8305_initcomplete_error = 74685406
        AU1x8305_pretest_error = 74685407
        AU1x8305_test_error = 74685408
        AU1x8305_testcomplete_error = 74685409

    End Enum

#End Region

End Class
