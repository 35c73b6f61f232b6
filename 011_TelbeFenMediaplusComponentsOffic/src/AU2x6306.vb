' Runs one PowerPoint exercise through a fixed lifecycle and grades the size of a tagged rectangle
' on slide 1. PreInit checks the application and captures user settings. Init copies a session
' file into the working folder and opens it. InitComplete tags the shapes and saves. PreTest
' validates the presentation and locates the tagged shape. Test compares that shape's height and
' width to one target size. TestComplete restores settings and closes files. The fields carry
' state between phases, so the phases must run in this order: Test reads the shape that PreTest
' found, and TestComplete restores the settings that PreInit saved.
Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports System.Web
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Microsoft.Office.Interop.PowerPoint

Friend Class AU2x6306
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to Init to save presentation settings
    ''' and to TestComplete to restore them.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by CheckPresentationShape in PreTest; Test reads its ShapeIndex, so Test relies on
    ''' PreTest having run first in the same cycle.
    ''' </summary>
    Private returnShape As Tag.ShapeState
    ''' <summary>
    ''' Helper that locates the tagged shape in PreTest; it is cleared only at the end of a
    ''' TestComplete that got through every step.
    ''' </summary>
    Private shapeTag As New Tools.Tag
    ''' <summary>
    ''' Opened in Init and then handed to the InitComplete, PreTest and Test steps; it is cleared
    ''' together with the other shape state at the end of TestComplete.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException built when an unexpected exception is
    ''' wrapped, one number per phase plus one for IsFormDeleted306.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6306_PreInit_Error = 22492685
        AU2x6306_Init_Error = 22492686
        AU2x6306_InitComplete_Error = 22492687
        AU2x6306_PreTest_Error = 22492688
        AU2x6306_Test_Error = 22492689
        AU2x6306_TestComplete_Error = 22492690
        AU2x6306_IsFormDeleted306_Error = 22492691
    End Enum


#Region "Initialize"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' paths of Classes
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths As Powerpoint.Component.Paths
        Get
            ' Backed by pioPaths and declared Shadows, so code that reaches this object through
            ' the base type sees the base Paths member, not this typed one.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Pre-initialization.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each check runs in order and stops at the first status that is not Ok, returning that
        ' status unchanged so the caller can act on it.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim returnValue As AssignedUnit.ReadyState

            'test application installed
            returnValue = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' If the application check fails, the dialog-box check and the later setup tasks never
            ' run.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnValue
            End If

            'is dialog box closed
            returnValue = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnValue
            End If

            ' Shared setup for the application process, passed the same Resources and Paths that
            ' later phases use.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            ' Captured here so that Init and TestComplete work from the user's original
            ' application settings.
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            returnValue = My.Component.PreInit.FinalTasks(Me.Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnValue
            End If

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with this class name and the PreInit error number,
            ' traced, and thrown.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6306_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when all three checks came back Ok.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialization part : executed only once, before WebTutor is shown 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear them on every path.
        Dim source As Base.Component.FileInfos = Nothing
        Dim folder As Base.Component.FolderInfos = Nothing

        Try
            ' A status other than Ok from the common init tasks skips the file copy and the
            ' opening of the presentation.
            Dim returnValue As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return returnValue
            End If

            'copy session file in WorkingFolder
            folder = New Base.Component.FolderInfos
            folder.SourceFolder = Me.Paths.SourceFilePath
            folder.DestinationFolder = Me.Paths(Me.Resources)
            ' The destination name comes from the same resource key used to open the file below
            ' and to find it again in PreTest, so those three uses must stay in step.
            source = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folder.FileInfosList.Add(source)
            Base.Component.FileSystem.FileCopy(folder, False)

            ' The application is activated before the open call, and the opened presentation is
            ' kept in the field for the later phases.
            My.Component.ApplicationManager.Application.Activate()
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            ' The active window is maximized only when Open returned a presentation.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings are saved through the userParameters captured in PreInit, so
            ' PreInit must have run first.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6306_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx

        Finally
            ' Runs whether Init succeeds, returns early or throws.
            folder = Nothing
            source = Nothing

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' The end of the initialization part executed once, after WebTutor is shown
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' Works on the presentation opened in Init.
            My.Component.InitComplete.CommonTasks(presentation)
            ' Switches to normal view on slide 1 before the shapes are tagged.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
            ' Tags the shapes of slide 1 in the active presentation, which is expected to be the
            ' file opened in Init.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
            ' Saves through the ribbon's FileSave command so that the tags written just above are
            ' stored in the working file.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            ' The final tasks run only after the save; a status other than Ok is returned in place
            ' of the base result.
            Dim returnValue As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnValue
            End If

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6306_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function


#End Region

#Region "Test"

    ''' <summary>
    ''' Pre test tasks : allow to active window for example
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Runs the validation chain before every grading; the first status that is not Ok is
        ' returned so the caller can warn the user or retry.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim returnValue As AssignedUnit.ReadyState
            returnValue = My.Component.PreTest.CommonTasks(Me.Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' Brings the application forward before the presentation checks.
            My.Component.ApplicationManager.Activate(False)

            ' Receives the presentation field and the same destination file name used when the
            ' file was opened in Init.
            returnValue = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            returnValue = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            returnValue = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' Slide check on the working presentation, given 4 as its count argument.
            returnValue = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' Finds the shape on slide 1 that carries the Var_TagRectangle tag; the result is kept
            ' in the field because Test reads its ShapeIndex.
            returnShape = shapeTag.CheckPresentationShape(presentation, 1, Resources.GetStringValue("Var_TagRectangle"), True)

            ' Runs before IsFormGrouped, so a missing or replaced shape gets the deleted-shape
            ' warning before any grouping check is made.
            returnValue = IsFormDeleted306(Resources, presentation, 1, returnShape, Resources.GetStringValue("Var_NameShape"))
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            returnValue = My.Component.PreTest.IsFormGrouped(Me.Resources, presentation, 1, returnShape)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If


            ' The base PreTest result is returned only after every check in the chain came back
            ' Ok.
            returnValue = My.Component.PreTest.FinalTasks(Me.Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6306_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Reader answer and score
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The result object is created before the Try, so the caller's reference is replaced even
        ' if grading throws.
        result = New Interfaces.AssignedUnit.Result
        Try

            ' The target is the same for both height and width, so the shape must be a square of
            ' this size.
            Dim SizeToCheck As Double

            ' The target is picked from the current region's metric setting, so the same shape can
            ' pass on one machine and fail on another.
            If System.Globalization.RegionInfo.CurrentRegion.IsMetric = True Then
                SizeToCheck = 56.693
            Else
                SizeToCheck = 57.6
            End If

            ' Sizes are rounded to three decimals before the exact comparison. For example, on a
            ' metric region a height of 56.6929 rounds to 56.693 and passes, while 56.69 fails.
            ' Height is checked first, so a shape wrong in both dimensions gets Html_Response_B.
            If Math.Round(presentation.Slides(1).Shapes(returnShape.ShapeIndex).Height, 3) <> SizeToCheck Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' A wrong answer still returns Ok, because a score of 0 is a graded result rather
                ' than a failure.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the height already matches, so Html_Response_A always means that
            ' only the width is off.
            If Math.Round(presentation.Slides(1).Shapes(returnShape.ShapeIndex).Width, 3) <> SizeToCheck Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when both rounded dimensions equal the target.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6306_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx

        Finally

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Post Test tasks
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim returnValue As AssignedUnit.ReadyState

            ' Ok leads to the normal close-down below. Any other status returns early, and every
            ' one of those early returns first restores the application settings.
            returnValue = My.Component.TestComplete.CommonTasks(Me.Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None status triggers a sweep of the files open in the working and template
                ' folders before returning. If that sweep fails, its own status is returned
                ' instead of None.
                If returnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'if hidden we need to check if other application are open.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                ' Reached for None after a successful sweep, and for any other status that is not
                ' Ok, so the caller receives the first status.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

            ' On the normal path, presentation settings are restored before the working file is
            ' closed.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Application settings are restored only once the other files have been closed; a
            ' failure here returns before that restore.
            returnValue = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)


            ' A second sweep of the working and template folders runs after the settings restore,
            ' and it must return Ok before the application is quit for hidden presentations.
            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' The final tasks run last; they are followed by clearing the shared fields below only
            ' when they return Ok.
            returnValue = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If


        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6306_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        shapeTag = Nothing
        returnShape = Nothing
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


    ''' <summary>
    ''' Check the shape which has been deleted or not
    ''' </summary>
    ''' <param name="resourceManager"></param>
    ''' <param name="presentation"></param>
    ''' <param name="numSlide"></param>
    ''' <param name="returnShape"></param>
    ''' <param name="nameForm"></param>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    Private Function IsFormDeleted306(resourceManager As V1.ResourceManager, presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                      numSlide As Integer, returnShape As Tag.ShapeState, nameForm As String) As AssignedUnit.ReadyState
        ' Built before any check because both failure cases return the same warning with an OK
        ' button.
        Dim message As New MessageBoxContent

        Tracehelp.DebutTrace(Me.GetType.ToString, "IsFormDeleted306")
        Try

            With message
                .Message = resourceManager.GetStringValue("General_Message_D")
                .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With

            ' When the tag lookup reported too few shapes, the user is warned and the unit
            ' restarts, and ShapeIndex is never used to index the slide.
            If returnShape.LessShape Then
                Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted306", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            ' Fails only when both conditions hold: the name differs from nameForm, compared in
            ' lower case, and the shape is not a rectangle. A rectangle with any name passes, and
            ' so does a shape of any type whose name matches.
            If Not (presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex).Name.ToLower = nameForm.ToLower) And _
               Not (presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex).AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted306", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted306", "Ok")
            ' Ok means the tagged shape still exists and matched either by name or by rectangle
            ' type.
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted306")
            Throw

        Catch ex As Exception
            ' Unexpected exceptions are wrapped with the IsFormDeleted306 error number, traced,
            ' and rethrown, following the pattern of the lifecycle methods.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6306_IsFormDeleted306_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted306")
            Throw oEx

        End Try

    End Function


#End Region


End Class
