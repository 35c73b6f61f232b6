Imports Microsoft.Office.Core

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Graded unit whose pass condition is one new rectangle with a preset style on slide 1. Later
''' phases read fields set by earlier ones: savedUserParameters from PreInit and Init, and
''' presentation from Init.
''' </summary>
Class AU2x8304
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled with application settings in PreInit and presentation settings in Init. TestComplete
    ''' restores both from it, so the same instance must carry it from PreInit through to
    ''' TestComplete.
    ''' </summary>
    Private savedUserParameters As Tools.UserParameters


    Private shapeCount As Integer = 0

    ''' <summary>
    ''' Opened in Init, read by Test and cleared in TestComplete, so Test only works after Init has
    ''' opened the working file.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base pioPaths. DirectCast throws InvalidCastException if pioPaths holds
    ''' some other type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Pre - Initialisation de la classe
    ''' </summary>
    ''' <returns>
    '''     eTat = False -> En cas d'erreur ou si un prérequis necessaire n'a pas été satisfait
    '''     eTat = True -> si la pre - initialisation a reussie et que l'utilisateur peut commencer a travailler
    ''' </returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            'Verification de la présence de powerpoint et acces a la boite de dialogue d'office
            Dim eTat As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than 1 is handed back unchanged so the caller can show why the unit
            ' cannot start. Every exit path calls FinTrace to pair with DebutTrace.
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return eTat
            End If

            eTat = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return eTat
            End If


            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)


            'Sauvegarde de certains parametres de l'application
            savedUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Affichage de l'application
            'Initialisation des variables du point
            eTat = My.Component.PreInit.FinalTasks(Me.Resources)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return eTat
            End If
        Catch ex As WindowsApplicationException
            ' This exception already carries its own ErrorNumber, so it is rethrown as is. Any
            ' other exception is wrapped below with this phase's number.
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8304_preinit_error

            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw newEx

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every check above returned 1.
        Return MyBase.PreInit()
    End Function

    ''' <summary>Initialisation de l'application de la classe</summary>
    ''' <returns> 
    '''     eTat = False -> En cas d'erreur ou si un prérequis necessaire n'a pas été satisfait
    '''     eTat = True -> Si tout s'est bien déroulé et l'utilisateur peut utiliser l'application
    ''' </returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim newFiles As BaseComponent.FileInfos
        Try


            Dim eTat As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return eTat
            End If


            ' copie des fichiers dans le dossier TempDirectWork + sous dossier du point
            Dim newFolder As New BaseComponent.FolderInfos With _
                                {.SourceFolder = Me.Paths.SourceFilePath,
                                 .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}
            ' The copy is saved under the name in File_DestinationName_1. openFile below and
            ' GetPresentation in PreTest look the file up by that same key, so the three must
            ' agree.
            newFiles = New BaseComponent.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            newFolder.FileInfosList.Add(newFiles)
            BaseComponent.FileSystem.FileCopy(newFolder, False)

            ' The maximise step below touches ActiveWindow only when openFile returned a
            ' presentation.
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture des fichiers
            presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)

            ' On selectionne la fenetre a jouer
            If presentation IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            'Sauvegarde de certains parametres de la présentation
            My.Component.Init.SaveParamPresentation(savedUserParameters)


            'Initialisation des variables du point
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, savedUserParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8304_init_error

            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw newEx

        Finally
            newFiles = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary> Finalisation du point </summary>
    ''' <returns>
    '''     eTat = False -> En cas d'erreur ou si un prérequis necessaire n'a pas été satisfait
    '''     eTat = True -> Si tout s'est bien déroulé et l'utilisateur peut utiliser l'application
    ''' </returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim tagTool As New Tag
        Dim commonTools As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' Marquage des differents objets du fichier directWork
            My.Component.InitComplete.CommonTasks(presentation)

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' NewShapeOK reads the tags set on slide 1 here through CheckTag, so they must be in
            ' place before Test runs.
            My.Component.InitComplete.TagShapes(presentation, 1, False)

            shapeCount = tagTool.TagDesignSM(presentation, 0)

            tagTool.TagSlideMasterLayout(commonTools.GetMasterCustomLayout(presentation.Slides(1).CustomLayout.Name, presentation, 1))

            ' Enregistrement 
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' The save above comes after all tagging, so the working file is stored with the tags
            ' that PreTest and Test check.
            Dim eTat As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return eTat
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8304_initcomplete_error

            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw newEx
        Finally
            tagTool = Nothing
            commonTools = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
        
    End Function

    ''' <summary> Pré-test des commandes utilisateur utilisées par la classe </summary>
    ''' <returns>
    '''     eTat = False -> En cas d'erreur ou si un prérequis necessaire n'a pas été satisfait
    '''     eTat = True -> Si tout s'est bien déroulé et l'utilisateur peut utiliser l'application
    ''' </returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            Dim eTat As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return eTat
            End If


            'Activation de powerpoint
            'Verification de la presence du Document de travail ouvert 
            'Le document directWork doit être le document actif
            My.Component.ApplicationManager.Activate(False)

            ' The same resource key used in Init to name the copied file identifies the working
            ' presentation here.
            eTat = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return eTat
            End If

            eTat = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return eTat
            End If

            'Verification de la presence des tags
            eTat = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return eTat
            End If


            'Verification de la présence de 4 slides dans le document de travail
            eTat = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 4)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return eTat
            End If

            'essaye de crée une forme autoshape dans la zone de masque du slide master
            eTat = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, Me.presentation, 1, 0, 0)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return eTat
            End If

            eTat = My.Component.PreTest.FinalTasks(Me.Resources)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return eTat
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8304_pretest_error

            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw newEx
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary> Test de l'application de la classe, verifie si l'utilisateur a réalisé l'AU correctement</summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

        Dim shapeInfo As New NewShape

        Tracehelp.DebutTrace(Me.GetType().ToString, "Test")

        ' A fresh Result is assigned to the ByRef argument before any check, so the caller holds
        ' an object even if an exception escapes.
        result = New Result

        Try
            'verifcation de qu'une seule forme a ete créée
            shapeInfo = NewShapeOK(presentation)

            ' The order of the checks decides the message. Several new shapes are reported before
            ' a group, so a group drawn among other shapes gets Html_Response_A. A score of 0
            ' still returns state Ok, because a wrong answer is a valid outcome, not an error.
            If shapeInfo.CountNewShape > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'verification qu'il n'y a pas de forme imbriquée
            If shapeInfo.GroupShape Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' verifcation de qu'une autoforme a ete ajoutée
            If shapeInfo.CountNewShape = 0 Then
                ' A group already counts as one new shape, so this case only means nothing new was
                ' found on slide 1.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'verification qu'il ne s'agit pas d'un organigramme
            If shapeInfo.OrganigrammShape Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'verification qu'il s'agit d'un rectangle avec un style prédéfini
            If Not shapeInfo.RectangleShape Then
                ' Reached with exactly one new, ungrouped, non-flowchart shape. It fails here if
                ' it is not an autoshape rectangle or if it has no preset style, for example a
                ' text box or a picture.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8304_test_error

            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw newEx

        Finally
            shapeInfo = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary> Fermeture de l'application</summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            Dim eTat As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Any state but Ok stops normal closing. The working and template folders are closed
            ' only for NoExecute. Application settings are restored on both paths, but
            ' presentation settings are not.
            If eTat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Si l'utilisateur refuse de fermer Powerpoint
                If eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not closeState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(savedUserParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(savedUserParameters)

                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return eTat
            End If

            ' Presentation settings are restored while the working file is still open, since
            ' CloseWorkingFile comes right after.
            My.Component.TestComplete.RestoreParamPresentation(savedUserParameters)

            'Fermeture des fichiers
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'procédure pour fermer tous les autres fichiers présent dans le dossier directWork
            eTat = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return eTat
            End If

            ' Application settings are restored only after the working file and the other files
            ' have been closed.
            My.Component.TestComplete.RestoreParamApplication(savedUserParameters)

            ' On ferme tous les fichiers restant du dossier TempDirectWork et template
            eTat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return eTat
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Finalisation du point
            eTat = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If Not eTat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return eTat
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8304_testcomplete_error

            Trace.TraceError("Error : " & newEx.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw newEx

        Finally
            ' Cleared on every exit, errors included, so this instance no longer holds the
            ' presentation once TestComplete has run.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>Résultat de l'analyse des formes créées par l'utilisateur</summary>
    Private Structure NewShape
        'True si l'utilisateur a créé une forme groupée
        Public GroupShape As Boolean

        'True si l'utilisation a crée une formes autoshape avec Type = Organigramme (forme predefinie)
        Public OrganigrammShape As Boolean

        'Nombre de formes autoshape créées
        Public CountNewShape As Integer

        'True si l'utilisateur a créé un rectangle avec un style prédéfini
        Public RectangleShape As Boolean
    End Structure
    ''' <summary>Si une nouvelle forme autoshape est créée avec l'outil rectangle</summary>
    ''' <param name="presentation">Présentation Powerpoint en cours de travail</param>
    Private Function NewShapeOK(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As NewShape
        Dim shapeInfo As New NewShape
        Dim shp As Microsoft.Office.Interop.PowerPoint.Shape
        Dim tagTool As New Tag
        Tracehelp.DebutTrace(Me.GetType().ToString, "NewShapeOK")


        Try
            shapeInfo.CountNewShape = 0
            shapeInfo.GroupShape = False
            shapeInfo.OrganigrammShape = False
            shapeInfo.RectangleShape = False

            ' Only slide 1 is read, so shapes added to other slides never count. Interop
            ' collections index from 1. A slide with no shapes skips the loop and returns a count
            ' of 0 with all flags False.
            For i As Integer = 1 To presentation.Slides(1).Shapes.Count
                ' CheckTag decides which shapes are counted as the learner's, based on the tags
                ' TagShapes put on slide 1 in InitComplete.
                If tagTool.CheckTag(presentation.Slides(1).Shapes(i), "") Then
                    ' A group counts as one shape however many shapes it holds. Because its type
                    ' is not msoAutoShape, it never sets OrganigrammShape or RectangleShape.
                    If presentation.Slides(1).Shapes(i).Type = MsoShapeType.msoGroup Then
                        shapeInfo.GroupShape = True
                    End If
                    shapeInfo.CountNewShape = shapeInfo.CountNewShape + 1
                    If presentation.Slides(1).Shapes(i).Type = MsoShapeType.msoAutoShape Then
                        shp = presentation.Slides(1).Shapes(i)
                        ' These flowchart shapes already fail the rectangle check below. Flagging
                        ' them lets Test answer with its own message for them.
                        If shp.AutoShapeType = MsoAutoShapeType.msoShapeFlowchartProcess Or shp.AutoShapeType = MsoAutoShapeType.msoShapeFlowchartAlternateProcess Or shp.AutoShapeType = MsoAutoShapeType.msoShapeFlowchartPredefinedProcess Or shp.AutoShapeType = MsoAutoShapeType.msoShapeFlowchartInternalStorage Then
                            shapeInfo.OrganigrammShape = True
                        End If
                        ' RectangleShape is overwritten for each new rectangle, so with several
                        ' the last one decides. The flag is only meaningful because Test rejects
                        ' more than one new shape before reading it.
                        If shp.AutoShapeType = MsoAutoShapeType.msoShapeRectangle Then
                            ' Any preset style passes; only msoShapeStyleNotAPreset fails.
                            If shp.ShapeStyle = MsoShapeStyleIndex.msoShapeStyleNotAPreset Then
                                shapeInfo.RectangleShape = False
                            Else
                                shapeInfo.RectangleShape = True
                            End If
                        End If
                    End If
                End If
            Next i


            Tracehelp.FinTrace(Me.GetType().ToString, "NewShapeOK")
            Return shapeInfo

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "NewShapeOK")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NewShapeOK du point : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8304_newshapeok_error

            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "NewShapeOK")
            Throw newEx


        Finally
            tagTool = Nothing
            shp = Nothing
            ' Return has already copied the structure, so resetting it here leaves the caller's
            ' value intact.
            shapeInfo = Nothing
        End Try

    End Function

#Region " Constante et Enumérateur "
    '''<summary> Énumère toutes les constantes utilisées pour identifier les erreurs lancées</summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase has its own number so a trace shows which step failed. The values must stay
        ''' distinct.
        ''' </summary>
        AU2x8304_preinit_error = 74531697
        AU2x8304_init_error = 74531698
        AU2x8304_initcomplete_error = 74531699
        AU2x8304_pretest_error = 74531700
        AU2x8304_test_error = 74531701
        AU2x8304_testcomplete_error = 74531702
        AU2x8304_newshapeok_error = 74531703
    End Enum

#End Region

End Class
