' Runs one PowerPoint exercise through the assigned-unit lifecycle: each phase override calls
' My.Component helpers in a fixed order, returns the first ReadyState that is not Ok, and
' otherwise hands off to the base implementation. PreInit stores a snapshot of the application
' settings in userParameters. Init copies the exercise file, opens the copy and keeps it in
' presentation, and later phases read both fields; TestComplete restores the settings and clears
' presentation, so Init depends on PreInit having run first. Test grades the window state as a
' score of 0 or 100 with a message resource. Every phase pairs DebutTrace with FinTrace on each
' exit and wraps unexpected exceptions with an error number for that phase.
Option Strict On

Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Friend Class AU2x8105
    Inherits AssignedUnitModel

#Region "Enumérations"

    ''' <summary>
    ''' There is one error code per lifecycle phase, set as ErrorNumber only when that phase wraps
    ''' an unexpected exception; a WindowsApplicationException raised by a helper keeps its own
    ''' number.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8105_preinit_error = 74531454
        AU2x8105_init_error = 74531455
        AU2x8105_initcomplete_error = 74531456
        AU2x8105_pretest_error = 74531457
        AU2x8105_test_error = 74531458
        AU2x8105_testcomplete_error = 74531459
    End Enum

#End Region

#Region "Attributes"

    ''' <summary>
    ''' SaveParamApplication fills this in PreInit, and Init and TestComplete read it back to save
    ''' and restore application and presentation settings; it stays unset if PreInit returns or
    ''' throws before that step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Init sets this from openFile and every later phase uses it; it can stay Nothing if openFile
    ''' returns nothing, and the Finally block of TestComplete resets it.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "Properties"


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim id As System.Guid
            Return id
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths as the PowerPoint Paths type; CType throws
    ''' InvalidCastException if pioPaths holds another type, and Paths(Me.Resources) gives the
    ''' folder Init copies into and TestComplete closes files in.
    ''' </summary>
    Protected Property Paths() As Office.V2016.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Office.V2016.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes"


