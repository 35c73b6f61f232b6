' Grades a PowerPoint exercise: a rectangle on slide 1 must end up with a particular gradient
' fill, checked through the base class's lifecycle of PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit runs readiness checks and captures the user's application parameters.
' Init copies the exercise file into the working folder and opens it. InitComplete tags the shapes
' on slide 1 and saves. PreTest finds the tagged square and keeps its state in returnShape, which
' Test reads to score the fill, and TestComplete restores the saved parameters and closes files.
' The instance fields carry state from phase to phase, so the phases must run in this order on the
' same instance.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports PP = Microsoft.Office.Interop.PowerPoint

''' <summary>Dessiner un carré puis le passer en dégradé.</summary> 
Class AU2x8308
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then passed to Init (SaveParamPresentation,
    ''' FinalTasks) and to TestComplete's restore calls; if PreInit never reached that call, those
    ''' methods receive Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set only in PreTest by the tag lookup; Test uses just its ShapeIndex to reach the graded
    ''' shape on slide 1, so Test depends on PreTest having got that far on this instance.
    ''' </summary>
    Private returnShape As Tools.Tag.ShapeState
    ''' <summary>
    ''' Its CheckPresentationShape finds the shape carrying the Var_TagSquare tag; it is created
    ''' with the instance and set to Nothing at the end of TestComplete.
    ''' </summary>
    Private shapeTag As New Tools.Tag
    ''' <summary>
    ''' The exercise presentation opened by Init; later phases hand it to the component helpers, and
    ''' Test reads slide 1 from it directly.
    ''' </summary>
    Private presentation As PP.Presentation = Nothing

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base field pioPaths: the getter casts with CType, so a pioPaths of another
    ''' type throws InvalidCastException, which the phases' general catch blocks wrap with their own
    ''' error number; the setter writes the value straight back to the base field.
    ''' </summary>
    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            Return CType(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the installed-application check, then the closed-dialog check, and returns the first
    ''' non-Ok ReadyState unchanged so the caller sees the exact reason; common tasks and parameter
    ''' capture run only after both pass, and FinalTasks is checked last.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each DebutTrace is paired with exactly one FinTrace on every exit path (early returns,
        ' both catch blocks and the normal end), so traced entries and exits stay balanced.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim _ReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return _ReadyState
            End If
            'Verification que la dialogBox est fermée
            _ReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return _ReadyState

            End If
            ' Common preinit tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            ' Saving user parameters
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            'Final Tasks
            _ReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            ' SaveParamApplication has already run by this point, so even when FinalTasks reports
            ' non-Ok, userParameters holds the captured settings that TestComplete restores.
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return _ReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown with a bare Throw, which keeps the original stack trace, instead of being
            ' wrapped again.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
            ' Exception non gérée
        Catch ex As Exception
            ' Exception non gérée (créée)
            Dim taskEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Any other exception is wrapped with this phase's number so the caller can tell which
            ' phase failed; the original stays available as the inner exception.
            taskEx.ErrorNumber = enuExceptionNumber.AU2x8308_preinit_error
            Trace.TraceError("Error : " & taskEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw taskEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base class's PreInit result is what the caller receives.
        Return MyBase.PreInit
    End Function


    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim siSourceFile As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' Only this CommonTasks result can end Init early with a non-Ok state; the later steps
            ' report trouble only by throwing.
            Dim _ReadyState As ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return _ReadyState
            End If
            Dim siFolders As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With
                        {.SourceFolder = Me.Paths.SourceFilePath,
                        .DestinationFolder = Me.Paths(Me.Resources)}
            ' Pairs a source name with a destination name, both read from resources;
            ' File_DestinationName_1 is the same key that openFile and PreTest use to find the
            ' copied file.
            siSourceFile = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(CType(Me.Resources, ResourceManager).GetStringValue("File_SourceName_1"),
                                                                CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
            siFolders.FileInfosList.Add(siSourceFile)

            ' The copy must finish before openFile, because openFile opens the file under the
            ' destination name in the destination folder, not the source.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(siFolders, False)
            My.Component.ApplicationManager.Application.Activate()
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            ' Maximizing ActiveWindow assumes the presentation just opened is in the active
            ' window; when openFile returns Nothing the maximize is skipped but
            ' SaveParamPresentation and FinalTasks still run.
            If Not (Me.presentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PP.PpWindowState.ppWindowMaximized
            End If
            ' Save the user's parameters in the presentation
            My.Component.Init.SaveParamPresentation(Me.userParameters)
            'Final Tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
            ' Exception non gérée
        Catch ex As Exception
            ' Exception non gérée (créée)
            Dim taskEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            taskEx.ErrorNumber = enuExceptionNumber.AU2x8308_init_error
            Trace.TraceError("Error : " & taskEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw taskEx
        Finally
            ' The Finally runs on success and on both exception paths; it only drops the local
            ' reference.
            siSourceFile = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Shows slide 1 of the presentation opened by Init in normal view, tags its shapes, then saves
    ''' through the FileSave ribbon command so the tags are written to the working file before
    ''' PreTest looks for them.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Common InitComplete tasks
            My.Component.InitComplete.CommonTasks(Me.presentation)
            My.Component.InitComplete.ActiveSlide(PP.PpViewType.ppViewNormal, 1, True)
            ' TagShapes is given ActivePresentation rather than Me.presentation, so this relies on
            ' the presentation opened in Init still being the active one after ActiveSlide.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Dim _ReadyState As ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return _ReadyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
            ' Exception non gérée
        Catch ex As Exception
            ' Exception non gérée (créée)
            Dim taskEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            taskEx.ErrorNumber = enuExceptionNumber.AU2x8308_initcomplete_error
            Trace.TraceError("Error : " & taskEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw taskEx
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Chains checks and returns the first non-Ok ReadyState: common tasks, locating the
    ''' presentation by the destination file name, whether it is active, whether its tags are
    ''' intact, SlidesOk with the value 4, then the deleted, copied and grouped checks on slide 1.
    ''' The tag lookup stored in returnShape sits between the slide check and the shape checks, so
    ''' an earlier failure leaves returnShape as it was.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim _ReadyState As ReadyState
        ' Starts at 0 and is reset to 0 in Finally; its only real value, msoShapeRectangle, is set
        ' just before IsFormDeleted.
        Dim shapeType As MsoAutoShapeType = 0

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Common Pretest tasks

            _ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _ReadyState
            End If
            My.Component.ApplicationManager.Activate(False)
            _ReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _ReadyState

            End If
            _ReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _ReadyState
            End If

            _ReadyState = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _ReadyState
            End If

            _ReadyState = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 4)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _ReadyState
            End If
            ' Looks up, on slide 1 of the active presentation, the shape carrying the
            ' Var_TagSquare tag; IsFormDeleted and IsFormGrouped receive this stored state, while
            ' IsFormCopied receives the tag name itself.
            returnShape = Me.shapeTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, CType(Me.Resources, ResourceManager).GetStringValue("Var_TagSquare"), True)
            shapeType = MsoAutoShapeType.msoShapeRectangle
            _ReadyState = My.Component.PreTest.IsFormDeleted(Me.Resources, Me.presentation, 1, Me.returnShape, shapeType)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _ReadyState
            End If

            _ReadyState = My.Component.PreTest.IsFormCopied(Me.Resources, Me.presentation, 1, CType(Me.Resources, ResourceManager).GetStringValue("Var_TagSquare"))
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _ReadyState
            End If
            _ReadyState = My.Component.PreTest.IsFormGrouped(Me.Resources, Me.presentation, 1, Me.returnShape)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _ReadyState
            End If
            'Final Tasks
            _ReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _ReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
            ' Exception non gérée
        Catch ex As Exception
            ' Exception non gérée (créée)
            Dim taskEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            taskEx.ErrorNumber = enuExceptionNumber.AU2x8308_pretest_error
            Trace.TraceError("Error : " & taskEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw taskEx
        Finally
            ' Runs on every exit, early returns included, and only resets the local.
            shapeType = 0
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades in three stages and stops at the first that fails: a fill that is not a gradient
    ''' gives score 0 with Html_Response_SRF; wrong base colours or gradient type, a stop count
    ''' other than 3, or a stop that differs gives score 0 with Html_Response_B; otherwise score 100
    ''' with HtmlWellDone. Graded failures still return an Ok ReadyState, because the verdict
    ''' travels in result, not in the return value.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Replacing result at entry means the caller never sees a previous run's score; on the
        ' exception paths it stays as this fresh object with nothing set by this method.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' Every check reaches the shape afresh through
            ' Slides(1).Shapes(returnShape.ShapeIndex); if that index no longer points at a shape,
            ' the call throws and the general catch turns it into AU2x8308_test_error instead of a
            ' grade.
            If presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.Type <> MsoFillType.msoFillGradient Then
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_SRF")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' VB's Or does not short-circuit, so all five properties are read even after one
            ' differs. Example: a two-colour gradient fails here on GradientColorType and gets
            ' Html_Response_B before the stop count is ever looked at.
            If presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.BackColor.ObjectThemeColor <> MsoThemeColorIndex.msoThemeColorAccent1 _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientColorType <> MsoGradientColorType.msoGradientMultiColor _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.ForeColor.ObjectThemeColor <> MsoThemeColorIndex.msoThemeColorAccent1 _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.ForeColor.RGB <> RGB(255, 255, 255) _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.ForeColor.Brightness <> 1 Then

                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Exactly three stops are required; checking the count first also means
            ' GradientStops(3) below is never read on a fill with fewer stops, where that read
            ' would throw and end in an exception instead of a grade.
            If presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops.Count() <> 3 Then
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Every stop value is compared for exact equality: positions 0, 0.35F and 1, Accent1
            ' on all three stops, brightness 1, 1 and 0, and the listed RGB values. The middle
            ' position is written as a Single literal so it can equal a stored Single of that
            ' value; a middle stop at 0.36 fails with Html_Response_B.
            If presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(1).Color.ObjectThemeColor <> MsoThemeColorIndex.msoThemeColorAccent1 _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(1).Color.Brightness <> 1 _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(1).Position <> 0 _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(1).Color.RGB <> RGB(255, 255, 255) _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(2).Color.ObjectThemeColor <> MsoThemeColorIndex.msoThemeColorAccent1 _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(2).Color.Brightness <> 1 _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(2).Position <> 0.35F _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(2).Color.RGB <> RGB(255, 255, 255) _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(3).Color.ObjectThemeColor <> MsoThemeColorIndex.msoThemeColorAccent1 _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(3).Color.Brightness <> 0 _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(3).Position <> 1 _
            Or presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientStops(3).Color.RGB <> RGB(84, 158, 57) Then
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when no earlier check returned, so a score of 100 means every listed
            ' property matched.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim taskEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            taskEx.ErrorNumber = enuExceptionNumber.AU2x8308_test_error
            Trace.TraceError("Error : " & taskEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw taskEx
        End Try
        ' The trace tag Ok is written only on the full-score path; the failing branches pass their
        ' response key instead.
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' When common tasks report non-Ok, it restores the application parameters before returning,
    ''' and for the None state it first closes files in the working and template folders. On the
    ''' normal path it restores presentation parameters while the working file is still open, closes
    ''' that file and other files, restores application parameters, closes folder files, quits the
    ''' application for a hidden presentation, and runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")


        Try
            ' Common testcomplete tasks
            Dim _ReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks asks for RetestApplicationAndParams, the working files are
                ' closed first. If closing fails, the application parameters are restored and
                ' that state is returned.
                If _ReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim _closeReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If _closeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return _closeReadyState
                    End If
                End If

                ' Runs for non-None states and for None once the close has succeeded, so this path
                ' too restores the application parameters before returning the CommonTasks state.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _ReadyState

            End If


            ' Restore the user's parameters in the presentation
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)
            ' Presentation parameters are restored just before this call, while working file 1 is
            ' still open.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            'Closing hidden files
            _ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Returning here happens before the application-parameter restore below.
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _ReadyState
            End If

            ' Restore the user's parameters in the Ppt application
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'Closing all files in Temp folder
            _ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' The folders closed are the destination folder from Paths(Resources) and the template
            ' folder, the same pair as on the None path above.
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _ReadyState
            End If

            'Quit Ppt app if presentation is hidden
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Final Tasks
            _ReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If _ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _ReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Exception non gérée
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Exception non gérée (créée)
            Dim taskEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            taskEx.ErrorNumber = enuExceptionNumber.AU2x8308_testcomplete_error
            Trace.TraceError("Error : " & taskEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw taskEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.presentation = Nothing
        Me.returnShape = Nothing
        Me.shapeTag = Nothing

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Six consecutive error numbers, one per lifecycle phase; each is set only in the general
    ''' catch block of its own phase, so a WindowsApplicationException that is rethrown unchanged
    ''' keeps the number it already had.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>Exception lors du PreInit</summary>
        AU2x8308_preinit_error = 74531725
        ''' <summary>Exception lors du Init</summary>
        AU2x8308_init_error = 74531726
        ''' <summary>Exception lors du InitComplete</summary>
        AU2x8308_initcomplete_error = 74531727
        ''' <summary>Exception lors du PreTest</summary>
        AU2x8308_pretest_error = 74531728
        ''' <summary>Exception lors du Test</summary>
        AU2x8308_test_error = 74531729
        ''' <summary>Exception lors du TestComplete</summary>
        AU2x8308_testcomplete_error = 74531730

    End Enum

End Class
