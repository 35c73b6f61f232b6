Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

'''<summary>
''' Classe de l'unité Assignée AU_2x6318_AjouterImageEntreorTexte
'''</summary>
Friend Class AU2x6318
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Constructeur de la classe
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#Region "Enumérations"
    ''' <summary>
    ''' Enumération des numéros d'erreurs
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Error numbers run one per method, from 22492765 to 22492773. Each must stay unique,
        ''' because the number carried by the wrapped exception is the only sign of which step
        ''' failed.
        ''' </summary>
        AU2x6318_PreInit_Error = 22492765
        AU2x6318_Init_Error = 22492766
        AU2x6318_InitComplete_Error = 22492767
        AU2x6318_PreTest_Error = 22492768
        AU2x6318_Test_Error = 22492769
        AU2x6318_TestComplete_Error = 22492770
        AU2x6318_CountGroup_Error = 22492771
        AU2x6318_CubesinGroup_Error = 22492772
        AU2x6318_isFormDeleted318_Error = 22492773
    End Enum
#End Region

    ''' <summary>
    ''' Assigned only in PreInit. Init passes it to SaveParamPresentation and TestComplete restores
    ''' from it, so PreInit must run first or both receive Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    Private tag As New Tools.Tag

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ' Presentation active
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#Region "Les Etapes de l'AU"
#Region "PreInit"
    'Summary:
    '    Implémente la phase PreInit de l'Unité Assignée.
    '
    'Returns:
    '    Retourne un état de l'Unité Assignée. Ok si tout est Ok sinon, retourne un descriptif
    '    KO de l'erreur.
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' Each check below returns its own non-Ok state at once. Later steps, such as creating the
        ' working folder and saving the parameters, only run once the application is installed and
        ' no dialog box is open.
        Try
            '^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^
            'ATTENTION !!!!
            'code à ajouter en premier afin de vérifier l'installation
            '=> avertir si l'applicatif requis est absent
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                'Le message est géré par la DLL de Component.PreInit.IsApplicationInstalled
                Return readyState
            End If

            readyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                'Le message est géré par la DLL de Component.PreInit.IsDialogBoxClosed
                Return readyState
            End If

            ' Création du dossier WorkingFolder
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' Taken before the exercise opens anything. TestComplete restores it through
            ' RestoreParamApplication, both on its main path and when its CommonTasks fails.
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Réalisation de l'ensemble des tâches finales
            'effectue certaines tâches à la fin..., telles que la mise en place de vos traces ou 
            'la libération de certains objets liés à l'utilisation de la bibliothèque VSTO.
            readyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Exceptions that are already wrapped are rethrown unchanged, so the number set by the
            ' inner step survives. Only other exceptions are wrapped with this phase's number
            ' below.
            Throw
        Catch ex As Exception
            Dim Exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            Exception.ErrorNumber = enuExceptionNumber.AU2x6318_PreInit_Error
            Trace.TraceError("Error : " & Exception.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw Exception
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    'Summary:
    '    Implémente la phase Init de l'Unité Assignée.
    '
    'Returns:
    '    Retourne un état de l'Unité Assignée. Ok si tout est Ok sinon, retourne un descriptif
    '    KO de l'erreur.
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos

        Try
            Dim readyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return readyState
            End If

            'Repérer le chemin des fichiers
            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Copie dans le répertoire de travail
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"),
                                 Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            ' The prepared file is copied into the working folder before anything opens it. The
            ' learner then works on the copy and the source file is never edited.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            My.Component.ApplicationManager.Application.Activate()

            ' Opened read-write (ReadOnly = msoFalse), under its own name (Untitled = msoFalse)
            ' and with a window (WithWindow = msoTrue). The window is what ActiveWindow refers to
            ' just below. TestComplete has to close the extra files this causes through
            ' CloseOtherFiles.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Resources,
                                Me.Resources.GetStringValue(
                                "File_DestinationName_1")),
                                MsoTriState.msoFalse,
                                MsoTriState.msoFalse,
                                MsoTriState.msoTrue)

            ' ActiveWindow is only touched when Open returned a presentation.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim Exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Exception.ErrorNumber = enuExceptionNumber.AU2x6318_Init_Error
            Trace.TraceError("Error : " & Exception.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw Exception
        Finally
            folderInfos = Nothing
            fileInfos = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    'Summary:
    '    Implémente la phase InitComplete de l'Unité Assignée.
    '
    'Returns:
    '    Retourne un état de l'Unité Assignée. Ok si tout est Ok sinon, retourne un descriptif
    '    KO de l'erreur.
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            '--> Commun Tasks
            My.Component.InitComplete.CommonTasks(presentation)
            '--> Active Slide
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
            '--> Tag Shapes
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
            ' Saves straight after tagging, so the tags written to slide 1 are in the working file
            ' on disk when PreTest looks for the presentation.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Dim readyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim Exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Exception.ErrorNumber = enuExceptionNumber.AU2x6318_InitComplete_Error
            Trace.TraceError("Error : " & Exception.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw Exception
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    'Summary:
    '    Implémente la phase PreTest de l'Unité Assignée.
    '
    'Returns:
    '    Retourne un état de l'Unité Assignée. Ok si tout est Ok sinon, retourne un descriptif
    '    KO de l'erreur.
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim listVariable As New List(Of Tools.Tag.ShapeState)
        Dim selectedTag As Tools.Tag.ShapeState
        Dim readyState As AssignedUnit.ReadyState

        ' Starts at 0, which IsFormDeleted318 treats as "no type check". It is set to a rectangle
        ' before use, so the check always runs here.
        Dim selectedShape As MsoAutoShapeType = CType(0, MsoAutoShapeType)

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            '--> Préparer le check dans le fichier INI
            readyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Activation de PowerPoint
            My.Component.ApplicationManager.Activate(False)
            '--> Récupérer le fichier

            readyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Activation de la présentation
            readyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'Quelques méthodes utiles du composant Component.PreTest(Voir la documentation)
            '--> Vérifier si le tag de la présentation active correspond à l'unité assignée
            readyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '--> Vérifier que la diapositive active ne contient qu'une troisième diapositive.
            readyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Reads the state of each of the six tagged squares on slide 1 in resource order
            ' Var_TagSquare1 to Var_TagSquare6. Each result carries LessShape and ShapeIndex for
            ' IsFormDeleted318.
            For i As Integer = 1 To 6
                listVariable.Add(tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation,
                                                             1, Resources.GetStringValue("Var_TagSquare" & i), True))
            Next

            selectedShape = MsoAutoShapeType.msoShapeRectangle

            ' Stops at the first square that fails. The learner gets the same warning and is asked
            ' to start again, whichever square it was.
            For Each selectedTag In listVariable
                'Vérification de la suppression des Forme
                readyState = IsFormDeleted318(Me.Resources, presentation, 1, selectedTag, selectedShape)
                If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return readyState
                End If
            Next

            'Réalisation de l'ensemble des tâches finales
            'effectue certaines tâches à la fin..., telles que la mise en place de vos traces ou 
            'la libération de certains objets liés à l'utilisation de la bibliothèque VSTO.
            readyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim Exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            Exception.ErrorNumber = enuExceptionNumber.AU2x6318_PreTest_Error
            Trace.TraceError("Error : " & Exception.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw Exception
        Finally
            selectedTag = Nothing
            listVariable = Nothing
            selectedShape = CType(0, MsoAutoShapeType)
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    'Summary:
    '    Implémente la phase de Test de l'Unité Assignée.
    '
    'Parameters:
    '  result:
    '    Retourne un résultat encapsulé dans une variable de classe Result.
    '
    '
    'Returns:
    '    Retourne un état de l'Unité Assignée. Ok si tout est Ok sinon, retourne un descriptif
    '    KO de l'erreur.
    Public Overrides Function Test(
        ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim iNbElement As Integer = 0
        Dim selectedShape As Shape = Nothing
        Dim mygroup As ShapeRange = Nothing

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' Result is always replaced, so a caller never sees a score from an earlier run. Every
        ' wrong answer below still returns Ok with a score of 0, because a wrong answer is a valid
        ' outcome and not an error.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            'Vérifier qu'un groupe existe
            iNbElement = CountGroup(presentation, selectedShape)

            ' Examples: no group on slide 1 gives Html_Response_A. Two groups give
            ' Html_Response_B. One group holding the six squares plus one extra shape passes
            ' CubesinGroup, then fails the count of 6 with Html_Response_C.
            If iNbElement = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If iNbElement > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Si un seul groupe existe, test si c'est bien le groupe recherché
            'Dans le cas ou il y a un groupe sur la diapo mais pas le groupe voulu
            If CubesinGroup(selectedShape) = False Then
                'You should't have grouped shapes
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If selectedShape.GroupItems.Count <> 6 Then
                'You have too group shapes
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Ungroup changes the learner's slide. Regroup below puts the group back once the six
            ' items are confirmed, so a passing answer leaves the file as it was submitted.
            mygroup = selectedShape.Ungroup()
            If mygroup.Count <> 6 Then
                'You have too group shapes
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            mygroup.Regroup()

            'Test OK

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim Exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            Exception.ErrorNumber = enuExceptionNumber.AU2x6318_Test_Error
            Trace.TraceError("Error : " & Exception.ToString())

            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw Exception

        Finally
            selectedShape = Nothing
            mygroup = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    'Summary:
    '    Implémente la phase TestComplete de l'Unité Assignée.
    '
    'Returns:
    '    Retourne un état de l'Unité Assignée. Ok si tout est Ok sinon, retourne un descriptif
    '    KO de l'erreur.
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            '--> Fermeture des fichiers
            readyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' If CommonTasks returns None, the folder files are closed first, and a failed
                ' close returns its own state. Otherwise the CommonTasks state is returned after the
                ' parameters are restored, without the remaining closing steps.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Note : Utile uniquement si vous ne souhaiter pas afficher une zone de dialogue indiquant les fichiers dans lesquels vous 
                    ' avez trouvé des erreurs.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                ' Restaure les paramètres de l'application.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState

            End If

            ' On vérifie que l'activation / Désactivation des macros fonctionne.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            ' On s'assure que le fichier principal est fermé
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Hack : A cause de la ligne de code : ApplicationManager.Application.Presentations.Open(..., msoTrue) ; cf step Init
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            ' Restaure les paramètres de l'application.
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' Vérfication que tout les fichiers sont fermés dans les dossiers JALRALOR
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            ' Quitter l'application dans le cas d'une présentation masquée.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Réalisation de l'ensemble des tâches finales : traces de fin de phase testcomplete 
            readyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim Exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            Exception.ErrorNumber = enuExceptionNumber.AU2x6318_TestComplete_Error
            Trace.TraceError("Error : " & Exception.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw Exception
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        tag = Nothing

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#End Region

#Region "Méthode privées"
    ''' <summary>
    ''' Compte le nombre de groupe dans la présentation
    ''' </summary>
    ''' <returns>Nombre de groupe dans la présentation</returns>
    Private Function CountGroup(
        presentation As Microsoft.Office.Interop.PowerPoint.Presentation,
        Optional ByRef groupShape As Shape = Nothing) As Integer

        ' Counts only group shapes on slide 1 that pass CheckTag. groupShape ends up holding the
        ' last matching group, so it only identifies a single group when the count is 1.
        Dim iCount As Integer = 0

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "CountGroup")

        Try
            ' Shapes is 1-based, as are all Office collections used here.
            For i As Integer = 1 To presentation.Slides(1).Shapes.Count
                If tag.CheckTag(presentation.Slides(1).Shapes(i), "") And presentation.Slides(1).Shapes(i).Type = MsoShapeType.msoGroup Then
                    iCount += 1
                    groupShape = presentation.Slides(1).Shapes(i)
                End If
            Next
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CountGroup", "iCount")
            Return iCount

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CountGroup")
            Throw
        Catch ex As Exception
            Dim Exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountGroup du point : " & Me.GetType().ToString(), ex)
            Exception.ErrorNumber = enuExceptionNumber.AU2x6318_CountGroup_Error
            Trace.TraceError("Error : " & Exception.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CountGroup")
            Throw Exception
        End Try
    End Function

    ''' <summary>
    ''' Controle si le groupe contient les 6 cubes avec le bon tag
    ''' </summary>
    ''' <returns>True si les 6 cubes sont c=dans le groupe</returns>
    Private Function CubesinGroup(ByVal groupShape As Shape) As Boolean

        Dim myListOfString As New Tools.MyListOfString
        Dim myListTagInGroup As New Tools.MyListOfString

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "CubesinGroup")

        Try
            ' The six expected tags come from resources Var_TagSquare1 to Var_TagSquare6, the same
            ' keys PreTest and IsFormDeleted318 use.
            For i As Integer = 1 To 6
                myListOfString.Add(Resources.GetStringValue("Var_TagSquare" & i))
            Next

            For i As Integer = 1 To groupShape.GroupItems.Count
                ' A missing or short Identite tag makes Substring(0, 8) throw
                ' ArgumentOutOfRangeException. That item is skipped and the others are still read.
                Try
                    If groupShape.GroupItems(i).Tags("Identite").Substring(0, 8) = "JALRALOR" Then
                        myListTagInGroup.Add(groupShape.GroupItems(i).Tags("Identite"))
                    End If

                Catch ex As ArgumentOutOfRangeException
                    'Ok, rien a faire 
                End Try
            Next

            ' An empty list means no tagged item was found in the group, which counts as the wrong
            ' group.
            If myListTagInGroup.Count = 0 Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CubesinGroup", "False")
                Return False
            End If

            ' Every one of the six expected tags must be present. Extra tags are not rejected
            ' here; Test catches them through the item count of 6.
            For Each str As String In myListOfString

                If myListTagInGroup.Contains(str) = False Then
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CubesinGroup", "False")
                    Return False
                End If
            Next

            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CubesinGroup", "True")
            Return True

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CubesinGroup")
            Throw
        Catch ex As Exception
            Dim Exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CubesinGroup du point : " & Me.GetType().ToString(), ex)
            Exception.ErrorNumber = enuExceptionNumber.AU2x6318_CubesinGroup_Error
            Trace.TraceError("Error : " & Exception.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CubesinGroup")
            Throw Exception
        Finally
            myListOfString = Nothing
            myListTagInGroup = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Controle si la forme ISFORMDELETED318  a bien été supprimée
    ''' </summary>
    ''' <param name="resources">Ressource associée à l'AU, pour l'internationalisation</param>
    ''' <param name="presentation">Présentation concernée par le contrôle</param>
    ''' <param name="numSlide">Numéro de la slide sur laquelle on vérifie que la forme a été supprimée</param>
    ''' <param name="returnShape">Objet de retour à utiliser dans cette méthode du tag pour la checkShape</param>
    ''' <param name="typeShape">Objet MsoAutoShapeType permettant de vérifier si la forme correspond à celle recherchée pour controle</param>     
    ''' <returns>   Retourne un état de l'Unité Assignée. Ok si tout est Ok sinon, retourne un descriptif
    '''    KO de l'erreur.</returns>
    Private Function IsFormDeleted318(
        resources As Client.Plugin.Base.V1.ResourceManager,
        presentation As Microsoft.Office.Interop.PowerPoint.Presentation,
        numSlide As Integer,
        returnShape As Tools.Tag.ShapeState,
        Optional typeShape As MsoAutoShapeType = Nothing) As AssignedUnit.ReadyState

        Dim msgContent As New MessageBoxContent
        Dim myShape As Shape = Nothing

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "IsFormDeleted318")

        Try
            ' One warning message serves every failure in this method. The learner is not told
            ' which square or what kind of change caused it.
            With msgContent
                .Message = resources.GetStringValue("General_Message_D")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With

            'si un forme supplémentaire est ajoutée
            If returnShape.LessShape Then
                ' LessShape returns ShowDialogAndStartAgain before any shape is indexed, so
                ' ShapeIndex is only used when the square was found.
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "IsFormDeleted318", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
            End If

            ' typeShape defaults to 0 (Nothing for an enum). Left at 0, only the LessShape check
            ' above applies.
            If Nothing <> typeShape Then
                ' A square still on its own must keep the expected AutoShapeType. Inside a group,
                ' its type is checked below by reading the group's items.
                If presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex).Type <> MsoShapeType.msoGroup Then
                    'Le cube n'est pas regroupé
                    If presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex).AutoShapeType = typeShape Then
                    Else
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "IsFormDeleted318", "ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
                    End If
                Else
                    'Prendre la bonne forme carrée parmi les 6 formes du groupe
                    myShape = presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex)

                    ' Vérification - Fin
                    For j As Integer = 1 To myShape.GroupItems.Count
                        Try
                            ' Only items carrying one of the six square tags are checked. Other
                            ' shapes the learner added to the group are ignored by this method.
                            If myShape.GroupItems(j).Tags("Identite") = Me.Resources.GetStringValue("Var_TagSquare1") Or _
                               myShape.GroupItems(j).Tags("Identite") = Me.Resources.GetStringValue("Var_TagSquare2") Or _
                               myShape.GroupItems(j).Tags("Identite") = Me.Resources.GetStringValue("Var_TagSquare3") Or _
                               myShape.GroupItems(j).Tags("Identite") = Me.Resources.GetStringValue("Var_TagSquare4") Or _
                               myShape.GroupItems(j).Tags("Identite") = Me.Resources.GetStringValue("Var_TagSquare5") Or _
                               myShape.GroupItems(j).Tags("Identite") = Me.Resources.GetStringValue("Var_TagSquare6") Then

                                ' Only auto shapes are compared with typeShape. A tagged item of
                                ' any other shape type is passed over without a warning.
                                If myShape.GroupItems(j).Type = MsoShapeType.msoAutoShape Then
                                    'Le cube n'est pas regroupé
                                    If myShape.GroupItems(j).AutoShapeType <> typeShape Then
                                        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "IsFormDeleted318", "ShowDialogAndStartAgain")
                                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
                                    End If
                                End If

                            End If
                        Catch ex As ArgumentOutOfRangeException
                            'Ok, rien à faire
                        End Try
                    Next
                End If
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "IsFormDeleted318")
            Throw
        Catch ex As Exception
            Dim Exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
            Exception.ErrorNumber = enuExceptionNumber.AU2x6318_isFormDeleted318_Error
            Trace.TraceError("Error : " & Exception.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "IsFormDeleted318")
            Throw Exception
        Finally
            myShape = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "IsFormDeleted318", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region
End Class
