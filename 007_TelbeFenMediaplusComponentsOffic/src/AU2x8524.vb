' Runs one PowerPoint exercise through the lifecycle phases PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, overriding AssignedUnitModel and handing most work to helpers under
' My.Component. PreInit checks the environment and saves the user's application settings into
' userParameters. Init copies and opens the working file into presentation, and InitComplete
' prepares the slide and sets the slide-show pointer colour to POINTER_COLOR. PreTest re-checks
' the presentation and records the animation UI state, and Test scores 100 only when the pointer
' colour no longer equals POINTER_COLOR. TestComplete restores settings, closes files and clears
' presentation. Each phase stops at its first non-Ok ReadyState, lets WindowsApplicationException
' through, and wraps any other exception with its own error number.
Option Strict On
Option Explicit On
Option Infer Off

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports System.Windows.Automation

''' <summary>
''' Instance fields carry state from one phase call to the next, so the phases must run in order on
''' the same instance.
''' </summary>
Friend Class AU2x8524

    Inherits AssignedUnitModel

#Region "Propriétés C#"

    'Propriété permettant d'obtenir la constante GUID
    Public Overrides ReadOnly Property [Guid] As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    'Exceptions propres aux classes
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's generic catch puts the matching value into
        ''' WindowsApplicationException.ErrorNumber, so a logged number shows which phase failed.
        ''' </summary>
        AU2x8524_preinit_error = 74532076
        AU2x8524_init_error = 74532077
        AU2x8524_initcomplete_error = 74532078
        AU2x8524_pretest_error = 74532079
        AU2x8524_test_error = 74532080
        AU2x8524_testcomplete_error = 74532081
        AU2x8524_countnewshape_error = 74532082
    End Enum

#End Region

