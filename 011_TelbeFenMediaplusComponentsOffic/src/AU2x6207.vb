' Grades one PowerPoint exercise through six phases. PreInit checks the application and saves its
' settings. Init copies the exercise file into a working folder and opens it. InitComplete tags
' slide 3 and its layout and saves the file, PreTest checks that the file still matches what was
' recorded, and Test scores paragraphs 8 and 9 of the tagged shape on slide 3. TestComplete
' restores settings and closes files; the phases share the open presentation, saved user
' parameters, recorded counts and the located shape state through fields, so they must run in that
' order, and each returns early with any non-Ok ReadyState from a helper and wraps unexpected
' exceptions with its own error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports MsoCore = Microsoft.Office.Core
Imports System.Windows.Forms


''' <summary>   Represents assigned unit 2 .6207 </summary>
Friend Class AU2x6207
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, given the paragraph count of shape 2 on slide 3
    ''' in InitComplete, read by PreTest and handed back in TestComplete to restore the saved
    ''' settings, so every later phase assumes PreInit has set it.
    ''' </summary>
    Private userParameters As UserParameters


    ''' <summary>
    ''' Value returned by TagDesignSM in InitComplete and passed to IsSlideMasterOK in PreTest; it
    ''' stays 0 until InitComplete runs.
    ''' </summary>
    Private shapeCount As Integer = 0
    ''' <summary>
    ''' Value returned by TagSlideMasterLayout for the master layout matching slide 3's layout,
    ''' recorded in InitComplete and checked in PreTest by IsSlideMasterOK.
    ''' </summary>
    Private shapeLayout As Integer = 0
    ''' <summary>
    ''' Passed to IsSlideMasterOK and then read by CheckLayout during PreTest; cleared with the
    ''' other per-run fields when TestComplete exits.
    ''' </summary>
    Private customlayout As PPT.CustomLayout = Nothing

    ''' <summary>
    ''' Handed to TagShapeOk for the shape tagged JALRALOR2 on slide 3; its ShapeIndex is then used
    ''' by IsNumberparagraphOK and by Test to reach the text frame, so Test depends on PreTest
    ''' having passed that step.
    ''' </summary>
    Private shapeStateJALRALOR2_3 As Tag.ShapeState
    ''' <summary>
    ''' Set when Init opens the working copy and used by every later phase; TestComplete clears it
    ''' on exit.
    ''' </summary>
    Private presentation As PPT.Presentation = Nothing

    ''' <summary>   Enumeration of the exception numbers. </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase wraps unexpected exceptions with its own number here; the later members take
        ''' consecutive values, so Init_Error is 22492584 and CheckLayout_Error is 22492589.
        ''' </summary>
        AU2x6207_PreInit_Error = 22492583
        AU2x6207_Init_Error
        AU2x6207_InitComplete_Error
        AU2x6207_PreTest_Error
        AU2x6207_Test_Error
        AU2x6207_TestComplete_Error
        AU2x6207_CheckLayout_Error
    End Enum

    ''' <summary>   gets the guid of the component </summary>
    Public Overrides ReadOnly Property Guid As System.Guid

        Get

        End Get
    End Property

    ''' <summary>   gets or sets the paths of the plugin in Power Point </summary>
    Protected Property Paths() As Paths
        Get
            ' Exposes the base field piopaths as Paths; the setter writes straight to that field,
            ' so both names refer to the same object.
            Return CType(piopaths, Paths)
        End Get
        Set(ByVal value As Paths)
            piopaths = value
        End Set
    End Property

    ''' <summary>   This function must be used to execute pre-initialization task of the component. </summary>
    ''' <returns>   ReadyState.enuReadyState </returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each check below runs only if the previous one returned Ok; the first non-Ok state is
        ' returned unchanged after the trace is closed, so the caller sees which check stopped the
        ' run.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim rdReady As AssignedUnit.ReadyState

        Try

            ' The installation check comes first, so no dialog or process handling is attempted
            ' when it reports a state other than Ok.
            rdReady = My.Component.PreInit.isApplicationInstalled(Resources)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return rdReady
            End If

            rdReady = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return rdReady
            End If

            ' Its result isn't inspected; only an exception from it would stop PreInit.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)


            ' The settings captured here are what TestComplete later restores, and this same
            ' object carries values between the phases.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            rdReady = My.Component.PreInit.FinalTasks(Resources)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return rdReady
            End If

        Catch bex As WindowsApplicationException
            ' An exception already of this type is rethrown untouched, keeping its own error
            ' number; only the trace is closed.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            Dim bex As WindowsApplicationException
            ' Any other exception is wrapped with the class name and the PreInit error number and
            ' logged before being thrown, so callers receive a WindowsApplicationException either
            ' way.
            bex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x6207_PreInit_Error
            Trace.TraceError("Error : " + bex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw bex

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok; the base implementation's result is what the
        ' caller gets.
        Return MyBase.PreInit()

    End Function

    ''' <summary>   This function must be used to execute initialization task of the component. </summary>
    ''' <returns>   a AssignedUnit.ReadyState.  </returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim filesInfos As FileInfos
        Dim foldersInfos As FolderInfos

        Try
            ' Only this first helper's result is checked in Init; the copy, the open and the later
            ' helpers can stop the phase only by throwing.
            Dim rdReady As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "Init")

                Return rdReady
            End If



            ' Describes one copy job: the file named by File_SourceName_1 in the source folder
            ' goes into the folder that Paths gives for these resources, under the name
            ' File_DestinationName_1.
            foldersInfos = New FolderInfos
            foldersInfos.SourceFolder = Paths.SourceFilePath
            foldersInfos.DestinationFolder = Paths(Resources)
            filesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foldersInfos.FileInfosList.Add(filesInfos)

            ' The copy must happen before the open below, which opens that destination name inside
            ' the working folder.
            FileSystem.FileCopy(foldersInfos, False)

            My.Component.ApplicationManager.Application.Activate()

            ' Open's arguments are ReadOnly false, Untitled false and WithWindow true, so the copy
            ' is opened for editing under its own name in a visible window; the reference is kept
            ' for all later phases.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MsoCore.MsoTriState.msoFalse, MsoCore.MsoTriState.msoFalse, MsoCore.MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation, and it is reached
            ' through the application's active window.
            If (Not (presentation Is Nothing)) Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized

            ' Runs after the open so presentation-level settings are saved once the working file
            ' exists; TestComplete restores them with RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(userParameters)


            My.Component.Init.FinalTasks(Resources, Paths, userParameters)


        Catch bex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim bex As WindowsApplicationException
            bex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x6207_Init_Error
            Trace.TraceError("Error : " + bex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")

            Throw bex

        Finally
            foldersInfos = Nothing
            filesInfos = Nothing

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function


    ''' <summary>   This function must be used to execute initialization completed task of the component </summary>
    ''' <returns>   a AssignedUnit.ReadyState.   </returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim rdReady As AssignedUnit.ReadyState
        Dim tagJALRALOR2_3 As New Tag
        Dim common As New Tools.Common

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Operates on the presentation opened in Init.
            My.Component.InitComplete.CommonTasks(presentation)

            ' Shows slide 3 in normal view; slide 3 is the slide that is tagged, measured and
            ' later tested.
            My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 3, True)


            My.Component.InitComplete.TagShapes(presentation, 3, False)


            ' The count returned for the design's slide master and the tag set on the master
            ' layout are kept in fields so PreTest's IsSlideMasterOK can compare the file against
            ' them; the master layout is looked up by the name of slide 3's own custom layout.
            shapeCount = tagJALRALOR2_3.TagDesignSM(presentation, 0)
            shapeLayout = tagJALRALOR2_3.TagSlideMasterLayout(common.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation, 1))

            'Compte des palragraphes
            userParameters.NumberParagraph = presentation.Slides(3).Shapes.Item(2).TextFrame.TextRange.Paragraphs.Count
            ' Saves through the FileSave command right after the paragraph count is taken from
            ' shape 2 of slide 3, so the tags written above are stored in the working file before
            ' the student works on it.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            rdReady = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Return rdReady
            End If

        Catch bex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim bex As WindowsApplicationException
            bex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x6207_InitComplete_Error
            Trace.TraceError("Error : " + bex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw bex

        Finally
            common = Nothing
            tagJALRALOR2_3 = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function


    ''' <summary>   This function must be used to execute pre-test of the component. </summary>
    ''' <returns>   ReadyState.enuReadyState </returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim rdReady As AssignedUnit.ReadyState

        Try
            ' A chain of checks: the first state that isn't Ok is returned after the trace closes,
            ' and only a full pass reaches FinalTasks and the base PreTest.
            rdReady = My.Component.PreTest.CommonTasks(Resources)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return rdReady

            End If

            ' Activates the application before the presentation is located.
            My.Component.ApplicationManager.Activate(False)

            ' Passes the presentation field and the destination file name so the helper can locate
            ' the working file; the checks that follow use that same field.
            rdReady = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return rdReady

            End If

            rdReady = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return rdReady

            End If

            ' The tag checks follow in order: document tags, the slides with 5 passed in, then the
            ' JALRALOR2 shape on slide 3, whose index feeds the paragraph-count and scoring steps.
            rdReady = My.Component.PreTest.TagOk(Resources, presentation)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return rdReady


            End If

            'Vérification de la présence des diapositives.
            rdReady = My.Component.PreTest.SlidesOk(Resources, presentation, 5)

            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return rdReady

            End If

            rdReady = My.Component.PreTest.TagShapeOk(Resources, presentation, 3, "JALRALOR2", shapeStateJALRALOR2_3, False)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return rdReady

            End If

            ' Uses the count recorded in InitComplete and the index just found by TagShapeOk, so
            ' it must come after both.
            rdReady = My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, userParameters.NumberParagraph)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then


                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return rdReady

            End If

            ' Receives the values InitComplete stored, the slide numbers 3 and 5 and the
            ' customlayout field.
            rdReady = My.Component.PreTest.IsSlideMasterOK(Resources, presentation, shapeCount, 3, 5, customlayout, shapeLayout)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return rdReady

            End If

            ' The class's own layout check runs after the helper checks and before FinalTasks; its
            ' non-Ok result asks for a restart with a warning dialog.
            rdReady = CheckLayout(Resources, presentation, customlayout)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdReady
            End If

            rdReady = My.Component.PreTest.FinalTasks(Resources)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return rdReady

            End If

        Catch bex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim bex As WindowsApplicationException
            bex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x6207_PreTest_Error
            Trace.TraceError("Error : " + bex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw bex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>   This function must be used to execute test the component. </summary>
    ''' <param name="result">   [in,out] The result. </param>
    ''' <returns>   ReadyState.enuReadyState </returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim slideTextFrame As PPT.TextFrame = Nothing
        Dim numlineOther As Integer

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is assigned to the ByRef argument before any check, so the caller's
        ' variable holds a new Result even if an exception follows.
        result = New AssignedUnit.Result
        Try

            ' Reaches the text frame of the shape found by PreTest's TagShapeOk; paragraph indexes
            ' below are 1-based, so 8 and 9 are the eighth and ninth paragraphs.
            slideTextFrame = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame

            ' Vérification du nombre de ligne sur le 8ème paragraphe
            numlineOther = slideTextFrame.TextRange.Paragraphs(8).Lines.Count

            'Test si le 8ème palragraphe possède 1 ligne
            If ((numlineOther <> 1) And slideTextFrame.TextRange.Paragraphs(8).Lines(numlineOther).Length = 1) Then

                ' This branch fires when paragraph 8 wraps onto several lines and its last line
                ' holds one character: 2 lines with a last line of length 1 scores 0 with
                ' Html_Response_A, while 3 lines ending in a 5-character line passes. Both sides
                ' of And are evaluated, so the last line is read even for a one-line paragraph.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                ' A failed check still returns Ok: the ReadyState reports that the test ran, while
                ' the score and message carry the outcome. Checks run in a fixed order and the
                ' first failure decides the message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

            End If

            ' Same wrap test for paragraph 9, reporting the same message as paragraph 8.
            numlineOther = slideTextFrame.TextRange.Paragraphs(9).Lines.Count


            'Test si le 9ème palragraphe possède 1 ligne
            If ((numlineOther <> 1) And slideTextFrame.TextRange.Paragraphs(9).Lines(numlineOther).Length = 1) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

            End If


            'Test si le 9ème palragraphe a un niveau de retrait égal à 2
            If slideTextFrame.TextRange.Paragraphs(9).IndentLevel <> 2 Then

                ' Paragraph 9 must sit at indent level 2; any other level scores 0 with
                ' Html_Response_G.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If


            'test si les interlignes des paragraphes 8 et 9 sont égales à 1
            If (slideTextFrame.TextRange.Paragraphs(8).ParagraphFormat.SpaceWithin <> 1) Or (slideTextFrame.TextRange.Paragraphs(9).ParagraphFormat.SpaceWithin <> 1) Then
                ' Either paragraph having a SpaceWithin other than 1 fails with Html_Response_E.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

            End If

            'Test si l'espacement en dessous du paragraphe 8 est égale à 0
            If slideTextFrame.TextRange.Paragraphs(8).ParagraphFormat.SpaceAfter <> 0 Then
                ' Paragraphs 8 and 9 are checked separately for SpaceAfter 0 so each gets its own
                ' message, B for 8 and D for 9.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

            End If

            'Test si l'espacement en dessous du paragraphe 9 est égale à 0
            If slideTextFrame.TextRange.Paragraphs(9).ParagraphFormat.SpaceAfter <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

            End If

            'Test si l'espacement du paragraphe 9 a été réduit à 6 pts.
            If slideTextFrame.TextRange.Paragraphs(9).ParagraphFormat.SpaceBefore <> 6 Then
                ' Paragraph 9's SpaceBefore must be exactly 6; a value of 12 or 5.5 fails with
                ' Html_Response_C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Test si l'espacement avant de l'ensemble des paragraphes est égal à 6 pts.
            If slideTextFrame.TextRange.Paragraphs.ParagraphFormat.SpaceBefore = 6 Then
                ' This check is reversed: Paragraphs with no argument covers the whole text, and
                ' failure comes when that range reports 6, so 6 pt spacing applied to every
                ' paragraph fails with Html_Response_F while paragraph 9 at 6 among others at
                ' another value passes.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")

                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

            End If


            ' Reached only after every check passed: full score with the shared well-done message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch bex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            Throw
        Catch ex As Exception

            Dim bex As WindowsApplicationException

            bex = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)

            bex.ErrorNumber = enuExceptionNumber.AU2x6207_Test_Error

            Trace.TraceError("Error : " + bex.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            Throw bex
        Finally
            slideTextFrame = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

    ''' <summary>   This function must be used to execute testcomplete task of the component </summary>
    ''' <returns>   ReadyState.enuReadyState </returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState


        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim rdReady As AssignedUnit.ReadyState
            ' A non-Ok result here still restores the application settings before returning; when
            ' the state is None, the files in the working and template folders are closed first,
            ' and a failure there is returned instead of the original state.
            rdReady = My.Component.TestComplete.CommonTasks(Resources)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                If rdReady.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then

                    Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If readyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return readyState
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return rdReady
            End If

            ' Success path order: presentation settings, working file, other files, application
            ' settings, folder files, hidden-presentation quit, final tasks; each checked step
            ' returns its non-Ok state at once.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' Called without inspecting any result.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            rdReady = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return rdReady
            End If

            ' Application settings are restored after the other files close and before
            ' CloseAllFilesInJalralorFolders.
            My.Component.TestComplete.RestoreParamApplication(userParameters)


            rdReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return rdReady
            End If

            ' Reached only after all files in the folders were closed successfully.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            rdReady = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If rdReady.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return rdReady
            End If
        Catch bex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw


        Catch ex As Exception

            Dim bex As WindowsApplicationException

            bex = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)

            bex.ErrorNumber = enuExceptionNumber.AU2x6207_TestComplete_Error

            Trace.TraceError("Error : " + bex.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw bex
        Finally
            ' Runs on every exit, including early returns and exceptions, so a new run starts
            ' without the previous presentation, shape state or layout.
            presentation = Nothing
            shapeStateJALRALOR2_3 = Nothing
            customlayout = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

    ''' <summary>   Check layout. </summary>
    ''' <param name="resources">        The resources. </param>
    ''' <param name="presentation">     The presentation. </param>
    ''' <param name="customLayout">     The layout. </param>
    Private Function CheckLayout(ByVal resources As V1.ResourceManager, ByVal presentation As PPT.Presentation, ByVal customLayout As PPT.CustomLayout) As AssignedUnit.ReadyState

        Dim messageBoxContent As New V1.Forms.MessageBoxContent

        Tracehelp.DebutTrace(Me.GetType.ToString, "CheckLayout")

        Try

            ' The warning content is built before the check and attached to both results; its
            ' message is General_Message_N.
            With messageBoxContent
                .Message = resources.GetStringValue("General_Message_N")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With
            ' Fails if either the layout's shape 2 paragraph 2 or the slide master's body style
            ' paragraph 2 lacks SpaceBefore 10: with 10 and 12 the second Not is true and the
            ' result is ShowDialogAndStartAgain; only 10 and 10 gives Ok.
            If Not (customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.SpaceBefore = 10) Or Not (presentation.SlideMaster.TextStyles(PPT.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.SpaceBefore = 10) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.ShowDialogAndStartAgain, messageBoxContent)

            Else

                Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "OK")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok, messageBoxContent)

            End If
        Catch bex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw

        Catch ex As Exception
            Dim bex As WindowsApplicationException
            ' Wrapped with the CheckLayout error number; PreTest rethrows it unchanged because it
            ' is already a WindowsApplicationException.
            bex = New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x6207_CheckLayout_Error
            Trace.TraceError("Error : " + bex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw bex
        End Try

    End Function
End Class
