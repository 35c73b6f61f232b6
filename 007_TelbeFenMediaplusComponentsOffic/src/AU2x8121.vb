' Runs one PowerPoint exercise through the plugin lifecycle and scores whether the theme applied
' to a new presentation is the expected one. PreInit checks that PowerPoint is usable and saves
' its settings, Init opens a new maximized presentation, and InitComplete records its name and
' adds a title slide. PreTest requires that presentation to be open and active with its slides in
' place, Test compares its template name with a resource value for a score of 0 or 100, and
' TestComplete restores settings and closes files. The fields carry state between these calls, so
' the host must call them in that order on one instance.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports Microsoft.Office.Core
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports ApplicationManager = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component.ApplicationManager
Imports PreInit_c = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component.PreInit
Imports Init_c = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component.Init
Imports InitComplete_c = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component.InitComplete
Imports PreTest_c = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component.PreTest
Imports TestComplete_c = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component.TestComplete

''' <summary>
''' Test du thème appliqué à une nouvelle présentation powerpoint
''' </summary>
Friend Class AU2x8121
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Captured by PreInit before anything is changed, handed to the Init_c helpers, and given back
    ''' to the TestComplete_c restore calls so PowerPoint's settings can be put back after the
    ''' exercise.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in InitComplete from the active presentation's Name, plus a compatibility-mode suffix
    ''' when FullName carries one. IsPresentationActive compares it against each open presentation's
    ''' FullName.
    ''' </summary>
    Private fullNamePresentation As String = String.Empty
    ''' <summary>
    ''' Holds the FullName of each presentation that was already open before Init adds the new one,
    ''' so TestComplete can tell which files were created during the exercise. TestComplete's
    ''' Finally sets it to Nothing, so Init expects a fresh instance.
    ''' </summary>
    Private listPresentations As New List(Of String)
    ''' <summary>
    ''' The presentation created in Init. IsPresentationActive may rebind it through ByRef to the
    ''' matching open presentation, Test reads its TemplateName, and TestComplete's Finally clears
    ''' it.
    ''' </summary>
    Private presentation As PPT.Presentation = Nothing

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes the backing pioPaths object. Elsewhere, Paths(Resources) goes through that object's
    ''' default member to get the working folder.
    ''' </summary>
    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property
    ''' <summary>
    ''' Pré-initialise le composant après le chargement de la classe (avant l'affichage de la page).
    ''' </summary>
    ''' <returns>
    ''' Résultat de l'initialisation (True - initialisation réussie, False - échec de l'initialisation)
    ''' </returns>
    ''' <history>
    ''' [] 03/10/2007 Création
    ''' </history>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each exit from this method, whether a return or a throw, calls FinTrace first, so every
        ' DebutTrace has a matching end entry.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Each check returns its ReadyState as soon as it is not Ok, so later steps and
            ' MyBase.PreInit run only when every earlier check passed.
            Dim state As AssignedUnit.ReadyState

            'Test l'installation de Powerpoint
            state = PreInit_c.isApplicationInstalled(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            'Test qu'il n'y a pas de dialogue en cours
            state = PreInit_c.IsDialogBoxClosed(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            'Tâches communes
            PreInit_c.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'Save Params de Powerpoint
            userParameters = PreInit_c.SaveParamApplication(Resources)

            'Tâches finales
            state = PreInit_c.FinalTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

        Catch exc As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch exc As Exception
            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exc)
            exept.ErrorNumber = enuExceptionNumber.AU2x8121_preinit_error
            Trace.TraceError("Error : " & exept.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exept
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialise le composant juste avant l'affichage de la page.
    ''' </summary>
    ''' <returns>
    ''' Résultat de l'initialisation (True - initialisation réussie, False - échec de l'initialisation)
    ''' </returns>
    ''' <history>
    ''' [] 03/10/2007 Création
    ''' </history>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim state As AssignedUnit.ReadyState
        Try
            'Tâches communes
            state = Init_c.CommonTasks(Resources, Paths)
            ' A non-Ok result from the common tasks stops Init before any presentation is listed
            ' or created.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            Dim infos As New Client.Plugin.Base.Component.FolderInfos()
            infos.SourceFolder = Paths.SourceFilePath
            infos.DestinationFolder = Paths(Resources)

            ' The snapshot is taken before Presentations.Add, so the new presentation is the one
            ' FullName missing from the list that CloseNewFilesCreated receives. For example, if
            ' "A.pptx" is open, the list holds only that entry.
            For Each pres As PPT.Presentation In ApplicationManager.Application.Presentations
                listPresentations.Add(pres.FullName)
            Next
            ' Brings PowerPoint to the foreground so the window opened by the next Add becomes the
            ' ActiveWindow that gets maximized.
            ApplicationManager.Application.Activate()

            ' msoTrue asks PowerPoint to open the new presentation in a window. Without a window
            ' there would be no ActiveWindow to maximize or to read in InitComplete.
            presentation = ApplicationManager.Application.Presentations.Add(MsoTriState.msoTrue)
            If presentation IsNot Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If

            'Save Params de Powerpoint
            Init_c.SaveParamPresentation(userParameters)

            'Tâches finales
            Init_c.FinalTasks(Resources, Paths, userParameters)

        Catch exc As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exc As Exception
            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            exept.ErrorNumber = enuExceptionNumber.AU2x8121_init_error
            Trace.TraceError("Error : " & exept.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exept

        Finally

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Initialise le composant après l'instanciation et l'affichage de la page.
    ''' </summary>
    ''' <returns>
    ''' Résultat de l'initialisation (True - initialisation réussie, False - échec de l'initialisation)
    ''' </returns>
    ''' <history>
    ''' [] 03/10/2007 Création
    ''' </history>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim customLayout As PPT.CustomLayout
        Dim state As AssignedUnit.ReadyState
        Dim filename As String = ""
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' InitComplete works on whatever presentation is active at this point, which after
            ' Init is normally the new one.
            filename = ApplicationManager.Application.ActivePresentation.Name

            ' The localized compatibility-mode marker is tried first, then the US one. For
            ' example, if Name is "X" and FullName contains the marker "M", the stored name
            ' becomes "X M". Without a match it is just "X".
            If ApplicationManager.Application.ActivePresentation.FullName.IndexOf(Resources.GetStringValue("CompatibilityMode")) <> -1 Then
                fullNamePresentation = filename & " " & Resources.GetStringValue("CompatibilityMode")
            ElseIf ApplicationManager.Application.ActivePresentation.FullName.IndexOf(Resources.GetStringValue("CompatibilityMode_US")) <> -1 Then
                fullNamePresentation = filename & " " & Resources.GetStringValue("CompatibilityMode_US")
            Else
                fullNamePresentation = filename
            End If

            ' The PpSlideLayout value is used as a numeric index into the master's CustomLayouts
            ' collection.
            customLayout = ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts(PPT.PpSlideLayout.ppLayoutTitle)
            ' Inserts the slide at position 1. PreTest's SlidesOk call also passes 1.
            ApplicationManager.Application.ActivePresentation.Slides.AddSlide(1, customLayout)

            ' Receives the presentation created in Init, not necessarily the ActivePresentation
            ' read above.
            InitComplete_c.CommonTasks(presentation)

            ' The flag lives on the shared InitComplete_c module, so it is reset for this run
            ' before the final tasks.
            InitComplete_c.testSave = False
            'Tâches finales
            state = InitComplete_c.FinalTasks(Resources, Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch exc As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exc As Exception
            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            exept.ErrorNumber = enuExceptionNumber.AU2x8121_initcomplete_error
            Trace.TraceError("Error : " & exept.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exept

        Finally
            ' Drops the local COM reference on every path, including the throw paths.
            customLayout = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Pré-test le composant avant d'effectuer le test (avant la soumission en base).
    ''' </summary>
    ''' <returns>
    ''' Résultat du pré-test (True - prêt pour le test, False - pas prêt pour le test)
    ''' </returns>
    ''' <history>
    ''' [] 03/10/2007 Création
    ''' </history>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim state As AssignedUnit.ReadyState

            'Pas de présentation ouverte ou de modale
            state = PreTest_c.CommonTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Activates PowerPoint before the active-presentation check, which compares against
            ' ActivePresentation.
            ApplicationManager.Activate(False)

            'Présentation active
            state = IsPresentationActive(presentation)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérification des diapositives de la présentation
            state = PreTest_c.SlidesOk(Resources, presentation, 1)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Tâches finales
            state = PreTest_c.FinalTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch exc As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exc As Exception
            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exc)
            exept.ErrorNumber = enuExceptionNumber.AU2x8121_pretest_error
            Trace.TraceError("Error : " & exept.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exept
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Effectue le test du composant à 100% et génère l'objet résultat à retourner pour homologation.
    ''' La classe Result de l'EB propose une note sur 100%, un message (50 caractères max.)
    ''' et le code complet d'erreur.
    ''' </summary>
    ''' <returns>
    ''' Résultat du test du composant
    ''' </returns>
    ''' <history>
    ''' [] 03/10/2007 Création
    ''' </history>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is assigned before the Try, so the caller gets a new object even when an
        ' exception is thrown.
        result = New Result()
        Try
            ' An exact string comparison of the template name with the expected theme name. A
            ' mismatch gives a score of 0, yet the state is still Ok, because the ReadyState only
            ' reports that the test ran, not whether it passed.
            If presentation.TemplateName <> Resources.GetStringValue("Var_ThemeName") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the names match, for example TemplateName equal to the
            ' Var_ThemeName resource, which gives a score of 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch exc As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exc As Exception
            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exc)
            exept.ErrorNumber = enuExceptionNumber.AU2x8121_test_error
            Trace.TraceError("Error : " & exept.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exept
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Termine le test du composant juste avant la mise à jour du score.
    ''' </summary>
    ''' <returns>
    ''' Résultat de la finalisation du test (True - finalisation réussie, False - échec de la finalisation du test)
    ''' </returns>
    ''' <history>
    ''' [] 03/10/2007 Création
    ''' </history>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim state As AssignedUnit.ReadyState
        Try
            'Tâches communes
            state = TestComplete_c.CommonTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For None or CancelWithComment, files in the working and template folders are
                ' closed first. If that close fails, its result is returned instead of the
                ' common-task state, but application settings are still restored.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None OrElse state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.CancelWithComment Then
                    Dim res As AssignedUnit.ReadyState = TestComplete_c.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TestComplete_c.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return res
                    End If
                End If

                ' Every other non-Ok state skips the file cleanup and only restores the
                ' application settings.
                TestComplete_c.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
            'On ferme la présentation ouverte
            TestComplete_c.RestoreParamPresentation(userParameters)
            TestComplete_c.CloseNewFilesCreated(listPresentations, Paths(Resources))

            'On ferme les fichiers ouverts qui ne sont pas utiles pour l'auteur 
            'dans le test 
            state = TestComplete_c.CloseOtherFiles(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Restore Params here in case quite app after
            TestComplete_c.RestoreParamApplication(userParameters)

            'quitte l'appli powerpoint si seul une appli masquée de powerpoint reste (utile si désaffectation juste après l'exercice pouvant être proposé à l'utilisateur suivant)
            state = TestComplete_c.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Its return value is not checked, so the final tasks run whatever it does.
            TestComplete_c.QuitAppForHiddenPresentation()

            'Tâches finales
            state = TestComplete_c.FinalTasks(Resources, Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch exc As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exc As Exception
            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exc)
            exept.ErrorNumber = enuExceptionNumber.AU2x8121_testcomplete_error
            Trace.TraceError("Error : " & exept.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exept

        Finally
            ' Finally runs after every early return and every throw, so both fields are cleared
            ' however TestComplete ends.
            presentation = Nothing
            listPresentations = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#Region "Fonctions privées de la classe"
    ''' <summary>
    ''' Finds the open presentation whose normalized FullName equals fullNamePresentation. Both
    ''' sides go through formatLocalSkyDrivePath, then encodePath, then ToLower, so case and path
    ''' form do not matter. There are three outcomes: not open gives ShowDialogAndStartAgain, open
    ''' but not active gives CancelWithComment, and open and active gives Ok. Any match rebinds the
    ''' ByRef argument, which is the presentation field.
    ''' </summary>
    Private Function IsPresentationActive(ByRef presentation As PPT.Presentation) As AssignedUnit.ReadyState

        Dim MessageBoxContent As New MessageBoxContent
        Dim open As Boolean = False
        Dim active As Boolean = False

        Tracehelp.DebutTrace(Me.GetType.ToString, "IsPresentationActive")
        Try
            ' The COM Presentations collection is 1-based, so the loop runs from 1 to Count.
            For i = 1 To ApplicationManager.Application.Presentations.Count

                If Paths.encodePath(Paths.formatLocalSkyDrivePath(ApplicationManager.Application.Presentations(i).FullName, Resources, "")).ToLower =
                    Paths.encodePath(Paths.formatLocalSkyDrivePath(fullNamePresentation, Resources, "")).ToLower Then
                    open = True
                    presentation = ApplicationManager.Application.Presentations(i)

                    ' Compares object references with Is. The loop exits only on a match that is
                    ' also active, so a non-active match keeps the scan going, and a later match
                    ' may rebind the argument again.
                    If ApplicationManager.Application.Presentations(i) Is ApplicationManager.Application.ActivePresentation Then
                        active = True
                        Exit For
                    End If
                End If
            Next

            ' Open is False whenever active is False, so this branch runs exactly when active is
            ' False. For example, open=True and active=False gives message A with
            ' CancelWithComment.
            If Not active Or Not open Then
                With MessageBoxContent
                    If Not open Then
                        .Message = Resources.GetStringValue("General_Message_C")
                    Else
                        .Message = Resources.GetStringValue("General_Message_A")
                    End If
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With

                ' A closed presentation asks the host to show the dialog and start again, while an
                ' inactive one cancels with the comment.
                If Not open Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "IsPresentationActive", "General_Message_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageBoxContent)
                Else
                    Tracehelp.FinTrace(Me.GetType.ToString, "IsPresentationActive", "General_Message_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.CancelWithComment, MessageBoxContent)
                End If
            End If

            Tracehelp.FinTrace(Me.GetType.ToString, "IsPresentationActive", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exc As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "IsPresentationActive")
            Throw

        Catch exc As Exception
            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la fonction IsPresentationActive du point AU2x4121", exc)
            exept.ErrorNumber = enuExceptionNumber.AU2x8121_ispresentationactive_error
            Trace.TraceError("Error : " & exept.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "IsPresentationActive")
            Throw exept
        End Try

    End Function
#End Region

#Region "Enumération de la classe"
    ''' <summary>
    ''' Only the first member has an explicit value, and each later one adds 1. So init_error is
    ''' 74531557, and ispresentationactive_error is 74531562.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8121_preinit_error = 74531556
        AU2x8121_init_error
        AU2x8121_initcomplete_error
        AU2x8121_pretest_error
        AU2x8121_test_error
        AU2x8121_testcomplete_error
        AU2x8121_ispresentationactive_error
    End Enum

#End Region
End Class
