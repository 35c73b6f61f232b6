' Runs one graded PowerPoint exercise through the lifecycle phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each overriding the base AssignedUnitModel. The phases share
' state through fields. PreInit saves userParams and Init opens presentation. InitComplete records
' shapeCount, shapeLayout and the paragraph count, and PreTest fills shapeStateJALRALOR2_3,
' wordPosition and customLayout, which Test then reads. Helper calls that return a non-Ok
' ReadyState end their phase early with that state. A WindowsApplicationException is rethrown
' unchanged, and any other exception is wrapped with a phase-specific error number. TestComplete
' restores the user settings, closes files and clears the shared fields.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

''' ----------------------------------------------------------------------------
''' Project	 : Office.2013.Powerpoint
''' Class	 : TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.AU2x6204
''' 
''' ----------------------------------------------------------------------------
''' <summary>
''' Classe AU2x6204
''' </summary>
''' ----------------------------------------------------------------------------
Friend Class AU2x6204
    Inherits AssignedUnitModel

#Region " Attributs "

    'Gestion des paramètres utilisateurs
    Private userParams As UserParameters

    'Variables globales
    Private shapeCount As Integer = 0
    ''' <summary>
    ''' Holds the count returned by TagSlideMasterLayout in InitComplete. PreTest passes it,
    ''' together with shapeCount from TagDesignSM, to IsSlideMasterOK, so both stay 0 unless
    ''' InitComplete has run first.
    ''' </summary>
    Private shapeLayout As Integer = 0
    ''' <summary>
    ''' Starts as Nothing and is handed to IsSlideMasterOK and then to CheckLayout, which reads its
    ''' second shape. TestComplete resets it to Nothing.
    ''' </summary>
    Private customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing

    'Shapes
    Private shapeStateJALRALOR2_3 As Tag.ShapeState

    'Mots
    Private wordPosition As Integer

    'Presentations
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region ' Attributs

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base field pioPaths as Component.Paths. DirectCast throws InvalidCastException
    ''' if that field holds any other type, and the setter stores the value back into the same
    ''' field.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region ' Propriétés

#Region " Fonctions "

