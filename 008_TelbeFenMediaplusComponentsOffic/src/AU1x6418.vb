' Runs one Access exercise through the plug-in's phase cycle. PreInit empties the working folder
' and saves registry and user settings. Init copies one resource-named database into that folder
' and opens it. InitComplete opens a resource-named report in design view and records the field
' names of a resource-named table. PreTest then runs a fail-fast chain of checks, Test grades the
' conditional formatting of one text box in the report's detail section, and TestComplete restores
' the saved settings and closes the files. The userParameters and initFieldTable fields carry
' state between phases, so the phases must run in this order, and each phase wraps unexpected
' exceptions with its own error number.
Option Strict On
Option Explicit On

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports AccessInterop = Microsoft.Office.Interop.Access
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.My

''' <summary>
''' Each phase override ends by returning the matching base-class method's result, so when all of
''' its own steps succeed the base implementation decides the final ready state.
''' </summary>
Friend Class AU1x6418
    Inherits AssignedUnitModel

#Region "Attributes"

    ''' <summary>
    ''' One consecutive error number per phase, set on the wrapping exception so a logged error
    ''' tells which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6418_PreInit_Error = 44507159
        AU1x6418_Init_Error = 44507160
        AU1x6418_InitComplete_Error = 44507161
        AU1x6418_PreTest_Error = 44507162
        AU1x6418_Test_Error = 44507163
        AU1x6418_TestComplete_Error = 44507164
    End Enum

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and read back by
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete, so this same instance must
    ''' survive from the first phase to the last.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Replaced in InitComplete by the table's field-name list and passed to FieldTableOK in
    ''' PreTest; if PreTest ran without InitComplete it would still hold the empty list created
    ''' here.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths to expose the inherited pioPaths field typed as Component.Paths; with
    ''' Option Strict on, the CType throws if pioPaths holds an object of another type. Its default
    ''' indexer, keyed by a resource name such as "File_DestinationName_1", gives the path of the
    ''' working copy.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "Phases"

#Region "PréInit"
    ''' <summary>
    ''' Returns early with the failing state if the shared AU setup or the application check is not
    ''' Ok, and only then touches the file system and settings.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim returnReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'traitement commun
            returnReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' Every early return closes the trace first, so each DebutTrace stays paired with a
            ' FinTrace on all exit paths.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnReadyState
            End If

            '---------------------- dependances ------------------------
            returnReadyState = My.Component.PreInit.IsValidApplication
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnReadyState
            End If

            '---------------------------------------------------------

            'vidage du dossier
            Me.common.emptyTheFolder(Me.Paths.WorkingFolder)

            'sauvegarde des parametres de registre
            My.Component.PreInit.SaveRegistryValues(Me.userParameters)
            ' Registry values are saved before CommonTasks and user parameters after it, into the
            ' same userParameters object that TestComplete restores from.
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(Me.userParameters)
            My.Component.PreInit.FinalTasks(Me.userParameters)

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with a bare
            ' Throw, keeping its own error number and stack trace instead of being wrapped again.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' carrying this phase's error number, and it is logged before being thrown.
            Dim winExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - " _
                          & "initialisation de la classe : " & Me.GetType().ToString, ex)
            winExcept.ErrorNumber = enuExceptionNumber.AU1x6418_PreInit_Error
            Trace.TraceError("Error : " & winExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw winExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above returned Ok or completed without throwing.
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the exercise database from the source folder into the working folder and opens the
    ''' copy in the shared Access instance, which the later phases work on.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos
        Try

            Dim returnReadyState As ReadyState

            'traitement commun
            returnReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return returnReadyState
            End If

            'copie des fichiers 
            folderInfo = New FolderInfos
            ' The copy goes from the configured source file path into the same working folder that
            ' PreInit emptied.
            folderInfo.SourceFolder = Me.Paths.SourceFilePath
            folderInfo.DestinationFolder = Me.Paths.WorkingFolder

            ' Only one source and destination file pair is registered, and both names are read
            ' from the AU resources rather than fixed in code.
            fileInfo = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo, False)
            ' The Paths indexer resolves the destination resource key to the copied file, so the
            ' copy is opened rather than the source file.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"))

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim winExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                          & Me.GetType().ToString, ex)
            winExcept.ErrorNumber = enuExceptionNumber.AU1x6418_Init_Error
            Trace.TraceError("Error : " & winExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw winExcept
        Finally
            ' The Finally block clears both locals on every path, including the early return and
            ' the rethrows.
            fileInfo = Nothing
            folderInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Puts the report in design view and snapshots the table's field names before the learner
    ''' starts working.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Traitement commun
            Dim returnReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            returnReadyState = My.Component.InitComplete.CommonTasks()
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnReadyState
            End If
            'selection et ouverture de l'état
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            ' The report is first selected in the database window and then opened in design view,
            ' so it can be edited. Right after this, the table's field names are stored in
            ' initFieldTable, and PreTest later compares the table against that list.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcView.acViewDesign)

            'récupère la table des champs de la table
            Me.initFieldTable = Me.common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)


            'Traitement final
            returnReadyState = My.Component.InitComplete.FinalTasks()
            ' A non-Ok state from the final shared tasks is returned as is, and the base
            ' InitComplete is then not reached.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim winExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                          & Me.GetType().ToString, ex)
            winExcept.ErrorNumber = enuExceptionNumber.AU1x6418_InitComplete_Error
            Trace.TraceError("Error : " & winExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw winExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Checks the workspace before grading, stopping at the first check that is not Ok and
    ''' returning its state. The order matters: existence checks come before those that inspect the
    ''' same object, and the section check comes before the control check that looks inside that
    ''' section.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Traitement commun
            Dim returnReadyState As ReadyState
            returnReadyState = My.Component.PreTest.CommonTasks()
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'Mettre en premier plan l'application et l'activer (pour une manip de focus du html)
            My.Component.ApplicationManager.Activate()

            'vérifie que le fichier est ouvert
            'si non, affichage d'une msgbox et retour aux conseils
            'si oui, activation de l'application
            returnReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            ' If the working copy is no longer the open database, none of the object checks below
            ' are attempted.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'vérifie que la table existe 
            returnReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'vérifie que l'état existe 
            returnReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'vérifie que l'état est fermé 
            returnReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            ' The report must be closed before grading; this state is checked right after the
            ' report is known to exist.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'vérifie que l'état n'est pas actif et affichage d'une msgbox
            returnReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'vérifie que la table est fermeé 
            returnReadyState = My.Component.PreTest.IsInEditMode(False)
            ' IsInEditMode is called with False, so the check passes only when nothing is still
            ' being edited.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'vérifie que l'on est en mode changement pour la table
            returnReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            ' The table and the report are each checked with IsValidMode, one call per object
            ' type.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'vérifie que l'on est en mode changement pour l'état
            returnReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'vérifie que l'état a la même source d'enregistrement que la table
            returnReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            ' The report's record source is compared with the table name, since the graded text
            ' box is meant to be bound through the report to that table.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'vérifie que la section Détail de l'état existe 
            returnReadyState = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcSection.acDetail)
            ' Both this check and the control check below use the detail section, the same section
            ' that Test reads from.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'vérifie que le controle de l'état existe 
            returnReadyState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcSection.acDetail, My.Component.Resources.AuResources.GetStringValue("Var_ControlName"), AccessInterop.AcControlType.acTextBox)
            ' The control is looked up by its resource name and must be a text box, because Test
            ' casts it to TextBox.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'vérifie que la liste des champs de la table existe 
            returnReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Me.initFieldTable)
            ' Compares the table's current fields with the list captured in InitComplete, so a
            ' table whose fields have changed since then is rejected here.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'Traitement Final
            returnReadyState = My.Component.PreTest.FinalTasks()
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim winExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                       & Me.GetType().ToString, ex)
            winExcept.ErrorNumber = enuExceptionNumber.AU1x6418_PreTest_Error
            Trace.TraceError("Error : " & winExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw winExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades the text box by its FormatConditions collection and always reports Ok as the ready
    ''' state. The grade itself is carried only in result: a message key for each kind of mistake,
    ''' or a score of 100 with the success message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim report As AccessInterop.Report = Nothing 'OfficeInterop.Access.Report
        Dim section As AccessInterop.Section = Nothing 'Section de l'état
        Dim mytextbox As AccessInterop.TextBox = Nothing 'zone de texte de l'état
        Dim mycondition As AccessInterop.FormatConditions = Nothing 'condition de mise en forme
        ' result is replaced before any work, so the caller's ByRef variable holds a new Result
        ' even if an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result


        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'récupère la section dans l'état
            report = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report"))
            ' Section returns a general object, and the detail section is cast to Section to reach
            ' its Controls.
            section = CType(report.Section(AccessInterop.AcSection.acDetail), AccessInterop.Section)

            'vérifie que l'on ai une mise en forme dans cette section
            mytextbox = CType(section.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), AccessInterop.TextBox)
            ' The graded condition is read from the text box's FormatConditions collection.
            mycondition = mytextbox.FormatConditions
            ' No condition at all gives message A. This is a wrong answer, not an error, so the
            ' ready state is still Ok.
            If mycondition.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'vérifie qu'il ait bien une condition de mise en forme (operateur : supérieur ou égal (6), valeur : 1000, couleur : 13020235)
            If mycondition.Count > 1 Then
                ' Two or more conditions give message B, even when one of them would be correct on
                ' its own.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf (mycondition.Item(0).Operator <> AccessInterop.AcFormatConditionOperator.acGreaterThanOrEqual) Or _
                (mycondition.Item(0).Expression1 <> "1000") Or _
                (mycondition.Item(0).ForeColor <> 13020235) Then

                'condition complete KO
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                ' With exactly one condition, item 0 must match on operator, Expression1 and
                ' ForeColor. Or evaluates all three tests, and any one mismatch gives message C.
                ' Expression1 is compared as a string, so for example "=1000" or "1 000" fails
                ' even though the number is the same.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'La conditionnelle doit être parfaite pour arriver ici
            result.Score = 100
            ' Only a single condition matching all three values reaches this point.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim winExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                              & Me.GetType().ToString, ex)
            winExcept.ErrorNumber = enuExceptionNumber.AU1x6418_Test_Error
            Trace.TraceError("Error : " & winExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw winExcept
        Finally
            ' The Finally block drops all four interop references on every exit path.
            report = Nothing 'OfficeInterop.Access.Report
            section = Nothing 'Section de l'état
            mytextbox = Nothing 'zone de texte de l'état
            mycondition = Nothing 'condition de mise en forme
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The success path reports Ok just as the three wrong-answer paths do.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Undoes what PreInit and Init set up: it restores the database settings, closes the working
    ''' copy, waits for the user to close other files, restores the user settings and closes Office
    ''' files in the working folder. A non-Ok step stops the sequence and returns its state.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'Traitement commun
            Dim returnReadyState As ReadyState
            returnReadyState = My.Component.TestComplete.CommonTasks()
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from the shared tasks still triggers closing the files in the
                ' working folder before returning.
                If returnReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    ' If that cleanup fails, its own state is returned; otherwise the original
                    ' None state is returned below.
                    If closeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReadyState
            End If

            'Restauration des parametres des bases
            My.Component.TestComplete.RestoreParamDatabase(Me.userParameters)

            'fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            'demander à l’utilisateur de fermer tous les autres fichiers et de cliquer sur Ok
            returnReadyState = My.Component.TestComplete.CloseOtherFiles()
            ' A non-Ok answer here returns before RestoreParamUser, so in that case the user
            ' settings saved in PreInit are not restored.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReadyState
            End If

            'Restauration des parametres utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.userParameters)

            'ferme les fichiers office à l’emplacement de l’Jalralor Folder
            returnReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' This closes what is still open in the working folder after the working copy itself
            ' was closed above.
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReadyState
            End If

            'Traitement final
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim winExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                        & Me.GetType().ToString, ex)
            winExcept.ErrorNumber = enuExceptionNumber.AU1x6418_TestComplete_Error
            Trace.TraceError("Error : " & winExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw winExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete result is returned only after every cleanup step has run without a
        ' non-Ok state.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
