' Grades a PowerPoint exercise on slide 1 of a working copy: three tagged shapes must stay
' rectangles of height 56.693, keep their recorded left positions, and end up sharing the top edge
' that the second shape had when the file was opened. The base-class phases run in order and pass
' state through fields: PreInit saves the user's application settings, Init copies and opens the
' file, InitComplete records the baseline positions and saves, PreTest re-locates the shapes and
' checks preconditions, Test scores, and TestComplete restores settings and closes files. Each
' phase stops at the first helper state that is not Ok and returns it, calling FinTrace on every
' exit to close the DebutTrace opened at entry. Exceptions that are already
' WindowsApplicationException pass through unchanged; any other is wrapped with the phase's number
' from enuExceptionNumber and logged before being thrown.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Friend Class AU2x8316
    Inherits AssignedUnitModel

#Region "Enumeration Exception"
    ''' <summary>
    ''' One error number per method, consecutive from 74531777; the catch-all block of each method
    ''' sets the matching value on the WindowsApplicationException it builds, so a logged number
    ''' identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8316_preinit_error = 74531777
        AU2x8316_init_error = 74531778
        AU2x8316_initcomplete_error = 74531779
        AU2x8316_pretest_error = 74531780
        AU2x8316_test_error = 74531781
        AU2x8316_testcomplete_error = 74531782
        AU2x8316_squareok_error = 74531783
        AU2x8316_optionok_error = 74531784
    End Enum
#End Region

#Region "Variables"
    ''' <summary>
    ''' Settings captured by SaveParamApplication in PreInit; Init hands them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete passes them back to the Restore
    ''' helpers, so PreInit must have run first.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Lookup results for the three tagged shapes on slide 1, filled in InitComplete and filled
    ''' again in PreTest; Test reads their ShapeIndex to reach each shape, so it uses the indexes
    ''' found by PreTest.
    ''' </summary>
    Dim returnSquare1 As Tag.ShapeState
    Dim returnSquare2 As Tag.ShapeState
    Dim returnSquare3 As Tag.ShapeState
    Dim shapeTag As New Tag
    ''' <summary>
    ''' Baseline geometry read in InitComplete right after the file opens: the left of each square
    ''' and the top of square 2 only. Test measures every movement against these values.
    ''' </summary>
    Dim topSquare2 As Single
    Dim leftSquare1 As Single
    Dim leftSquare2 As Single
    Dim leftSquare3 As Single
    ''' <summary>
    ''' Open working presentation, assigned by openFile in Init, passed to the PreTest helpers and
    ''' read directly by Test; it is cleared only at the end of a TestComplete that gets through all
    ''' its steps.
    ''' </summary>
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Pass-through to the inherited pioPaths field; the phases hand it to the helpers together
    ''' with Resources to resolve the source, working and template folders.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Method PreInit"
    Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            Dim returnState As AssignedUnit.ReadyState

            ' The two guards run before CommonTasks, so the state from the first failing check is
            ' returned before CommonTasks or SaveParamApplication has run.
            returnState = My.Component.PreInit.isApplicationInstalled(Resources)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")

                Return returnState

            End If

            returnState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")

                Return returnState

            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Captured before FinalTasks, so a non-Ok FinalTasks still leaves userParameters set
            ' for TestComplete to restore.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            returnState = My.Component.PreInit.FinalTasks(Resources)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")

                Return returnState

            End If

        Catch ex As WindowsApplicationException

            ' Errors already wrapped by a helper are rethrown with Throw, which keeps the original
            ' stack trace and ErrorNumber instead of adding a second wrapper.
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw

        Catch ex As Exception

            ' Any other exception becomes the InnerException of a new WindowsApplicationException
            ' carrying AU2x8316_preinit_error; it is logged and the trace is closed here because
            ' the Throw skips the FinTrace after End Try.
            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)

            wax.ErrorNumber = enuExceptionNumber.AU2x8316_preinit_error

            Trace.TraceError("Error : " & wax.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw wax

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Only reached when every check returned Ok; the final state comes from the base class,
        ' not from returnState.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Method Init"
    Overrides Function Init() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim fileInfos As Base.Component.FileInfos

        Try

            ' CommonTasks must report Ok before any file is copied; otherwise its state is
            ' returned and nothing is opened.
            Dim returnState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "Init")

                Return returnState

            End If

            ' Builds a copy job with one entry: the file named by File_SourceName_1 in
            ' Paths.SourceFilePath goes into the working folder under the name
            ' File_DestinationName_1, the same resource the open below and PreTest.GetPresentation
            ' use.
            Dim folderInfos As New Base.Component.FolderInfos
            With folderInfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.WorkingFolder(Resources)
            End With
            fileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            Base.Component.FileSystem.FileCopy(folderInfos, False)

            My.Component.ApplicationManager.Application.Activate()

            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

            ' Maximizes the active window only when openFile returned a presentation; a Nothing
            ' result is not treated as an error here, and presentation stays Nothing for the later
            ' phases.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' Receives the userParameters captured in PreInit; the matching
            ' RestoreParamPresentation in TestComplete gets the same object.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "Init")

            Throw

        Catch ex As Exception

            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)

            wax.ErrorNumber = enuExceptionNumber.AU2x8316_init_error

            Trace.TraceError("Error : " & wax.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString, "Init")

            Throw wax

        Finally

            ' Runs on every exit, thrown or not, dropping the local copy-job entry.
            fileInfos = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()

    End Function
