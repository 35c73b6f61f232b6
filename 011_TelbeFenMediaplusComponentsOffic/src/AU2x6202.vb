Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

''' <summary>
''' Classe prenant en charge le test pour une unité : Format taille de police
''' </summary>
''' <remarks></remarks>
Friend Class AU2x6202
    Inherits AssignedUnitModel

#Region "Variables"
    Dim userParameters As Tools.UserParameters
    Private shapeCount As Integer = 0
    Private shapeLayout As Integer = 0
    Private customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
    Private shapeStateJALRALOR2_3 As Tools.Tag.ShapeState
    Private wordPosition As Integer
    Private initialFont As String
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "Enumerations"
    '''<summary>
    ''' Enumération qui liste l'ensemble des numéros d'erreurs possibles
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Erreur dans la phase du PreInit
        ''' </summary>
        ''' <remarks></remarks>
        AU2x6202_PreInit_Error = &H1573583
        ''' <summary>
        ''' Erreur dans la phase du Init
        ''' </summary>
        ''' <remarks></remarks>
        AU2x6202_Init_Error = &H1573584
        ''' <summary>
        ''' Erreur dans la phase du InitComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU2x6202_InitComplete_Error = &H1573585

        ''' <summary>
        ''' Erreur dans la phase du PreTest
        ''' </summary>
        ''' <remarks></remarks>
        AU2x6202_PreTest_Error = &H1573586

        ''' <summary>
        ''' Erreur dans la phase du Test
        ''' </summary>
        ''' <remarks></remarks>
        AU2x6202_Test_Error = &H1573587

        ''' <summary>
        ''' Erreur dans la phase du TestComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU2x6202_TestComplete_Error = &H1573588
        ''' <summary>
        ''' Erreur dans la fonction CheckLayout
        ''' </summary>
        ''' <remarks></remarks>
        AU2x6202_CheckLayout_Error = &H1573589

    End Enum

#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Aucune copy-protection
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region