#Region "Propriétés VB"

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then used by Init and by both restore calls in
    ''' TestComplete. If PreInit returns before saving, it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Typed view over the base field pioPaths. The getter uses CType, so a stored object of
    ''' another type raises InvalidCastException when read, while Nothing is returned as Nothing.
    ''' </summary>
    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes C#"

    'Méthode du PreInit
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Trace debug
        Tracehelp.DebutTrace(MyBase.GetType.ToString, "PreInit")
        ' Checks run in a fixed order, and the first non-Ok state is returned after closing the
        ' trace. Later steps then do not run, so userParameters is not saved.
        Try
            'Vérification que l'application cible est bien installée
            Dim preInitState As AssignedUnit.ReadyState
            preInitState = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
            If preInitState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return preInitState
            End If
            'Vérification que les boites de dialogues sont bien fermées
            preInitState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If preInitState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return preInitState
            End If

            Dim processName As String
            processName = MyBase.Resources.ApplicationProcessName
            ' The ReadyState from CommonTasks is not checked, so PreInit carries on whatever it
            ' returns.
            My.Component.PreInit.CommonTasks(processName, MyBase.Resources, Paths, Nothing)


            'Sauvegarde des paramètres de l'application cible
            userParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

            preInitState = My.Component.PreInit.FinalTasks(MyBase.Resources)
            If preInitState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return preInitState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this class's name and the PreInit error number,
            ' then logged through Trace before it is thrown.
            Dim wex As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8524_preinit_error
            Trace.TraceError("Error : " & wex.ToString)
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw wex
        End Try
        Tracehelp.FinTrace(MyBase.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok. The base class then decides the final state.
        Return MyBase.PreInit()
    End Function

    'Méthode de l'Init
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Trace debug
        Tracehelp.DebutTrace(MyBase.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can release it on every exit path.
        Dim fis As Client.Plugin.Base.Component.FileInfos
        Try
            'Vérification présence des fichiers templates et image
            Dim initState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(MyBase.Resources, Paths)
            If initState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(MyBase.GetType.ToString, "Init")
                Return initState
            End If
            'Copie des fichiers nécessaires à la réalisation de la ressource
            Dim fos As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            fis = New Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            fos.FileInfosList.Add(fis)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fos, False)

            'Traitement particulier de l'application cible (ouverture du fichier)
            My.Component.ApplicationManager.Application.Activate()
            ' Passes the resource key name itself, whereas PreTest passes the resolved value of
            ' the same key.
            presentation = My.Component.Init.openFile("File_DestinationName_1", MyBase.Resources, Paths)

            'Passage en mode fenêtre du fichier
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des paramètres de la présentation
            My.Component.Init.SaveParamPresentation(userParameters)

            'Passage au statut ON
            My.Component.Init.FinalTasks(MyBase.Resources, Paths, userParameters)


        Catch ex As Common.Exceptions.WindowsApplicationException
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8524_init_error
            Trace.TraceError("Error : " & wex.ToString)
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw wex
        Finally
            fis = Nothing
        End Try
        Tracehelp.FinTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    'Méthode du InitComplete
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Trace debug
        Tracehelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")
        Try
            'Modification du contenu du slide
            My.Component.InitComplete.CommonTasks(presentation)

            'Passage en mode Normal
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'Taggage des shapes existantes
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            'Mise en place de la couleur du pointeur pour l'aide de la ressource afin que l'apprenant puisse la voir
            My.Component.ApplicationManager.Application.ActivePresentation.SlideShowSettings.PointerColor.RGB = POINTER_COLOR

            'Sauvegarde du fichier actif
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Passage au statut ON
            Dim initCompleteState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(MyBase.Resources, Paths)
            If initCompleteState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace debug
                Tracehelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
                Return initCompleteState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8524_initcomplete_error
            Trace.TraceError("Error : " & wex.ToString)
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw wex
        End Try
        Tracehelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    'Méthode du PreTest
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Set to True only after every check passes. The Finally block uses it to restore the
        ' animation UI only when PreTest fails or returns early.
        Dim itsOk As Boolean = False  'itsOk est utile pour savoir si l'ok de la ressource est considéré ou pas
        'Trace debug
        Tracehelp.DebutTrace(MyBase.GetType.ToString, "PreTest")
        Try
            Dim PreTestState As AssignedUnit.ReadyState

            'Vérification présence des fichiers templates et image
            PreTestState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return PreTestState
            End If

            'Passage en avant
            My.Component.ApplicationManager.Activate(False)

            'Traitement particulier de l'application cible (déclaration de l'objet présentation)
            PreTestState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return PreTestState
            End If

            'On cherche si un onglet d'animation autre que les animations personnalisées a été ouvert
            If My.Component.PreTest.HasNumberAnimationsVisible(Resources,
                                                              presentation,
                                                              tabAnimation,
                                                              isAnimationPaneVisible,
                                                              isTabAnimationSelected) Then
                isInitialViewModified = True
            End If

            'Vérification présence du fichier dans l'application cible
            PreTestState = My.Component.PreTest.IsPresentationActive(MyBase.Resources, presentation)
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return PreTestState
            End If

            'Tag inséré par la ressource
            PreTestState = My.Component.PreTest.TagOk(Resources, presentation)
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return PreTestState
            End If

            'Slides de la ressource
            PreTestState = My.Component.PreTest.SlidesOk(MyBase.Resources, presentation, 8)
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return PreTestState
            End If

            'Passage au statut ON
            PreTestState = My.Component.PreTest.FinalTasks(Resources)
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return PreTestState
            End If
            itsOk = True

        Catch ex As Common.Exceptions.WindowsApplicationException
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8524_pretest_error
            Trace.TraceError("Error : " & wex.ToString)
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw wex
        Finally
            'Affichage des onglets d'animation
            If Not itsOk And isInitialViewModified Then
                If isTabAnimationSelected Then
                    ' Re-selects the animation tab through UI Automation. GetCurrentPattern throws
                    ' if the element no longer supports SelectionItemPattern, and an exception
                    ' here replaces the one already in flight.
                    DirectCast(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If
                ' Puts the Custom Animation command bar back to the visibility recorded in
                ' PreTest.
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible
            End If
        End Try
        Tracehelp.FinTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    'Méthode du Test
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(MyBase.GetType.ToString, "Test")
        ' A fresh Result is assigned before any check, so the caller's reference is replaced even
        ' when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            'Récupération de l'état de la couleur du pointeur
            Dim colorPointerKO As Boolean = False
            ' A COMException while reading the colour counts as changed, so in that case the
            ' exercise scores 100.
            Try
                If presentation.SlideShowSettings.PointerColor.RGB <> POINTER_COLOR Then
                    colorPointerKO = True
                End If
            Catch ex As System.Runtime.InteropServices.COMException
                colorPointerKO = True
            End Try
            ' Example: if RGB still equals POINTER_COLOR, the score is 0 with the
            ' Html_Response_SRF message. Otherwise the score is 100 with HtmlWellDone.
            If colorPointerKO = False Then
                'La couleur du pointeur n'a pas changé, on retourne alors une erreur
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                ' Still returns Ok, because the test itself ran. The failure is carried by the
                ' score, and the Finally block still runs before the return.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'La couleur du pointeur a changé, la ressource est OK
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8524_test_error
            Trace.TraceError("Error : " & wex.ToString)
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw wex
        Finally
            'Affichage des onglets d'animation
            If isInitialViewModified Then
                If isTabAnimationSelected Then
                    DirectCast(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible
            End If
        End Try
        Tracehelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    'Méthode du TestComplete
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Trace debug
        Tracehelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")
        Try
            'Preliminaires
            Dim testCompleteState As AssignedUnit.ReadyState
            ' If CommonTasks is not Ok and reports None, files in the exercise folders are closed
            ' first. In every non-Ok case the application settings are restored before the state
            ' is returned.
            testCompleteState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If testCompleteState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If testCompleteState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Example: CommonTasks gives None and this close gives non-Ok, so the settings
                    ' are restored and closeState is returned instead of None.
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        'Trace debug
                        Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                'Trace debug
                Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If

            'Restauration des paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            'Fermeture du fichier de travail  ou indication qu'il n'a pas ete ferme
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres fichiers actifs
            testCompleteState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If testCompleteState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace debug
                Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If

            'On remet les parametres de l'utilisateur
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Fermeture des fichiers des répertoires de la ressource
            testCompleteState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If testCompleteState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace debug
                Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If

            'Quitte l'application si elle a été lancée depuis la ressource et si le fichier est en cour d'exécution
            'A EXECUTER APRES LA FERMETURE DE TOUS LES AUTRES FICHIERS DE LA RESSOURCE
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Passage au statut ON
            testCompleteState = My.Component.TestComplete.FinalTasks(MyBase.Resources, Paths)
            If testCompleteState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace debug
                Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8524_testcomplete_error
            Trace.TraceError("Error : " & wex.ToString)
            'Trace debug
            Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw wex
        Finally
            ' Cleared on every exit, so any later phase must obtain the presentation again, as
            ' PreTest does.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Propriétés VB"

    ''' <summary>
    ''' Set by Init and used by InitComplete, PreTest and Test. TestComplete sets it back to
    ''' Nothing.
    ''' </summary>
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    Private pointerColor As Integer
    ''' <summary>
    ''' Written to the slide-show settings in InitComplete and compared in Test. Both must use this
    ''' same constant for the scoring to work.
    ''' </summary>
    Private Const POINTER_COLOR As Integer = 13123980
    ''' <summary>
    ''' The animation tab element recorded by HasNumberAnimationsVisible and re-selected when the
    ''' view is restored.
    ''' </summary>
    Private tabAnimation As AutomationElement = Nothing
    ''' <summary>
    ''' Becomes True when PreTest finds an animation view open. It controls whether the Finally
    ''' blocks of PreTest and Test restore the UI.
    ''' </summary>
    Private isInitialViewModified As Boolean = False
    ''' <summary>
    ''' Saved visibility of the Custom Animation command bar, written back during restore.
    ''' </summary>
    Private isAnimationPaneVisible As Boolean = False
    ''' <summary>
    ''' Whether the animation tab was selected. Only then is it re-selected during restore.
    ''' </summary>
    Private isTabAnimationSelected As Boolean = False

#End Region

End Class
