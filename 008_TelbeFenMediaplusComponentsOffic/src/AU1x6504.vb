' Drives one assigned unit of an Access exercise through the phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each delegating to phase helpers under My.Component and stopping
' early when a helper returns a state other than Ok. PreInit empties the working folder and saves
' settings into userParameters, Init copies the exercise database into that folder and opens it,
' and InitComplete records the client table's field list and opens the report in design view.
' PreTest validates the open objects against that recorded field list, Test grades the report's
' grouping levels into a score or a response message, and TestComplete restores the settings saved
' in PreInit and clears the working folder again. Every phase wraps unexpected exceptions in a
' WindowsApplicationException carrying a phase-specific error number.
Option Strict On
Option Explicit On
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Friend Class AU1x6504
    Inherits AssignedUnitModel

#Region "Fields"
    ' -----------------------------------------------------------------------------------------------------------------
    '  Déclaration des variables privées
    ' -----------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' déclaration de l'enumération des numéros d'erreurs spécifiques
    ''' Values(Num JALRALOR)
    ''' initialisée à 0 par défaut
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's generic catch block assigns the matching member as ErrorNumber, so a
        ''' wrapped error identifies this class and the phase that failed; exceptions already of
        ''' type WindowsApplicationException keep their own number.
        ''' </summary>
        AU1x6504_PreInit_Error = 44507207
        AU1x6504_Init_Error = 44507208
        AU1x6504_InitComplete_Error = 44507209
        AU1x6504_PreTest_Error = 44507210
        AU1x6504_Test_Error = 44507211
        AU1x6504_TestComplete_Error = 44507212
    End Enum

    ' ---------------------------------------------------------------------------------------'
    '   Déclaration des variables d'instance
    ' ---------------------------------------------------------------------------------------'
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Helper used by PreInit to empty the working folder and by InitComplete to read the table's
    ''' field list; userParameters above carries the settings saved in PreInit through to
    ''' TestComplete, which restores them.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New DialogBox

    ' ---------------------------------------------------------------------------------------'
    '   Déclaration des variables pour les données extraites dans le fichier source
    ' ---------------------------------------------------------------------------------------'
    Private initFieldTable As New MyListOfString

#End Region

#Region "Guid"
    ' -----------------------------------------------------------------------------------------------------------------
    ' RECUPERATION DU GUID DE L'UA
    ' -----------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Identifiant unique de l'unité applicative
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid As System.Guid

        Get

        End Get
    End Property

#End Region

#Region "Pathes"
    ' -----------------------------------------------------------------------------------------------------------------
    '  LISTE DES PATHES
    ' -----------------------------------------------------------------------------------------------------------------
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            ' Narrows the base pioPaths to the Access component's Paths type; CType throws
            ' InvalidCastException if pioPaths holds another type, so the phases that read
            ' WorkingFolder, SourceFilePath or Item depend on the base having stored this type.
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            ' Writes through to the base field, so code in the base class sees the same Paths
            ' object that this shadowing property returns.
            pioPaths = value
        End Set
    End Property
#End Region

#Region "PreInit"
    ' -----------------------------------------------------------------------------------------------------------------
    ' PHASE DE PREINITIALISATION DE L'UA
    ' -----------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Implémente les opérations qui préparent l’initialisation d’une unité applicative.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Déclaration des variables -------------------------------------------------------------------------------------

        '---------------------------------------------------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Steps run in a fixed order: the unit must initialise and pass the application check
        ' before the working folder is emptied, and settings are saved into userParameters before
        ' any later phase changes them, so TestComplete can restore them.
        Try
            Dim retState As AssignedUnit.ReadyState

            '- Initialisation ------------------------------------------------------------------
            retState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state is returned to the caller unchanged, skipping the remaining steps and
            ' the base PreInit; FinTrace is called on each exit path so every DebutTrace stays
            ' paired.
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retState
            End If

            '- Application valide --------------------------------------------------------------
            retState = My.Component.PreInit.IsValidApplication()
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                'MAJ du 20/04/2012 - modif pour traiter les scénarii où le path est invalide
                Return retState
            End If

            'Vider le dossier
            common.emptyTheFolder(Paths.WorkingFolder)

            '- Sauvegarde des paramètres de la base --------------------------------------------

            My.Component.PreInit.SaveRegistryValues(userParameters)

            '- Common Tasks --------------------------------------------------------------------
            My.Component.PreInit.CommonTasks()

            '- Save parameters ----------------------------------------------------------------
            My.Component.PreInit.SaveParamUser(userParameters)

            '- Final tasks ---------------------------------------------------------------------
            My.Component.PreInit.FinalTasks(userParameters)


        Catch ex As WindowsApplicationException
            ' Exceptions already of the application type pass through unwrapped, keeping their
            ' original error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit error number,
            ' logged through Trace and rethrown, with the original kept as the inner exception.
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x6504_PreInit_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Only reached when every step succeeded; the final ready state comes from the base
        ' implementation.
        Return MyBase.PreInit()
    End Function

#End Region
    ' -----------------------------------------------------------------------------------------------------------------
    ' PHASE D'INITIALISATION DE L'UNITE APPLICATIVE
    ' -----------------------------------------------------------------------------------------------------------------

#Region "Init"
    ''' <summary>
    ''' Implémente les opérations d’initialisation d’une unité applicative.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Déclaration des variables -------------------------------------------------------------------------------------
        Dim workingFile As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim foldersInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        '---------------------------------------------------------------------------------------------------------------
        'Des sauvegardes de paramétrage pourraient être nécessaires
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' The common tasks run before the file copy, so a non-Ok state from them returns before
        ' anything is placed in the working folder.
        Try
            Dim retState As AssignedUnit.ReadyState

            '- Common Tasks --------------------------------------------------------------------
            retState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return retState
            End If

            '- Placement du fichier de travail dans le répertoire de travail -------------------
            'MAJ du 20/04/2012 - Création d'une instance de FolderInfos
            foldersInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' The copy goes from the configured source location into the working folder that
            ' PreInit emptied, so the exercise starts from a new copy of the file.
            foldersInfos.SourceFolder = Paths.SourceFilePath
            foldersInfos.DestinationFolder = Paths.WorkingFolder
            ' Source and destination file names come from the unit's resources; the destination
            ' key File_DestinationName_1 is the same key later passed to Paths.Item to locate the
            ' copied database.
            workingFile = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            foldersInfos.FileInfosList.Add(workingFile)
            ' Hands the single-file list to the shared copy routine; the open call below expects
            ' the file to be present in the working folder afterwards.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos, False)


            ' Opens the copied database in the Access instance held by the application manager;
            ' later phases inspect this open database, so a failure here ends Init through the
            ' catch blocks.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            '- Final tasks ---------------------------------------------------------------------
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x6504_Init_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw err
        Finally
            ' Releases the local descriptors on every exit path, including the early return and
            ' both rethrows.
            workingFile = Nothing
            foldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"
    ' -----------------------------------------------------------------------------------------------------------------
    ' PHASE DE POSTINITIALISATION DE L'APPLICATION
    ' -----------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Implémente les opérations finales nécessaires à l’initialisation d’une unité applicative
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Déclaration des variables -------------------------------------------------------------------------------------

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' Runs after Init has opened the database; the common tasks must return Ok before the
        ' report is touched.
        Try
            Dim retState As AssignedUnit.ReadyState

            '- Common Tasks --------------------------------------------------------------------
            retState = My.Component.InitComplete.CommonTasks()
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return retState
            End If

            ' Ouvrir le rapport.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), True)
            ' Captures the table's field list before the learner works, into initFieldTable;
            ' PreTest passes this snapshot to FieldTableOK, so InitComplete must run before
            ' PreTest or the list compared is still the empty one created with the instance.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Common.paramField.name, True)
            ' The report is opened in design view, where its grouping settings can be changed by
            ' the learner and later read by Test through Application.Reports.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign)
            ' GetPressedMso tells whether the Grouping ribbon control is pressed, compared as the
            ' lowercase text "true"; executing the control once in that case leaves it released at
            ' the start of the exercise.
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("Grouping").ToString.ToLower = "true" Then
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("Grouping")
            End If

            '- Final tasks ---------------------------------------------------------------------
            retState = My.Component.InitComplete.FinalTasks()
            ' Unlike PreInit and Init, this phase also checks the FinalTasks state, so a failing
            ' final task returns its state instead of the base InitComplete result.
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return retState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x6504_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"
    ' -----------------------------------------------------------------------------------------------------------------
    ' PHASE DE PRE-TEST DE L'APPLICATION
    ' -----------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Implémente les opérations de pré-vérification de la validité de l’exercice effectué par 
    ''' l’apprenant avant le test de la validité de l’exercice
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState


        'Déclaration des variables -------------------------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim retState As AssignedUnit.ReadyState

            '- Common Tasks --------------------------------------------------------------------
            retState = My.Component.PreTest.CommonTasks()
            ' Each check below returns its non-Ok state at once, so only the first failing
            ' condition is reported and the later checks never run.
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If

            '- Activation de la fenêtre --------------------------------------------------------
            My.Component.ApplicationManager.Activate()

            '- Base ouverte (clavardage possible) ----------------------------------------------
            retState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            ' The database checked is the copy opened in Init, located through the same
            ' File_DestinationName_1 key.
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If
            '- Table et rapport existent -------------------------------------------------------
            retState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Order decides the message the learner gets: a missing table or report is reported
            ' before a report that is closed, inactive or in the wrong mode.
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If
            retState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If

            ' The report must be both open and the active object; the table is only checked for
            ' existence and mode.
            retState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If


            retState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If

            retState = My.Component.PreTest.IsInEditMode(False)
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If

            '- En mode conception de la table et du rapport ------------------------------------
            retState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' IsValidMode is applied to the table first and then to the report, each returning as
            ' soon as one fails.
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If
            retState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If

            '- Valeurs des champs controleField ---------------------------------------------------
            retState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)

            ' Compares the live table against the initFieldTable snapshot taken in InitComplete.
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If


            '- SourceReportOK -------------------------------------------------

            retState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))

            ' SourceReportOK receives the report name followed by the table name; it is the last
            ' exercise-specific check before FinalTasks.
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If

            '--------------------------------------------------------------------------------------

            '- Final tasks ---------------------------------------------------------------------
            retState = My.Component.PreTest.FinalTasks()
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x6504_PreTest_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All checks passed; the ready state comes from the base PreTest.
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Implémente les opérations de vérification de la validité de l’exercice effectuée par l’apprenant.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' result is replaced with a new instance on entry, so nothing a caller passed in survives;
        ' every grading path below sets Message, and only the full-success path sets Score.
        result = New AssignedUnit.Result
        '-Déclaration des variables----------------------------------------------------------------------------------------------------
        Dim report As Microsoft.Office.Interop.Access.Report
        ' Set from countGroupLevels; the grading distinguishes only the values 0, 1, 2 and
        ' anything above 2.
        Dim countGroupLevel As Integer
        Dim group As Microsoft.Office.Interop.Access.GroupLevel
        Dim group1 As Microsoft.Office.Interop.Access.GroupLevel


        '- Début du Test -------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Reports.Item finds the report among the open reports, which is why InitComplete
            ' opened it and PreTest checked that it is open and active.
            report = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"))


            'IsGRoupExists 
            countGroupLevel = countGroupLevels(report)

            ' Grading is a decision tree on the number of group levels and, per level, its
            ' ControlSource and GroupHeader/GroupFooter flags. A wrong answer still returns Ok
            ' with only a response message, so the ready state signals that grading ran, not that
            ' the answer was right. No grouping at all gives response G.
            If countGroupLevel = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' More than two levels gives response F; since countGroupLevels returns at most ten,
            ' counts 3 through 10 all land here.
            If countGroupLevel > 2 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With a single level, only grouping on the Ville field is considered; any other field
            ' gives G. Field names are compared case-insensitively by lowercasing both sides.
            If countGroupLevel = 1 Then
                If report.GroupLevel(0).ControlSource.ToLower = My.Component.Resources.AuResources.GetStringValue("var_reportFieldVille_Name").ToLower Then

                    ' VB And/Or evaluate both operands; the two tests split the single-level case
                    ' into neither section (A) or at least one of header and footer (B), so one of
                    ' them always returns.
                    If report.GroupLevel(0).GroupFooter = False And report.GroupLevel(0).GroupHeader = False Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                    If report.GroupLevel(0).GroupFooter = True Or report.GroupLevel(0).GroupHeader = True Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Only one path reaches the full score: level 0 grouped on Dept with both header and
            ' footer on, and level 1 grouped on Ville with neither header nor footer. Every other
            ' two-level combination returns a response message before the score is set.
            If countGroupLevel = 2 Then
                group = report.GroupLevel(0)
                group1 = report.GroupLevel(1)
                ' Checked before the field names: if neither level has a header or footer, A is
                ' given whatever fields the levels group on.
                If group.GroupFooter = False And group.GroupHeader = False And group1.GroupFooter = False And group1.GroupHeader = False Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' With Ville as the outer level the score is never reached, since every branch in
                ' this block returns a message.
                If group.ControlSource.ToLower = My.Component.Resources.AuResources.GetStringValue("var_reportFieldVille_Name").ToLower Then
                    ' An inner level not grouped on Dept gives B.
                    If group1.ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_reportFieldDept_Name").ToLower Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                    ' With Ville then Dept, the inner level's sections pick the response: none
                    ' gives B, footer only C, header only D; both header and footer fall through
                    ' to the outer level's check.
                    If group1.GroupFooter = False And group1.GroupHeader = False Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                    If group1.GroupFooter = True And group1.GroupHeader = False Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                    If group1.GroupFooter = False And group1.GroupHeader = True Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                    ' Reached only when the inner Dept level has both header and footer: E if the
                    ' outer Ville level has any section, otherwise H.
                    If group.GroupFooter = True Or group.GroupHeader = True Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")

                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                    End If
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' With Dept as the outer level, its own sections are checked first in the same
                ' pattern: none gives B, footer only C, header only D. Only with both header and
                ' footer does grading move on to the inner level.
                If group.ControlSource.ToLower = My.Component.Resources.AuResources.GetStringValue("var_reportFieldDept_Name").ToLower Then
                    If group.GroupFooter = False And group.GroupHeader = False Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                    If group.GroupFooter = True And group.GroupHeader = False Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                    If group.GroupFooter = False And group.GroupHeader = True Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                    ' The inner level must group on Ville, otherwise G; if it also has a header or
                    ' footer the answer is E. Passing both checks leaves this block without a
                    ' return and falls through to the full score.
                    If group1.ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_reportFieldVille_Name").ToLower Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                    If group1.GroupFooter = True Or group1.GroupHeader = True Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                Else
                    ' An outer level on any field other than Ville or Dept gives B.
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If
            End If

            ' Reached only through the Dept-outer, Ville-inner path; Score 100 and the well-done
            ' message from resources make up the successful result.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

            '- Fin du script en Success --------------------------------------------------------
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' Exceptions other than the application type are wrapped with the Test error number
            ' and rethrown, so the caller receives no ready state.
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x6504_Test_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw err
        End Try

        ' The third FinTrace argument names the outcome: the response key on each early return, Ok
        ' here.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"
    ' -----------------------------------------------------------------------------------------------------------------
    ' PHASE DE POSTTEST DE L'APPLICATION
    ' -----------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Implémente les opérations nécessaires à la fermeture de l’exercice.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'Déclaration des variables -------------------------------------------------------------------------------------

        '---------------------------------------------------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim retState As AssignedUnit.ReadyState

            '- Common Tasks --------------------------------------------------------------------
            retState = My.Component.TestComplete.CommonTasks()
            ' When CommonTasks fails, the rest of the cleanup is skipped; only a None state first
            ' triggers an attempt to clear the working folder.
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If that cleanup itself fails, its state is returned in place of the
                    ' CommonTasks state; otherwise the original non-Ok state is returned.
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If Not closeState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retState
            End If


            '- Restauration des paramètres de la base -------------------------------------------------------
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            '- Fermeture du/des fichier(s) de travail -----------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            '- Fermeture des autres fichiers --------------------------------------------------------
            retState = My.Component.TestComplete.CloseOtherFiles()
            ' Database settings are restored and the working copy closed before the remaining
            ' files are closed; user settings are restored only once CloseOtherFiles returns Ok,
            ' so a failure there leaves them as they are.
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retState
            End If
            'Restauration des paramètres propres au tutoriel
            My.Component.TestComplete.RestoreParamUser(userParameters)

            '- Suppression des fichiers de travail --------------------------------------------------
            retState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' The working folder emptied in PreInit is cleared again; a non-Ok state here skips
            ' the final tasks and the base TestComplete.
            If Not retState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retState
            End If

            '- Final Tasks -------------------------------------------------------------
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim err As WindowsApplicationException
            ' Wrapped with the TestComplete error number; unlike a non-Ok state, an exception here
            ' skips every remaining cleanup step.
            err = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x6504_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every cleanup step returned normally.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Méthodes Privées"


    ''' <summary>
    ''' Counts a report's group levels by probing GroupLevel indexes from 0 upward and taking the
    ''' first index that throws as the count: with two levels, indexes 0 and 1 succeed, index 2
    ''' throws and 2 is returned. If all indexes 0 to 9 succeed, the loop ends with x = 10, so the
    ''' result never exceeds 10. Any exception, not only an out-of-range one, ends the count at that
    ''' index.
    ''' </summary>
    Private Function countGroupLevels(ByVal report As Microsoft.Office.Interop.Access.Report) As Integer
        Dim x As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString, "countGroupLevels")
        Try
            'Boucle parcourant tous les groupLevels d'un rapport
            For x = 0 To 9
                ' Reading the level is the probe: it throws when index x has no group level, which
                ' ends the loop.
                Dim lvl As Microsoft.Office.Interop.Access.GroupLevel = report.GroupLevel(x)
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "countGroupLevels")

            Return x
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "countGroupLevels")
            ' x is the index that failed, which equals the number of levels read successfully
            ' before it.
            Return x
        End Try

    End Function
#End Region

End Class
