' Runs one graded PowerPoint exercise through the host's phase sequence. PreInit, Init and
' InitComplete prepare a working copy of a presentation, PreTest checks the user left it testable,
' Test scores the fill of one tagged shape on slide 1, and TestComplete closes files and restores
' settings. Phases share state through fields: user parameters saved in PreInit are restored in
' TestComplete, the presentation opened in Init serves every later phase, and the shape found in
' PreTest is read by Test. Each phase stops at the first helper reporting a state other than Ok
' and returns that state unchanged. A WindowsApplicationException is rethrown as is; any other
' exception is wrapped with the phase's number and traced first.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Common.ActiveDirectory
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' Each override pairs a DebutTrace with a FinTrace on every exit path, including early returns and
''' both catch blocks, so the trace log always shows where a phase ended.
''' </summary>
Friend Class AU2x6308
    Inherits AssignedUnitModel

#Region "Members Declaration"

    ''' <summary>
    ''' Filled in PreInit from SaveParamApplication, handed to Init's SaveParamPresentation and
    ''' FinalTasks, and given back to the Restore calls in TestComplete. Those restores depend on
    ''' PreInit having run first.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in PreTest by CheckPresentationShape. Test reads its ShapeIndex to find the shape on
    ''' slide 1, so Test assumes PreTest has succeeded on this instance.
    ''' </summary>
    Private returnShape As Tools.Tag.ShapeState
    ''' <summary>
    ''' Created once with the instance. PreTest uses it to look up the tagged shape, and
    ''' TestComplete clears it after a full run.
    ''' </summary>
    Private tag As New Tools.Tag
    ''' <summary>
    ''' Opened in Init from the working copy. InitComplete, PreTest and Test all work on it, and
    ''' TestComplete clears it only when that phase gets through without an early return.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

    ''' <summary>
    ''' One error number per phase, in consecutive order. Only the generic catch of the matching
    ''' phase assigns it to the wrapping WindowsApplicationException, so the number identifies which
    ''' phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6308_PreInit_Error = 22492699
        AU2x6308_Init_Error = 22492700
        AU2x6308_InitComplete_Error = 22492701
        AU2x6308_PreTest_Error = 22492702
        AU2x6308_Test_Error = 22492703
        AU2x6308_TestComplete_Error = 22492704
    End Enum

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so code in this class sees Paths typed as
    ''' Component.Paths. The value itself is kept in pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Phases de l'application"

    ''' <summary>
    ''' Prè-initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState

        ' Checks in order that the application is installed and that no dialog box is open. It
        ' then runs the common setup, saves the user's application parameters and runs the final
        ' checks. On full success it returns the base class's PreInit result.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim returnReadyState As ReadyState

            ' Any state other than Ok is a normal outcome, not an error. It is returned to the
            ' host without calling MyBase.PreInit.
            returnReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnReadyState
            End If

            returnReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnReadyState
            End If

            ' These run only after both checks pass. That way settings are never captured from an
            ' application that is missing or blocked by a dialog.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            ' Must happen here, before Init changes anything, so TestComplete can put the user's
            ' settings back.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            returnReadyState = My.Component.PreInit.FinalTasks(Resources)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Only exceptions that are not already WindowsApplicationException reach this point.
            ' They get the PreInit number, so a failure deeper down keeps its own number instead
            ' of being renumbered.
            Dim ErreurWAE As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ErreurWAE.ErrorNumber = enuExceptionNumber.AU2x6308_PreInit_Error
            Trace.TraceError("Error : " & ErreurWAE.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ErreurWAE
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        ' Copies the exercise file into the working folder, opens that copy in PowerPoint and
        ' applies presentation-level parameters. The user therefore edits a copy while the source
        ' file stays unchanged.
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim FileInfosObject As Base.Component.FileInfos
        Dim FolderInfosObject As Base.Component.FolderInfos
        Try
            Dim returnReadyState As ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return returnReadyState
            End If

            ' Describes one copy from Paths.SourceFilePath to the working folder. The file names
            ' come from the File_SourceName_1 and File_DestinationName_1 resources.
            FolderInfosObject = New Base.Component.FolderInfos
            FolderInfosObject.SourceFolder = Paths.SourceFilePath
            FolderInfosObject.DestinationFolder = Paths.WorkingFolder(Resources)
            '=============================================================
            'Nom du fichier sur le CDRom
            '=============================================================
            FileInfosObject = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                 Resources.GetStringValue("File_DestinationName_1"))
            FolderInfosObject.FileInfosList.Add(FileInfosObject)

            Base.Component.FileSystem.FileCopy(FolderInfosObject, False)

            My.Component.ApplicationManager.Application.Activate()

            ' The path is built from the same File_DestinationName_1 resource used as the copy
            ' target, so the file just copied is the one that gets opened. PreTest looks the
            ' presentation up again with that same resource name.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(
                                            Paths.WorkingFile(Resources,
                                                              Resources.GetStringValue("File_DestinationName_1")))

            ' Maximizing is skipped when Open returned Nothing, so no window is touched if nothing
            ' was opened.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Comes after the presentation is open, since presentation-level settings need an
            ' active presentation to apply to.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim ErreurWAE As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ErreurWAE.ErrorNumber = enuExceptionNumber.AU2x6308_Init_Error
            Trace.TraceError("Error : " & ErreurWAE.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ErreurWAE

        Finally
            ' Runs on every path out of the Try, including early returns and throws.
            FolderInfosObject = Nothing
            FileInfosObject = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

        ' Prepares the opened presentation for the user. It switches to normal view on slide 1,
        ' tags the shapes of slide 1 in the active presentation, then saves.
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
            ' Saving comes after TagShapes, so the tags are written into the working file and
            ' PreTest can later find the shapes by tag.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim returnReadyState As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim ErreurWAE As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ErreurWAE.ErrorNumber = enuExceptionNumber.AU2x6308_InitComplete_Error
            Trace.TraceError("Error : " & ErreurWAE.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ErreurWAE
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Pré-test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        ' Checks, stopping at the first failure, that the presentation can be found, is active,
        ' still has valid tags and passes SlidesOk with 4. It then checks that the tagged
        ' rectangle on slide 1 has not been deleted or grouped. Test only runs on a document that
        ' passed all of these.
        Dim shapeType As Microsoft.Office.Core.MsoAutoShapeType = Nothing
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim returnReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            ' The application is activated before any presentation check, so the checks below see
            ' PowerPoint's current active presentation.
            My.Component.ApplicationManager.Activate(False)

            returnReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            returnReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            returnReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            returnReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            'recupère les shapes correspondant au tag sur le slidesource 
            returnShape = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare"), True)

            ' Passed to IsFormDeleted as the expected shape type of the tagged shape. The Finally
            ' block resets it on every exit.
            shapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle
            ' Both form checks run on the returnShape found just above. A deleted or grouped shape
            ' therefore ends the phase before Test can use an index that no longer points at it.
            returnReadyState = My.Component.PreTest.IsFormDeleted(Resources, presentation, 1, returnShape, shapeType)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            returnReadyState = My.Component.PreTest.IsFormGrouped(Resources, presentation, 1, returnShape)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

            returnReadyState = My.Component.PreTest.FinalTasks(Resources)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim ErreurWAE As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ErreurWAE.ErrorNumber = enuExceptionNumber.AU2x6308_PreTest_Error
            Trace.TraceError("Error : " & ErreurWAE.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ErreurWAE

        Finally
            shapeType = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState

        ' Scores the shape found in PreTest. If its fill is not a gradient, the result is 0 with
        ' Html_Response_A. If any gradient property is off or cannot be read, the result is 0 with
        ' Html_Response_B. Otherwise the result is 100 with Resources.HtmlWellDone. A wrong answer
        ' is a normal result, so every scored path returns Ok.
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Assigned before the Try, so the caller's ByRef result is always a new object, even when
        ' an exception is thrown later.
        result = New Interfaces.AssignedUnit.Result

        Try

            ' Checked first and on its own, so a non-gradient fill gets response A before any
            ' gradient-only property is read.
            If presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.Type <> Microsoft.Office.Core.MsoFillType.msoFillGradient Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            Try
                ' VB's Or evaluates all three operands, and any one mismatch fails the test. For
                ' example, RGB 3776084 with GradientColorType 4 and GradientDegree 0.5 passes, but
                ' the same fill with GradientDegree 0.4 gets response B. GradientColorType passes
                ' at 4 or higher. GradientDegree must equal 0.5 exactly.
                If ((presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.BackColor.RGB <> 3776084) Or
                   (presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientColorType < 4) Or
                    (presentation.Slides(1).Shapes(returnShape.ShapeIndex).Fill.GradientDegree <> 0.5)) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As Exception
                ' A failed property read on the shape counts as a wrong answer (response B), not
                ' as a phase error. So it never reaches the outer catch that uses
                ' AU2x6308_Test_Error.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try

            ' Reached only when the fill is a gradient and all three checks matched.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim ErreurWAE As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ErreurWAE.ErrorNumber = enuExceptionNumber.AU2x6308_Test_Error
            Trace.TraceError("Error : " & ErreurWAE.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ErreurWAE
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Test complete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState

        ' Undoes the session: restores saved parameters, closes the working file and any other
        ' files, closes whatever is still open in the working and template folders, quits
        ' PowerPoint for a hidden presentation, and runs the final tasks. The fields are cleared
        ' only when every step returns Ok.
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim returnReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, the working and template folders are closed as
                ' well. Whether or not that happens, the application parameters are restored
                ' before returning, so an early exit still gives the user back their settings.
                If returnReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' If this close fails, its state is returned instead of the one from
                    ' CommonTasks.
                    Dim returnReadyStateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If returnReadyStateClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return returnReadyStateClose
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReadyState
            End If

            ' Presentation parameters are restored before CloseWorkingFile closes the working copy
            ' at index 1.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A failure here returns before RestoreParamApplication runs on this path.
            returnReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Runs after the application parameters are restored. It catches any file still open
            ' from the working or template folder.
            returnReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReadyState
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Called only after every earlier close and restore step has returned Ok.
            returnReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If returnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim ErreurWAE As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ErreurWAE.ErrorNumber = enuExceptionNumber.AU2x6308_TestComplete_Error
            Trace.TraceError("Error : " & ErreurWAE.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ErreurWAE

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        ' Clearing these means a later PreTest or Test on this instance cannot reuse the previous
        ' run's presentation or shape.
        returnShape = Nothing
        tag = Nothing

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