#End Region

#Region "Method InitComplete"
    Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            Dim returnState As AssignedUnit.ReadyState

            ' Works on the presentation opened by Init, so Init must have run; slide 1 is then
            ' shown in normal view and its shapes are tagged before the tag lookups below.
            My.Component.InitComplete.CommonTasks(presentation)

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            ' Each lookup finds one shape on slide 1 by the tag name held in a Var_TagSquare
            ' resource; the returned ShapeIndex is then used as the index into slide 1's Shapes
            ' collection.
            returnSquare1 = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare1"), True)

            returnSquare2 = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare2"), True)

            returnSquare3 = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare3"), True)

            ' Example: if square 2 starts at Top 150 and squares 1 and 3 sit at other heights,
            ' Test passes only when all three end at Top 150 with the lefts recorded here
            ' unchanged.
            leftSquare1 = My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(1).Shapes.Item(returnSquare1.ShapeIndex).Left

            leftSquare2 = My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(1).Shapes.Item(returnSquare2.ShapeIndex).Left

            leftSquare3 = My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(1).Shapes.Item(returnSquare3.ShapeIndex).Left

            topSquare2 = My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(1).Shapes.Item(returnSquare2.ShapeIndex).Top

            ' Saves the active presentation through the FileSave command, after tagging and
            ' measuring, so the file on disk matches the state just recorded.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            returnState = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")

                Return returnState

            End If

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)

            wax.ErrorNumber = enuExceptionNumber.AU2x8316_initcomplete_error

            Trace.TraceError("Error : " & wax.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw wax

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function
#End Region

#Region "Method PreTest"
    Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim listShapeState As New List(Of Tag.ShapeState)
        Dim listString As New List(Of String)

        Dim returnState As AssignedUnit.ReadyState
        Dim shape As Tag.ShapeState
        Dim autoShapeCode As Microsoft.Office.Core.MsoAutoShapeType = Nothing
        Dim nameForm As String

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try


            ' The first non-Ok state from CommonTasks, GetPresentation, IsPresentationActive,
            ' TagOk or SlidesOk is returned and the later checks do not run.
            returnState = My.Component.PreTest.CommonTasks(Resources)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return returnState

            End If

            My.Component.ApplicationManager.Activate(False)

            ' Gets the file name resolved from File_DestinationName_1, the name Init copied the
            ' file under.
            returnState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return returnState

            End If

            returnState = My.Component.PreTest.IsPresentationActive(Resources, presentation)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return returnState

            End If

            returnState = My.Component.PreTest.TagOk(Resources, presentation)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnState
            End If

            returnState = My.Component.PreTest.SlidesOk(Resources, presentation, 4)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnState
            End If

            ' Looked up again here, replacing the InitComplete results, so Test indexes slide 1's
            ' Shapes by the positions found now.
            returnSquare1 = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare1"), True)

            returnSquare2 = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare2"), True)

            returnSquare3 = shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare3"), True)

            listShapeState.Add(returnSquare1)

            listShapeState.Add(returnSquare2)

            listShapeState.Add(returnSquare3)

            ' The rectangle type is passed to IsFormDeleted for each of the three squares, the
            ' same type SquareOK demands in Test.
            autoShapeCode = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle

            ' Checks run square by square: square 1 gets both IsFormDeleted and IsFormGrouped
            ' before square 2 is looked at, and the first failure returns at once.
            For Each shape In listShapeState

                returnState = My.Component.PreTest.IsFormDeleted(Resources, presentation, 1, shape, autoShapeCode)

                If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")

                    Return returnState

                End If

                returnState = My.Component.PreTest.IsFormGrouped(Resources, presentation, 1, shape)

                If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")

                    Return returnState

                End If

            Next

            ' The copy check works from the tag names rather than the ShapeState results, in the
            ' same order as the squares above.
            listString.Add(Resources.GetStringValue("Var_TagSquare1"))
            listString.Add(Resources.GetStringValue("Var_TagSquare2"))
            listString.Add(Resources.GetStringValue("Var_TagSquare3"))

            For Each item As String In listString

                nameForm = item

                returnState = My.Component.PreTest.IsFormCopied(Resources, presentation, 1, nameForm)

                If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")

                    Return returnState

                End If

            Next

            returnState = My.Component.PreTest.FinalTasks(Resources)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return returnState

            End If

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe :  " & Me.GetType().ToString, ex)

            wax.ErrorNumber = enuExceptionNumber.AU2x8316_pretest_error

            Trace.TraceError("Error : " & wax.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw wax

        Finally

            ' Runs on every exit, including the returns from inside the loops.
            listShapeState = Nothing
            shape = Nothing
            autoShapeCode = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()

    End Function
#End Region

#Region "Method Test"
    Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Test")

        ' A fresh Result is assigned before anything can fail, so the caller's ByRef variable is
        ' replaced even when an exception is thrown.
        result = New Interfaces.AssignedUnit.Result

        Try

            ' Or does not short-circuit, so SquareOK runs for all three shapes even after one
            ' fails; any failing square gives score 0 with Html_Response_A, and the checks below
            ' run only when all three pass.
            If Not SquareOK(presentation.Slides(1).Shapes(returnSquare1.ShapeIndex)) Or Not _
            SquareOK(presentation.Slides(1).Shapes(returnSquare2.ShapeIndex)) Or Not _
            SquareOK(presentation.Slides(1).Shapes(returnSquare3.ShapeIndex)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")

                ' A failed grade still returns Ok: the ReadyState says the test ran, while
                ' result.Score and result.Message carry the verdict.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Square 2 must still be at its InitComplete top, compared at three decimals; example:
            ' recorded 150.0004 and current 150.0001 both round to 150.000 and pass, while current
            ' 150.0012 rounds to 150.001 and gives Html_Response_C.
            If Math.Round(presentation.Slides(1).Shapes(returnSquare2.ShapeIndex).Top, 3) <> Math.Round(topSquare2, 3) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Unlike the check above, the tops of squares 1 and 3 must equal square 2's top
            ' exactly, with no rounding; as square 2 already matches its baseline, all three then
            ' line up on that original top.
            If presentation.Slides(1).Shapes(returnSquare2.ShapeIndex).Top <> presentation.Slides(1).Shapes(returnSquare1.ShapeIndex).Top Or _
            presentation.Slides(1).Shapes(returnSquare2.ShapeIndex).Top <> presentation.Slides(1).Shapes(returnSquare3.ShapeIndex).Top Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Lefts are compared exactly against the InitComplete values, so any horizontal move
            ' of any square, however small, gives Html_Response_D; only reached once the three
            ' tops agree.
            If (presentation.Slides(1).Shapes(returnSquare1.ShapeIndex).Left <> leftSquare1 Or _
                   presentation.Slides(1).Shapes(returnSquare2.ShapeIndex).Left <> leftSquare2 Or _
                   presentation.Slides(1).Shapes(returnSquare3.ShapeIndex).Left <> leftSquare3) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after the checks pass in order: type and height, square 2's top, shared
            ' top, unchanged lefts.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "Test")

            Throw

        Catch ex As Exception

            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)

            wax.ErrorNumber = enuExceptionNumber.AU2x8316_test_error

            Trace.TraceError("Error : " & wax.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString, "Test")

            Throw wax

        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Method TestComplete"
    Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            ' When CommonTasks is not Ok the normal close sequence is skipped; a None state also
            ' tries to close everything in the working and template folders, and either way the
            ' application settings are restored before returning.
            Dim returnState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' If this close fails, its state replaces None as the returned value; if it
                    ' succeeds, the None state from CommonTasks is still returned below.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")

                        Return closeState

                    End If

                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return returnState

            End If

            ' Presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile; application settings follow only after CloseOtherFiles has
            ' returned Ok.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)


            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            returnState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return returnState

            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Sweeps the working and template folders after the application settings are restored;
            ' QuitAppForHiddenPresentation and FinalTasks then end the sequence, with the first
            ' non-Ok state returned.
            returnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return returnState

            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            returnState = My.Component.TestComplete.FinalTasks(Resources, Paths)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return returnState

            End If

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)

            wax.ErrorNumber = enuExceptionNumber.AU2x8316_testcomplete_error

            Trace.TraceError("Error : " & wax.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw wax

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        shapeTag = Nothing
        returnSquare1 = Nothing
        returnSquare2 = Nothing
        returnSquare3 = Nothing

        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function
#End Region

#Region "Method SquareOK"
    ''' <summary>
    ''' Accepts a shape only if its AutoShapeType is a rectangle and its height rounds to 56.693 at
    ''' three decimals; width is not looked at, and positions are checked separately in Test.
    ''' </summary>
    Private Function SquareOK(ByVal shape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "SquareOK")
        Try
            If shape.AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle Then
                Tracehelp.FinTrace(Me.GetType().ToString, "SquareOK", "False")
                Return False
            End If

            ' Height is a Single widened to Double, so rounding to three decimals removes the
            ' widening noise before the exact compare; example: 56.6929 rounds to 56.693 and
            ' passes, 56.6936 rounds to 56.694 and fails. Math.Round rounds exact midpoints to
            ' even.
            If Math.Round(shape.Height, 3) <> 56.693 Then
                Tracehelp.FinTrace(Me.GetType().ToString, "SquareOK", "False")
                Return False
            End If


            Tracehelp.FinTrace(Me.GetType().ToString, "SquareOK", "True")
            Return True

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "SquareOK")

            Throw

        Catch ex As Exception
            ' Since Test's own catch rethrows WindowsApplicationException unchanged, this
            ' AU2x8316_squareok_error number, not the test one, reaches Test's caller.
            Dim wax As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction SquareOK du point : " & Me.GetType().ToString, ex)
            wax.ErrorNumber = enuExceptionNumber.AU2x8316_squareok_error
            Trace.TraceError("Error : " & wax.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "SquareOK")
            Throw wax
        End Try

    End Function
#End Region

End Class
