Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Office = Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component

''' <summary>
''' Cette classe est une implémentation concrete de la class abstraite AssignedUnitModel
''' Elle intégre les méthodes et propriétés comunes à toutes les classes d'accompagnement (Assigned Units : AU) 
''' permettant d'affecter une Unités d'Accompagnement aux tâches courantes incontournables :
''' Pré-diagnostic, Initialisation, Test, nettoyage des ressources et fermetures des applications ...
''' </summary>
''' <remarks></remarks>
Friend Class AU2x6121
    Inherits AssignedUnitModel

#Region "Enumerations"
    ''' <summary>
    ''' Ces numéros d'erreurs sont utilisés comme index unique dans le fichier de resources pour récuperer les messages d'erreurs associés
    ''' Utilisés conjointement avec l'objet System.Resources.ResourceManager lorsque une exception se produit durant l'execution de cette classe 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        AU2x6121_PreInit_Error = 22492532
        AU2x6121_Init_Error = 22492533
        AU2x6121_InitComplete_Error = 22492534
        AU2x6121_PreTest_Error = 22492535
        AU2x6121_Test_Error = 22492536
        AU2x6121_TestComplete_Error = 22492537
        AU2x6121_IsPresentationActive_Error = 22492538
    End Enum
#End Region

#Region "Variables membres privés"
    ''' <summary>
    ''' Objet UserParameters contenant les paramètres utilisateurs qui seront sauvegardés dans PréInitialization et restoré dans la phases du TestComplete
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Nom de la présentation de l'étudiant (Avec les modifications qui sont apportés à la version à la fin).
    ''' </summary>
    ''' <remarks></remarks>
    Private fullNamePresentation As String = ""
    ''' <summary>
    ''' Liste des présentations.
    ''' </summary>
    ''' <remarks></remarks>
    Private listPresentations As New List(Of String)
    ''' <summary>
    ''' Présentation ouverte par le logiciel.
    ''' </summary>
    ''' <remarks></remarks>
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Propriétés publiés"
    ''' <summary>
    ''' Guid de la classe en cours
    ''' Ce guid est utilisé par le gestionnaire de configuration dans la construction du fichier XMl de configuration de chapitre de formation (TOC)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Propriété d'accès rapide aux ressources (images Html, Css etc...) qui sont stockés dans un répertoire propre à chaque 
    ''' composant (MediaplusAuthoring, MediaplusPlanner etc...)
    ''' Elle permet de retourner le chemin complet vers les templates HTML par exemple.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Fonctions et procedures publiés"
    ''' <summary>
    ''' Initialisation du client: Cette phase est exécutée avant l'affichage du client.
    ''' </summary>
    ''' <returns>Retourne 1 si l'initialisation est réussie et 0 sinon. Dans ce dernier cas, le client n'est pas lancé.</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim rdy As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than 1 stops the phase here and is returned to the caller as is.
            ' When that happens, userParameters has not been saved yet and stays Nothing.
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdy
            End If

            rdy = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdy
            End If

            ' CommonTasks runs before the settings are saved, so the saved values are whatever
            ' holds after it.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            'Sauvegarde des paramètres utilisateurs.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            rdy = My.Component.PreInit.FinalTasks(Resources)
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdy
            End If
        Catch exWindows As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so its own ErrorNumber survives.
            ' Any other exception is wrapped and tagged with this class's number.
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The enum value is the key used to look up the message in the resource file, so it
            ' must stay unique across units.
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6121_PreInit_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWindows
        End Try

REM --> Fin trace (FinTrace sera automatiquement éxécuté avant chaque RETURN on n'est donc sur de passer par ces trace)
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when every check above returned 1.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de l'unité: Cette phase est exécutée après l'affichage du client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Try
            Dim rdy As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            ' Returning here skips MyBase.Init as well as the snapshot and the new presentation.
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return rdy
            End If

            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' folderInfos is filled but not passed to any call in this method.
            folderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'Récupération des fichiers présents dans ce dossier.
            For Each presenation As Microsoft.Office.Interop.PowerPoint.Presentation In ApplicationManager.Application.Presentations
                ' This snapshot of open presentations must be taken before the blank one is added
                ' below. TestComplete hands the list to CloseNewFilesCreated, so anything missing
                ' from it is treated as created during this unit.
                listPresentations.Add(presenation.FullName)
            Next

            ' Ouvrir une présentation vierge
            ApplicationManager.Application.Activate()
            ' msoTrue asks PowerPoint for a presentation with a visible window. The maximize below
            ' acts on ActiveWindow, which is taken to be that window.
            presentation = ApplicationManager.Application.Presentations.Add(Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Maximiser la fenêtre si une nouvelle présentation est présente.
            If presentation IsNot Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Sauvegarder les paramètres de la présentation.
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Tâches génériques finales doit être appelé à la fin (Copy du fichier Skeleton, création de fichier de feedback etc...)
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch exWindows As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6121_Init_Error
            Trace.TraceError(("Error : " & exWindows.ToString))
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWindows
        Finally
            folderInfos = Nothing
            fileInfos = Nothing
        End Try
REM --> Fin trace
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only after a new presentation has been requested and the final init tasks have
        ' run.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Phase de post initialisation au cas ou l'unité a besoin de manipuler le studio apres son lancement. Cette phase est exécutée après l'affichage du client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim NBrCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout
        Dim presentationName As String = ""
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' Nom de la présentation.
            presentationName = ApplicationManager.Application.ActivePresentation.Name

            ' Nom complet de la présentation et gestion de la version de Powerpoint.
            If ApplicationManager.Application.ActivePresentation.FullName.IndexOf(Resources.GetStringValue("CompatibilityMode")) <> -1 Then
                ' The name to look for later carries the compatibility marker whenever the full
                ' name contains it. For a Name of Pres1 and a marker of [M], the stored value is
                ' "Pres1 [M]". The localized marker is tested first, so it wins if both markers
                ' appear.
                fullNamePresentation = presentationName & " " & Resources.GetStringValue("CompatibilityMode")
            ElseIf ApplicationManager.Application.ActivePresentation.FullName.IndexOf(Resources.GetStringValue("CompatibilityMode_US")) <> -1 Then
                fullNamePresentation = presentationName & " " & Resources.GetStringValue("CompatibilityMode_US")
            Else
                ' IsPresentationActive compares open presentations' FullName against this value,
                ' so it must match what FullName reports for the learner's file.
                fullNamePresentation = presentationName ' Le nom de la présentation ne change pas.
            End If

            ' Mise en page de la diapositive ajoutée.
            NBrCustomLayout = ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts(Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutTitle) ' principale est No. 1.
            ' The ppLayoutTitle value is used as a position in CustomLayouts, so this takes
            ' whatever layout sits at that index in the master. Inserting at index 1 makes the new
            ' slide the first one.
            ApplicationManager.Application.ActivePresentation.Slides.AddSlide(1, NBrCustomLayout)

            ' Tâches communs à toutes les Au du cours.
            My.Component.InitComplete.CommonTasks(presentation)

            ' Désactive le test.
            My.Component.InitComplete.testSave = False

            'This method should be called at the end of InitComplete
            Dim rdy As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-1 state from FinalTasks returns before MyBase.InitComplete, with the title
            ' slide already added.
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rdy
            End If

        Catch exWindows As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6121_InitComplete_Error
            Trace.TraceError(("Error : " & exWindows.ToString))
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWindows
        Finally
            NBrCustomLayout = Nothing
        End Try
REM --> Fin trace
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Vérification générique avant de commencer le test, à savoir
    ''' - vérifier le style des fontes utilisés (mise à blanc des styles locaux)
    ''' - vérifier la configuration du client (taille du focus utilisé dans le client mais également les options de l'application)
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim rdy As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdy
            End If

            ' The application is brought forward before the active-presentation check, which
            ' compares against ActivePresentation.
            ApplicationManager.Activate(False)

            ' presentation is passed ByRef and is rebound to the open presentation found by name.
            ' SlidesOk and Test then work on that object, not necessarily the one created in Init.
            rdy = IsPresentationActive(presentation)
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdy
            End If

            ' Dans cette Au la présentation constitue la vue édition.
            rdy = My.Component.PreTest.SlidesOk(Resources, presentation, 1)
            ' Returning here ends the pre-test, so Test is not run.
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' Termine le test.
                Return rdy
            End If

            ' Tâches communs à toutes les Au du cours.
            rdy = My.Component.PreTest.FinalTasks(Resources)
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdy
            End If

        Catch exWindows As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6121_PreTest_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWindows
        End Try

REM --> Fin trace
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when the common checks, the active-presentation check and the slide check
        ' all returned 1.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    '''  Test de la solution de l'utilisateur. Cette phase est exécutée uniquement si 
    ''' la phase de pré-test ne retourne pas d'erreur. Cette phase permet de vérifier le résultat de la tâche et de donner une
    ''' appréciation selon le résultat.
    ''' </summary>
    ''' <param name="result">
    ''' Structure suivante [#tickiness#,Message]
    ''' #tickness#: Appréciation du test. Elle peut prendre une valeur entre 0 et 100 (Entier).
    ''' Message : Appréciation du test sous forme de HTML.
    ''' </param>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The result is assigned before the Try, so the ByRef argument already holds a new Result
        ' when the theme check throws.
        result = New Interfaces.AssignedUnit.Result
        ' Si le modèle choisi n'est pas le thème Jalralor , on donnera aucune points à l'Au .
        Try
            ' Scoring is all or nothing: 0 when TemplateName differs from the resource theme name,
            ' 100 otherwise. Both outcomes return state 1, so the score is kept either way.
            If presentation.TemplateName <> Resources.GetStringValue("Var_ThemeName") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok) ' --> Sortie Sub[AU2x6121 Dernière diapositive]
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch exWindows As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6121_Test_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWindows
        End Try

