Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports M_Office = Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports System.Windows.Forms

''' <summary>
''' Checks one exercise through the runner's phases in order: PreInit, Init, InitComplete, PreTest,
''' Test, then TestComplete. Any phase that gets a result other than Ready returns it at once and
''' skips its remaining steps. Every exit path calls FinTrace so each DebutTrace is closed.
''' </summary>
Friend Class AU2x6211
Inherits AssignedUnitModel

#Region "Déclaration des variables"
    Dim userParameters As Tools.UserParameters

    ''' <summary>
    ''' Given to TagShapeOk in PreTest for slides 3, 4 and 5. PreTest and Test then read ShapeIndex
    ''' from them, so those later reads rely on the TagShapeOk calls having run first.
    ''' </summary>
    Dim shapeStateJALRALOR2_3, shapeStateJALRALOR2_4, shapeStateJALRALOR2_5 As Tag.ShapeState

    ''' <summary>
    ''' Given to IsWordOK in PreTest, then used in Test as the word position inside paragraph 3 of
    ''' slides 3, 4 and 5.
    ''' </summary>
    Dim wordPos1, wordPos2, wordPos3 As Integer

    ''' <summary>
    ''' Counted in InitComplete after the kerning is set. PreTest compares them so a learner who
    ''' adds or removes a paragraph is stopped before scoring.
    ''' </summary>
    Dim numberParagraph3 As Integer
    Dim numberParagraph4 As Integer
    Dim numberParagraph5 As Integer

    ''' <summary>
    ''' Baseline from TagDesignSM in InitComplete, later passed to IsSlideMasterOK to detect master
    ''' changes.
    ''' </summary>
    Dim shapeCount As Integer = 0 'Number of shapes in the master slide
    Dim shapeLayout As Integer = 0 'Number of shapes in the 'number And text of type' master slide

    Dim common As New Tools.Common()
    Dim tag As New Tag()

    Dim customLayout As M_Office.CustomLayout = Nothing
    Dim presentation As M_Office.Presentation = Nothing

    ''' <summary>
    ''' Each phase has its own ErrorNumber, so a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6211_PreInit_Error = 22492611
        AU2x6211_Init_Error = 22492612
        AU2x6211_InitComplete_Error = 22492613
        AU2x6211_PreTest_Error = 22492614
        AU2x6211_Test_Error = 22492615
        AU2x6211_TestComplete_Error = 22492616
        AU2x6211_CompareTextFormat_Error = 22492617
        AU2x6211_CheckMask_Error = 22492618
    End Enum
#End Region

#Region "Méthodes propres"
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Méthodes de PreInit"
    ''' <summary>
    ''' Order matters here. The application parameters are saved before anything changes them,
    ''' because TestComplete restores userParameters at the end.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim result As AssignedUnit.ReadyState

            'Arrêt du traitement de la pré-initialisation si le composant Microsoft Office Powerpoint  n'est pas installé
            result = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                'Traitement de retour
                Return result
            End If

            'Arrêt du traitement de la pré-initialisation si la messageBox 'Accessibilité' de la classe de base "AssignedUnitRunner" est ouverte
            result = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                'Traitement de retour
                Return result
            End If

            'Appel de la méthode CommonTasks contenu dans la class PreInit
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            'Enregistrer les paramètres de l'application Powerpoint et modification de ceux ci
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Arrêt du traitement de la pré-initialisation si l'application est en cours d'exécution
            result = My.Component.PreInit.FinalTasks(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                'Traitement de retour
                Return result
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim bae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            bae.ErrorNumber = enuExceptionNumber.AU2x6211_PreInit_Error
            Trace.TraceError("Error : " & bae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw bae
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check above returned Ready.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Méthodes d'Initialisation"
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fileInfos As FileInfos = Nothing
        Dim folderInfos As FolderInfos = Nothing

        Try
            'Arrêt du traitement de l'initialisation si la messageBox 'Accessibilité' de la classe de base "AssignedUnitRunner" est ouverte
            Dim result As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                'Traitement de retour
                Return result
            End If

            'Copier le fichier de l'exercice dans le répertoire de travail de l'appreneant
            folderInfos = New FolderInfos()
            'Déclaration de la source du fichier à copier et choix de la destination
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The learner works on a copy in the working folder, never on the source file.
            folderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            'Choix du fichier à copier
            fileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            'Copie du fichier
            Base.Component.FileSystem.FileCopy(folderInfos, False)

            'Ouvrir l'application si elle n'est pas active et ouverture du fichier de travail
            My.Component.ApplicationManager.Application.Activate()
            ' Uses the same File_DestinationName_1 name that PreTest later checks against the
            ' active presentation.
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            'Activer l'application et la maximiser
            If Not Me.presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = M_Office.PpWindowState.ppWindowMaximized
            End If
            'Appel de la méthode SaveParamPresentation contenu dans la class Init
            My.Component.Init.SaveParamPresentation(Me.userParameters)
            'Appel de la méthode FinalTasks contenu dans la class Init
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim bae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            bae.ErrorNumber = enuExceptionNumber.AU2x6211_Init_Error
            Trace.TraceError("Error : " & bae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw bae
        Finally
            folderInfos = Nothing
            fileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init

    End Function
#End Region

#Region "Méthodes d'InitComplete"

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim slideText As M_Office.TextFrame2 = Nothing
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            'Modifie la propriété SaveWithDocument du présantation
            My.Component.InitComplete.CommonTasks(Me.presentation)

            'Activer la diapositive n°3 du document en vue normale
            My.Component.InitComplete.ActiveSlide(M_Office.PpViewType.ppViewNormal, 3, True)

            'Taguer les formes vides dans la diapositive n°3
            My.Component.InitComplete.TagShapes(Me.presentation, 3, False)

            'Taguer les formes vides dans la diapositive n°4
            My.Component.InitComplete.TagShapes(Me.presentation, 4, False)

            'Taguer les formes vides dans la diapositive n°5
            My.Component.InitComplete.TagShapes(Me.presentation, 5, False)

            'Taguer le nombre de placeHolders qui se trouve dans le masque de la présentation
            shapeCount = tag.TagDesignSM(Me.presentation, 0)

            'Taguer le nombre de placeHolders qui se trouve dans le layout 'diapositives de titre et de texte de type' dans le masque de la présentation
            shapeLayout = tag.TagSlideMasterLayout(common.GetMasterCustomLayout(Me.presentation.Slides(3).CustomLayout.Name, Me.presentation, 1))

            'Cette partie du code permet de mettre un crénage de 11 pt dans la présentation
            ' Déclaration et initialisation de l'instance de la sélection de texte
            slideText = My.Component.ApplicationManager.Application.ActivePresentation.Slides(3).Shapes(2).TextFrame2

            'Récupère la position du premier mot à partir du quelle on met le crénage
            Dim resultedPosition = common.GetTextPosition(slideText.TextRange, "1960", 1)

            'Crénage de 11 pt
            slideText.TextRange.Words(resultedPosition, -1).Font.Kerning = 11

            'Récupère le nombre de paragraphes dans la présentation
            Me.numberParagraph3 = Me.presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs().Count
            Me.numberParagraph4 = Me.presentation.Slides(4).Shapes(2).TextFrame.TextRange.Paragraphs().Count
            Me.numberParagraph5 = Me.presentation.Slides(5).Shapes(2).TextFrame.TextRange.Paragraphs().Count

            'Sauvegarder le fichier actuel dans le dossier de travail
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Appel de la méthode FinalTasks contenu dans la class InitComplete
            Dim result As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return result
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim bae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            bae.ErrorNumber = enuExceptionNumber.AU2x6211_InitComplete_Error
            Trace.TraceError("Error : " & bae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw bae
        Finally
            slideText = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Méthodes de PreTest"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Arrêt du traitement du pré-test si la boîte de dialogue 'Accessibilité' de la classe de base "AssignedUnitRunner" est ouverte
            Dim result As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Réactiver l'application si elle a été fermée ou a perdu son focus
            My.Component.ApplicationManager.Activate(False)


            'Arrêter le traitement de la vérification si le fichier actif n'est pas le mÉme que celui du paramétrageur
            result = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement du PreTest si aucun document n'a le focus
            result = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Vérification de tag
            result = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement si toutes les slides n'existent pas 
            result = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 5)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement si la zone 3 n'est pas présente
            result = My.Component.PreTest.TagShapeOk(Me.Resources, Me.presentation, 3, "JALRALOR2", Me.shapeStateJALRALOR2_3, False)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement si la zone 4 n'est pas présente
            result = My.Component.PreTest.TagShapeOk(Me.Resources, Me.presentation, 4, "JALRALOR2", Me.shapeStateJALRALOR2_4, False)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement si la zone 5 n'est pas présente
            result = My.Component.PreTest.TagShapeOk(Me.Resources, Me.presentation, 5, "JALRALOR2", Me.shapeStateJALRALOR2_5, False)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement si le nombre de paragraphes est modifiés dans la slide3
            result = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, Me.presentation, 3, Me.shapeStateJALRALOR2_3.ShapeIndex, Me.numberParagraph3)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement si le nombre de paragraphes est modifiés dans la slide4
            result = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, Me.presentation, 4, Me.shapeStateJALRALOR2_4.ShapeIndex, Me.numberParagraph4)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement si le nombre de paragraphes est modifiés dans la slide5
            result = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, Me.presentation, 5, Me.shapeStateJALRALOR2_5.ShapeIndex, Me.numberParagraph5)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement si le mot est modifiés dans la slide3
            result = My.Component.PreTest.IsWordOK(Me.Resources, Me.presentation, 3, 2, 3, "1960", Me.wordPos1)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement si le mot est modifiés dans la slide4
            result = My.Component.PreTest.IsWordOK(Me.Resources, Me.presentation, 4, 2, 3, "1960", Me.wordPos2)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement si le mot est modifiés dans la slide5
            result = My.Component.PreTest.IsWordOK(Me.Resources, Me.presentation, 5, 2, 3, "1927", Me.wordPos3)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Arrêter le traitement si le master du presentation n'est pas bon
            result = My.Component.PreTest.IsSlideMasterOK(Me.Resources, Me.presentation, Me.shapeCount, 3, 5, Me.customLayout, Me.shapeLayout)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Vérification du masque de la présentation sur la diapositive 3
            result = Me.CheckMask(Me.Resources, Me.presentation, Me.customLayout)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If
            'Appel de la méthode FinalTasks contenu dans la class PreTest
            result = My.Component.PreTest.FinalTasks(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'traitement de retour
                Return result
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim bae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            bae.ErrorNumber = enuExceptionNumber.AU2x6211_PreTest_Error
            Trace.TraceError("Error : " & bae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw bae
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Méthode de Test"
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A fresh Result every run, so no score or message carries over from an earlier attempt.
        result = New Interfaces.AssignedUnit.Result()
        Dim slideText1, slideText2, slideText3 As M_Office.TextFrame2
        Try

            'Récupère la diapositive 3 du présentation 
            slideText1 = Me.presentation.Slides(3).Shapes(Me.shapeStateJALRALOR2_3.ShapeIndex).TextFrame2

            'Vérifie que le mot de la slide3 a la mise en forme attendue, crénage compris
            If slideText1.TextRange.Paragraphs(3, -1).Words(Me.wordPos1, -1).Font.Name <> "Comic Sans MS" Or _
               slideText1.TextRange.Paragraphs(3, -1).Words(Me.wordPos1, -1).Font.Size <> 20 Or _
               slideText1.TextRange.Paragraphs(3, -1).Words(Me.wordPos1, -1).Font.Bold <> Microsoft.Office.Core.MsoTriState.msoFalse Or _
               slideText1.TextRange.Paragraphs(3, -1).Words(Me.wordPos1, -1).Font.Italic <> Microsoft.Office.Core.MsoTriState.msoFalse Or _
               slideText1.TextRange.Paragraphs(3, -1).Words(Me.wordPos1, -1).Font.Shadow.Visible <> Microsoft.Office.Core.MsoTriState.msoFalse Or _
               slideText1.TextRange.Paragraphs(3, -1).Words(Me.wordPos1, -1).Font.UnderlineStyle <> 0 Or _
               slideText1.TextRange.Paragraphs(3, -1).Words(Me.wordPos1, -1).Font.Kerning <> 11 Then

                ' Failures are checked in order A, B, C and the first one decides the message. The
                ' score is either 0 or 100, never partial.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Récupère la diapositive 4 du présentation
            slideText2 = Me.presentation.Slides(4).Shapes(Me.shapeStateJALRALOR2_4.ShapeIndex).TextFrame2
            ' Slide 4 only has to match slide 3. This also compares fill colour, which the slide 3
            ' check above does not fix, so any colour passes as long as both slides agree.
            If Not CompareTextFormat(slideText1, slideText2, 3, 3, Me.wordPos1, Me.wordPos2) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Récupère la diapositive 5 du présentation
            slideText3 = Me.presentation.Slides(5).Shapes(Me.shapeStateJALRALOR2_5.ShapeIndex).TextFrame2
            If Not CompareTextFormat(slideText1, slideText3, 3, 3, Me.wordPos1, Me.wordPos3) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when slide 3 matches the expected format and slides 4 and 5 match slide
            ' 3.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim bae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            bae.ErrorNumber = enuExceptionNumber.AU2x6211_Test_Error
            Trace.TraceError("Error : " & bae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw bae
        Finally
            slideText1 = Nothing
            slideText2 = Nothing
            slideText3 = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Méthodes de TestComplete"
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            'Arrêter le traitement du CommonTasks si la boîte de dialogue 'Accessibilité' de la classe de base "AssignedUnitRunner" est ouverte
            Dim readystate As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' On a non-Ready result, files are closed only when it is CheckFailed. The application
            ' parameters are restored either way. RestoreParamPresentation is skipped on this
            ' path, and the original result is returned unless closing the files itself fails.
            If Not readystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Arrêter le traitement si un des paramétres de la présentation n'est pas vérifiés
                If readystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Ferme tous les fichiers des dossiers de stockage
                    Dim ReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not ReadyState2.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return ReadyState2
                    End If
                End If
                'Restore le paramétrage de l'utilisateur
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readystate
            End If

            'Restore les valeur des paramétres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'Fermer le fichier de l'éxérice
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer les fichiers ouvert par l'appreneants
            readystate = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not readystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readystate
            End If

            'Restore les valeurs des paramétres de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'Ferme tous les fichiers des dossiers de stockage
            readystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If Not readystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readystate
            End If

            ' Fermer l'application PowerPoint après la fermeture du presentation
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Appel de la méthode FinalTasks contenu dans la class TestComplete
            readystate = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If Not readystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readystate
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim bae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            bae.ErrorNumber = enuExceptionNumber.AU2x6211_TestComplete_Error
            Trace.TraceError("Error : " & bae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw bae
        Finally
            Me.presentation = Nothing
            Me.shapeStateJALRALOR2_3 = Nothing
            Me.shapeStateJALRALOR2_4 = Nothing
            Me.shapeStateJALRALOR2_5 = Nothing
            common = Nothing
            tag = Nothing
            Me.customLayout = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Méthodes secondaires"
    ''' <summary>
    ''' Returns True when the word at wordPos1 in paragraph numParagraph1 of textFrame1 has the same
    ''' name, size, bold, italic, shadow, underline, fill colour and kerning as the word at wordPos2
    ''' in paragraph numParagraph2 of textFrame2. Here wordPos1 and wordPos2 are parameters that
    ''' hide the fields of the same name. Any COM failure is rethrown as a CompareTextFormat error
    ''' rather than returned as False.
    ''' </summary>
    Private Function CompareTextFormat(ByVal textFrame1 As M_Office.TextFrame2, ByVal textFrame2 As M_Office.TextFrame2, ByVal numParagraph1 As Integer, ByVal numParagraph2 As Integer, ByVal wordPos1 As Integer, ByVal wordPos2 As Integer) As Boolean
        Tracehelp.DebutTrace(Me.GetType().ToString(), "CompareTextFormat")
        Try
            If textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Name <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Name Or _
               textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Size <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Size Or _
               textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Bold <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Bold Or _
               textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Italic <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Italic Or _
               textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Shadow.Visible <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Shadow.Visible Or _
               textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.UnderlineStyle <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.UnderlineStyle Or _
               textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Fill.ForeColor.RGB <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Fill.ForeColor.RGB Or _
               textFrame1.TextRange.Paragraphs(numParagraph1, -1).Words(wordPos1, -1).Font.Kerning <> textFrame2.TextRange.Paragraphs(numParagraph2, -1).Words(wordPos2, -1).Font.Kerning Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "CompareTextFormat", "False")
                Return False
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "CompareTextFormat")
            Throw
        Catch ex As Exception
            Dim bae As New WindowsApplicationException("Une erreur est survenue durant la fonction CompareTextFormat", ex)
            bae.ErrorNumber = enuExceptionNumber.AU2x6211_CompareTextFormat_Error
            Trace.TraceError("Error : " & bae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "CompareTextFormat")
            Throw bae
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "CompareTextFormat", "True")
        Return True
    End Function

    ''' <summary>
    ''' Returns ShowDialogAndStartAgain with the General_Message_N warning when a 20 pt size sits on
    ''' the mask. The check covers paragraph 2 of the layout's second shape or level 2 of the master
    ''' body style. Otherwise it returns Ready, still carrying the message content.
    ''' </summary>
    Private Function CheckMask(ByVal resources As V1.ResourceManager, ByVal presentation As M_Office.Presentation, ByVal customLayout As M_Office.CustomLayout) As AssignedUnit.ReadyState
        Dim messageBoxContent As New V1.Forms.MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType().ToString(), "CheckMask")

        Try

            'Récupère le contenu du message à afficher à l'apprenant
            'Dans le cas de non conformité de la taille de la police des paragraphes
            With messageBoxContent
                .Message = resources.GetStringValue("General_Message_N")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With
            ' Récupèrer et controler si le deuxiÉme paragraphe est bon
            If customLayout.Shapes(2).TextFrame2.TextRange.Paragraphs(2, -1).Font.Size = 20 Or presentation.SlideMaster.TextStyles(M_Office.PpTextStyleType.ppBodyStyle).Levels(2).Font.Size = 20 Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "CheckMask", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "CheckMask")
            Throw
        Catch ex As Exception
            Dim bae As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckMask", ex)
            bae.ErrorNumber = enuExceptionNumber.AU2x6211_CheckMask_Error
            Trace.TraceError("Error : " & bae.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "CheckMask")
            Throw bae
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "CheckMask", "OK")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, messageBoxContent)
    End Function
#End Region

End Class
