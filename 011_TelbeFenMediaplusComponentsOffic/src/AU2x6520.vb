' Grades a PowerPoint exercise in which every slide must carry the same Diamond Out transition
' with the same sound file, named after a file this unit copies in. The work runs through staged
' overrides (PreInit, Init, InitComplete, PreTest, Test, TestComplete), and each stage relies on
' fields set by earlier ones. PreInit fills userParameters, Init copies two resource-named files
' and opens the first as the shared presentation, and PreTest records animation-view state that
' the Finally blocks of PreTest and Test put back. Test writes a score and message into its ByRef
' result, and TestComplete restores settings, closes files and drops the presentation.
Option Strict On
Option Explicit On

Imports System.Windows.Automation
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Jalralor.Common
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Friend Class AU2x6520
    Inherits AssignedUnitModel

#Region "Enumérations"

    ''' <summary>
    ''' Each phase's catch-all handler stamps its own value from this enum on the wrapped exception,
    ''' so a logged error number tells which stage failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6520_PreInit_Error = 22493022
        AU2x6520_Init_Error = 22493023
        AU2x6520_InitComplete_Error = 22493024
        AU2x6520_PreTest_Error = 22493025
        AU2x6520_Test_Error = 22493026
        AU2x6520_TestComplete_Error = 22493027
    End Enum

#End Region

#Region "Variables"


    ''' <summary>
    ''' Filled by PreInit and handed, in that order, to Init and then to every restore call in
    ''' TestComplete; if PreInit is skipped, those calls receive Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init, passed to InitComplete and to every PreTest check, read directly by Test,
    ''' and set to Nothing in the Finally block of TestComplete.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' Passed to HasNumberAnimationsVisible in PreTest and used in the Finally blocks of PreTest
    ''' and Test, where its SelectionItemPattern is selected again.
    ''' </summary>
    Private tabAnimation As AutomationElement = Nothing
    ''' <summary>
    ''' Set to True only when HasNumberAnimationsVisible returns True and never reset in this class,
    ''' so once set it triggers view restoration in every later PreTest or Test of the same
    ''' instance.
    ''' </summary>
    Private isInitialViewModified As Boolean = False
    ''' <summary>
    ''' Value that the Finally blocks of PreTest and Test write back to the visibility of the
    ''' "Custom Animation" command bar.
    ''' </summary>
    Private isAnimationPaneVisible As Boolean = False
    ''' <summary>
    ''' When True, the Finally blocks select tabAnimation again before restoring the pane.
    ''' </summary>
    Private isTabAnimationSelected As Boolean = False

#End Region

#Region "initialisation de la classe"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths; CType throws InvalidCastException if that field
    ''' holds an object of another type.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Procédures protégées"

    ''' <summary>
    ''' Runs four checks or steps in a fixed order and stops at the first non-Ok state, so the
    ''' application settings are saved only after the installed-application and closed-dialog checks
    ''' both pass.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Début de la trace
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")

        Try

            'Initialisations spécifiques
            Dim readyState As AssignedUnit.ReadyState

            'Traitements communs
            readyState = My.Component.PreInit.isApplicationInstalled(Resources)

            ' Each early Return still runs FinTrace itself because this Try has no Finally block;
            ' the same pattern repeats after every check below.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")

                Return readyState

            End If

            readyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")

                Return readyState

            End If

            ' Nothing is passed as the last argument; the resulting state is not checked, so only
            ' an exception from this call stops the phase.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Saved here and restored in TestComplete, which is why this must run before anything
            ' that alters application settings.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            readyState = My.Component.PreInit.FinalTasks(Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")

                Return readyState

            End If

        Catch exception As WindowsApplicationException

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")

            ' Exceptions already of this type are rethrown unchanged so their error number is
            ' kept; only other exceptions are wrapped below with this phase's own number.
            Throw

        Catch ex As Exception

            'Création d'une exception personnalisée
            Dim exceptionReturned As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            exceptionReturned.ErrorNumber = CInt(enuExceptionNumber.AU2x6520_PreInit_Error)

            Trace.TraceError("Error : " & exceptionReturned.ToString())

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")

            Throw exceptionReturned

        End Try

        'Trace du résultat et retour du statut
        Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")

        ' Reached only when FinalTasks returned Ok; the final state comes from the base
        ' implementation.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the two resource-named files into the working folder, opens the first as the
    ''' presentation, then saves presentation parameters into userParameters, which PreInit must
    ''' already have filled.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        'Début de la trace
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "Init")

        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            Dim readyState = My.Component.Init.CommonTasks(Resources, Paths)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "Init")

                Return readyState

            End If

            'Copie de fichier

            folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Both files share this one source and destination folder pair; only their names
            ' differ.
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            ' File 1 becomes the working presentation; the destination name of file 2 is later
            ' compared in Test with the transition sound name of slide 1.
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(fileInfos)

            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))

            folderInfos.FileInfosList.Add(fileInfos)

            ' Any failure here throws and is wrapped with the Init error number, because the copy
            ' returns no state to check.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            'Ouverture de la présentation

            My.Component.ApplicationManager.Application.Activate()

            ' Opened from the working folder under the destination name of file 1, with a window,
            ' so that later stages act on a visible document.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(FileName:=Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), WithWindow:=Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation; the active window at
            ' that moment is assumed to be the one just opened.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des paramétres utilisateurs
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Its return value is ignored, so this phase ends on MyBase.Init() unless an exception
            ' is thrown.
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch exception As WindowsApplicationException

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "Init")

            Throw

        Catch ex As Exception

            'Création d'une exception personnalisée
            Dim exceptionReturned As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            exceptionReturned.ErrorNumber = CInt(enuExceptionNumber.AU2x6520_Init_Error)

            Trace.TraceError("Error : " & exceptionReturned.ToString())

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "Init")

            Throw exceptionReturned

        Finally

            ' The locals are cleared on every exit path, including early Return and rethrow.
            folderInfos = Nothing
            fileInfos = Nothing

        End Try

        'Trace du résultat et retour du statut
        Tracehelp.FinTrace(Me.[GetType]().ToString(), "Init")

        'Renvoi count du statut.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the opened file by moving to slide 1 in normal view, then saving it through the
    ''' ribbon's FileSave command before the final check.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Début de la trace
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")

        Try

            My.Component.InitComplete.CommonTasks(presentation)

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' ExecuteMso runs the built-in Save command, so the file on disk matches what the user
            ' will start from.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Only this state is checked; CommonTasks and ActiveSlide return values are not
            ' inspected.
            Dim initCompletestate As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If initCompletestate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")

                Return initCompletestate

            End If

        Catch exception As WindowsApplicationException

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")

            Throw

        Catch ex As Exception

            'Création d'une exception personnalisée
            Dim exceptionReturned As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            exceptionReturned.ErrorNumber = CInt(enuExceptionNumber.AU2x6520_InitComplete_Error)

            Trace.TraceError("Error : " & exceptionReturned.ToString())

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")

            Throw exceptionReturned

        End Try

        'Trace du résultat et retour du statut
        Tracehelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks that the working presentation is still usable before grading, and records the
    ''' animation view state so it can be put back later.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Starting value is overwritten by HasNumberAnimationsVisible before it is read.
        Dim hasNumberAnimationsVisible = True

        ' Becomes True only after every check passes; the Finally block uses it to tell success
        ' from an early return or exception.
        Dim preTestOk As Boolean = False

        'Début de la trace
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")

        Try

            Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

                Return readyState

            End If

            ' Brings the application forward before GetPresentation looks up the presentation by
            ' the destination name of file 1.
            My.Component.ApplicationManager.Activate(False)

            readyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

                Return readyState

            End If

            ' The three view fields are passed here and later read by the Finally blocks that
            ' restore the animation tab and pane.
            hasNumberAnimationsVisible = My.Component.PreTest.HasNumberAnimationsVisible(Resources, presentation, tabAnimation, isAnimationPaneVisible, isTabAnimationSelected)

            If hasNumberAnimationsVisible Then
                isInitialViewModified = True
            End If

            readyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

                Return readyState

            End If

            readyState = My.Component.PreTest.TagOk(Resources, presentation)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

                Return readyState

            End If

            ' The literal 8 is passed unchanged to SlidesOk.
            readyState = My.Component.PreTest.SlidesOk(Resources, presentation, 8)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

                Return readyState

            End If

            readyState = My.Component.PreTest.FinalTasks(Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

                Return readyState

            End If

            preTestOk = True

        Catch exception As WindowsApplicationException

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

            Throw

        Catch ex As Exception

            'Création d'une exception personnalisée
            Dim exceptionReturned As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.[GetType]().ToString(), ex)
            exceptionReturned.ErrorNumber = CInt(enuExceptionNumber.AU2x6520_PreTest_Error)

            Trace.TraceError("Error : " & exceptionReturned.ToString())

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

            Throw exceptionReturned

        Finally

            ' On failure the view is restored at once; on success restoration waits for the
            ' Finally block of Test, so the view stays as it was set until grading ends. Early
            ' Returns also run this block.
            If preTestOk = False And isInitialViewModified Then
                If isTabAnimationSelected Then
                    ' Selecting the UI Automation element re-selects the saved ribbon tab.
                    CType(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
                End If
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible
            End If

        End Try

        'Trace du résultat et retour du statut
        Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the transitions and sounds of all slides. Result is always replaced with a new object
    ''' first, and every graded outcome, pass or fail, returns an Ok state, so a failed check shows
    ''' only in Score and Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        'Début de la trace
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "Test")

        result = New AssignedUnit.Result()

        Try

            ' Checks run in order, and the first failure decides the message: no transition (A),
            ' different transitions (C), transition other than Diamond Out (D), different sound
            ' types (F), sound not from a file (B), differing sound names (F), wrong sound name
            ' (E). Reading the range of all slides gives one value when they agree.
            Dim firstSoundEffect As String

            'N'ont pas de transition
            If presentation.Slides.Range().SlideShowTransition.EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectNone Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                'Trace du résultat
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_A")

                'Renvoi du statut
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                'Toutes les diapositives ne doivent pas avoir de transition
            ElseIf (presentation.Slides.Range().SlideShowTransition.EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectMixed) Then

                ' PowerPoint reports ppEffectMixed for a slide range whose slides have different
                ' entry effects, e.g. two slides with Diamond Out and one with Fade.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                'Trace du résultat
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_C")

                'Renvoi du statut
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf presentation.Slides.Range().SlideShowTransition.EntryEffect <> Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectDiamondOut Then

                ' Reached only when all slides share one entry effect; any shared effect other
                ' than Diamond Out fails here.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                'Trace du résultat
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_D")

                'Renvoi du statut
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf presentation.Slides.Range().SlideShowTransition.SoundEffect.Type = Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundEffectsMixed Then

                ' Same rule as the transition check: slides whose sound settings differ in type
                ' give ppSoundEffectsMixed.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")

                'Trace du résultat
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_F")

                'Renvoi du statut
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                'La diapositive doit avoir un son sur la transition
            ElseIf presentation.Slides.Range().SlideShowTransition.SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundFile Then

                ' Here all slides share one sound type, and any shared type other than a sound
                ' file fails.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                'Trace du résultat
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_B")

                'Renvoi du statut
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                ' Names are lowercased so the comparison ignores case; every slide is compared
                ' with slide 1, including slide 1 itself, which always matches.
                firstSoundEffect = presentation.Slides.Item(1).SlideShowTransition.SoundEffect.Name.ToLower

                For slideCount As Integer = 1 To presentation.Slides.Count

                    ' E.g. with three slides whose sounds are named a.wav, a.wav and b.wav, the
                    ' loop stops at slide 3 and returns message F.
                    If (presentation.Slides.Item(slideCount).SlideShowTransition.SoundEffect.Name.ToLower() <> firstSoundEffect) Then

                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_F")

                        'Trace du résultat
                        Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_F")

                        'Renvoi du statut
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                    End If

                Next

            End If

            ' Only the Else path reaches this line, since every other branch returns. The name of
            ' slide 1 stands for all slides because the loop has already proved they match.
            If presentation.Slides.Item(1).SlideShowTransition.SoundEffect.Name.ToLower <> Resources.GetStringValue("File_DestinationName_2").ToLower Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")

                'Trace du résultat
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_E")

                'Renvoi du statut
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Full score only when every check above has passed; there is no partial credit.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exception As WindowsApplicationException

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test")

            Throw

        Catch ex As Exception

            'Création d'une exception personnalisée
            Dim exceptionReturned As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.[GetType]().ToString(), ex)
            exceptionReturned.ErrorNumber = CInt(enuExceptionNumber.AU2x6520_Test_Error)

            Trace.TraceError("Error : " & exceptionReturned.ToString())

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test")

            Throw exceptionReturned

        Finally

            ' Unlike in PreTest, restoration here does not depend on the outcome, so the animation
            ' view is put back after grading, after an early Return, or after an exception.
            If isInitialViewModified Then
                If isTabAnimationSelected Then
                    CType(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
                End If
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible
            End If

        End Try

        'Trace du résultat et retour du statut
        Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Clean-up stage: restores presentation and application settings, closes the working file and
    ''' any others, empties the working and template folders of open files, then runs the final
    ''' tasks, returning at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'Début de la trace
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")

        Try

            'Tests communs
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' CBool of an enum is False only when its numeric value is zero, so the folder
                ' clean-up runs just for that state, while other non-Ok states skip straight to
                ' restoring application settings.
                If CBool(readyState.ReadyState) = False Then

                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        ' Both exits of the CommonTasks failure branch restore the application
                        ' settings before returning.
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        'Trace du résultat et retour du statut
                        Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

                        Return closeState

                    End If

                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

                Return readyState

            End If

            ' Presentation parameters are restored before the working file is closed, while the
            ' presentation is still open.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme les fichiers non fermés
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

                Return readyState

            End If

            ' Runs only after CloseOtherFiles returned Ok; an earlier non-Ok return leaves
            ' application settings unrestored.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

                Return readyState

            End If

            ' The return value is not checked; only an exception from this call stops the phase.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            readyState = My.Component.TestComplete.FinalTasks(Resources, Paths)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace du résultat et retour du statut
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

                Return readyState

            End If

        Catch exception As WindowsApplicationException

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

            Throw

        Catch ex As Exception

            'Création d'une exception personnalisée
            Dim exceptionReturned As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.[GetType]().ToString(), ex)
            exceptionReturned.ErrorNumber = CInt(enuExceptionNumber.AU2x6520_TestComplete_Error)

            Trace.TraceError("Error : " & exceptionReturned.ToString())

            'Trace du résultat et retour du statut
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

            Throw exceptionReturned

        Finally

            ' The reference is cleared on every exit, so another run on this instance needs Init
            ' to open the presentation again.
            presentation = Nothing

        End Try

        'Trace du résultat et retour du statut
        Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

        ' Reached only when every step above returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