REM --> Fin trace
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only when the theme matched and the score was set to 100.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok) ' --> Sortie Sub[AU2x6121 Dernière diapositive]
    End Function

    ''' <summary>
    ''' Phase d'annulation du Test afin de permettre le passage au test suivant. C'est dans cette phase qu'on nettoye
    ''' les fichiers ouverts par le client. Les points pour cette Au sont toujours attribués dans cette phase.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim rdy As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' State 0 from CommonTasks still closes the files in the Jalralor folders. Any
                ' other non-1 state skips that step. Both paths restore only the application
                ' parameters, not the presentation ones, and return the CommonTasks state unless
                ' the close fails, whose state is then returned.
                If rdy.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Cas où la configuration du focus supérieure ou égale à 800*600.
                    Dim rdyClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Paths.TemplateFolder(Resources), Resources)
                    If rdyClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rdyClose
                    End If
                End If
                ' Restaurer la configuration.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdy
            End If
            ' Restaurer la configuration.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' Fermer tous les nouveau fichiers générés.
            My.Component.TestComplete.CloseNewFilesCreated(Me.listPresentations, Me.Paths(Me.Resources))

            ' The order here is presentation settings, new files, other files, application
            ' settings, folder files, hidden application. An early return from any step leaves
            ' every later step undone.
            rdy = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdy
            End If

            ' Restaurer la configuration.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' This runs after application settings are restored. A failure here returns before
            ' QuitAppForHiddenPresentation and FinalTasks.
            rdy = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Paths.TemplateFolder(Resources), Resources)
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdy
            End If

            ' gestion utilisation application cachée.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Tâches génériques finales doit être appelé à la fin
            rdy = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If rdy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdy
            End If

        Catch exWindows As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6121_TestComplete_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWindows
        Finally
            ' Libère la ressource.
            presentation = Nothing
            ' This runs on every exit, including exceptions. Once listPresentations is Nothing,
            ' Init cannot add to it again on this instance.
            listPresentations = Nothing
        End Try
REM --> Fin trace
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Vérifier si la présentation est active.
    ''' </summary>
    ''' <param name="presentation"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsPresentationActive(ByRef presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As AssignedUnit.ReadyState

        ' test becomes True when a presentation matches by name. activecondition becomes True only
        ' when that match is also the active one.
        Dim buttons As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim test As Boolean = False ' vérifie si le présentation existe.
        Dim activecondition As Boolean = False ' vérifie si la présentation est active.

        Tracehelp.DebutTrace(Me.GetType.ToString, "IsPresentationActive")
        Try

            ' Vérifie si la présentation de l'utilisateur existe encore.
            For i As Integer = 1 To ApplicationManager.Application.Presentations.Count
                ' Si la présentation existe en le sauvegarde.
                If Paths.encodePath(Paths.formatLocalSkyDrivePath(ApplicationManager.Application.Presentations.Item(i).FullName, Resources, "")).ToLower = Paths.encodePath(Paths.formatLocalSkyDrivePath(fullNamePresentation, Resources, "")).ToLower Then
                    ' Both sides go through formatLocalSkyDrivePath and encodePath and are
                    ' lowercased, so differences in case or path form do not prevent a match.
                    test = True
                    ' presentation is rebound on every name match, even an inactive one. The loop
                    ' keeps going and stops only on a match that is also the active presentation.
                    presentation = ApplicationManager.Application.Presentations.Item(i)
                    ' Vérifiez si la présentation est active.
                    If ApplicationManager.Application.Presentations.Item(i) Is ApplicationManager.Application.ActivePresentation Then
                        activecondition = True
                        Exit For
                    End If
                End If
            Next

            ' si la présentation est fermée ou non active.
            If activecondition = False Or test = False Then
                ' Reached when no presentation matches by name, or when a match exists but none of
                ' the matches is active.
                With buttons
                    If test = False Then
                        .Message = Resources.GetStringValue("General_Message_C")
                    Else
                        .Message = Resources.GetStringValue("General_Message_A")
                    End If
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Warning
                End With ' Ajoute le text dans la boite de dialogue et quitte la boite de dialogue.
                If test = False Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "IsPresentationActive", "General_Message_C")
                    ' State 2 means the learner's presentation is no longer open. The warning
                    ' content travels with the state.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, buttons) ' --> Sortie Sub Test
                End If
                Tracehelp.FinTrace(Me.GetType.ToString, "IsPresentationActive", "General_Message_A")
                ' State 3 means the presentation is open but another one is active.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.CancelWithComment, buttons) ' --> Sortie Sub Test
            End If
            Tracehelp.FinTrace(Me.GetType.ToString, "IsPresentationActive", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exWindows As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "IsPresentationActive")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la fonction IsPresentationActive du point AU2x4121", ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6121_IsPresentationActive_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "IsPresentationActive")
            Throw exWindows
        End Try
    End Function

#End Region

End Class
