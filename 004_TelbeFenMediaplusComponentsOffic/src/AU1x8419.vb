' Runs one Access exercise through the client's lifecycle of phases. PreInit loads resources,
' checks the application, empties the working folder and saves settings into userParameters. Init
' copies a source database into the working folder and opens it. InitComplete opens the configured
' report in Design view and records the table's field names. PreTest then checks the database,
' table, report, group header section and its text box and label one gate at a time, and Test
' compares the text box's font size and text alignment with the label's. TestComplete restores the
' saved settings, closes files and empties the working folder, and every phase wraps unexpected
' exceptions in a WindowsApplicationException with a phase-specific error number.
Imports TelbeFen
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

''' <summary>
''' Concrete assigned unit. The base AssignedUnitModel holds pioPaths and supplies the ReadyState
''' each phase returns when it finishes without an early exit.
''' </summary>
Friend Class AU1x8419 : Inherits AssignedUnitModel

    ' Variables nécessaires à la AU
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Helper used twice: to empty the working folder in PreInit and to read the table's field
    ''' names in InitComplete.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the table's field names. PreTest
    ''' passes it to FieldTableOK, so it holds real data only once InitComplete has run on this
    ''' instance.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString

    ''' --------------------------------------------------------
    ''' Nom	            : Guid
    ''' Description   	: Accesseur du Guid de la AU
    ''' 
    ''' --------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' --------------------------------------------------------
    ''' Nom	            : Paths
    ''' Type	        : Membre de Classe
    ''' Description   	: Getter/Setter des chemins fichiers pour un accès facile lors du développement
    ''' 
    ''' --------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Casts the base field to the component-specific Paths type so callers can use
            ' WorkingFolder, SourceFilePath and the string indexer; CType throws
            ' InvalidCastException if pioPaths holds another type. Shadows only hides the base
            ' member when the call is made through this class's type.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' Writes back into the base field, so base-class code and this property always share
            ' the same Paths object.
            pioPaths = Value
        End Set
    End Property

    ''' --------------------------------------------------------
    ''' Nom		    : preInit()
    ''' Paramètres :
    ''' Description 	: la - préInitialisation du déroulement de la AU concrète.
    '''                   Cette méthode est exécutée par le client juste avant la méthode initialize.
    ''' --------------------------------------------------------
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        ' Each DebutTrace is paired with a FinTrace on every exit path below: early return,
        ' rethrow, wrapped throw and normal return.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        ' Any step that returns a non-Ok ReadyState stops the phase at once, and that state is
        ' handed back to the client unchanged.
        Try
            ' Initialisation des ressources de la AU
            Dim rks As Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' If resources fail to load, the remaining steps are skipped, so the working folder is
            ' not emptied and no settings are saved.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rks
            End If

            ' Vérification et ouverture Microsoft
            rks = My.Component.PreInit.IsValidApplication()
            ' The application check runs before any file or settings work, so a missing or invalid
            ' Access instance leaves the machine untouched.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rks
            End If

            ' Effacer le contenu du répertoire temporaire
            ' Nécessaire pour l'initialisation crétaine de la AU
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Sauvegardes
            My.Component.PreInit.SaveRegistryValues(userParameters)
            ' userParameters is filled here and by SaveParamUser. The same object is later passed
            ' to RestoreParamDatabase and RestoreParamUser in TestComplete, so it must stay the
            ' same instance between phases.
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Final pre-initialisation tasks also receive userParameters and run only after every
            ' save step above has completed.
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown with a bare Throw, which keeps its stack
            ' trace and its own ErrorNumber rather than wrapping it a second time.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped, with the original kept as the inner exception, so
            ' the client only ever sees WindowsApplicationException from this phase.
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString), ex)
            ' The phase-specific number lets the client tell which phase failed without parsing
            ' the message text.
            wae.ErrorNumber = enuExceptionNumber.AU1x8419_preinit_error
            ' The wrapped exception is logged before it is thrown, so the details are recorded
            ' even if the caller swallows it.
            Trace.TraceError("Error : " & wae.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the phase defers to the base implementation for its ReadyState instead of
        ' building an Ok state here.
        Return MyBase.PreInit()
    End Function

    ''' --------------------------------------------------------
    ''' Nom		    : Init()
    ''' Paramètres :
    ''' Description 	: Initialisation du déroulement de la AU concrète
    '''                   Cette méthode est exécutée par le client juste avant la méthode TEST
    ''' --------------------------------------------------------
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear it.
        Dim fis As Base.Component.FileInfos
        Try

            ' Init's common tasks take the unit's resource set; a non-Ok result stops the phase
            ' before any file is copied.
            Dim rks As Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return rks
            End If

            ' Copy files into Working folder
            Dim fos As New Base.Component.FolderInfos
            ' The copy goes from the source location into the working folder that PreInit emptied,
            ' so the exercise always starts from a fresh copy of the database.
            fos.SourceFolder = Paths.SourceFilePath
            fos.DestinationFolder = Paths.WorkingFolder

            ' Source and destination names come from resource keys. The same
            ' File_DestinationName_1 key is used with the Paths indexer to open the copy here, to
            ' check it in PreTest and to close it in TestComplete, so all of these must agree.
            fis = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fos.FileInfosList.Add(fis)

            ' The copy must complete before the database is opened, because OpenCurrentDatabase
            ' works on the copied file in the working folder.
            Base.Component.FileSystem.FileCopy(fos, False)

            ' Ouvrir le fichier working
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' Final initialisation tasks run only after the working database is open in Access.
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8419_init_error
            Trace.TraceError("Error : " & wae.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Clears the local reference on success and on failure alike.
            fis = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' As in PreInit, a successful phase returns the base class's ReadyState.
        Return MyBase.Init
    End Function

    ''' --------------------------------------------------------
    ''' Nom		    : InitComplete()
    ''' Paramètres :
    ''' Description 	: Etape Intermédiaire, Initialisation de fin du déroulement de la AU concrète
    '''                   Cette méthode est exécutée par le client juste avant la méthode TEST
    ''' --------------------------------------------------------
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        ' This phase prepares the objects that the later checks and the test rely on.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            ' Execution des tâches communes à toutes les AUs
            Dim rks As Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            ' A non-Ok result from the common tasks skips the report and field setup, so
            ' initFieldTable stays empty.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rks
            End If


            ' Toutes les tâches spécifiques à cette AU
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            ' After the report is selected in the database window, it is opened in Design view.
            ' PreTest later checks the report's view with IsValidMode, and Test reaches the report
            ' through the Reports collection, which lists open reports only.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign)
            ' Records the table's field names at this point. PreTest compares the table's current
            ' fields with this list through FieldTableOK.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' fin AU XXXX

            ' Execution des tâches communes à toutes les AUs
            rks = My.Component.InitComplete.FinalTasks()
            ' The closing common tasks can still veto the phase after the report is open.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rks
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8419_initcomplete_error
            Trace.TraceError("Error : " & wae.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' --------------------------------------------------------
    ''' Nom		    : PreTest
    ''' Paramètres	:
    ''' Description	: Pré-Test de la AU concrète.
    '''                   Cette méthode est appelée par le client juste avant la méthode Test.
    ''' --------------------------------------------------------

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        ' Each gate below returns its non-Ok state as soon as it fails, so the client reports only
        ' the first problem found, in this order.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            Dim rks As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            ' The common pre-test tasks must pass before Access is brought to the foreground.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            ' Ouverture Access
            My.Component.ApplicationManager.Activate()

            ' Verification ouverture base
            rks = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Checks that the file open in Access is the working copy from Init, looked up through
            ' the same Paths key.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            ' Checks that the exercise table exists before the report checks, which refer to it.
            rks = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            ' Vérifie l'existence du report
            rks = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            ' The report must exist before its opened, activated and view states can be checked.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            ' Vérifie l'ouverture du Report
            rks = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            ' Test reads the report through Application.Reports, which lists open reports only, so
            ' this check must pass first.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            rks = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            ' Requires the report to be the active object, not merely open.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            ' est on en mode edition
            rks = My.Component.PreTest.IsInEditMode(False)
            ' Edit-mode check with the flag as given; a non-Ok result stops before the view
            ' checks.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            ' Est on dans la bonne Vue (Création)
            rks = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The table and the report are each checked for the expected view, one call per object
            ' type.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            ' Est on dans la bonne Vue (Création)
            rks = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            ' Same view check for the report, which InitComplete opened in Design view.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            ' Checks that the report and the exercise table still match as a source pair before
            ' the section and control checks.
            rks = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            '  ligne ajoutee pour les AU deja cree et modifiee
            rks = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header)
            ' Test indexes this exact section, so its absence is reported here as a ReadyState
            ' rather than surfacing later as a wrapped test_error.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            rks = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_FieldName"), Microsoft.Office.Interop.Access.AcControlType.acTextBox)
            ' The text box named by Var_FieldName must be in the group header, because Test looks
            ' it up there by name and casts it to TextBox.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            rks = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_ControlName"), Microsoft.Office.Interop.Access.AcControlType.acLabel)
            ' The label named by Var_ControlName must be in the same section, because Test casts
            ' it to Label and compares it with the text box.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If


            ' Compares the table's current fields with the list recorded in InitComplete. If that
            ' phase did not run, the list passed here is the empty initial one.
            rks = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

            ' Execution des tâches communes à toutes les AUs
            rks = My.Component.PreTest.FinalTasks()
            ' Closing common tasks are the last gate before the phase is accepted.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rks
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8419_pretest_error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' --------------------------------------------------------
    ''' Nom		    : Test
    ''' Paramètres	:
    ''' Description	:
    ''' --------------------------------------------------------
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        ' Début bloc code à placer où l’utilisateur est en attente de fin d’exécution

        Dim mTextBox As Microsoft.Office.Interop.Access.TextBox = Nothing
        ' Declared before the Try so the Finally block can clear both references on every exit
        ' path.
        Dim mLabel As Microsoft.Office.Interop.Access.Label = Nothing

        ' The ByRef result is replaced before the Try, so the caller gets a fresh Result object
        ' even when the test throws.
        result = New Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")


        Try
            Dim mSection As Microsoft.Office.Interop.Access.Section
            ' Fetches the group level 1 header of the open report, found by the resource name. A
            ' missing report or section throws and is wrapped as test_error.
            mSection = CType(My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report")).Section(Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header), Microsoft.Office.Interop.Access.Section)
            ' Controls are found by name through the _Section interface. The casts throw
            ' InvalidCastException if the named control is of another type, and that is also
            ' wrapped as test_error.
            mTextBox = CType(CType(mSection, Microsoft.Office.Interop.Access._Section).Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_FieldName")), Microsoft.Office.Interop.Access.TextBox)
            mLabel = CType(CType(mSection, Microsoft.Office.Interop.Access._Section).Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.Label)


            ' Passes only when both properties match; Or evaluates both comparisons. Example: text
            ' box and label both at FontSize 11 but with different TextAlign values gives True =
            ' False for the second comparison, so the failure message is set.
            If (CType(mTextBox, Microsoft.Office.Interop.Access._Textbox).FontSize = CType(mLabel, Microsoft.Office.Interop.Access._Label).FontSize) = False Or (CType(mTextBox, Microsoft.Office.Interop.Access._Textbox).TextAlign = CType(mLabel, Microsoft.Office.Interop.Access._Label).TextAlign) = False Then

                ' A wrong answer is a result, not an error: a message is set but no score is
                ' given.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")

                ' The extra trace argument records which response key ended the test.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")

                ' Returns Ok even though the check failed, so the client treats it as a completed
                ' test; the Finally block still runs before returning.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The score is set only when both properties match, so there is no partial credit.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException(("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8419_test_error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            ' Runs on every exit path, including the early failure return and both throw paths.
            mTextBox = Nothing
            mLabel = Nothing
        End Try
        ' Fin bloc code à placer où l’utilisateur est en attente de fin d’exécution
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test builds its own Ok state instead of calling the base
        ' implementation.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' --------------------------------------------------------
    ''' Nom		    : TestComplete
    ''' Paramètres :
    ''' Description 	: Passage à l'état TestComplete de la AU, cad relançable par le client..
    ''' 		        Cette méthode est appelée par le client lorsqu'il veut soit quitter la AU soit la relancer
    ''' --------------------------------------------------------
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        ' Tears down in a set order: restore database parameters, close the working file, close
        ' other files, restore user parameters, close the working-folder files, then empty the
        ' folder.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            ' Restauration, fermeture fichier 
            Dim rks As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' Any non-Ok state from the common tasks ends the phase before anything is restored.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state first closes the files in the working folder; any other
                ' non-Ok state is returned directly.
                If rks.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Met fin au déroulement de la relance de la AU.
                    ' (Ne ferme pas les fichiers et ne restaure pas les variables de registre)
                    Dim rksCancel As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    ' If closing those files fails, its state is returned instead of the original
                    ' None state.
                    If rksCancel.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rksCancel
                    End If
                End If
                ' The None state from CommonTasks is returned to the client after the files are
                ' closed.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rks
            End If

            ' Uses the same userParameters object filled in PreInit, so a restore only has data if
            ' PreInit ran on this instance.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' Closes the working database through the same Paths key used to open it in Init.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' Other open files are closed before the user parameters are restored; a non-Ok result
            ' stops the teardown here.
            rks = My.Component.TestComplete.CloseOtherFiles()
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rks
            End If

            ' User parameters are restored only after the working database and other files are
            ' closed.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Fermeture des fichiers cree dans le working pendant le deroulement de la AU
            rks = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' Sweeps any remaining files in the working folder; it must succeed before the folder
            ' is emptied.
            If rks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rks
            End If

            ' Vidage du répertoire temporaire
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException
            wae = New WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8419_testcomplete_error
            Trace.TraceError("Error : " & wae.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base class supplies the final ReadyState once the teardown has completed.
        Return MyBase.TestComplete()
    End Function

#Region "enuExceptionNumber"

    ''' <summary>
    ''' One error number per phase, set in that phase's catch block on the wrapped exception; being
    ''' Private, these values are used only inside this class.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8419_preinit_error = 74685540
        AU1x8419_init_error = 74685541
        AU1x8419_initcomplete_error = 74685542
        AU1x8419_pretest_error = 74685543
        AU1x8419_test_error = 74685544
        AU1x8419_testcomplete_error = 74685545
    End Enum
#End Region

End Class
