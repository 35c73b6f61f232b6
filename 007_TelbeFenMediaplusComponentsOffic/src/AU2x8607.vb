' Grades a PowerPoint exercise in which the learner adds one non-empty comment to slide 4, through
' the unit's lifecycle overrides PreInit, Init, InitComplete, PreTest, Test and TestComplete. Each
' phase hands its work to the My.Component helpers and, when a helper returns a ready state other
' than Ok, stops early and returns that state. Two fields carry state across phases.
' userParameters is saved in PreInit and restored in TestComplete, and presentation is opened in
' Init, used by the phases that follow, and cleared at the end of TestComplete. Test must
' therefore run after Init and before TestComplete.
#Region "Imports"
Option Explicit On
Option Strict On

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
#End Region

''' <summary>
''' Projet        : Classes de la racine
''' Fichier       : 2x8607.vb
''' Titre         : Classe de l'unité 2x8607 --> ajout d'une zone de commentaire
''' Date          : 25/04/2017
''' </summary>
Class AU2x8607
    Inherits AssignedUnitModel

#Region "Attributs"

    ''' <summary>
    ''' Application settings captured by SaveParamApplication during PreInit; TestComplete passes
    ''' them back to RestoreParamPresentation and RestoreParamApplication on both its success and
    ''' failure paths.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Working presentation set by Init and used by InitComplete, PreTest and Test; it is reset to
    ''' Nothing in TestComplete's Finally, so it only holds a value between those calls.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing


    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one per phase; members after the first take the
    ''' next integer, so init_error is 74532124 and testcomplete_error is 74532128.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        'Exceptions de la préinitialisation
        AU2x8607_preinit_error = 74532123
        'Exceptions de l'initialisation
        AU2x8607_init_error
        AU2x8607_initcomplete_error
        AU2x8607_pretest_error
        AU2x8607_test_error
        AU2x8607_testcomplete_error
    End Enum
    '<Summary>
    'Point d'entrée de la classe  (Guid de l'unité)
    '</Summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing

        End Get

    End Property

    ''' <summary>
    ''' Shadows the base Paths with the component-specific type by casting the inherited pioPaths
    ''' field; the cast throws if pioPaths holds an incompatible type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Procédures"

    ''' <summary>
    ''' Declaration des taches à faire pendant la pré-initialisation de cette AU
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace with the same method name so that each DebutTrace
        ' entry in the trace log is paired with an end entry.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            'CHECK DE L'INSTALLATION DE POWERPOINT
            Dim isApplicationInstalledResult As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Returns at once if PowerPoint is not installed, so none of the later set-up runs
            ' against a missing application.
            If isApplicationInstalledResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return isApplicationInstalledResult
            End If

            'Vérification qu'aucune boite de dialogue est déclenchée
            Dim IsExcelDialogBoxClosedResult As AssignedUnit.ReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If IsExcelDialogBoxClosedResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return IsExcelDialogBoxClosedResult
            End If


            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Resources, Paths, Nothing)
            ' The saved parameters must be kept here because TestComplete restores from this same
            ' field at the end of the run.
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            Dim FinalTasksResult As AssignedUnit.ReadyState = My.Component.PreInit.FinalTasks(Resources)
            If FinalTasksResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

                Return FinalTasksResult
            End If

        Catch TaskException As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any unexpected exception is wrapped with the phase's error number and logged before
            ' being rethrown, so callers only see WindowsApplicationException.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8607_preinit_error
            Trace.TraceError("Error : " & ex2.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw ex2
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every check returned Ok; the final state then comes from the base
        ' class.
        Return MyBase.PreInit()


    End Function

    ''' <summary>
    ''' Procédure d'initialisation
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim fiFile As FileInfos
        Try

            'Initialisation "classique"
            Dim InitResult As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If InitResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return InitResult
            End If


            'Copie du fichier de départ vers le répertoire de destination
            Dim fiFolders As FolderInfos = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            fiFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fiFolders.FileInfosList.Add(fiFile)
            FileSystem.FileCopy(fiFolders, False)

            ' The application is activated before opening the file so that PowerPoint has the
            ' focus when the presentation window appears.
            My.Component.ApplicationManager.Application.Activate() '01072022 To have focus on Powerpoint

            presentation = My.Component.Init.openFile(Resources.GetStringValue("File_DestinationName_1"), Resources, Paths)
            ' The window is maximized only when openFile returned a presentation; a Nothing result
            ' skips this and continues with the remaining steps.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch TaskException As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8607_init_error
            Trace.TraceError("Error : " & ex2.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw ex2
        Finally
            ' Cleared in Finally so the reference is dropped whether Init succeeds, returns early
            ' or throws.
            fiFile = Nothing

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            My.Component.InitComplete.CommonTasks(presentation)

            ' The Comments command bar is hidden when visible.
            If My.Component.ApplicationManager.Application.CommandBars("Comments").Visible Then
                My.Component.ApplicationManager.Application.CommandBars("Comments").Visible = False
            End If

            'correction de l abandon sur les CI 04072022
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)
            'mise a jour des tags

            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            '1845072022 Afin de verifier si les premieres etapes ont ete difficiles ou pas
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            Dim FinalTasksResult As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If FinalTasksResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return FinalTasksResult
            End If


        Catch TaskException As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            ' The ErrorNumber set below is what separates an InitComplete failure from an Init
            ' failure, since both messages use the same initialisation wording.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8607_initcomplete_error
            Trace.TraceError("Error : " & ex2.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ex2
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()


    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        ' Checks run in a fixed order and the first non-Ok state is returned, so later checks
        ' assume the earlier ones passed.
        Try

            Dim CommonTasksPretestResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If CommonTasksPretestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return CommonTasksPretestResult
            End If

            ' The application is activated before GetPresentation and IsPresentationActive run
            ' against the working presentation.
            My.Component.ApplicationManager.Activate(False)

            ' Looks up the working presentation by its destination file name and returns early if
            ' that lookup does not report Ok.
            CommonTasksPretestResult = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If CommonTasksPretestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return CommonTasksPretestResult
            End If


            'La présentation doit être visible et active pour les étapes suivantes
            CommonTasksPretestResult = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If CommonTasksPretestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return CommonTasksPretestResult
            End If

            CommonTasksPretestResult = My.Component.PreTest.TagOk(Resources, presentation)
            If CommonTasksPretestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return CommonTasksPretestResult
            End If

            ' Checks slide 4 specifically, the slide that Test grades.
            CommonTasksPretestResult = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            If CommonTasksPretestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return CommonTasksPretestResult

            End If

            CommonTasksPretestResult = My.Component.PreTest.FinalTasks(Resources)
            If CommonTasksPretestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return CommonTasksPretestResult
            End If

        Catch TaskException As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8607_pretest_error
            Trace.TraceError("Error : " & ex2.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ex2
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Returns Ok whenever grading completes, even with a score of 0; the outcome is carried by
    ''' result.Score and result.Message, and the first failing check below picks the message. For
    ''' example, an untagged shape together with no comment yields Html_Response_B, not
    ''' Html_Response_SRF.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim pSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim tagg As Tools.Tag = New Tools.Tag()
        Dim intIncrement As Integer = 0

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A fresh Result is assigned to the ByRef argument before anything else, so the caller
        ' always gets a new object even if an exception follows.
        result = New AssignedUnit.Result

        Try
            ' Slides are indexed from 1, so this is the fourth slide; an exception here is wrapped
            ' as a test error.
            pSlide = presentation.Slides(4)


            ' Counts shapes whose Identite tag is empty. For example, with five shapes of which
            ' one has an empty tag, intIncrement ends at 1 and the learner gets Html_Response_B.
            For i = 1 To pSlide.Shapes.Count
                Try
                    If pSlide.Shapes(i).Tags("Identite") = String.Empty Then
                        intIncrement += 1

                    End If
                Catch ex As System.ArgumentOutOfRangeException
                    intIncrement += 1

                End Try
            Next

            If intIncrement <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only the second shape of the first notes page is checked; when it holds any text,
            ' the answer fails with Html_Response_A, and when there are fewer than two shapes the
            ' check is skipped.
            If pSlide.NotesPage.Count > 0 Then
                If pSlide.NotesPage(1).Shapes().Count > 1 Then
                    ' The empty Then branch means an empty notes text simply falls through to the
                    ' comment checks.
                    If pSlide.NotesPage(1).Shapes(2).TextFrame.TextRange.Text = String.Empty Then
                    Else
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                End If

            End If

            ' The remaining checks require exactly one comment: none gives Html_Response_SRF, two
            ' or more give Html_Response_D.
            If pSlide.Comments.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            If pSlide.Comments.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Only reached when Count is exactly 1, so Item(1) is the single comment; an empty
            ' text gives Html_Response_E.
            If pSlide.Comments.Item(1).Text = String.Empty Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Full marks only when every shape is tagged, the notes text is empty and the slide
            ' has exactly one non-empty comment.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch TaskException As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8607_test_error
            Trace.TraceError("Error : " & ex2.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw ex2
        Finally
            ' pSlide is released whatever the outcome; the outer Ok return below is reached only
            ' on the full-marks path.
            pSlide = Nothing

        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState


        Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' A non-Ok result from CommonTasks takes a short path that still restores application
            ' parameters before returning.
            Dim CommonTasksResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If CommonTasksResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For the None state, the files in the working folders are closed first; if that
                ' close fails, its result is returned instead of CommonTasks's, after restoring
                ' parameters.
                If CommonTasksResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseAllFilesResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                    If CloseAllFilesResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                        Return CloseAllFilesResult
                    End If
                End If

                '3. On restore les paramètres par defaut
                My.Component.TestComplete.RestoreParamApplication(userParameters)


                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return CommonTasksResult
            End If

            'On restore les paramètres par defaut
            My.Component.TestComplete.RestoreParamPresentation(userParameters)


            ' Closes working file number 1, the file copied in Init.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des autres fichiers ouverts qui ne sont pas la correction
            CommonTasksResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If CommonTasksResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return CommonTasksResult
            End If


            'On restore les paramètres par defaut
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Closes remaining files in the working and template folders after application
            ' parameters are restored; a non-Ok state ends the phase early.
            CommonTasksResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
            If CommonTasksResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return CommonTasksResult
            End If

            ' Called only after every file close has returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()


            CommonTasksResult = My.Component.TestComplete.FinalTasks(Me.Resources, Paths)
            If CommonTasksResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return CommonTasksResult
            End If


        Catch TaskException As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8607_testcomplete_error
            Trace.TraceError("Error : " & ex2.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw ex2
        Finally
            ' Clearing presentation in Finally means any later Test or PreTest needs a new Init to
            ' set it again.
            presentation = Nothing

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