#Region "Pre-Init"

    ''' <summary>
    ''' Each check gates the next, so CommonTasks and the settings snapshot run only when the
    ''' application is installed and no dialog box is open.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim objReturn As AssignedUnit.ReadyState

        Try

            ' Vérifier que l'application est installée
            objReturn = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReturn
            End If
            ' Vérifier qu'aucune boîte de dialogue n'est ouverte
            objReturn = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReturn
            End If
            ' Lancer et fermer l'application afin de réinitialiser les paramètres de fichier récents
            Call My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            ' Sauvegarder les paramètres de l'application
            userParameters = My.Component.PreInit.SaveParamApplication(resources)
            ' Régler la configuration de l'appli
            objReturn = My.Component.PreInit.FinalTasks(Resources)
            ' FinalTasks runs after the snapshot, so returning early here still leaves
            ' userParameters set.
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReturn
            End If

        Catch wae As WindowsApplicationException
            ' An exception already of this type is rethrown unchanged so that the error number a
            ' helper assigned survives; only the trace is closed.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit code, logged
            ' through Trace.TraceError and thrown, so callers see one exception type.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU2x8105_preinit_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        ' PreInit OK
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base implementation decides the final state only after every step reported Ok.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim objReturn As AssignedUnit.ReadyState
        Dim folders As BaseComponent.FolderInfos
        Dim file As BaseComponent.FileInfos

        Try

            'Tâches d'init communes'
            objReturn = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            ' Failing common tasks return before any file is copied or opened.
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return objReturn
            End If


            ' Préparation des fichiers
            folders = New BaseComponent.FolderInfos() With {
                        .SourceFolder = Me.Paths.SourceFilePath,
                        .DestinationFolder = Me.Paths(Me.Resources)
                        }
            ' The File_DestinationName_1 key names the copy here, the file openFile opens below
            ' and the file PreTest looks up, so all three uses must name the same key.
            file = New BaseComponent.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.resources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(file)
            BaseComponent.FileSystem.FileCopy(folders, False)
            ' Ouvrir le fichier dans PPT
            My.Component.ApplicationManager.Application.Activate()
            ' Ouvre le fichier : Le redimensionne et la mise en mode création
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Me.resources, Me.Paths)
            ' Maximiser la fenêtre
            If Not Me.presentation Is Nothing Then
                ' When openFile returns Nothing the window is not maximized, but the settings
                ' steps below still run and presentation stays Nothing for the later phases.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Sauvegarde de la config du diaporama
            My.Component.Init.SaveParamPresentation(Me.userParameters)
            ' Tâches d'init finales
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU2x8105_init_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Clears the local file reference on every exit, including early returns and thrown
            ' errors.
            file = Nothing
        End Try

        ' Tout est OK
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "Init Complete"

    ''' <summary>
    ''' Shows slide 1 in Normal view and saves through the FileSave ribbon command, so the working
    ''' file is stored in that starting state before the test phases run.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Dim objReturn As AssignedUnit.ReadyState

        Try
            ' Tâches d'initComplete communes
            My.Component.InitComplete.CommonTasks(Me.presentation)
            ' Passe en mode Normal et affiche la première diapositive
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' Enregistre le fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            ' Nettoyage
            objReturn = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Only FinalTasks reports a state here; failures in the earlier steps reach the caller
            ' as exceptions.
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return objReturn
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU2x8105_initcomplete_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try

        ' Tout est OK
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Pre-Test"

    ''' <summary>
    ''' The first state that is not Ok is returned at once, so the checks that take Me.presentation
    ''' run only after GetPresentation has reported Ok.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Dim objReturn As AssignedUnit.ReadyState

        Try

            ' Tâches communes de Pre-Test
            objReturn = My.Component.PreTest.CommonTasks(Me.Resources)
            ' A non-Ok common state returns before the application window is activated.
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If
            ' Active la fenêtre
            My.Component.ApplicationManager.Activate(False)
            ' Récup la prés chargée
            objReturn = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If
            ' Active la prés chargée
            objReturn = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If

            ' Vérifie la Présence d'un orphelin
            objReturn = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If
            ' Vérifie si une diapositives s'est bien créée
            objReturn = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 3)
            ' The count 3 is passed to SlidesOk unchanged, and its Ok state is required before
            ' FinalTasks runs.
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If

            ' Tâches de Pre-Test finales
            objReturn = My.Component.PreTest.FinalTasks(Me.Resources)
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU2x8105_pretest_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wae
        End Try

        ' Tout est OK
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Every wrong answer sets Score 0 with a message key and still returns an Ok ready state, so
    ''' grading is reported through result and not through the return value; only unexpected
    ''' exceptions escape.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim Slide As Microsoft.Office.Interop.PowerPoint.Pane
        Dim bContainSlide As Boolean = False
        Dim tool As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' Initialisation du résultat
        result = New AssignedUnit.Result()

        Try

            ' Vérifie si on a activé le diaporama
            If tool.getSlideShowWindowPresentation(Me.presentation) IsNot Nothing OrElse (presentation.Windows(1).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal And My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewOutlineViewPowerPoint") = True) Then
                ' A running slide show, or Normal view with the Outline view button pressed,
                ' counts as a wrong view and gives response B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf presentation.Windows(1).ViewType <> Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal Then
                ' Any view other than Normal gives the same response B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Normal view can lack a slide pane; the loop stops at the first pane whose view is
            ' ppViewSlide.
            For Each Slide In Me.presentation.Windows(1).Panes
                If Slide.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlide Then
                    bContainSlide = True
                    Exit For
                End If
            Next
            ' If no slide pane was found, the answer gets response B as well.
            If (bContainSlide = False) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            Try
                ' The selection must be on slide 2. With slide 3 selected, SlideIndex is 3 and the
                ' answer gets Html_Response_SRF; with slide 2 selected it passes. A Nothing
                ' SlideRange skips this check and falls through to the full score.
                If Me.presentation.Windows(1).Selection.SlideRange IsNot Nothing AndAlso Me.presentation.Windows(1).Selection.SlideRange.SlideIndex <> 2 Then

                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch exception As COMException
                ' A COMException while reading the selection is graded as the same wrong-slide
                ' answer and does not reach the outer error handler.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try


            ' The full score is reached only after the view, pane and selection checks all pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU2x8105_test_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wae
        End Try

        ' Si tout est OK alors on renvoit un résultat égale à True
        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Test returns Ok itself and does not call the base Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Test Complete"

    ''' <summary>
    ''' Undoes what earlier phases changed, in order: presentation settings, working file, other
    ''' open files, application settings, then files in the destination and template folders, before
    ''' the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim objReturn As AssignedUnit.ReadyState

        Try
            ' TestComplete communes
            objReturn = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' When the common tasks are not Ok, the presentation settings are not restored. On KO,
            ' the files in the working and template folders are closed first. If that close fails,
            ' the application settings are restored and its state is returned.
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If objReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' When this close returns Ok, the code falls through to the restore below and
                    ' returns the original None state from CommonTasks.
                    Dim objReturnTest As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If objReturnTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objReturnTest
                    End If
                End If
                ' Any non-Ok state other than None comes straight here without closing the folder
                ' files.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReturn
            End If

            ' Restauration de la config du diaporama
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)
            ' Ferme le fichier
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' Ferme tous les autres fichiers potentiellement ouverts
            objReturn = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' If closing the other files fails, this state is returned before the application
            ' settings are restored below.
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReturn
            End If
            ' Restauration de la config de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' On the Ok path this is the only folder close, and it runs after both settings
            ' restores.
            objReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReturn
            End If

            ' On ferme l'application si on est dans un contexte de résolution de la case à cocher (car PPT est invisible)
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' TestComplete finales
            objReturn = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReturn
            End If


        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU2x8105_testcomplete_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        Finally
            ' Runs on every exit, including the early returns above, so presentation is cleared
            ' even when a step fails.
            presentation = Nothing
        End Try

        ' Tout est OK
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base implementation gives the final state only when every step above was Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
