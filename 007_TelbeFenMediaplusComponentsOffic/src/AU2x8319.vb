' Grades a PowerPoint exercise in which the fourth slide of a copied exam presentation must hold
' exactly one picture whose unscaled size matches a reference size. The phases are PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. They must run in that order because the fields tie
' them together. userParameters is captured in PreInit and handed back in Init and TestComplete.
' presentation is opened in Init, read by InitComplete, PreTest and Test, and cleared in
' TestComplete. Shared work goes to My.Component helpers whose ReadyState ends a phase early when
' not Ok, and Test uses countPicture and isJALRALORPicture to judge the picture.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports IAssignedUnitResult = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

''' <summary>
''' Each override except Test ends by calling the matching AssignedUnitModel method, and only when
''' its own steps all returned Ok, so an early return skips the base call.
''' </summary>
Friend Class AU2x8319
    Inherits AssignedUnitModel

#Region "Enumeration"
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that wraps an unexpected exception.
    ''' There is one per phase and one per helper function, so a logged error shows where it arose.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8319_preinit_error = 74531800
        AU2x8319_init_error = 74531801
        AU2x8319_initcomplete_error = 74531802
        AU2x8319_pretest_error = 74531803
        AU2x8319_test_error = 74531804
        AU2x8319_testcomplete_error = 74531805
        AU2x8319_icountpicture_error = 74531806
        AU2x8319_isenipicture_error = 74531807
    End Enum
#End Region

    ''' <summary>
    ''' Application settings captured in PreInit. Init passes them to SaveParamPresentation and
    ''' FinalTasks, and TestComplete passes them to RestoreParamApplication.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the value returned by Tag.TagDesignSM during InitComplete.
    ''' </summary>
    Private countShape As Integer = 0
    Private customLayout As CustomLayout = Nothing
    ''' <summary>
    ''' Working copy of the exam file opened in Init. InitComplete, PreTest and Test read slide 4
    ''' through it, and TestComplete sets it back to Nothing whatever the outcome.
    ''' </summary>
    Private presentation As Presentation = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base pioPaths as the component-specific Paths type. The CType cast throws
    ''' InvalidCastException if pioPaths holds an object of another type, and Overloads hides the
    ''' base member of the same name.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property


#Region "ScorM interfaces"

#Region "PreInit"
    ''' <summary>
    ''' Checks that PowerPoint is installed and that it can be closed, then runs the shared setup.
    ''' It captures the application settings into userParameters and runs the final tasks. The base
    ''' PreInit is reached only when every check returns Ok.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' The same catch pattern repeats in every phase and helper. A WindowsApplicationException
        ' from a helper is rethrown unchanged so its own error number survives. Any other
        ' exception is wrapped with this method's error number, logged with Trace.TraceError, and
        ' thrown after the trace is closed.
        Try

            '-- Verification de l'installation de l'application PowerPoint
            Dim oReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Anything other than Ok ends the phase at once; the trace is closed and the helper's
            ' own ReadyState goes back to the caller unchanged.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            '-- Vérification si la fermeture de l'application est possible 
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            '-- Sauvegarder les paramétres de l'application PowerPoint
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            oReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim AUException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            AUException.ErrorNumber = enuExceptionNumber.AU2x8319_preinit_error
            Trace.TraceError("Error : " & AUException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw AUException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Fonction d'initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        ' Copies the two exam files named by resource keys from the source folder into the working
        ' folder, then opens the first copy in PowerPoint and maximizes its window. It then saves
        ' the presentation settings into userParameters, which PreInit must already have filled. A
        ' non-Ok CommonTasks result returns before any file is copied.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear it however the method exits.
        Dim oFiles As FileInfos
        Try
            '-- Effectue les taches communes à toutes la classe
            Dim oReadyState As ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return oReadyState
            End If

            '-- Copier le fichier Examen.pptx et Examen-Correction.pptx dans les répertoires de travail
            Dim oFolders As New FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Me.Resources)}
            ''' Depuis la version 1.0.44 du plugin 
            ''' il est possible de rajouter une ou plusieurs fichier à copier
            oFiles = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Each FileInfos pairs a source name with a destination name. Both pairs go into one
            ' FolderInfos, so a single FileCopy call handles them together.
            oFolders.FileInfosList.Add(oFiles)
            oFiles = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            oFolders.FileInfosList.Add(oFiles)
            FileSystem.FileCopy(oFolders, False)

            ''' Active Powerpoint
            My.Component.ApplicationManager.Application.Activate()
            ' Passes the resource key File_DestinationName_1 itself. PreTest instead passes the
            ' value GetStringValue returns for that same key.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)

            '' Agrandir la fenêtre de PowerPoint
            If Not presentation Is Nothing Then
                ' ActiveWindow is touched only when a presentation was returned.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            '-- Sauvegarder les paramétres de la présentation
            My.Component.Init.SaveParamPresentation(userParameters)

            '-- Exécution des différentes tâches propres à cette classe.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim AUException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            AUException.ErrorNumber = enuExceptionNumber.AU2x8319_init_error
            Trace.TraceError("Error : " & AUException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw AUException
        Finally
            oFiles = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Fonction d'initialisation complementaire
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState
        '-- déclaration de la classe Tag
        Dim Tag As New TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tag
        Dim oCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Common
        ' Prepares the opened exam for grading: it shows slide 4, tags the slide-master design
        ' layers and keeps the returned count in countShape. It then tags the master custom layout
        ' whose name matches slide 4's layout and saves the file, so the tags are stored in the
        ' working copy that PreTest.TagOk later inspects. presentation.Slides(4) is read without a
        ' Nothing check, so Init must have opened the file; otherwise the resulting exception is
        ' wrapped with the initcomplete number.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            '-- Effectue les taches communes de fin d'initialisation
            My.Component.InitComplete.CommonTasks(presentation)

            '-- Affiche la 4e diapositive en mode normal
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 4, True)

            '-- Marquage des calques des masque des diapositives
            countShape = Tag.TagDesignSM(presentation, 0)

            '-- On marque la 4 diapo pour scorm
            Tag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(presentation.Slides(4).CustomLayout.Name, presentation, 1))

            ' ExecuteMso runs the same command as the ribbon Save button, which acts on the active
            ' presentation.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            '-- Exécution des différentes tâches propres à cette classe.
            Dim oReadyState As ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return oReadyState
            End If
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim AUException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            AUException.ErrorNumber = enuExceptionNumber.AU2x8319_initcomplete_error
            Trace.TraceError("Error : " & AUException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw AUException
        Finally
            oCommon = Nothing
            Tag = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"

    ''' <summary>
    ''' Fonction de pretest
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        ' Runs its checks in a fixed order and returns the first non-Ok ReadyState. The order is:
        ' the shared checks, locating the exam file by its destination name, confirming it is the
        ' active presentation, checking the tags saved in InitComplete, then SlidesOk and
        ' NewShapeInMask, which both receive slide index 4. FinalTasks and the base PreTest run
        ' only when all of these pass.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            '-- Effectue les taches communes au pretest de toutes les classes
            Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            '-- Active la fenetre powerpoint contenant le fichier source
            My.Component.ApplicationManager.Activate(False)

            '-- Vérifier si le fichier d'examen est présent et affecter la présentation
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            '-- Vérifier si le fichier d'examen est actif
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ''' Vérifie si l'étudiant n'a pas modifié les commentaires SCORM
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 4)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If


            oReadyState = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, Me.presentation, 4, 0, 0)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If


            '-- Effectue les taches finales au pré - test
            oReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim AUException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            AUException.ErrorNumber = enuExceptionNumber.AU2x8319_pretest_error
            Trace.TraceError("Error : " & AUException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw AUException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region


#Region "Test"

    ''' <summary>
    ''' Fonction de test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ' Grades slide 4; every path that does not throw returns an Ok ReadyState, and the verdict
        ' travels in result, which is replaced by a new object on entry. The first failing rule
        ' decides, each with score 0. An empty slide or one with no picture gives
        ' Html_Response_SRF. Any embedded or linked OLE object gives Html_Response_C. More than
        ' one picture gives Html_Response_B, and a picture of the wrong native size gives
        ' Html_Response_D. Otherwise the score is 100.
        Dim iCountPicture As Integer = 0
        ' Filled by countPicture with the last picture found; it reaches isJALRALORPicture only
        ' once the count is exactly 1.
        Dim oActualShape As Shape = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New IAssignedUnitResult

        Try
            ' Checked before the loops, so an empty slide gets the same message as a slide that
            ' has shapes but no picture.
            If presentation.Slides(4).Shapes.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            '-- Vérifier la présence d'objets OLE sur la diapositive
            For i As Integer = 1 To presentation.Slides(4).Shapes.Count
                ' Or reads both Type values even when the first test is already true. The OLE
                ' check runs before pictures are counted, so a slide holding one correct picture
                ' plus one OLE object still gets Html_Response_C.
                If presentation.Slides(4).Shapes(i).Type = MsoShapeType.msoEmbeddedOLEObject Or presentation.Slides(4).Shapes(i).Type = MsoShapeType.msoLinkedOLEObject Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next


            '- vérifie le nombre de photos
            iCountPicture = countPicture(presentation, oActualShape)

            If iCountPicture = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '-- Vérifie s'il y a trop de photos
            If iCountPicture > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '-- Vérifie si la photo à la bonne taille
            If isJALRALORPicture(oActualShape) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Les 5 catégories ont été respectées.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim AUException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            AUException.ErrorNumber = enuExceptionNumber.AU2x8319_test_error
            Trace.TraceError("Error : " & AUException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw AUException
        Finally
            oActualShape = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region


#Region "TestComplete"

    ''' <summary>
    ''' Fonction de testcomplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        ' Tears down the session. It restores the saved presentation and application settings and
        ' closes the working file and the other open files without saving. It then closes the
        ' files left in the working and template folders and calls QuitAppForHiddenPresentation.
        ' It returns early on any non-Ok step.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            '-- Effectue les taches communes au testcomplete de toutes les classes
            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When the shared checks fail, the normal teardown is skipped. A None state still
            ' closes the files in the two folders. The application settings are restored on both
            ' exits, and a failed close replaces the original state as the return value.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    '-- Ferme tous les fichiers visibles et cachés des dossiers Jalralor
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                ' Restaurer les paramètres de l'application avant l'exécution du plugin 
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            '-- Restauration des présentations powerpoint ouverte
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' Fermeture des fichiers de travail  sans enregistrer
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '-- Fermeture de tout les fichiers ouverts SANS enregistrement
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Returning here skips every later step, including RestoreParamApplication and the
            ' folder cleanup.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If


            '-- Restauration des paramètres de PowerPoint
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            '-- Fermeture des fichiers ouvert après l'exécution du plugin 
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            '-- Fermeture de l'application lorsque la présentation a été déclenchée par l'épreuve
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            '-- Exécution des différentes tâches propres à cette classe.
            oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim AUException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            AUException.ErrorNumber = enuExceptionNumber.AU2x8319_testcomplete_error
            Trace.TraceError("Error : " & AUException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw AUException
        Finally
            ' Cleared on every outcome, including thrown exceptions, so any later read of
            ' presentation needs it set again first.
            presentation = Nothing
            customLayout = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region


#End Region

    ''' <summary>
    ''' Counts the shapes on slide 4 whose type is msoPicture or msoLinkedPicture and returns that
    ''' count. The ByRef shape receives the last such shape in slide order and is left as passed
    ''' when none is found. For example, if shapes 1 and 3 are pictures, the result is 2 and shape
    ''' refers to shape 3.
    ''' </summary>
    Private Function countPicture(ByVal presentation As Presentation, ByRef shape As Shape) As Integer

        ' Declared outside the Try so the Finally block can release it on every exit.
        Dim oShape As Shape = Nothing
        Dim icpt As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString(), "countPicture")
        Try

            For i As Integer = 1 To presentation.Slides(4).Shapes.Count
                oShape = presentation.Slides(4).Shapes(i)
                If oShape.Type = MsoShapeType.msoPicture Or oShape.Type = MsoShapeType.msoLinkedPicture Then
                    shape = presentation.Slides(4).Shapes(i)
                    icpt = icpt + 1
                End If

            Next

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "countPicture")
            Throw
        Catch ex As Exception
            Dim AUException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction countPicture du point : " & Me.GetType.ToString(), ex)
            AUException.ErrorNumber = enuExceptionNumber.AU2x8319_icountpicture_error
            Trace.TraceError("Error : " & AUException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "countPicture")
            Throw AUException
        Finally
            oShape = Nothing
        End Try
        ' The count is written to the trace as the end-of-call detail before it is returned.
        TraceHelp.FinTrace(Me.GetType.ToString(), "countPicture", icpt.ToString)
        Return icpt
    End Function

    ''' <summary>
    ''' Records the shape's current size and scales it back to 100 percent of its original picture
    ''' size, anchored at the top-left corner. It then compares the picture width and height, each
    ''' rounded to one decimal, with 526.5 and 400.5. The recorded size is written back afterwards.
    ''' </summary>
    Private Function isJALRALORPicture(ByVal oShape As Shape) As Boolean

        ' déclaration des variables
        Dim picture_ref_haut As Single, picture_ref_larg As Single, shape_larg As Single, shape_haut As Single
        TraceHelp.DebutTrace(Me.GetType.ToString(), "isJALRALORPicture")
        Try
            ' Assigning the function name sets the value returned; it starts False and becomes
            ' True only when both dimensions match.
            isJALRALORPicture = False
            '-- Récupèration de la Hauteur de l'objet + Enregistrement dans la variable *shape_larg*
            shape_larg = oShape.Height


            '-- Récupèration de la Largeur de l'objet + Enregistrement dans la variable *shape_haut*
            shape_haut = oShape.Width


            '-- Remise à 1* de la Largeur et Profondeur
            oShape.ScaleWidth(1, MsoTriState.msoTrue, MsoScaleFrom.msoScaleFromTopLeft)
            ' Factor 1 with msoTrue is relative to the original picture size, so any stretching or
            ' shrinking the student applied is undone before the dimensions are read.
            oShape.ScaleHeight(1, MsoTriState.msoTrue, MsoScaleFrom.msoScaleFromTopLeft)

            ' Récupère les dimensions de base de la photo non croppée et non redimensionnée 
            Try
                ' Both sides of And are evaluated and both must match. A width of 526.54 rounds to
                ' 526.5 and passes, but if the height rounds to 400.6 the result stays False.
                If Math.Round(oShape.PictureFormat.Crop.PictureWidth, 1) = 526.5 And Math.Round(oShape.PictureFormat.Crop.PictureHeight, 1) = 400.5 Then
                    isJALRALORPicture = True
                End If
            Catch e As ArgumentException
                ' An ArgumentException while reading the crop dimensions counts as a failed match
                ' instead of aborting the test.
                isJALRALORPicture = False
            End Try


            '-- Redimensionne l'objet comme le user l'avait redimensionné
            oShape.Width = shape_haut
            ' shape_larg holds the recorded Height and shape_haut the recorded Width, so each
            ' dimension gets back its own value.
            oShape.Height = shape_larg


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "isJALRALORPicture")
            Throw
        Catch ex As Exception
            Dim AUException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType.ToString(), ex)
            AUException.ErrorNumber = enuExceptionNumber.AU2x8319_isenipicture_error
            Trace.TraceError("Error : " & AUException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "isJALRALORPicture")
            Throw AUException
        End Try
        ' The result is traced as text before being returned.
        TraceHelp.FinTrace(Me.GetType.ToString(), "isJALRALORPicture", isJALRALORPicture.ToString)
        Return isJALRALORPicture

    End Function

End Class