#Region "Déclaration des variables"
    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            ' DirectCast requires pioPaths to hold a PowerPoint Paths object; any other type
            ' throws InvalidCastException.
            Return DirectCast(Me.pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Méthode de pré-initialisation de la classe
    ''' </summary>
    ''' <returns>Retourne vrai si aucune erreur</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim objReadyState As ReadyState

            ' appel de la méthode commune
            objReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Each check returns its non-Ready state straight to the caller, and FinTrace is
            ' called before every return to pair with DebutTrace. The base PreInit is reached
            ' only when every check is Ready.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            'Verifier si la boite de dialogue est fermee
            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If
            'les actions communes de preinitialisation
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Sauvegarder les paramètres de l'utilisateur 
            'Modifier les parametres de l'application
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Taches de test supplementaires 
            'Lancer les taches finales de préinitialisation
            objReadyState = My.Component.PreInit.FinalTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException

            'Transmettre le BaseException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' The wrapper carries PreInit_Error so the log shows which phase failed. The other
            ' phases follow the same pattern with their own numbers.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x6202_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exp
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' This is reached only when every step above returned Ready.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Méthode d'initialisation de la classe
    ''' </summary>
    ''' <returns>Retourne vrai si aucune erreur</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfo As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            'Appel de la méthode commune
            readyState = My.Component.Init.CommonTasks(Resources, Paths)

            ' If the common tasks are not ready, nothing is copied or opened.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If

            'Copier le fichier de travail dans le dossier Tpaper
            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)

            fileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfo)
            ' Only the single file named by File_SourceName_1 and File_DestinationName_1 is
            ' copied from the source folder into the working folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            My.Component.ApplicationManager.Application.Activate()
            ' The Presentations.Open arguments are ReadOnly = false, Untitled = false and
            ' WithWindow = true. The file must be editable, keep its own name for saving, and
            ' have a window for ActiveWindow below.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' ActiveWindow is only touched when the open returned a presentation.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Presentation-level settings are saved after the file is open. TestComplete
            ' restores them before the working file is closed.
            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x6202_Init_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp
        Finally
            ' The Finally block drops the copy descriptors on every path, including the
            ' rethrows.
            folderInfos = Nothing
            fileInfo = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Méthode InitComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objTag As Tools.Tag = New Tools.Tag
        Dim com As Tools.Common = New Tools.Common
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


            'Les actions communes de init complete
            My.Component.InitComplete.CommonTasks(presentation)

            '1. Affichage de la diapositive à tester
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            '2. Grise les shapes
            '   Parcourir chaque shapes du slide et leur mettre un tag
            My.Component.InitComplete.TagShapes(presentation, 3, False)

            'Tag les Shapes de Design du Slide Master
            shapeCount = objTag.TagDesignSM(presentation, 0)
            'Tag les shapes de la mise en page de la diapo
            shapeLayout = objTag.TagSlideMasterLayout(com.GetMasterCustomLayout(presentation.Slides.Item(3).CustomLayout.Name, presentation, 1))

            '3. Sauvegarder le nombre de paragraphes dans UserParameters
            userParameters.NumberParagraph = presentation.Slides.Item(3).Shapes.Item(2).TextFrame.TextRange.Paragraphs.Count
            'Récupérer la police du texte de la 3ème diapositive
            initialFont = presentation.Slides.Item(3).Shapes.Item(2).TextFrame.TextRange.Paragraphs.Font.Name

            '4.Sauvegarder le fichier 
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Lancer les taches finales de initialisation
            Dim objReadyState As ReadyState
            objReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return objReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x6202_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp

        Finally
            ' The helper objects are released on every exit path, including the rethrows.
            objTag = Nothing
            com = Nothing


        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Méthode de pré-test de la classe
    ''' </summary>
    ''' <returns>Retourne vrai si aucune erreur</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim objReadyState As ReadyState

            'appel de la méthode commune
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' The order matters: the presentation must be found and active before tags,
            ' slides, theme, word and layout are checked against it.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Activer l'application si elle est pas active
            My.Component.ApplicationManager.Activate(False)

            'Ouvrir la présentation si elle n'est pas ouverte
            objReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            'vérifier si la bonne fenetre de l'application est active
            objReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            '7. le test :
            '7.3. Vérifier que les balises sont correctes
            objReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            '7.4. le test : Vérifier que le nombre de diapositives standards est correct.
            objReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            '7.6. Verifier que le theme du fichier est un theme Facette
            objReadyState = My.Component.PreTest.isFacetteTheme(Resources, presentation.SlideMaster.Theme)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            '7.7. Verifier que les tags sont corrects pour la diapo
            objReadyState = My.Component.PreTest.TagShapeOk(Resources, presentation, 3, "JALRALOR2", shapeStateJALRALOR2_3, False)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            '7.8. Verifier que le parametre saisi par l'utilisateur est correct concernant le nombre de paragraphes
            objReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, userParameters.NumberParagraph)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            'Verifier la position du mot
            objReadyState = My.Component.PreTest.IsWordOK(Resources, presentation, 3, 2, 3, "1960", wordPosition)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            '9.1. S'assurer que la mise en page de la diapositive n'a pas été modifiée
            objReadyState = My.Component.PreTest.IsSlideMasterOK(Resources, presentation, shapeCount, 3, 5, customLayout, shapeLayout)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            'Verifier que la mise en page de la diapo etudiante n'a pas ete modifiee
            objReadyState = CheckLayout(Resources, presentation, customLayout)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            '10.Taches de test supplementaires 
            'Lancer les taches finales de pre test
            objReadyState = My.Component.PreTest.FinalTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x6202_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exp
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Méthode de test de la classe
    ''' </summary>
    ''' <param name="result">Note attribuée à l'étudiant</param>
    ''' <returns>Retourne vrai si aucune erreur</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced at once. If an exception is thrown, the caller still holds a new
        ' Result rather than an earlier one.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Dim rnge As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing

        Try

            'Verifier que la police du mot 1960 ne soit pas égale à la police initiale du texte
            'de la diapositive 3
            rnge = presentation.Slides.Item(3).Shapes.Item(shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Paragraphs(3).Words(wordPosition)
            Dim lg_Name As String

            ' TrimText drops the trailing space that Words() includes, so only the word's own
            ' characters decide the font. This check must stay first: an unchanged word scores
            ' A no matter what the later checks would find.
            If rnge.TrimText.Font.Name = initialFont Then
                'La police du mot n'a pas été modifiée => l'etudiant n'a pas realisé le tuto
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer is still a normal outcome. It returns Ready with score 0, so
                ' only exceptions signal errors.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' PowerPoint returns an empty font name for a range that mixes fonts. A non-empty
            ' name here means the whole text of the shape shares one font. Since the check
            ' above has already found the word's font differs from initialFont, the learner
            ' changed the entire text rather than just the word.
            If presentation.Slides.Item(3).Shapes.Item(shapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Font.Name <> String.Empty Then
                'Tout le texte de la diapositive 3 a la même police => la modification ne porte pas uniquement sur le mot
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The whole word must use one font; a single differing character means only part
            ' of it was reformatted (response B). For "1960" the loop compares characters 2, 3
            ' and 4 against character 1. Characters() is 1-based, so a one-character word
            ' skips the loop and passes.
            lg_Name = rnge.TrimText.Characters(1, 1).Font.Name
            For i As Integer = 2 To rnge.Text.TrimEnd.Length
                If rnge.TrimText.Characters(i, 1).Font.Name <> lg_Name Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next
            ' Full marks are given only when the word's font changed, the shape's text is
            ' mixed, and every character of the word shares one font.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x6202_Test_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exp

        Finally
            rnge = Nothing

        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Méthode de fin du test
    ''' </summary>
    ''' <returns>Retourne vrai si aucune erreur</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim objReadyState As ReadyState
            'Les actions communes de testcomplete
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Dim readyStateJalralor As ReadyState
                ' If the common tasks report No_Ready, the files in the working folders are
                ' closed first. If that fails, the application settings are restored and its state
                ' is returned as is.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    readyStateJalralor = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If readyStateJalralor.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyStateJalralor
                    End If
                End If
                'Restaurer les parametres de l'utilisateur avant de fermer l'application
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Restaurer les parametres de l'utilisateur avant de fermer la présentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            'Fermer le document de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Fermer les autres fichiers de la session de tuto
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If
            'Restaurer les parametres de l'utilisateur avant de fermer l'application
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Fermer l'application pour le passage à l'unité suivante
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Lancer les taches finales de fin de test
            objReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x6202_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exp

        Finally
            ' The shared fields are cleared even when an exception is thrown, so a later run
            ' cannot reuse a stale presentation, shape state or layout.
            presentation = Nothing
            shapeStateJALRALOR2_3 = Nothing
            customLayout = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Fonction permettant de verifier que le layout de la slide 3 n'a pas subi une modification importante 
    ''' de theme
    ''' </summary>
    ''' <param name="resourceManager"></param>
    ''' <param name="presentation"></param>
    ''' <returns>Retourne vrai si aucune erreur</returns>
    ''' <remarks></remarks>
    Private Function CheckLayout(ByVal resourceManager As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim msgContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
        Try
            'Remplir le contenu de la Messagebox

            With msgContent
                .Message = resourceManager.GetStringValue("General_Message_N")
                .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
            End With

            'Verifier si la police du deuxieme paragraphe du deuxieme bloc texte a été changée
            If Not customLayout.Shapes.Item(2).TextFrame.TextRange.Paragraphs(2).Font.Name = initialFont Or Not presentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).Font.Name = initialFont Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
                ' The message loaded above is shown and the learner starts the unit again.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
            End If
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "OK")
            ' The message content is attached here too, but with Ready no dialog outcome is
            ' requested.
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok, msgContent)
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase de la fonction CheckLayout de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x6202_CheckLayout_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw exp
        End Try

    End Function

#End Region

End Class
