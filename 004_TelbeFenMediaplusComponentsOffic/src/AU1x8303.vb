' Runs one graded Access 2016 exercise through the host's lifecycle phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Each phase overrides AssignedUnitModel and returns
' a ReadyState. PreInit empties the working folder and captures settings into userParameters. Init
' copies the exercise database into that folder and opens it, and InitComplete opens the form and
' records the table's field names and the form's controls. PreTest checks the live database
' against those recorded lists, Test grades the form's record source, and TestComplete restores
' the saved settings and closes files.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions

''' <summary>
''' Unite affectee Office 2016 Access 1x8303
''' </summary>
Friend Class AU1x8303
    Inherits AssignedUnitModel

#Region " Private variables "

    ''' <summary>
    ''' Error numbers attached to the WindowsApplicationException that a phase raises when it wraps
    ''' an unexpected exception. Each phase's general Catch sets its own member, so a logged error
    ''' tells which phase failed. The values are consecutive in lifecycle order, from pre-init to
    ''' test-complete.
    ''' </summary>
    Private Enum enuExceptionNumber As Int32
        ''-----------------------------
        ''[Mediaplus:Messages]
        ''Aucun message
        ''[/Mediaplus:Messages]
        ''-----------------------------
        [AU1x8303_preinit_error] = 74685392
        [AU1x8303_init_error] = 74685393
        [AU1x8303_initcomplete_error] = 74685394
        [AU1x8303_pretest_error] = 74685395
        [AU1x8303_test_error] = 74685396
        [AU1x8303_testcomplete_error] = 74685397
    End Enum

    ''' <summary>
    ''' Paramètres utilisateur
    ''' </summary>
    Private userParameters As New UserParameters

    ''' <summary>
    ''' tools
    ''' </summary>
    Private common As New Tools.Common

    ''' <summary>
    ''' tools
    ''' </summary>
    Private dialogbox As New DialogBox

    ''' <summary>
    ''' initial Fields Table
    ''' </summary>
    ''' <remarks>init[0] -> name, init[1] -> type</remarks>
    Private initFieldTable As New MyListOfString

    ''' <summary>
    ''' initial Controls Form
    ''' </summary>
    ''' <remarks> init[0] -> name, init[1] -> type </remarks>
    Private initControlForm As New List(Of String())

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Obtient l'identifiant de l'unité affectée
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Obtient ou définit l'objet qui contient les chemins et noms de fichiers
    ''' </summary>
    Protected Overloads Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            ' Narrows the base-class pioPaths object to the Access-specific Paths type so its
            ' WorkingFolder, SourceFilePath and default indexer can be used. DirectCast raises
            ' InvalidCastException if pioPaths holds a different type, and Nothing passes through
            ' unchanged.
            Return DirectCast(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            ' Stores straight into the base field, so the base class and this class always read
            ' the same Paths object.
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes d'interface "

    ''' <summary>
    ''' Pré-initialisation de la classe d'unité affectée
    ''' </summary>
    ''' <returns>Indique si la classe est prête</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit from this method below, whether Return or Throw, calls FinTrace first, so
        ' each DebutTrace has a matching end entry in the trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'pre-initialisation
            Dim RS As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Phase pattern used throughout: a helper returns a ReadyState, and anything other
            ' than Ok stops the phase at once and is handed back to the caller unchanged, so later
            ' steps never run on a failed precondition.
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return RS
            End If

            'Vérifie la version de l'office
            RS = My.Component.PreInit.IsValidApplication
            ' Only after resource loading succeeds is the installed Office application checked, so
            ' a version mismatch stops PreInit before any file or setting is touched.
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return RS
            End If

            'Vide le répertoire de travail
            common.emptyTheFolder(Paths.WorkingFolder)

            ' The registry values go into userParameters, which this instance keeps for its whole
            ' lifetime; TestComplete later passes the same object to RestoreParamDatabase and
            ' RestoreParamUser. Capturing here, ahead of CommonTasks, means the values are read
            ' before the common tasks run.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'mise en place des tâches communes.
            My.Component.PreInit.CommonTasks()

            'Sauvegarde des registres utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)

            'tâches finales
            My.Component.PreInit.FinalTasks(userParameters)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows with the original stack trace and error number intact. This
            ' Catch must stay before the general Exception Catch, or the general one would take
            ' these exceptions and re-wrap them.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name as context and the original as
            ' inner exception, tagged with this phase's error number, logged, and then thrown.
            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.[AU1x8303_preinit_error]
            Trace.TraceError("Error : " + Exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The class's own steps have succeeded, so the ReadyState finally returned is whatever the
        ' base implementation reports.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialisation de la classe d'unité affectée
    ''' </summary>
    ''' <returns>Indique si la classe est prête</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it on every exit path.
        Dim FromTo As FileInfos
        Try

            'tâches communes
            Dim RS As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return RS
            End If

            'copie le fichier
            Dim ArgFolderInfos As New FolderInfos()
            ' The file is copied from the source folder into the working folder that PreInit
            ' emptied, so a copy from an earlier run is not left behind.
            ArgFolderInfos.SourceFolder = Paths.SourceFilePath
            ArgFolderInfos.DestinationFolder = Paths.WorkingFolder
            FromTo = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                                   My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ArgFolderInfos.FileInfosList.Add(FromTo)
            ' The copy is described by a FolderInfos holding one source/destination name pair read
            ' from resources. The database then opened is the copied file in the working folder,
            ' reached through the Paths indexer with the same key, not the source original, and it
            ' is opened non-exclusively.
            FileSystem.FileCopy(ArgFolderInfos, False)

            'ouverture de la base de données
            ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            'tâches finales
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.[AU1x8303_init_error]
            Trace.TraceError("Error : " + Exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Exc
        Finally
            ' Finally runs on the early Return as well as on success and exceptions.
            FromTo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Init's final state comes from the base class once the copy, open and final tasks have
        ' completed.
        Return MyBase.Init()

    End Function

    ''' <summary>
    '''  Terminer l'initialisation de la classe d'unité affectée
    ''' </summary>
    ''' <returns>Indique si la classe est prête</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' The form and control references live outside the Try so the Finally block can drop them
        ' on every exit.
        Dim form As Microsoft.Office.Interop.Access.Form = Nothing
        Dim ctr As Microsoft.Office.Interop.Access.Control = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'tâches communes
            Dim RS As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return RS
            End If

            'ouverture de la Form
            ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            ' The form named by the Var_Form resource is selected in the database window and then
            ' opened in normal view with its own data-mode and window settings. Later phases
            ' depend on this: PreTest checks that this form is open and active, and Test reads its
            ' RecordSource.
            ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acNormal, System.Reflection.Missing.Value, System.Reflection.Missing.Value, Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal, System.Reflection.Missing.Value)

            'construit l'init pour le Pretest
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)


            ' Two baselines are built from the state right after opening. initFieldTable holds the
            ' field names of the Var_Table table, and this form reference is used to list the
            ' controls. PreTest passes both lists to FieldTableOK and ControlFormOK, so
            ' InitComplete must run before PreTest.
            form = ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            'ControlForm
            For i As Integer = 0 To form.Controls.Count - 1
                ' Controls are read by zero-based index up to Count - 1; a form with no controls
                ' leaves the list unchanged.
                ctr = form.Controls(i)
                ' Each entry is a two-element array, name then type name, matching the layout
                ' documented on the field. Entries are appended to the existing list, which is
                ' never cleared here, so each call of InitComplete adds another full set.
                initControlForm.Add(New String() {ctr.Name, ctr.GetType.Name})
            Next


            'tâches finales
            RS = My.Component.InitComplete.FinalTasks()
            ' Unlike Init, the final tasks here return a ReadyState, and a non-Ok value is passed
            ' back instead of the base result.
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return RS
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.AU1x8303_initcomplete_error
            Trace.TraceError("Error : " + Exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Exc
        Finally
            ' Setting these to Nothing only drops this method's references to the Access objects.
            form = Nothing
            ctr = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' InitComplete's result comes from the base implementation once its own steps succeed.
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Pré-teste la classe d'unité affectée
    ''' </summary>
    ''' <returns>Indique si la classe est prête</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'tâches communes
            Dim RS As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            ' PreTest is an ordered chain of gates, and the first one that is not Ok is returned
            ' as-is. The order runs from coarse to fine: application activated, database open,
            ' table, form and expected query present, form open and active, not in edit mode,
            ' valid modes, and finally the field and control lists. A failure is thus reported at
            ' the most basic check that fails.
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            '---Activer la fenêtre d'application
            ApplicationManager.Activate()

            'Vérifie si la base de données est ouverte
            RS = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' The same Paths key used by Init's OpenCurrentDatabase is used here, so this confirms
            ' the copied working database is the one open.
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            'Vérifie si la Table existe
            RS = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            'Vérifie si la Form existe
            RS = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            'Vérifie si la requête source attendue existe
            RS = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_EndSourceForm"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            ' The query named by Var_EndSourceForm must exist before the learner starts, because
            ' Test requires the form's RecordSource to equal this name for a pass.
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If


            'Vérifie si la Form est ouverte
            RS = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If


            'Vérifie si la Form est activée
            RS = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If


            'Vérifie que l'application n'est pas en mode édition
            RS = My.Component.PreTest.IsInEditMode(False)
            ' False is passed as the expected edit-mode state, so this gate passes when the
            ' application is not in edit mode.
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            'controle le mode pour la form
            RS = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If


            'controle le mode pour la table
            RS = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            'controle fieldTable 
            RS = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the table's current fields with the list InitComplete recorded. If
            ' InitComplete had not run, initFieldTable would still be the empty list created with
            ' the instance.
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            'controle initControlForm
            RS = My.Component.PreTest.ControlFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), initControlForm)
            ' Compares the form's current controls with the name/type pairs InitComplete
            ' collected.
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            'tâches finales
            RS = My.Component.PreTest.FinalTasks()
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.[AU1x8303_pretest_error]
            Trace.TraceError("Error : " + Exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All gates passed, so the base implementation supplies the returned state.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Vérifie le travail de l'apprenant
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Declared outside the Try so the Finally block can release it.
        Dim form As Microsoft.Office.Interop.Access.Form = Nothing

        'initialization of variable
        result = New AssignedUnit.Result()
        ' The ByRef result is replaced with a fresh Result before anything else, so the caller
        ' gets a new object even when grading later throws.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'controle if form change
            form = ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            'source of form is change ?
            If form.RecordSource.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Table").ToLower Then
                ' Both sides are lower-cased, so the match ignores case: if Var_Table were
                ' "Orders", a RecordSource of "orders" lands here. This check must come before the
                ' next one, because a source still equal to the table also differs from the
                ' expected query. Keeping it first gives the learner the specific
                ' Html_Response_SRF message instead of the generic one.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' Ready state Ok means the test ran, not that the learner passed; the grade
                ' travels in result.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'source of form is the expected one ?
            If form.RecordSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_EndSourceForm").ToLower Then
                ' Any other source that is not the expected query, compared without regard to
                ' case, gets Html_Response_B. Score is not set on either failing branch.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when RecordSource equals Var_EndSourceForm, ignoring case; this is the
            ' one path that awards the full score of 100.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.[AU1x8303_test_error]
            Trace.TraceError("Error : " + Exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Exc
        Finally
            form = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test does not call the base implementation; it reports Ok directly, with the grade
        ' carried in result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Methode appelee une fois que la classe est testee 
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'tâches communes
            Dim RS As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still needs the working folder's files closed
                ' before returning. If that close fails, its own state is returned in place of
                ' None; otherwise the original None is passed back below.
                If RS.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeRS As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeRS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeRS
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' For any non-Ok state, None included once its close step has succeeded, none of
                ' the restore or close steps below run.
                Return RS
            End If

            'restaure la base de données
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            'ferme tout autre document
            RS = My.Component.TestComplete.CloseOtherFiles()
            ' Only this close step and the final folder-wide close can stop TestComplete early;
            ' the restore and working-file close calls return nothing that is checked.
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RS
            End If

            'restaure les paramètres logiciels
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Ferme tous les fichiers d'JalraLor
            RS = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' Files in the working folder are closed after the user parameters are restored, and
            ' the folder is then passed to the final tasks.
            If RS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RS
            End If

            'tâches finales
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.[AU1x8303_testcomplete_error]
            Trace.TraceError("Error : " + Exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Once cleanup and restoration have finished, the base implementation supplies the state
        ' returned to the host.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
