' Grades one PowerPoint outline-view exercise through the base class's phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Each phase hands its shared steps to the component
' helpers and returns early with any ready state other than Ok. PreInit saves the application
' settings into userParameters, and Init saves presentation settings into the same object. Init
' copies and opens the working file into the presentation field, and InitComplete collapses its
' outline. Test checks that slide 2's paragraphs were reordered and its outline expanded while
' slides 1, 3, 4 and 5 stay collapsed. TestComplete restores the saved settings and closes the
' files.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports PowerPointRef = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The phases share the userParameters and presentation fields, so they must run in order: PreInit
''' before Init, Init before any phase that reads presentation, and TestComplete last because its
''' Finally clears presentation.
''' </summary>
Friend Class AU2x8214
    Inherits AssignedUnitModel

#Region "Private enum"
    ''' <summary>
    ''' Each value is set as the ErrorNumber of the WindowsApplicationException built by the phase
    ''' or helper of the same name. A traced error number therefore shows which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x8214_preinit_error = 74531659
        AU2x8214_init_error = 74531660
        AU2x8214_initcomplete_error = 74531661
        AU2x8214_pretest_error = 74531662
        AU2x8214_test_error = 74531663
        AU2x8214_testcomplete_error = 74531664
        AU2x8214_checkparagraphs_error = 74531665
        AU2x8214_hasexpandtitle2_error = 74531666
        AU2x8214_hascollapsetitleother2_error = 74531667
        AU2x8214_reinitview_error = 74531668
        AU2x8214_getindexparagraph_error = 74531669
    End Enum
#End Region

#Region "Private variable"
    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then passed to Init's SaveParamPresentation and
    ''' to the restore calls in TestComplete. It stays Nothing if PreInit returned before reaching
    ''' that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Assigned by Init when the destination file is opened, passed by PreTest to GetPresentation,
    ''' read by Test and the helpers, and set to Nothing in TestComplete's Finally.
    ''' </summary>
    Private presentation As PowerPointRef.Presentation = Nothing

#End Region

