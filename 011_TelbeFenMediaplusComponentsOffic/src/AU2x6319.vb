' Grades one exercise on a PowerPoint working file through the AssignedUnitModel lifecycle:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit stores the user's
' application settings in userParameters. Init copies two resource-named files and opens the first
' one as presentation, and InitComplete tags its master and slide 4's layout and then saves it.
' PreTest checks the opened presentation and slide 4, Test scores slide 4 through CountPicture and
' isJALRALORPicture, and TestComplete restores the saved settings, closes the files and drops
' presentation. Each phase and each helper wraps unexpected exceptions in a
' WindowsApplicationException with its own error number, and lets a WindowsApplicationException
' pass through unchanged.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common

Friend Class AU2x6319
    Inherits AssignedUnitModel

#Region "Nested Types"
    ''' <summary>
    ''' There is one error number per phase and per helper. Each is set on the wrapping exception in
    ''' the matching Catch, so a trace shows which step failed even where two phases use the same
    ''' message text.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6319_PreInit_Error = 22492774
        AU2x6319_Init_Error = 22492775
        AU2x6319_InitComplete_Error = 22492776
        AU2x6319_PreTest_Error = 22492777
        AU2x6319_Test_Error = 22492778
        AU2x6319_TestComplete_Error = 22492779
        AU2x6319_iCountPicture_Error = 22492780
        AU2x6319_isJALRALORPicture_Error = 22492781
    End Enum
