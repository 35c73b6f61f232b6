Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' One assigned unit on slide 3 of the working presentation. State moves between the phases only
''' through the fields below, so the phases must run in order: PreInit, Init, InitComplete, PreTest,
''' Test, TestComplete.
''' </summary>
Friend Class AU2x8202
    Inherits AssignedUnitModel

    '----------------------------------------------------------------------------------------------
    ' Numéro de l'unité affectée
    '----------------------------------------------------------------------------------------------
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Counted in InitComplete before the learner works, and compared in PreTest by
    ''' IsSlideMasterOK.
    ''' </summary>
    Private shapeCount As Integer = 0
    ''' <summary>
    ''' Counted in InitComplete from slide 3's layout, and passed to IsSlideMasterOK with
    ''' shapeCount.
    ''' </summary>
    Private shapeLayout As Integer = 0
    ''' <summary>
    ''' Filled during PreTest by IsSlideMasterOK, read by CheckLayout, and set back to Nothing in
    ''' TestComplete.
    ''' </summary>
    Private customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
    ''' <summary>
    ''' Filled by TagShapeOk in PreTest. Its ShapeIndex selects the shape that Test reads on slide
    ''' 3.
    ''' </summary>
    Private shapeStateJALRALOR2_3 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Filled by IsWordOK in PreTest. Test uses it as a word index in paragraph 3.
    ''' </summary>
    Private wordPosition As Integer
    ''' <summary>
    ''' Font name noted in InitComplete and used as the reference in Test and CheckLayout.
    ''' </summary>
    Private initialFont As String
    ''' <summary>
    ''' Opened in Init and used by every later phase. TestComplete releases it.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    '----------------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    '----------------------------------------------------------------------------------------------
    ' Accès aux chemins du composant complémentaire Office dans le cas où la méthode de copie du
    ' dossier client a été utilisé par la classe d'installation.
    '----------------------------------------------------------------------------------------------
Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
    Get
        ' DirectCast only succeeds when pioPaths holds this component's Paths type. Any other type
        ' throws here, and Nothing is returned as Nothing.
        Return DirectCast(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
    End Get
    Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        pioPaths = value
    End Set
End Property

#Region "Pré-Init"
    '----------------------------------------------------------------------------------------------
    ' C'est la première méthode exécutée.
    ' Elle vérifie tous ce qui est nécessaire à l'init. Les taches doivent être courtes.
    ' Cette méthode peut être appelée plusieurs fois durant le processus d'initialisation,
    ' (en cas de redémarrage par exemple). Donc cela doit rester rapide et consommer peu de ressources.
    ' La phase pré-init sert également à signaler à l'exploitation si l'unité affectées est
    ' compatible avec le poste (c'est à dire si la version du logiciel est bonne)
    ' Cette méthode crée une exception et interrompt directement le processus si une anomalie est détectée
    '   Elle vérifie l'état "propre" du poste
    '     aucun document de type Powerpoint ou composant connexe ouvert
    '   Elle vérifie la configuration de l'application Office (couper le correcteur d'orthographe etc...)
    '   Elle vérifie le niveau de sécurité (pour la lecture des fichiers macros notamment)
    ' Elle vérifie enfin que tout est OK pour le déroulement du processus d'enseignement
    '----------------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every return and rethrow below calls FinTrace first, so each DebutTrace is paired with
        ' exactly one FinTrace. A new early return needs the same call.
        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(PreInit))

        Try
            '-- préinit standard --
            Dim r As AssignedUnit.ReadyState
            '-- l'application elle même --
            r = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return r
            End If
            '-- on complete à la vol's au cas où ou n'ai pas coché plugin office power point --
            '-- suffisant pour les versions release d'Office --
            r = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return r
            End If

            ' Runs only after the application is installed and no dialog box is open. Each earlier
            ' check returns its own ReadyState, so the caller sees the first failing reason.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            '------------------------------------------------------------------------------------------
            ' Sauvegarde des paramètres utilisateurs qui seront modifiés au court du processus
            ' d'apprentissage
            '------------------------------------------------------------------------------------------

            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            '------------------------------------------------------------------------------------------
            ' Dans cette méthode : fermeture de tous les fichiers de type PowerPoint
            '                      affichage d'un message d'erreur si le tag logiciel est trouvé.
            '------------------------------------------------------------------------------------------
            r = My.Component.PreInit.FinalTasks(Me.Resources)

            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return r
            End If
        Catch wex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, so the error number set deeper
            ' down is kept. Only other exceptions are wrapped below with this phase's own number.
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw
        Catch ex As Exception
            ' The original exception is kept as the inner exception, so the trace still shows the
            ' real cause beneath this phase's message.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8202_preinit_error
            Trace.TraceError("Error : " & e.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw e
        Finally

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
        ' The base result is returned only when every check above was Ok.
        Return MyBase.PreInit
    End Function

#End Region


#Region "Init"
    '----------------------------------------------------------------------------------------------
    ' Phase d'initialisation : cette méthode terminera les actions d'initialisation (copie du fichier
    ' de travail dans le dossier Jalralor\MonBook par exemple.
    '----------------------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(Init))
        Dim fileInfos As FileInfos
        Try
            '------------------------------------------------------------------------------------------
            ' Dans cette méthode : reconstruction de la barre de menus Jalralor si nécessaire
            '                      suppression de la clé de registre dans l'application
            '                      suppression des fichiers avec la société éditrice Jalralor, autres que ceux de la visio publique
            '                      suppression des fichiers avec la société éditrice poste, autres que ceux des macros JALRALOR et du menu Jalralor
            '------------------------------------------------------------------------------------------
            Dim r As AssignedUnit.ReadyState
            r = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Init))
                Return r
            End If


            '------------------------------------------------------------------------------------------
            ' 2. Copie du fichier de travail
            '------------------------------------------------------------------------------------------
            Dim folderInfos As New FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, _
                                                     .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}

            ' The source and destination names come from resources. openFile below and
            ' GetPresentation in PreTest look up the same "File_DestinationName_1" key, so the
            ' copied name and the opened name stay the same.
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                      Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)
            '------------------------------------------------------------------------------------------
            ' Ouverture du document de travail, pointé par la VL
            '------------------------------------------------------------------------------------------
            My.Component.ApplicationManager.Application.Activate()
            ' openFile finds the file again through the resource key, not the folderInfos above.
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            ' The window is only maximized when a presentation came back. Later phases use
            ' Me.presentation, which is Nothing if the open returned nothing.
            If Me.presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '------------------------------------------------------------------------------------------
            ' Modification des paramètres utilisateurs
            '------------------------------------------------------------------------------------------
            My.Component.Init.SaveParamPresentation(userParameters)

            '------------------------------------------------------------------------------------------
            ' Mise en valeur du texte
            '------------------------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8202_init_error
            Trace.TraceError("Error : " & e.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw e
        Finally
            ' Cleared in Finally so the reference is dropped on both the normal and the exception
            ' paths.
            fileInfos = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Init))
        Return MyBase.Init
    End Function
#End Region

#Region "Init Complete"
    '----------------------------------------------------------------------------------------------
    ' Ouverture du fichier complet sans tenir compte du tag
    '----------------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim myTag As New Tools.Tag
        Dim myCommon As New Tools.Common

        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(InitComplete))
        Try
            '------------------------------------------------------------------------------------------
            ' Validations standard
            '------------------------------------------------------------------------------------------
            My.Component.InitComplete.CommonTasks(Me.presentation)

            '------------------------------------------------------------------------------------------
            ' Tagging
            ' a. Diapositive active
            ' b. Tagging des shapes
            '------------------------------------------------------------------------------------------

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            ' Slide 3 is the slide the whole unit works on. Test, PreTest and CheckLayout read the
            ' same slide number, so they must change together.
            My.Component.InitComplete.TagShapes(Me.presentation, 3, False)

            ' shapeCount and shapeLayout are captured before the learner edits anything, so
            ' IsSlideMasterOK in PreTest compares against the starting state.
            Me.shapeCount = myTag.TagDesignSM(Me.presentation, 0)          'recherche nombre de slidemaster du design

            ' The layout is looked up by the name of slide 3's custom layout. Renaming that layout
            ' in the exercise file changes what is found here.
            Me.shapeLayout = myTag.TagSlideMasterLayout(myCommon.GetMasterCustomLayout(Me.presentation.Slides(3).CustomLayout.Name, Me.presentation, 1)) 'recherche nombre de layout du sm s'il existe'

            '------------------------------------------------------------------------------------------
            ' mémorisation du type initial du texte
            '------------------------------------------------------------------------------------------
            Me.userParameters.NumberParagraph = Me.presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count
            ' The font read here from slide 3, shape 2, before the learner works, is the
            ' reference. Test, to see whether the word changed, and CheckLayout, to see whether
            ' the master or layout changed, both compare against it.
            Me.initialFont = Me.presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Font.Name
            ' The template name is kept for the isFacetteTheme check in PreTest.
            Me.userParameters.Theme = Me.presentation.TemplateName
            '------------------------------------------------------------------------------------------
            ' 3. Sauvegarde du fichier pour prendre en compte les taggages précédents
            ' (pas de validation : l'enregistrement du fichier est un prérequis au bon
            '------------------------------------------------------------------------------------------
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            '------------------------------------------------------------------------------------------
            ' Dans cette méthode : fermeture de tous les fichiers de type PowerPoint identiques
            '                      au fichier de travail
            '                      affichage d'un message d'erreur si le tag logiciel est trouvé
            '                      mémorisation du nombre de slide du fichier de travail
            '                      sauvegarde d'une image dans le dossier Img source
            '------------------------------------------------------------------------------------------
            Dim r1 As AssignedUnit.ReadyState
            ' The slide count noted inside FinalTasks comes after the save above.
            r1 = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If (r1.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
                Return r1
            End If

        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8202_initcomplete_error
            Trace.TraceError("Error : " & e.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw e
        Finally
            myTag = Nothing
            myCommon = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
        Return MyBase.InitComplete
    End Function
#End Region

#Region "Pre Test"
    '----------------------------------------------------------------------------------------------
    '   Elle vérifie enfin que tout est OK pour le déroulement de la procédure de lancement du test
    '----------------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(PreTest))
        Try
            '------------------------------------------------------------------------------------------
            ' Tâches standards de pré-test
            '------------------------------------------------------------------------------------------
            Dim r As AssignedUnit.ReadyState

            r = My.Component.PreTest.CommonTasks(Me.Resources)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If

            '------------------------------------------------------------------------------------------
            ' Activation de l'application
            '------------------------------------------------------------------------------------------
            My.Component.ApplicationManager.Activate(False)

            '------------------------------------------------------------------------------------------
            ' Récupération de l'objet Document actif
            '------------------------------------------------------------------------------------------
            r = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Resources.GetStringValue("File_DestinationName_1"))
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If
            '------------------------------------------------------------------------------------------
            ' Vérification que le document est le document actif
            '------------------------------------------------------------------------------------------
            r = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If

            '------------------------------------------------------------------------------------------
            ' Vérification des tags
            '------------------------------------------------------------------------------------------
            r = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If
            '------------------------------------------------------------------------------------------
            ' Vérification nombre de diapositives
            '------------------------------------------------------------------------------------------
            r = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 5)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If

            '------------------------------------------------------------------------------------------
            ' Vérification que la facette est active pour les versions antérieures à 2013 
            '------------------------------------------------------------------------------------------
            r = My.Component.PreTest.isFacetteTheme(Me.Resources, Me.userParameters.Theme)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If

            '------------------------------------------------------------------------------------------
            ' Vérification des objets-------------------------------------------------------
            '------------------------------------------------------------------------------------------
            r = My.Component.PreTest.TagShapeOk(Me.Resources, Me.presentation, 3, "JALRALOR2", Me.shapeStateJALRALOR2_3, False)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If

            ' shapeStateJALRALOR2_3 is only filled by TagShapeOk just above, and its ShapeIndex is
            ' read here and in Test. Moving this call before TagShapeOk would read an unfilled
            ' shape state.
            r = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, Me.presentation, 3, Me.shapeStateJALRALOR2_3.ShapeIndex, Me.userParameters.NumberParagraph)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If

            ' wordPosition is passed here to be filled and is then used by Test to pick the word
            ' in paragraph 3. The paragraph number given here and the one used in Test must stay
            ' in step.
            r = My.Component.PreTest.IsWordOK(Me.Resources, Me.presentation, 3, 2, 3, "1960", Me.wordPosition)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If

            '------------------------------------------------------------------------------------------
            ' Vérification des slideMaster pour s'assurer que seules les diapositives 3 et 5
            'contre les objets 
            '------------------------------------------------------------------------------------------
            r = My.Component.PreTest.IsSlideMasterOK(Resources, Me.presentation, Me.shapeCount, 3, 5, Me.customLayout, Me.shapeLayout)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If

            '------------------------------------------------------------------------------------------
            ' Vérification type texte slideMaster slide 3 et slide 5 à l'identique
            '------------------------------------------------------------------------------------------
            r = Me.CheckLayout(Me.Resources, Me.presentation, Me.customLayout)

            ' CheckLayout returns ShowDialogAndStartAgain rather than throwing when the fonts
            ' differ, so it is handled like the other checks.
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If
            '------------------------------------------------------------------------------------------
            ' Tâches de préparation du test propres à cette unité
            '------------------------------------------------------------------------------------------
            r = My.Component.PreTest.FinalTasks(Me.Resources)
            If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return r
            End If
        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8202_pretest_error
            Trace.TraceError("Error : " & e.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw e
        Finally

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    '----------------------------------------------------------------------------------------------
    ' Test de la validité de la police prise par feedback
    '----------------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim fontName As String
        Dim textRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing

        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(Test))

        '------------------------------------------------------------------------------------------
        ' Initialisation du score et du message du feedback
        '------------------------------------------------------------------------------------------
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' result is replaced before the Try, so every exit, including the early score-0 returns,
        ' hands back a fresh Result rather than anything the caller passed in.
        Try

            ' Both shapeStateJALRALOR2_3.ShapeIndex and wordPosition are filled during PreTest, so
            ' Test is only meaningful after a PreTest that returned Ok in the same run. Paragraph
            ' 3 here must stay the same paragraph that IsWordOK searched in PreTest.
            textRange = Me.presentation.Slides(3).Shapes(Me.shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Paragraphs(3).Words(Me.wordPosition)

            '--------------------------------------------------------------------------------------
            ' Si la police est identique qu'initialement, message d'erreur
            '--------------------------------------------------------------------------------------
            If textRange.TrimText.Font.Name = Me.initialFont Then
                ' This check runs first, so a word whose font was never changed gets this feedback
                ' even if other text was changed.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_SRF")

                ' Lorsque le résultat est un report de score ou une réponse incorrecte, la méthode doit retourner 'Ok'
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            '--------------------------------------------------------------------------------------
            ' Si la police n'est pas vide (une seule police pour tout le texte) : message d'erreur
            '--------------------------------------------------------------------------------------

            If Me.presentation.Slides(3).Shapes(Me.shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Font.Name <> String.Empty Then
                ' Reaching this branch means the word's font already differs from initialFont. A
                ' non-empty name for the whole shape text means one font covers all of it, so the
                ' learner changed the whole text rather than one word.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_C")

                ' Lorsque le résultat est un report de score ou une réponse incorrecte, la méthode doit retourner 'Ok'
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            '--------------------------------------------------------------------------------------
            ' Si toutes les polices ne sont différents : message d'erreur
            '--------------------------------------------------------------------------------------
            fontName = textRange.TrimText.Characters(1, 1).Font.Name
            ' Characters is 1-based and character 1 already gave fontName, so the loop compares
            ' positions 2 through the end. For the word "1960" followed by a space, the trimmed
            ' length is 4, so characters 2, 3 and 4 are each compared with character 1. Any
            ' mismatch means only part of the word was changed, and the answer scores 0.
            For i As Integer = 2 To textRange.Text.TrimEnd.Length
                If textRange.TrimText.Characters(i, 1).Font.Name <> fontName Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_B")

                    ' Lorsque le résultat est un report de score ou une réponse incorrecte, la méthode doit retourner 'Ok'
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
                End If
            Next

            '------------------------------------------------------------------------------------------
            ' Renseignement du message de feedback
            '------------------------------------------------------------------------------------------
            result.Score = 100
            ' Score 100 is reached only when none of the three checks above returned early.
            result.Message = MyBase.Resources.HtmlWellDone
        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8202_test_error
            Trace.TraceError("Error : " & e.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw e
        Finally
            textRange = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

#End Region

#Region "Test Complete"
    '----------------------------------------------------------------------------------------------
    'Cette méthode est exécutée une fois que le test a été réalisé.
    '----------------------------------------------------------------------------------------------

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(TestComplete))

        Try

            '------------------------------------------------------------------------------------------
            ' Tâches standard de Test Complete
            '------------------------------------------------------------------------------------------
            Dim r1 As AssignedUnit.ReadyState

            r1 = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' On failure the presentation settings are still restored before returning. A Failed
            ' state also closes the Jalralor folder files first. Any other non-Ok state leaves
            ' those files open.
            If (r1.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                '------------------------------------------------------------------------------------------
                ' Cas où le Test Com. n'a pas fonctionné
                '------------------------------------------------------------------------------------------
                If (r1.ReadyState = AssignedUnit.ReadyState.enuReadyState.None) Then
                    ' s'il on rate la forme de validation on ferme rapidement le document avec les fichier jalralor
                    Dim r As AssignedUnit.ReadyState
                    ' If closing fails, its state is returned instead of r1, and
                    ' RestoreParamPresentation below is not reached.
                    r = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If (r.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                        Return r
                    End If
                End If

                '------------------------------------------------------------------------------------------
                ' Tâches propres à cette unité : remise en état des paramètres
                '------------------------------------------------------------------------------------------
                My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return r1
            End If

            '--------------------------------------------------------------------------
            ' Remise en état des paramètres et du document de travail
            '--------------------------------------------------------------------------
            '------------------------------------------------------------------------------------------
            ' Tâches propres à cette unité
            '------------------------------------------------------------------------------------------
            ' remets en état les paramètres qui ont été sauvegardés dans la phase init
            ' remets le document comme il était à l'origine

            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            Dim r2 As AssignedUnit.ReadyState
            r2 = My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' close 1) document work
            r1 = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (r1.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return r1
            End If

            ' remets en état les paramètres qui ont été sauvegardés dans la phase init

            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            '------------------------------------------------------------------------------------------
            ' Fermeture de tous les fichiers Office ouverts situés dans les dossiers Jalralor 
            '------------------------------------------------------------------------------------------
            r1 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If (r1.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return r1

            End If

            '------------------------------------------------------------------------------------------
            ' Tâches propres à cette unité
            '------------------------------------------------------------------------------------------
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            '------------------------------------------------------------------------------------------
            ' Tâches standard de Test complete
            '------------------------------------------------------------------------------------------
            r2 = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If (r2.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return r2
            End If

        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8202_testcomplete_error
            Trace.TraceError("Error : " & e.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw e
        Finally
            ' These fields are cleared on every exit, so a new test cycle must go through Init,
            ' InitComplete and PreTest again to refill them. wordPosition and initialFont are not
            ' cleared here.
            Me.presentation = Nothing
            Me.shapeStateJALRALOR2_3 = Nothing
            Me.customLayout = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
        Return MyBase.TestComplete
    End Function
#End Region


    ''' <summary>
    ''' Read-only check of the layout and slide master fonts against the font noted in InitComplete.
    ''' It never changes the presentation.
    ''' </summary>
    Private Function CheckLayout(ByVal resourceManager As Client.Plugin.Base.V1.ResourceManager,
                    ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As AssignedUnit.ReadyState
        Dim content As New MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(CheckLayout))
        Try

            ' The message box content is built before the comparison, so both the Ok return and
            ' the ShowDialogAndStartAgain return carry the same warning.
            content.Message = resourceManager.GetStringValue("General_Message_N")
            content.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
            content.Buttons = Windows.Forms.MessageBoxButtons.OK
            content.Icon = Windows.Forms.MessageBoxIcon.Exclamation

            ' Or, not OrElse, so both font names are always read. A failure in either one lands in
            ' the Catch below with the CheckLayout error number. If paragraph 2 of the layout's
            ' second shape or of the master body style no longer uses initialFont, the learner
            ' changed the layout or master instead of the word on the slide, and the unit asks to
            ' show the warning and start again.
            If customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).Font.Name <> Me.initialFont Or presentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).Font.Name <> Me.initialFont Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(CheckLayout), NameOf(AssignedUnit.ReadyState.enuReadyState.ShowDialogAndStartAgain))
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.ShowDialogAndStartAgain, content)
            End If
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(CheckLayout), "OK")

            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok, content)
        Catch wex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(CheckLayout))
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de la fonction CheckLayout de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x8202_checklayout_error
            Trace.TraceError("Error : " & e.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(CheckLayout))
            Throw e
        End Try
    End Function

    ''' <summary>
    ''' One distinct number per phase, set as ErrorNumber when an exception is wrapped, so a trace
    ''' shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8202_preinit_error = 74531573
        AU2x8202_init_error = 74531574
        AU2x8202_initcomplete_error = 74531575
        AU2x8202_pretest_error = 74531576
        AU2x8202_test_error = 74531577
        AU2x8202_testcomplete_error = 74531578
        AU2x8202_checklayout_error = 74531579
    End Enum

End Class