#Region "Private structure"
    ''' <summary>
    ''' Holds one of two things depending on the caller. CheckParagraphs stores how many paragraphs
    ''' match each expected text; GetIndexParagraph stores the 1-based position of the last
    ''' paragraph matching each text. A new local starts with all four fields at 0.
    ''' </summary>
    Private Structure ParagraphCount
        Public IndexParagraph1 As Integer
        Public IndexParagraph2 As Integer
        Public IndexParagraph3 As Integer
        Public IndexParagraph4 As Integer

    End Structure

#End Region

#Region "public Method"
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths and presents the base's pioPaths as the component's Paths type.
    ''' DirectCast throws if pioPaths holds any other type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' PreInit
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit below, whether an early return or a throw, is paired with a FinTrace call so
        ' the trace stays balanced.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The phase stops here and reports the helper's state to the caller when the
            ' application is not installed.
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            ' A non-Ok state is also returned when the dialog-box check fails, before any common
            ' task runs.
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            ' we execute the common tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            ' Sauvegarde du paramétrage d'application modifié par l'UE. 
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)
            ' Only after FinalTasks returns Ok does control reach the base PreInit.
            oReadyState = My.Component.PreInit.FinalTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, and the phase's enum value is
            ' set as its error number before it is traced and thrown.
            Dim oExceptionEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oExceptionEx.ErrorNumber = enuExceptionNumber.AU2x8214_preinit_error
            Diagnostics.Trace.TraceError("Error : " & oExceptionEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExceptionEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when every check above reported Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            ' The copy and open steps run only when the common Init tasks report Ok.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return oReadyState
            End If
            ' Preparation des fichiers
            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths(Resources)
            }
            ' The source and destination file names come from the resource keys File_SourceName_1
            ' and File_DestinationName_1. The files are copied from Paths.SourceFilePath into the
            ' folder given by Paths(Resources).
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before openFile, which opens the file under the same
            ' destination key.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            ' The application is activated before opening so the new presentation gets the active
            ' window that the next lines maximise.
            My.Component.ApplicationManager.Application.Activate()
            ' Ouverture du fichier 
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

            ' openFile may leave presentation as Nothing. Maximising is then skipped, but the
            ' settings and final tasks below still run.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointRef.PpWindowState.ppWindowMaximized
            End If
            ' Sauvegarde du paramétrage d'application modifiable par présentation 
            My.Component.Init.SaveParamPresentation(userParameters)
            ' FinalTasks' ready state is discarded, so Init continues to the base Init whatever it
            ' reports.
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oExceptionEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExceptionEx.ErrorNumber = enuExceptionNumber.AU2x8214_init_error
            Diagnostics.Trace.TraceError("Error : " & oExceptionEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oExceptionEx
        Finally
            ' Runs on success and on every exception path, releasing the local FileInfos
            ' reference.
            oFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        ' Reached only after the common tasks reported Ok.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Mise en page de la Presentation 
            My.Component.InitComplete.CommonTasks(presentation)
            ' Moves to slide 2 in normal view, the slide whose outline entry Test later inspects.
            My.Component.InitComplete.ActiveSlide(PowerPointRef.PpViewType.ppViewNormal, 2, True)
            ' Switches to the outline layout through the ribbon command. Test's view check uses
            ' GetPressedMso on this same command.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewOutlineViewPowerPoint")
            ' The 500 ms pause gives PowerPoint time to build the outline pane before the loop
            ' below searches ActiveWindow.Panes for it.
            System.Threading.Thread.Sleep(500)
            ' Activates the first pane whose view type is outline. If none is found, no pane is
            ' activated and CollapseAll runs against whichever pane is active.
            For Each oPane As Pane In My.Component.ApplicationManager.Application.ActiveWindow.Panes
                If oPane.ViewType = PpViewType.ppViewOutline Then
                    oPane.Activate()
                    Exit For
                End If
            Next
            ' Collapses every slide in the outline to its title. Test later requires slide 2 to be
            ' expanded again and the other slides to show only their titles.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("CollapseAll")
            ' Slides are 1-based. TagShapes is called on each slide of the active presentation;
            ' Test later looks for the tags on shapes 1 and 2 of slides 1 to 5.
            For iLoopSlides As Integer = 1 To My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, iLoopSlides, False)
            Next
            ' Saves the collapsed and tagged state to the file before FinalTasks runs.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oExceptionEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExceptionEx.ErrorNumber = enuExceptionNumber.AU2x8214_initcomplete_error
            Diagnostics.Trace.TraceError("Error : " & oExceptionEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExceptionEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' Vérification que l'UC est lancée sur le poste de formation 
            ' Vérification que l'UE ne soit pas lancée en poste prof, 
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If
            ' The application is activated before GetPresentation, which receives the presentation
            ' field along with the destination file name key.
            My.Component.ApplicationManager.Activate(False)
            oReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If
            ' Vérification que la présentation soit désignée comme active 
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If
            ' Vérification de la présence du tag 
            oReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If
            ' Vérification du nombre de slides 
            oReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            ' Test later indexes slides 1 to 5 directly, and SlidesOk is called with that count of
            ' 5.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If
            ' Final tasks 
            oReadyState = My.Component.PreTest.FinalTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oExceptionEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            oExceptionEx.ErrorNumber = enuExceptionNumber.AU2x8214_pretest_error
            Diagnostics.Trace.TraceError("Error : " & oExceptionEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oExceptionEx

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' The base PreTest runs only after all five checks returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        'declare variables
        Dim oPane As PowerPointRef.Pane = Nothing
        Dim oSlide As PowerPointRef.Slide = Nothing
        Dim oTextRange As PowerPointRef.TextRange = Nothing
        ' Receives GetIndexParagraph's positions after the outline checks pass.
        Dim oParagraphCount As ParagraphCount
        Dim sTitle As String = String.Empty
        ' Test checks the shape tags that InitComplete set through TagShapes.
        Dim oTag As Tag = New Tag
        Dim oCommon As Tools.Common = New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' result is always replaced. Every graded outcome returns an Ok ready state; only
        ' exceptions leave without one.
        result = New AssignedUnit.Result
        ' The checks run in a fixed order, and the first failure sets score 0 and its message key:
        ' running slideshow or wrong view (F), missing shapes, tags or text (A), paragraph set
        ' (B), outline expansion (SRF), outline collapse (H), and paragraph order (E, D, C).
        ' Passing all of them gives score 100.
        Try
            ' vérification que le diaporama n'est pas actif
            If Not oCommon.getSlideShowWindowPresentation(presentation) Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' vérification que l'affichage plan est actif
            If Not (presentation.Windows(1).ViewType = PpViewType.ppViewNormal And My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewOutlineViewPowerPoint")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
            ' Vérification des shapes sur les slides
            For i As Integer = 1 To 5
                ' Shapes 1 and 2 of every slide from 1 to 5 are read below, so fewer than two
                ' shapes fails with message A before any tag lookup.
                If presentation.Slides(i).Shapes.Count < 2 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' Shape 1 must carry tag JALRALOR1 and shape 2 tag JALRALOR2. A missing tag on
                    ' either fails, because Or evaluates both checks.
                    If Not oTag.CheckTag(presentation.Slides(i).Shapes(1), "JALRALOR1") Or Not oTag.CheckTag(presentation.Slides(i).Shapes(2), "JALRALOR2") Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
                ' An empty title or body on any of the five slides also fails with message A.
                If presentation.Slides(i).Shapes(1).TextFrame.HasText = MsoTriState.msoFalse Or presentation.Slides(i).Shapes(2).TextFrame.HasText = MsoTriState.msoFalse Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Slide 2 is the slide CheckParagraphs, HasExpandTitle2 and GetIndexParagraph all
            ' read.
            oSlide = presentation.Slides(2)
            ' Vérification de l'ordre des paragraphes de la slide numéro 2
            If Not CheckParagraphs(oSlide) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Sauvegarde de la vue actuelle
            With My.Component.ApplicationManager.Application
                ' The current slide, pane and any selected text are captured so ReInitView can
                ' restore the user's view on every path below that changes the selection.
                Dim iActiveSlideNumber As Integer = .ActiveWindow.Selection.SlideRange.SlideNumber
                Dim oActivePane As PowerPointRef.Pane = .ActiveWindow.ActivePane
                Dim oTextRangeSelection As PowerPointRef.TextRange = Nothing
                ' Selected text is kept only for a text selection; otherwise oTextRangeSelection
                ' stays Nothing and ReInitView skips reselecting it.
                If .ActiveWindow.Selection.Type = PpSelectionType.ppSelectionText Then
                    oTextRangeSelection = .ActiveWindow.Selection.TextRange
                End If
                ' Panes are 1-based. The first pane whose view type is outline is used.
                For iLoopPanes As Integer = 1 To .ActiveWindow.Panes.Count
                    If .ActiveWindow.Panes(iLoopPanes).ViewType = PpViewType.ppViewOutline Then
                        oPane = My.Component.ApplicationManager.Application.ActiveWindow.Panes(iLoopPanes)
                        Exit For
                    End If
                Next
                ' Activation du plan 
                If oActivePane IsNot oPane Then
                    ' Selecting slide 2 must happen in the outline pane so the selection's
                    ' TextRange covers that slide's outline entry.
                    oPane.Activate()
                End If

                ' Selection de la slide dans le plan 
                oSlide.Select()
                ' Stockage du textRange contenu dans le plan 
                oTextRange = .ActiveWindow.Selection.TextRange

                ' Verification du processus de développement du titre depuis les autres vues vers le plan
                If Not HasExpandTitle2(oSlide, oTextRange, sTitle) Then
                    ReInitView(iActiveSlideNumber, oActivePane, oTextRangeSelection)
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Vérification de la réduction du titre de l'objet sélectionné vers les autres vues
                If Not HasCollapseTitleOther2(presentation, sTitle, oTextRange) Then
                    ' Both outline checks and all later failures call ReInitView before returning,
                    ' so the view is restored whichever result is given.
                    ReInitView(iActiveSlideNumber, oActivePane, oTextRangeSelection)
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_H")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_H")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Vérification du contenu de la slide numéro 2
                oParagraphCount = GetIndexParagraph(oSlide)
                ' A fourth paragraph still at position 4 fails with E. Any other position except 2
                ' fails with D. Once it is at 2, the other texts must be at 1, 3 and 4, or the
                ' result is C. For example, the order text1, text4, text2, text3 gives positions
                ' 1, 3, 4, 2 and passes.
                If oParagraphCount.IndexParagraph4 = 4 Then
                    ReInitView(iActiveSlideNumber, oActivePane, oTextRangeSelection)
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If
                ' A position of 0 means no paragraph matched the fourth text, which also fails
                ' here with message D.
                If oParagraphCount.IndexParagraph4 <> 2 Then
                    ReInitView(iActiveSlideNumber, oActivePane, oTextRangeSelection)
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                If oParagraphCount.IndexParagraph1 <> 1 Or oParagraphCount.IndexParagraph2 <> 3 Or
                   oParagraphCount.IndexParagraph3 <> 4 Then
                    ReInitView(iActiveSlideNumber, oActivePane, oTextRangeSelection)
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' The view is restored on success too, before the full score is set.
                ReInitView(iActiveSlideNumber, oActivePane, oTextRangeSelection)
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End With
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oExceptionEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oExceptionEx.ErrorNumber = enuExceptionNumber.AU2x8214_test_error
            Diagnostics.Trace.TraceError("Error : " & oExceptionEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oExceptionEx
        Finally
            ' These assignments clear only local references and run on every exit from the Try.
            oSlide = Nothing
            oTextRange = Nothing
            oPane = Nothing
            oParagraphCount = Nothing
            oTag = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Reached only when every check passed and result holds score 100.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok state from CommonTasks skips the normal close sequence below.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a Failed state closes the folder files here. If that closing fails, the
                ' application settings are restored before the early return.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Closing is attempted when CommonTasks reports the None state. If the close
                    ' does not report Ok, its state is returned instead of CommonTasks' state.
                    Dim oReadyStateClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources),
                                                                                   Paths.TemplateFolder(Resources),
                                                                                   Resources)
                    If oReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateClose
                    End If
                End If
                ' For any other non-Ok state, or after a successful close, the application
                ' settings are restored and CommonTasks' state is returned.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Presentation settings are restored before the working file is closed.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            ' Closes the working file at index 1 before the other files are closed.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Fermeture des fichiers du dossiers Jalralor
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            ' The application settings are restored before every file in the Paths(Resources)
            ' folder and the template folder is closed.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources),
                                                                           Paths.TemplateFolder(Resources),
                                                                           Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Quitter Office si c'est sur son ordinateur. 
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Closing and quitting must finish before FinalTasks runs.
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oExceptionEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oExceptionEx.ErrorNumber = enuExceptionNumber.AU2x8214_testcomplete_error
            Diagnostics.Trace.TraceError("Error : " & oExceptionEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExceptionEx
        Finally
            ' Runs on every exit, so after TestComplete presentation is Nothing until Init opens
            ' the file again.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is called only when every step above reported Ok.
        Return MyBase.TestComplete()
    End Function

#End Region


#Region "Private Method"
    ''' <summary>
    ''' Méthode permettant de vérifier l'ordre des paragraphes
    ''' </summary>
    ''' <returns>True : si l'ordre des paragraphes est respecté </returns>
    Private Function CheckParagraphs(slide As PowerPointRef.Slide) As Boolean
        ' A new local starts with all four counters at 0.
        Dim oParagraphCount As ParagraphCount
        Tracehelp.DebutTrace(Me.GetType.ToString(), "CheckParagraphs")
        Try
            ' The -1, -1 arguments select every paragraph of the range, so the loop covers the
            ' whole of shape 2's body. Carriage returns are removed from both sides before each
            ' comparison.
            For i As Integer = 1 To slide.Shapes(2).TextFrame.TextRange.Paragraphs(-1, (-1)).Count
                ' A paragraph that matches none of the four expected texts fails at once. The
                ' third text passes when it appears anywhere in the paragraph (IndexOf); the
                ' others must match exactly.
                If slide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty) <> Resources.GetStringValue("Var_StartText_1").Replace(ControlChars.Cr, String.Empty) And
                   slide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty) <> Resources.GetStringValue("Var_StartText_2").Replace(ControlChars.Cr, String.Empty) And
                   slide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty).IndexOf(Resources.GetStringValue("Var_StartText_3").Replace(ControlChars.Cr, String.Empty)) = -1 And
                   slide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty) <> Resources.GetStringValue("Var_StartText_4").Replace(ControlChars.Cr, String.Empty) Then
                    Tracehelp.FinTrace(Me.GetType.ToString(), "CheckParagraphs", Boolean.FalseString)
                    Return False
                End If
                ' The counters are independent, so one paragraph that matches two texts adds to
                ' both.
                If slide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty) = Resources.GetStringValue("Var_StartText_1").Replace(ControlChars.Cr, String.Empty) Then
                    oParagraphCount.IndexParagraph1 += 1
                End If
                If slide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty) = Resources.GetStringValue("Var_StartText_2").Replace(ControlChars.Cr, String.Empty) Then
                    oParagraphCount.IndexParagraph2 += 1
                End If
                If slide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty).IndexOf(Resources.GetStringValue("Var_StartText_3").Replace(ControlChars.Cr, String.Empty)) <> -1 Then
                    oParagraphCount.IndexParagraph3 += 1
                End If
                If slide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty) = Resources.GetStringValue("Var_StartText_4").Replace(ControlChars.Cr, String.Empty) Then
                    oParagraphCount.IndexParagraph4 += 1
                End If
            Next
            ' Each text must occur exactly once. For example, paragraphs text1, text2, text2,
            ' text4 fail both this check and the missing-text3 case, because IndexParagraph2 is 2
            ' and IndexParagraph3 is 0.
            If oParagraphCount.IndexParagraph1 <> 1 Or
               oParagraphCount.IndexParagraph2 <> 1 Or
               oParagraphCount.IndexParagraph3 <> 1 Or
               oParagraphCount.IndexParagraph4 <> 1 Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "CheckParagraphs", Boolean.FalseString)
                Return False
            Else
                Tracehelp.FinTrace(Me.GetType.ToString(), "CheckParagraphs", Boolean.TrueString)
                Return True
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "CheckParagraphs")
            Throw
        Catch ex As Exception
            Dim oExceptionEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckParagraphs", ex)
            oExceptionEx.ErrorNumber = enuExceptionNumber.AU2x8214_checkparagraphs_error
            Diagnostics.Trace.TraceError("Error : " & oExceptionEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "CheckParagraphs")
            Throw oExceptionEx
        End Try
    End Function

    ''' <summary>
    ''' Méthode permettant d'obtenir l'index des paragraphes
    ''' </summary>
    ''' <returns>ParagraphCount</returns>
    Private Function GetIndexParagraph(oSlide As PowerPointRef.Slide) As ParagraphCount
        ' Fields stay 0 for any text no paragraph matches. Test reads 0 as a wrong position.
        Dim oParagraphCount As ParagraphCount
        Tracehelp.DebutTrace(Me.GetType.ToString(), "GetIndexParagraph")
        Try
            ' Paragraphs are 1-based. When a text matches several paragraphs, the last match
            ' overwrites the earlier ones.
            For i As Integer = 1 To oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(-1, (-1)).Count
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty) = Resources.GetStringValue("Var_StartText_1").Replace(ControlChars.Cr, String.Empty) Then
                    oParagraphCount.IndexParagraph1 = i
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty) = Resources.GetStringValue("Var_StartText_2").Replace(ControlChars.Cr, String.Empty) Then
                    oParagraphCount.IndexParagraph2 = i
                End If
                ' The third text is found by containment, as in CheckParagraphs, so its position
                ' can be a paragraph holding extra words.
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty).IndexOf(Resources.GetStringValue("Var_StartText_3").Replace(ControlChars.Cr, String.Empty)) <> -1 Then
                    oParagraphCount.IndexParagraph3 = i
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(ControlChars.Cr, String.Empty) = Resources.GetStringValue("Var_StartText_4").Replace(ControlChars.Cr, String.Empty) Then
                    oParagraphCount.IndexParagraph4 = i
                End If
            Next

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "GetIndexParagraph")
            Throw
        Catch ex As Exception
            Dim oExceptionEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction GetIndexParagraph", ex)
            oExceptionEx.ErrorNumber = enuExceptionNumber.AU2x8214_getindexparagraph_error
            Diagnostics.Trace.TraceError("Error : " & oExceptionEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "GetIndexParagraph")
            Throw oExceptionEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "GetIndexParagraph")
        ' Returned only when no exception was thrown. Test compares the positions with 1, 2, 3 and
        ' 4.
        Return oParagraphCount
    End Function

    ''' <summary>
    ''' Méthode permettant de vérifier la fermeture de texte
    ''' </summary>
    ''' <param name="presentation">Objet Presentation</param>
    ''' <returns>True si la fermeture est effectuée</returns>
    Private Function HasCollapseTitleOther2(presentation As PowerPointRef.Presentation, ByRef textTitle As String, ByRef textRange As PowerPointRef.TextRange) As Boolean
        ' Both ByRef arguments are overwritten for each slide before they are read, so the values
        ' Test passes in are not used. Test afterwards holds the text range and title of the last
        ' slide checked.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "HasCollapseTitleOther2")
        Try
            ' Slide 2 is skipped because HasExpandTitle2 has already checked it. Slides 1, 3, 4
            ' and 5 must each show only their title in the outline.
            For i As Integer = 1 To 5
                If i <> 2 Then
                    presentation.Slides(i).Select()
                    ' The selection is read right after Select, so it holds the outline entry of
                    ' slide i as long as the outline pane is still active.
                    textRange = (My.Component.ApplicationManager.Application.ActiveWindow.Selection.TextRange)
                    ' The title is taken from shape 1, the shape tagged JALRALOR1.
                    textTitle = (presentation.Slides(i).Shapes(1).TextFrame.TextRange.Text)

                    ' Présence du texte contenu dans le TextRange sélectionné 
                    If textRange.Count <> 1 Then
                        ' A Count other than 1 fails the slide before its text is compared.
                        Tracehelp.FinTrace(Me.GetType.ToString(), "HasCollapseTitleOther2", Boolean.FalseString)
                        Return False
                    End If

                    ' Vérification que le titre de la slide est similaire au texte du TextRange sélectionné. 
                    If (textTitle & ControlChars.Cr).Replace(ControlChars.Cr, String.Empty).ToLower() <> textRange.Text.Replace(ControlChars.Cr, String.Empty).ToLower() Then
                        ' Comparison ignores case and carriage returns. For example, a selection
                        ' of the title followed by a Cr passes, but a selection that also holds
                        ' body text differs and fails.
                        Tracehelp.FinTrace(Me.GetType.ToString(), "HasCollapseTitleOther2", Boolean.FalseString)
                        Return False
                    End If
                End If
            Next
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasCollapseTitleOther2", Boolean.TrueString)
            Return True
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasCollapseTitleOther2")
            Throw
        Catch ex As Exception
            Dim oExceptionEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction HasCollapseTitleOther2", ex)
            oExceptionEx.ErrorNumber = enuExceptionNumber.AU2x8214_hascollapsetitleother2_error
            Diagnostics.Trace.TraceError("Error : " & oExceptionEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasCollapseTitleOther2")
            Throw oExceptionEx
        End Try
    End Function

    ''' <summary>
    ''' Méthode permettant de vérifier la présence d'un développement du titre dans le plan
    ''' </summary>
    ''' <returns>True si le développement du titre est effectué</returns>
    Private Function HasExpandTitle2(oSlide As PowerPointRef.Slide, oTextRange As PowerPointRef.TextRange, sTitle As String) As Boolean
        ' Called right after slide 2 is selected in the outline, with oTextRange holding that
        ' selection. Test calls it only after CheckParagraphs passed on the same slide.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "HasExpandTitle2")
        Try
            ' Vérification de la présence du texte contenu dans le TextRange. 

            If oTextRange.Count <> 1 And oTextRange.Count <> 2 Then
                ' Any Count other than 1 or 2 fails. A Count of 2 returns True without comparing
                ' any text.
                Tracehelp.FinTrace(Me.GetType.ToString(), "HasExpandTitle2", Boolean.FalseString)
                Return False
            End If
            If oTextRange.Count = 1 Then
                sTitle = (oSlide.Shapes(1).TextFrame.TextRange.Text)
                ' Paragraph texts are read as they stand, with their own carriage returns. Only Cr
                ' characters are added below.
                Dim oText1 As String = (oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(1).Text)
                Dim oText2 As String = (oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(2).Text)
                Dim oText3 As String = (oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(3).Text)
                Dim oText4 As String = (oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(4).Text)

                ' Builds the title, a Cr, the four body paragraphs and a final Cr. With title T
                ' and paragraphs ending in Cr except the last, this is T, Cr, P1, Cr, P2, Cr, P3,
                ' Cr, P4, Cr, compared with the selection's text ignoring case.
                Dim oTextWithinRange As String = sTitle + ControlChars.Cr + oText1 + oText2 + oText3 + oText4 + ControlChars.Cr

                ' Vérification que la combinaison des textes des paragraphes 1 à 4 de la slide et du titre est similaire au texte du TextRange effectué. 
                If oTextWithinRange.ToLower <> oTextRange.Text.ToLower Then

                    Tracehelp.FinTrace(Me.GetType.ToString(), "HasExpandTitle2", Boolean.FalseString)
                    Return False
                End If
            End If
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasExpandTitle2", Boolean.TrueString)
            Return True
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasExpandTitle2")
            Throw
        Catch ex As Exception
            Dim oExceptionEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction HasExpandTitle2", ex)
            oExceptionEx.ErrorNumber = enuExceptionNumber.AU2x8214_hasexpandtitle2_error
            Diagnostics.Trace.TraceError("Error : " & oExceptionEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "HasExpandTitle2")
            Throw oExceptionEx
        End Try
    End Function

    ''' <summary>
    ''' Pour remettre en place les vues avant la correction
    ''' </summary>
    Private Sub ReInitView(numSlide As Integer, activePane As PowerPointRef.Pane, activeTextRange As PowerPointRef.TextRange)
        Try
            Tracehelp.DebutTrace(Me.GetType.ToString(), "ReInitView")
            With My.Component.ApplicationManager.Application
                ' Re selection de la slide dans la vue placée pendant le test 
                .ActiveWindow.View.GotoSlide(numSlide)

                ' Re activation de la vue placée pendant le test 
                activePane.Activate()

                ' Re selection de l'objet selectionné lors du test 
                If Not activeTextRange Is Nothing AndAlso activeTextRange.Text <> String.Empty Then
                    ' Text is reselected only when a text selection was captured and its text is
                    ' not empty. Otherwise the pane and slide restore alone.
                    activeTextRange.Select()
                End If

            End With

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "ReInitView")
            Throw
        Catch ex As Exception
            Dim oExceptionEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction ReInitView", ex)
            oExceptionEx.ErrorNumber = enuExceptionNumber.AU2x8214_reinitview_error
            Diagnostics.Trace.TraceError("Error : " & oExceptionEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "ReInitView")
            Throw oExceptionEx
        Finally
            ' These assignments clear only the parameters; the caller's references are unaffected.
            activePane = Nothing
            activeTextRange = Nothing
        End Try
        ' Reached when the slide, pane and selection were restored without error.
        Tracehelp.FinTrace(Me.GetType.ToString(), "ReInitView")
    End Sub

#End Region
End Class