#Region " Run - Single "

    ''' <summary>
    ''' Checks run in a fixed order: installation, open dialog boxes, closing running instances,
    ''' saving user settings, then final tasks. Only the first two checks and the final tasks return
    ''' a ReadyState that can stop the phase. userParams must be filled here because Init,
    ''' InitComplete, PreTest and TestComplete all read it.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim vRes As AssignedUnit.ReadyState

            'Vérifier si l'application est installée
            vRes = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Returns the helper's own non-Ok state, so the caller sees the precise reason rather
            ' than a generic failure.
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return vRes
            End If

            'Verifier qu'aucune boite de dialogue de l'application n'est ouverte
            vRes = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return vRes
            End If

            Dim appName As String = Me.Resources.ApplicationProcessName
            Dim appResources As V1.AssignedUnit.ResourceManager = Me.Resources
            Dim appPaths As Component.Paths = Me.Paths
            ' Passed as Nothing to the shared instance-closing routine.
            Dim preInitAU As My.Component.PreInit.AU101 = Nothing

            'Fermer toutes les instances de l'application
            My.Component.PreInit.CommonTasks(appName, appResources, appPaths, preInitAU)

            'Enregistrer les paramètres de l'utilisateur
            userParams = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Vérifie que l'application n'est pas lancée, désactive les mises à jour automatiques et 
            'affiche l'écran de l'application
            vRes = My.Component.PreInit.FinalTasks(Me.Resources)
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return vRes
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and error number of an exception that is
            ' already the component's own type.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped so callers only ever receive
            ' WindowsApplicationException from this phase, tagged with AU2x6204_PreInit_Error.
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6204_PreInit_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok, so the base class decides the final state.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise file from the source folder into the destination folder, opens it
    ''' read-write in a visible window and saves presentation settings. InitComplete and PreTest
    ''' depend on the presentation field set here.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim wFilesInfos As FileInfos
        Dim wFoldersInfos As FolderInfos

        Try
            'Effectuer les tâches du Init principal du composant
            Dim vRes As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return vRes
            End If

            'Copie du fichier dans le répertoire Working
            wFoldersInfos = New FolderInfos

            ' The destination is the folder that Paths returns for these resources. TestComplete
            ' later closes every file in that same folder.
            wFoldersInfos.SourceFolder = Paths.SourceFilePath
            wFoldersInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Source and destination file names come from resource keys. The same destination key
            ' is used again to open the copy and, in PreTest, to find it again.
            wFilesInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            wFoldersInfos.FileInfosList.Add(wFilesInfos)

            Base.Component.FileSystem.FileCopy(wFoldersInfos, False)

            'Ouvrir l'application
            My.Component.ApplicationManager.Application.Activate()

            'Ouvrir la présentation -> reste nothing si le fichier est corrompu ou n'a jamais été enregistré dans cette version
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' Open can leave presentation as Nothing, so the window is maximized only when a
            ' presentation was actually obtained.
            If presentation IsNot Nothing Then
                'Fenetres maximisées
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des paramètres utilisateurs
            My.Component.Init.SaveParamPresentation(userParams)

            'Tâches finales communes à toutes les phases
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParams)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6204_Init_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wEx
        Finally
            ' The Finally block clears the locals on every exit path, including the early return
            ' and both rethrows.
            wFoldersInfos = Nothing
            wFilesInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Prepares the reference data for grading. It activates and tags slide 3 and records the
    ''' design shape count and layout count. It also stores the number of paragraphs in shape 2 of
    ''' slide 3, then saves the file through the ribbon FileSave command so the tags persist.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Tag and Tools.Common are created per call and released in Finally.
        Dim vTAG As New Tag
        Dim commonTools As New Tools.Common

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Réaliser les opérations du initComplete communes
            My.Component.InitComplete.CommonTasks(presentation)

            'Activer la slide de test
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            'Taguer les shapes
            My.Component.InitComplete.TagShapes(presentation, 3, False)

            'Taguer le design général
            shapeCount = vTAG.TagDesignSM(presentation, 0)

            'Taguer le Layout
            shapeLayout = vTAG.TagSlideMasterLayout(commonTools.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation, 1))

            'Récupération des données utilisateur
            userParams.NumberParagraph = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count

            'Sauvegarde de la présentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tâches finales communes à toutes les phases
            Dim vRes As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

            ' FinalTasks is the only step here whose result can stop the phase. Earlier steps
            ' signal problems only by throwing.
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return vRes
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6204_InitComplete_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wEx
        Finally
            ' Cleared on every exit, so no tagging helper outlives the call.
            vTAG = Nothing
            commonTools = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Validation chain run before grading, in which the first non-Ok state ends the phase. The
    ''' presentation must exist, be active, carry valid tags and have 5 slides, and its theme is
    ''' checked. Then the tagged shape on slide 3 is located, its paragraph count is compared, the
    ''' word is found and the layout is checked. Several steps fill fields that later steps and Test
    ''' read.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' PreTestComplete
            Dim vRes As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

            'Activer l'application
            My.Component.ApplicationManager.Activate(False)

            ' Vérifier que la présentation peut être récupérée dans Powerpoint
            vRes = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

            'Verifier que la présentation est active
            vRes = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

            ' Verifier si les tags sont correctes
            vRes = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

            ' Verifier si le nombre de slides est cohérent
            vRes = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)

            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

            ' Verifier qu'aucun design standard ou background n'est présent
            vRes = My.Component.PreTest.isFacetteTheme(Me.Resources, presentation.SlideMaster.Theme)

            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

            'Verifier si les shapes sont correctes

            vRes = My.Component.PreTest.TagShapeOk(Me.Resources, presentation, 3, "JALRALOR2", shapeStateJALRALOR2_3, False)
            ' TagShapeOk receives shapeStateJALRALOR2_3. The next call and Test both read its
            ' ShapeIndex, so this check must come before them.
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

            ' Compares the tagged shape's current paragraph count with NumberParagraph recorded in
            ' InitComplete.
            vRes = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, userParams.NumberParagraph)
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

            'Vérifier qu'un mot existe avec l'année souhaitée
            vRes = My.Component.PreTest.IsWordOK(Me.Resources, presentation, 3, 2, 3, "1960", wordPosition)
            ' IsWordOK receives wordPosition with the string 1960 for slide 3. Test later reads
            ' paragraph 3 of the shape at that word position, so this check must pass before
            ' grading.
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

            'Verifier que le layout existe
            vRes = My.Component.PreTest.IsSlideMasterOK(Me.Resources, presentation, shapeCount, 3, 5, customLayout, shapeLayout)
            ' IsSlideMasterOK receives the counts from InitComplete and the customLayout field,
            ' which CheckLayout reads immediately after.
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

            ' The local check is deliberately placed after the shared layout check, because it
            ' dereferences customLayout.
            vRes = CheckLayout(Me.Resources, presentation, customLayout)

            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

            'Tâches finales
            vRes = My.Component.PreTest.FinalTasks(Me.Resources)
            ' Only the shared final tasks remain after the layout check, and their state is
            ' returned directly if it is not Ok.
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vRes
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6204_PreTest_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the tagged shape on slide 3 in three stages, each able to fail with its own message.
    ''' Score is 0 or 100, and the returned ReadyState is Ok whenever grading completes, so the
    ''' outcome is carried by result, not by the state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim shp As Microsoft.Office.Interop.PowerPoint.TextFrame = Nothing
        Dim resultRun As Boolean = True
        Dim word As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Replaces whatever result the caller passed in. Every exit path that does not throw
        ' leaves a fresh result with a score and message.
        result = New Interfaces.AssignedUnit.Result

        Try
            Dim i As Integer
            ' Uses the shape index found by TagShapeOk in PreTest, not a fixed index.
            shp = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame

            'Verifier qu'aucun paragraphe ne contient une taille de font differente a un autre
            For i = 1 To shp.TextRange.Paragraphs.Count - 1
                ' Compares each paragraph with the next, so N paragraphs give N-1 comparisons.
                ' With sizes 18, 16 and 18, paragraph 1 differs from paragraph 2 and the loop
                ' stops. With one paragraph or none, the loop body never runs and resultRun stays
                ' True.
                If Not shp.TextRange.Paragraphs(i).Font.Size = shp.TextRange.Paragraphs(i + 1).Font.Size Then
                    resultRun = False
                    Exit For
                End If
            Next

            'si un paragraphe contient une taille differente des autres lignes > c'est ok 
            If resultRun = True Then
                'Echec
                result.Score = 0
                ' Every paragraph shares one font size, so no size change was made, and
                ' Html_Response_C is returned with score 0.
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Takes the word at the position found by IsWordOK, inside paragraph 3 of the shape.
            word = shp.TextRange.Paragraphs(3).Words(wordPosition)

            ' Characters 2 to 4 are each compared with character 1, so the first four characters
            ' of the word must share one size. A single mixed character yields Html_Response_B.
            For i = 2 To 4
                ' Characters(i, 1) returns a range of one character starting at position i.
                If Not word.Characters(i, 1).Font.Size = word.Characters(1, 1).Font.Size Then
                    'Echec
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' The word is uniform but still at size 16, so it gets Html_Response_A. Any other
            ' uniform size, for example 20, gives score 100 with the standard well-done message.
            If word.Font.Size = 16 Then
                'Echec 
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                'Reussite
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6204_Test_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wEx
        Finally
            shp = Nothing
            word = Nothing
        End Try
        ' Only the success path reaches here, since each failure branch returned earlier with its
        ' own trace label.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closing phase with two paths. When the shared check is not Ok, user settings are restored
    ''' and that state is returned, and only a None state first closes every file in the destination
    ''' and template folders. When it is Ok, the phase restores presentation settings, closes the
    ''' test file and other files, and restores application settings. It then closes the folder
    ''' files, quits the application for a hidden presentation and runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Testcomplete commun
            Dim vRes As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Si présentation ouverte
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Dans le cas ou la présentation ne serait pas ouverte, le bench aurait été lancé donc les fichiers doivent être fermés
                'Fermeture de tous les fichiers dans working et template
                If vRes.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' A None state here means the presentation is not open, so files left in the
                    ' destination and template folders are closed before returning.
                    Dim vReturnTestComplete As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If vReturnTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Application settings are restored even when closing failed, so the
                        ' user's configuration is not left in the test state.
                        My.Component.TestComplete.RestoreParamApplication(userParams)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return vReturnTestComplete
                    End If
                End If

                'Restauration des paramètres utilisateurs
                My.Component.TestComplete.RestoreParamApplication(userParams)

                ' Reached for any non-Ok state other than a failed close, after the settings
                ' restore just above.
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return vRes
            End If

            'Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamPresentation(userParams)

            'Fermer le fichier utilisé pour le test
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermeture des autres fichiers
            vRes = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure to close other files returns before application settings are restored.
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return vRes
            End If

            'Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamApplication(userParams)

            'Fermeture de tous les fichiers dans working et template
            vRes = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Application settings are already restored at this point, so a failure here leaves
            ' them intact.
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return vRes
            End If


            ' Verifier si la présentation est minimisée. Si elle l'est, il faut quitter l'application pour fermer le fichier
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Affichage de la boîte de dialogue de demande à recopier le fichier
            vRes = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If vRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return vRes
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6204_TestComplete_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wEx
        Finally

            ' The Finally block clears the presentation, shape state and layout on every exit. A
            ' new run must therefore go through Init and PreTest again before Test can read them.
            presentation = Nothing
            shapeStateJALRALOR2_3 = Nothing
            customLayout = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region ' Run - Single

#Region " Run - Multiple "
#End Region ' Run - Multiple

#Region " Outils "

    ''' <summary>
    ''' Reads four font sizes: paragraphs 1 and 2 of shape 2 in the custom layout, and the same
    ''' paragraphs of the master body text style. Paragraph 1 must be 18 and paragraph 2 must be 16
    ''' in both places. Because Or is used, all four sizes are read before deciding. For example, a
    ''' master body paragraph 2 at 20 returns ShowDialogAndStartAgain with a warning box.
    ''' </summary>
    Private Function CheckLayout(auResources As V1.ResourceManager, presentation As Microsoft.Office.Interop.PowerPoint.Presentation, customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As AssignedUnit.ReadyState
        Dim errors As New V1.Forms.MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
        Try
            With errors
                ' The warning content is built before the check and attached to both the failure
                ' state and the Ok state.
                .Message = auResources.GetStringValue("General_Message_N")
                .Title = auResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With

            If customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).Font.Size <> 16 _
                Or presentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).Font.Size <> 16 _
                Or customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).Font.Size <> 18 _
                Or presentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(1).Font.Size <> 18 Then
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, errors)
            End If

            Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "OK")
            ' All four sizes matched, so Ok is returned. It still carries the prepared message box
            ' content, which callers may ignore.
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, errors)
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            wEx.ErrorNumber = enuExceptionNumber.AU2x6204_CheckLayout_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw wEx
        End Try
    End Function
#End Region ' Outils

#End Region ' Fonctions

#Region " Subs finalisation "
#End Region ' Subs finalisation

#Region " Events "
#End Region 'Events

#Region " FunctionsOrSubs (Partial) "
#End Region 'FunctionsOrSubs (Partial)

#Region " Nested Types "

    ''' <summary>
    ''' Only the first member has an explicit value. Each later member counts up by one, so
    ''' AU2x6204_Init_Error is that value plus 1 and AU2x6204_CheckLayout_Error is that value plus
    ''' 6, and reordering the members changes these numbers.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x6204_PreInit_Error = 22492562
        AU2x6204_Init_Error
        AU2x6204_InitComplete_Error
        AU2x6204_PreTest_Error
        AU2x6204_Test_Error
        AU2x6204_TestComplete_Error
        AU2x6204_CheckLayout_Error
    End Enum

#End Region 'Nested Types

End Class