#End Region


    ''' <summary>
    ''' Filled by PreInit, then passed to SaveParamPresentation in Init and to the Restore calls in
    ''' TestComplete. PreInit must therefore run before those phases, or they receive Nothing.
    ''' </summary>
    Private userParameters As UserParameters
    Private countShape As Integer = 0
    Private customLayout As CustomLayout = Nothing
    ''' <summary>
    ''' Opened in Init and read by InitComplete, PreTest and Test. TestComplete clears it in its
    ''' Finally block on every exit path, so a new run needs Init again before any later phase.
    ''' </summary>
    Private presentation As Presentation = Nothing

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths field as Component.Paths through CType. If pioPaths holds an
    ''' incompatible type, the getter throws InvalidCastException; if it holds Nothing, the getter
    ''' returns Nothing.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "PreInit"
    ''' <summary>
    ''' Runs gate checks in a fixed order and returns the first state that is not Ok, which skips
    ''' base PreInit. CommonTasks and SaveParamApplication run only after the install check and the
    ''' dialog check pass, so the settings are saved only when the application is ready. The method
    ''' returns the base PreInit state only when FinalTasks also returns Ok.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim objReadyState As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            objReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadyState
            End If

            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadyState
            End If

            ' remplissage de la variable package contenant la string ApplicationProcessName
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' Sauvegarde des parametres utilisateurs powerpoint 
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            objReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadyState
            End If
        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim oWAEx As WindowsApplicationException
            oWAEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            oWAEx.ErrorNumber = AU2x6319.enuExceptionNumber.AU2x6319_PreInit_Error
            Trace.TraceError("Error : " & oWAEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oWAEx
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' After the CommonTasks gate, builds one FolderInfos from the source folder to the application
    ''' folder with two file pairs named by resource keys. It copies them, opens the copy named by
    ''' File_DestinationName_1 and saves the presentation settings. The FileInfos added to
    ''' FileInfosList determine exactly which files FileCopy handles.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        'Declaration des variables
        Dim fileInfos As FileInfos
        Dim files As FolderInfos
        Try
            Dim objReadyState As AssignedUnit.ReadyState
            objReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return objReadyState
            End If

            'Affectation des variables
            files = New FolderInfos
            files.SourceFolder = Me.Paths.SourceFilePath
            ' The default indexed property Paths(Resources) gives the destination folder.
            ' TestComplete passes this same expression to CloseAllFilesInJalralorFolders.
            files.DestinationFolder = Me.Paths(Me.Resources)

            'Copy des fichiers de la source vers l'application
            fileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            files.FileInfosList.Add(fileInfos)
            fileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            files.FileInfosList.Add(fileInfos)

            FileSystem.FileCopy(files, False)

            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open takes FileName, ReadOnly, Untitled and WithWindow. The arguments
            ' here open the copy editable and titled, with a window, which gives ActiveWindow a
            ' window to maximize. PreTest looks the presentation up again with the same
            ' File_DestinationName_1 key.
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation; the steps that
            ' follow run either way.
            If Not Me.presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde des parametres utilisateurs pour la présentation
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)
        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oWAEx As WindowsApplicationException
            oWAEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oWAEx.ErrorNumber = AU2x6319.enuExceptionNumber.AU2x6319_Init_Error
            Trace.TraceError("Error : " & oWAEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oWAEx
        Finally
            files = Nothing
            fileInfos = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Switches to slide 4 in Normal view and tags the design master with TagDesignSM, keeping its
    ''' return value in countShape. It then tags the master layout whose name matches slide 4's
    ''' custom layout, and runs the FileSave ribbon command so the tags are stored in the working
    ''' file before PreTest. The presentation must come from Init and have at least four slides;
    ''' otherwise Slides.Item(4) throws and the error surfaces as InitComplete_Error.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim objTag As New Tag
        Dim fonction As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            My.Component.InitComplete.CommonTasks(Me.presentation)

            ' Passage à la diapo 4 en mode Normal
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 4, True)

            ' Création des balises du Master :
            Me.countShape = objTag.TagDesignSM(Me.presentation, 0)

            ' The layout is looked up by the name of slide 4's CustomLayout, so a slide 4 renamed
            ' or moved to another layout changes which master layout receives the tags.
            objTag.TagSlideMasterLayout(fonction.GetMasterCustomLayout(Me.presentation.Slides.Item(4).CustomLayout.Name, Me.presentation, 1))
            ' Save opened work file

            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Dim objReadyState As AssignedUnit.ReadyState
            objReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return objReadyState
            End If
        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWAEx As WindowsApplicationException
            ' This message text is the same as Init's, so only the InitComplete_Error number tells
            ' the two phases apart in a trace.
            oWAEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oWAEx.ErrorNumber = AU2x6319.enuExceptionNumber.AU2x6319_InitComplete_Error
            Trace.TraceError("Error : " & oWAEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oWAEx
        Finally
            fonction = Nothing
            objTag = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs eight checks in order and returns the first state that is not Ok; base PreTest is
    ''' returned only when all of them pass. GetPresentation runs before the active, tag, slide and
    ''' mask checks because all of those read Me.presentation.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim objReadyState As AssignedUnit.ReadyState

            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' The application is activated between the common check and the presentation lookup,
            ' so the checks that follow see PowerPoint in front.
            My.Component.ApplicationManager.Activate(False)

            objReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' The slide number 4 here is the same slide that InitComplete shows and that Test and
            ' CountPicture read.
            objReadyState = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 4)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, Me.presentation, 4, 0, 0)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oWAEx As WindowsApplicationException
            oWAEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oWAEx.ErrorNumber = AU2x6319.enuExceptionNumber.AU2x6319_PreTest_Error
            Trace.TraceError("Error : " & oWAEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oWAEx
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Replaces result with a new Result before anything else, so the caller never sees a score
    ''' from an earlier call. Every graded outcome returns an Ok state, and only exceptions escape.
    ''' The checks run in this order: no shapes gives A; an OLE object gives C; zero pictures gives
    ''' A; more than one picture gives B; a picture of the wrong original size gives D; otherwise
    ''' the score is 100. For example, a slide with one text box and two pictures reaches the count,
    ''' gets 2 and receives B.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim countPictureNumber As Integer = 0
        Dim shape As Shape = Nothing
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        result = New AssignedUnit.Result
        Dim c As Integer
        Try

            ' An empty slide returns early with the same A message as a slide that has shapes but
            ' no picture.
            If Me.presentation.Slides.Item(4).Shapes.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Shapes is 1-based. Embedded and linked OLE objects are rejected before any picture
            ' is counted, so a slide with an OLE object and one valid picture still scores 0 with
            ' C.
            For c = 1 To Me.presentation.Slides.Item(4).Shapes.Count
                If Me.presentation.Slides.Item(4).Shapes.Item(c).Type = MsoShapeType.msoEmbeddedOLEObject Or Me.presentation.Slides.Item(4).Shapes.Item(c).Type = MsoShapeType.msoLinkedOLEObject Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' The shape is set here only when at least one picture exists, and the two
            ' branches below return for 0 and for more than 1. isJALRALORPicture is therefore
            ' reached only with the single picture.
            countPictureNumber = Me.CountPicture(Me.presentation, shape)
            ' Si pas d'image détectée=0 sinon les doublons sont gérés par la boucle c et les erreurs de type impossible de vérifier le CURSEUR sont gérées par le pretest
            If countPictureNumber = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf countPictureNumber > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The size check briefly rescales the picture and then restores its width and height,
            ' so grading leaves the shape's displayed size as it was.
            If Not isJALRALORPicture(shape) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Si aucune erreur détectée
            result.Score = 100
            ' The message here comes from HtmlWellDone and not from a GetStringValue key like the
            ' other outcomes.
            result.Message = Me.Resources.HtmlWellDone

        Catch e As WindowsApplicationException
            ' Because result was replaced before Try, a caller that catches this exception holds a
            ' fresh Result and not a partly graded one.
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oWAEx As WindowsApplicationException
            oWAEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            oWAEx.ErrorNumber = AU2x6319.enuExceptionNumber.AU2x6319_Test_Error
            Trace.TraceError("Error : " & oWAEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oWAEx
        Finally
            shape = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' The common-check failure branch is handled first. On success, cleanup runs in order: restore
    ''' the presentation settings, close the working file without saving, close other files, restore
    ''' the application settings, close all files in the application and template folders, quit the
    ''' application for a hidden presentation, then FinalTasks. Any step that returns a state other
    ''' than Ok returns that state at once, and base TestComplete is returned only at the end.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim objReadyState As AssignedUnit.ReadyState

            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On a failed common check, the files in the application folders are closed
                ' only when the state asks for regularization. If that closing also fails, the
                ' user's application settings are restored and its state is returned.
                ' Otherwise the settings are restored and the original failed state is
                ' returned.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' This closing runs only when the common check returned None; any other failed
                    ' state goes straight to the restore on the next lines.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' Restauration des parametres de la présentation de l'utilisateur
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'Fermeture du fichier de travail sans enregistrer
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture des autres fichiers
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' Restauration de l'environnement Powerpoint de l'utilisateur
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' Fermeture de tous les fichiers présents dans les dossier de l'application
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' Quitte l'application active si la présentation est masquée
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            objReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If
        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWAEx As WindowsApplicationException
            oWAEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            oWAEx.ErrorNumber = AU2x6319.enuExceptionNumber.AU2x6319_TestComplete_Error
            Trace.TraceError("Error : " & oWAEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oWAEx
        Finally
            ' Clearing these fields in Finally makes every exit, whether success, an early return
            ' or an exception, release the presentation opened by Init.
            Me.presentation = Nothing
            Me.customLayout = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' Walks slide 4's shapes and counts those whose Type is msoPicture or msoLinkedPicture, using
    ''' the function name as the accumulator. The ByRef shape ends as the last match. For example,
    ''' shapes [text box, picture, linked picture] give 2, with shape set to the linked picture at
    ''' index 3. With no match, shape keeps the value the caller passed, which is Nothing from Test.
    ''' </summary>
    Private Function CountPicture(ByVal presentation As Presentation, ByRef shape As Shape) As Integer
        Dim c As Integer
        Dim shapePi As Shape = Nothing
        CountPicture = 0
        Tracehelp.DebutTrace(Me.GetType().ToString(), "countPicture")
        Try
            For c = 1 To presentation.Slides.Item(4).Shapes.Count
                shapePi = presentation.Slides.Item(4).Shapes.Item(c)
                If shapePi.Type = MsoShapeType.msoPicture Or shapePi.Type = MsoShapeType.msoLinkedPicture Then
                    shape = presentation.Slides.Item(4).Shapes.Item(c)
                    CountPicture = CountPicture + 1
                End If
            Next c
        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "countPicture")
            Throw
        Catch ex As Exception
            Dim oWAEx As WindowsApplicationException
            oWAEx = New WindowsApplicationException("Une erreur est survenue la vérification de la fonction countPicture du point : " & Me.GetType().ToString(), ex)
            oWAEx.ErrorNumber = AU2x6319.enuExceptionNumber.AU2x6319_iCountPicture_Error
            Trace.TraceError("Error : " & oWAEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "countPicture")
            Throw oWAEx
        Finally
            shapePi = Nothing
        End Try
        ' The count is written to the closing trace as text.
        Tracehelp.FinTrace(Me.GetType().ToString(), "countPicture", CountPicture.ToString)
    End Function

    ''' <summary>
    ''' Stores the current height and width, then scales both to factor 1 relative to the original
    ''' size from the top left, so Crop.PictureWidth and Crop.PictureHeight show the picture's
    ''' native size. Both values are rounded to one decimal and compared with 526.5 and 400.5. For
    ''' example, 526.54 by 400.46 rounds to 526.5 by 400.5 and returns True, while 526.62 rounds to
    ''' 526.6 and returns False. And evaluates both sides, so both properties are always read.
    ''' </summary>
    Private Function isJALRALORPicture(ByVal oShape As Shape) As Boolean
        Dim ht As Single
        Dim wt As Single
        Tracehelp.DebutTrace(Me.GetType().ToString(), "isJALRALORPicture")
        Try
            isJALRALORPicture = False
            ht = oShape.Height   ' Height of Picture
            wt = oShape.Width    ' Width of Picture

            ' Resize the Picture
            oShape.ScaleWidth(1, MsoTriState.msoTrue, MsoScaleFrom.msoScaleFromTopLeft)
            oShape.ScaleHeight(1, MsoTriState.msoTrue, MsoScaleFrom.msoScaleFromTopLeft)

            ' Check for Original Height and Width of JALRALOR logo 526.5, 400.5
            Try
                If Math.Round(CType(oShape.PictureFormat.Crop.PictureWidth, Double), 1) = 526.5 And Math.Round(CType(oShape.PictureFormat.Crop.PictureHeight, Double), 1) = 400.5 Then
                    isJALRALORPicture = True
                End If
            Catch ex As ArgumentException
                isJALRALORPicture = False
            End Try

            ' Original Height and Width of Picture
            oShape.Width = wt
            oShape.Height = ht
        Catch e As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "isJALRALORPicture")
            Throw
        Catch ex As Exception
            Dim oWAEx As WindowsApplicationException
            oWAEx = New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType().ToString(), ex)
            oWAEx.ErrorNumber = AU2x6319.enuExceptionNumber.AU2x6319_isJALRALORPicture_Error
            Trace.TraceError("Error : " & oWAEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "isJALRALORPicture")
            Throw oWAEx
        End Try
        ' The result is logged as its CStr text, True or False.
        Tracehelp.FinTrace(Me.GetType().ToString(), "isJALRALORPicture", CStr(isJALRALORPicture))
    End Function

End Class
