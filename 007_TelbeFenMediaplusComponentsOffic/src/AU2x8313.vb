' Grades one PowerPoint exercise in which the title shape on slide 1 of a copied presentation must
' carry a specific outer text shadow. The overridden phases PreInit, Init, InitComplete, PreTest,
' Test and TestComplete share the open presentation, the tag counts, the title-shape state and the
' saved user parameters through instance fields, so they must run in that order. PreInit saves the
' application settings, Init copies and opens the exercise file, and InitComplete tags slide 1 and
' the slide master and then saves. PreTest validates the reopened file, Test scores the shadow,
' and TestComplete restores settings and closes files. Each phase returns a non-Ok ReadyState at
' its first failed check and rethrows errors as WindowsApplicationException.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports OfficeCore = Microsoft.Office.Core
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint

Friend Class AU2x8313
    Inherits AssignedUnitModel

#Region "Declarations & Constructors"
    ''' <summary>
    ''' One consecutive error code per phase or helper; the matching catch block writes it into
    ''' ErrorNumber of the wrapping WindowsApplicationException, so the code in a logged error
    ''' identifies the method that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8313_preinit_error = 74531757
        AU2x8313_init_error = 74531758
        AU2x8313_initcomplete_error = 74531759
        AU2x8313_pretest_error = 74531760
        AU2x8313_test_error = 74531761
        AU2x8313_testcomplete_error = 74531762
        AU2x8313_shapesamestyle_error = 74531763
        AU2x8313_checkmask_error = 74531764
    End Enum

    'Parameters
    Private userParameters As Tools.UserParameters

    'Local variables
    Private shapeTitle As Tools.Tag.ShapeState
    ''' <summary>
    ''' Number of master shapes tagged in InitComplete; PreTest hands it to IsSlideMasterOK as the
    ''' count to compare against, so InitComplete must have run first.
    ''' </summary>
    Private countShapeDesign As Integer = 0
    ''' <summary>
    ''' Number of layout shapes tagged in InitComplete for the layout used by slide 1; paired with
    ''' countShapeDesign in the IsSlideMasterOK call.
    ''' </summary>
    Private countShapeLayout As Integer = 0
    ''' <summary>
    ''' Passed to IsSlideMasterOK and then CheckMask in PreTest; CheckMask reads its first shape,
    ''' and when that lookup fails (for instance while this is still Nothing) the layout check is
    ''' simply skipped.
    ''' </summary>
    Private customLayout As PowerPointInterop.CustomLayout = Nothing

    'Objects
    Private commonTools As New Tools.Common
    ''' <summary>
    ''' Opened in Init, tagged in InitComplete, handed to the PreTest checks and read by Test;
    ''' TestComplete's Finally clears it.
    ''' </summary>
    Private presentation As PowerPointInterop.Presentation = Nothing

    ''' <summary>
    ''' Guid
    ''' </summary>
    ''' <remarks>Returns the GUID of the assigned unit</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' The getter and setter both work on the inherited pioPaths field, so a value set through this
    ''' property or directly on the base is seen by both.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property

#End Region

#Region "PreInit method"
    ''' <summary>
    ''' Pre - initialization of the assigned unit
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'BeginTrace
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")

        ' Each check below returns its non-Ok state at once, closing the trace first, so the later
        ' steps run only when every earlier one reports Ok.
        Try

#Region "Application is an installed program"
            ' Stops the exercise before anything else is touched when the target application is
            ' not available.
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            End If
#End Region

#Region "Check if a dialog box is opened"
            ' An open dialog box in the application would block the automation that follows, so
            ' this is checked before any settings are read.
            result = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            End If
#End Region

            ' The ReadyState this call returns is not examined; only a thrown exception stops
            ' PreInit here.
            Call My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

#Region "Save params"
            ' The snapshot stored here is the one Init, InitComplete and TestComplete later pass
            ' on and restore, so PreInit has to run before those phases.
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
#End Region

#Region "Final Tasks"
            result = My.Component.PreInit.FinalTasks(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            End If
#End Region

        Catch ex As Common.Exceptions.WindowsApplicationException
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Exceptions already of the project's type are rethrown untouched so that the error
            ' number set deeper in the stack is kept.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this class's name and the phase-specific code,
            ' logged through Trace.TraceError and thrown; the trace is closed on this path too.
            Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            _ex.ErrorNumber = enuExceptionNumber.AU2x8313_preinit_error
            Trace.TraceError("Error : " & _ex.ToString())
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw _ex
        End Try

        'EndTrace
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base implementation decides the final state only after all local checks have passed.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init method"
    ''' <summary>
    ''' Initialisation of the assigned unit
    ''' </summary>

    Public Overrides Function Init() As AssignedUnit.ReadyState
        'BeginTrace
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Init")

        ' Declared outside the Try so that the Finally block can clear it whether or not the copy
        ' succeeds.
        Dim file As Client.Plugin.Base.Component.FileInfos = Nothing
        Try
            ' Init stops here without copying anything when the shared setup reports a non-Ok
            ' state.
            Dim returnState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return returnState
            End If

#Region "Source and destination folders"
            ' The exercise file is copied from the source path into the destination folder under
            ' the name in File_DestinationName_1, so the user works on a fresh copy and the
            ' original stays untouched.
            Dim folderInfos As Client.Plugin.Base.Component.FolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths(Me.Resources)

            file = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(file)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)
#End Region

#Region "Activate application"
            ' The application is brought to the front before the file is opened so that the new
            ' window becomes ActiveWindow for the maximize step.
            Call My.Component.ApplicationManager.Application.Activate()
#End Region

#Region "Presentation"
            ' Opens the copied file through the same resource key used for the copy; PreTest later
            ' looks the file up again by the string stored under that key.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            ' When openFile returns Nothing the window is left alone and Init still carries on, so
            ' the missing presentation only surfaces in InitComplete, where reading its slides
            ' throws and is wrapped with the initcomplete code.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointInterop.PpWindowState.ppWindowMaximized
            End If
#End Region

            ' Takes presentation-level settings into userParameters, which TestComplete later
            ' hands to RestoreParamPresentation.
            Call My.Component.Init.SaveParamPresentation(userParameters)

            Call My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            _ex.ErrorNumber = enuExceptionNumber.AU2x8313_init_error
            Trace.TraceError("Error : " & _ex.ToString())
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw _ex
        Finally
            ' Clears only the local reference; the copied file on disk is left in place for the
            ' later phases.
            file = Nothing
        End Try

        'EndTrace
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete method"
    ''' <summary>
    ''' Complete the initialization of the assigned unit
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Helper that marks the master and layout shapes; it is dropped in the Finally block once
        ' the counts have been stored.
        Dim tagBase As Tools.Tag = New Tools.Tag

        'BeginTrace
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

#Region "Common tasks"
            Call My.Component.InitComplete.CommonTasks(presentation)
#End Region

            ' Shows slide 1 in normal view, the slide whose title shape Test grades.
            Call My.Component.InitComplete.ActiveSlide(PowerPointInterop.PpViewType.ppViewNormal, 1, True)

            ' Marks the shapes on slide 1 so that TagShapeOk in PreTest can find the title shape
            ' again by its tag.
            Call My.Component.InitComplete.TagShapes(presentation, 1, False)

#Region "Tag Objects"
            Dim result As AssignedUnit.ReadyState

            ' The returned count is kept in a field because PreTest compares it against the master
            ' through IsSlideMasterOK.
            countShapeDesign = tagBase.TagDesignSM(presentation, 0)
            ' The layout is found by the name of slide 1's custom layout, so the shapes tagged
            ' here are those of the layout slide 1 actually uses.
            countShapeLayout = tagBase.TagSlideMasterLayout(commonTools.GetMasterCustomLayout(presentation.Slides(1).CustomLayout.Name, presentation, 1))
#End Region

#Region "Save Current Presentation"
            ' Runs the application's own Save command so the tags just written are stored in the
            ' destination file before the user edits it.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
#End Region

            ' The result variable declared above is first given a value here.
            result = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return result
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            _ex.ErrorNumber = enuExceptionNumber.AU2x8313_initcomplete_error
            Trace.TraceError("Error : " & _ex.ToString())
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw _ex
        Finally
            tagBase = Nothing
        End Try

        'EndTrace
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest method"
    ''' <summary>
    ''' Pre - test of the assigned unit
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'BeginTrace
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            ' Shared pre-test checks; any non-Ok state ends PreTest without inspecting the
            ' presentation.
            Dim returnState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnState
            End If

            ' The ApplicationManager activation is asked for with False before the presentation is
            ' looked up and checked for being the active one.
            My.Component.ApplicationManager.Activate(False)

#Region "Get presentation to check"
            ' Finds the presentation again by the destination file name, so the checks below read
            ' the file the user has just edited.
            returnState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnState
            End If

            returnState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnState
            End If
#End Region

            ' Each following check needs the tags written in InitComplete; the order goes from the
            ' whole file down to slide 1's title shape and finally the master.
            returnState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnState
            End If

            ' The literal 4 is passed on unchanged to SlidesOk.
            returnState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnState
            End If

            ' The tag name comes from Var_TagTitle; shapeTitle is the state Test later reads to
            ' find the title shape on slide 1.
            returnState = My.Component.PreTest.TagShapeOk(Me.Resources, presentation, 1, Me.Resources.GetStringValue("Var_TagTitle"), shapeTitle, True)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnState
            End If

            ' Uses both counts stored in InitComplete, with 1 passed for the master and for the
            ' layout position.
            returnState = My.Component.PreTest.IsSlideMasterOK(Me.Resources, presentation, countShapeDesign, 1, customLayout, countShapeLayout, 1)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnState
            End If

            ' Runs after IsSlideMasterOK and gets the same customLayout field; a
            ' ShowDialogAndStartAgain state from it stops PreTest before FinalTasks.
            returnState = CheckMask(Me.Resources, presentation, customLayout)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnState
            End If

            returnState = My.Component.PreTest.FinalTasks(Me.Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            _ex.ErrorNumber = enuExceptionNumber.AU2x8313_pretest_error
            Trace.TraceError("Error : " & _ex.ToString())
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw _ex
        End Try

        'EndTrace
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test Method"
    ''' <summary>
    ''' Test the assigned unit
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        'BeginTrace
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Test")

        Dim shape As PowerPointInterop.Shape = Nothing
        ' A fresh Result is created before any check so that every scoring path below fills the
        ' object the caller passed by reference.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' The index comes from shapeTitle, whose only hand-off in the shown code is the
            ' TagShapeOk call in PreTest, so that phase must have run first.
            shape = presentation.Slides(1).Shapes(shapeTitle.ShapeIndex)

            Dim textRange As OfficeCore.TextRange2 = Nothing
            ' A shape without a usable text frame makes this throw; the empty Catch leaves
            ' textRange as Nothing, which the next test treats as no shadow.
            Try
                textRange = shape.TextFrame2.TextRange
            Catch ex As Exception
            End Try

            ' OrElse keeps the Font access from running when textRange is Nothing; either case
            ' earns 0 with the Html_Response_SRF message.
            If textRange Is Nothing OrElse shape.TextFrame2.TextRange.Font.Shadow.Visible = OfficeCore.MsoTriState.msoFalse Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                ' Every scoring branch reports Ok as the phase state; the verdict is carried only
                ' by result.Score and result.Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Runs only after a visible shadow was found; a mixed shadow across the text gets 0
            ' with Html_Response_C before the exact values are compared.
            If ShapeSameStyle(shape) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Or is not short-circuited, so style and both offsets are always read; offsets are
            ' rounded to four decimals before the exact comparison, so OffsetX -15.02834 gives
            ' -15.0283 and passes while -15.02836 gives -15.0284 and fails.
            If shape.TextFrame2.TextRange.Font.Shadow.Style <> OfficeCore.MsoShadowStyle.msoShadowStyleOuterShadow Or _
                Math.Round(shape.TextFrame2.TextRange.Font.Shadow.OffsetX, 4) <> -15.0283 Or _
                Math.Round(shape.TextFrame2.TextRange.Font.Shadow.OffsetY, 4) <> 19.2353 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the shadow is visible, not rejected by ShapeSameStyle, an outer
            ' shadow and at both expected offsets.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            _ex.ErrorNumber = enuExceptionNumber.AU2x8313_test_error
            Trace.TraceError("Error : " & _ex.ToString())
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw _ex
        Finally
            ' Only the local COM reference is dropped; presentation and shapeTitle stay set until
            ' TestComplete.
            shape = Nothing
        End Try

        'EndTrace
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Returns False when the text's shadow style is mixed, or when it is an outer shadow whose
    ''' OffsetX and OffsetY both equal the value held in variable; any other combination returns
    ''' True.
    ''' </summary>
    Private Function ShapeSameStyle(ByVal shape As PowerPointInterop.Shape) As Boolean
        ' Held as a Double so it compares directly with the Single offsets read below.
        Dim variable As Double = -2147483648
        'BeginTrace
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "ShapeSameStyle")

        Try
            ' Checked first, so a mixed style returns False without the offsets being read.
            If shape.TextFrame2.TextRange.Font.Shadow.Style = OfficeCore.MsoShadowStyle.msoShadowStyleMixed Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "ShapeSameStyle", "False")
                Return False
            ElseIf shape.TextFrame2.TextRange.Font.Shadow.Style = OfficeCore.MsoShadowStyle.msoShadowStyleOuterShadow And shape.TextFrame2.TextRange.Font.Shadow.OffsetX = variable And shape.TextFrame2.TextRange.Font.Shadow.OffsetY = variable Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "ShapeSameStyle", "False")
                Return False
            Else
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "ShapeSameStyle", "True")
                Return True
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "ShapeSameStyle")
            Throw
        Catch ex As Exception
            Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ShapeSameStyle du point : " & Me.GetType().ToString, ex)
            _ex.ErrorNumber = enuExceptionNumber.AU2x8313_shapesamestyle_error
            Trace.TraceError("Error : " & _ex.ToString())
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "ShapeSameStyle")
            Throw _ex
        End Try
    End Function

    ''' <summary>
    ''' The parameters presentation and customLayout have the same names as fields and hide them
    ''' inside this body. Returns ShowDialogAndStartAgain when the expected shadow sits on the slide
    ''' master's third shape or on the layout's first shape, and Ok otherwise.
    ''' </summary>
    Private Function CheckMask(ByVal resourceManager As Client.Plugin.Base.V1.ResourceManager, ByVal presentation As PowerPointInterop.Presentation, ByVal customLayout As PowerPointInterop.CustomLayout) As AssignedUnit.ReadyState
        'BeginTrace
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "CheckMask")

        ' The warning content is built before any check and attached to every state returned, Ok
        ' included; only ShowDialogAndStartAgain is meant to display it.
        Dim messageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Try
            messageBoxContent.Message = resourceManager.GetStringValue("General_Message_N")
            messageBoxContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
            messageBoxContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
            messageBoxContent.Icon = System.Windows.Forms.MessageBoxIcon.Warning

            Dim tbrDesign As OfficeCore.TextRange2 = Nothing
            Dim tbrLayout As OfficeCore.TextRange2 = Nothing

            Try
                ' Shapes is indexed from 1, so this is the master's third shape; a master with
                ' fewer shapes or one without a text frame throws, and the empty Catch leaves
                ' tbrDesign as Nothing.
                tbrDesign = presentation.SlideMaster.Shapes(3).TextFrame2.TextRange
            Catch ex As Exception
            End Try

            Try
                ' Same guard for the layout's first shape, including the case where customLayout
                ' itself is Nothing.
                tbrLayout = customLayout.Shapes(1).TextFrame2.TextRange
            Catch ex As Exception
            End Try

            ' AndAlso skips the shadow reads when no text range was found; inside the parentheses
            ' And reads all three values. The rounding and the two expected offsets match those in
            ' Test.
            If Not tbrDesign Is Nothing AndAlso (presentation.SlideMaster.Shapes(3).TextFrame2.TextRange.Font.Shadow.Style = OfficeCore.MsoShadowStyle.msoShadowStyleOuterShadow And _
                Math.Round(presentation.SlideMaster.Shapes(3).TextFrame2.TextRange.Font.Shadow.OffsetX, 4) = -15.0283 And _
                Math.Round(presentation.SlideMaster.Shapes(3).TextFrame2.TextRange.Font.Shadow.OffsetY, 4) = 19.2353) Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
            ElseIf Not tbrLayout Is Nothing AndAlso (customLayout.Shapes(1).TextFrame2.TextRange.Font.Shadow.Style = OfficeCore.MsoShadowStyle.msoShadowStyleOuterShadow And _
                   Math.Round(customLayout.Shapes(1).TextFrame2.TextRange.Font.Shadow.OffsetX, 4) = -15.0283 And _
                   Math.Round(customLayout.Shapes(1).TextFrame2.TextRange.Font.Shadow.OffsetY, 4) = 19.2353) Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
            Else
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask", "OK")
                ' Returned when neither the master nor the layout carries that exact shadow.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, messageBoxContent)
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask")
            Throw
        Catch ex As Exception
            Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckMask", ex)
            _ex.ErrorNumber = enuExceptionNumber.AU2x8313_checkmask_error
            Trace.TraceError("Error : " & _ex.ToString())
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask")
            Throw _ex
        End Try
    End Function
#End Region

#Region "TestComplete method"
    ''' <summary>
    ''' Complete the test of the assigned unit, then restore global user parameters of the application
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'BeginTrace
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' A non-Ok result skips the presentation clean-up below, but userParameters is still
            ' restored on each such path.
            Dim returnState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' None gets an extra step that closes every file in the working and template
                ' folders before the parameters are restored.
                If returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Erreur fil rouge
                    ' On ferme tout
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' When that closing fails its state is returned in place of None; when it
                    ' succeeds the None state from CommonTasks is returned below.
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        'EndTrace
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)

                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnState
            End If

#Region "Presentation"
            ' Presentation settings are put back before the working file is closed.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' Close the released file
            Call My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
#End Region

            ' A non-Ok state here returns before the application settings restore and the folder
            ' clean-up that follow.
            returnState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnState
            End If

            ' Application settings are restored before every file in the working and template
            ' folders is closed.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            returnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnState
            End If

            ' Runs only after the folder clean-up returned Ok.
            Call My.Component.TestComplete.QuitAppForHiddenPresentation()

            returnState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'EndTrace
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            _ex.ErrorNumber = enuExceptionNumber.AU2x8313_testcomplete_error
            Trace.TraceError("Error : " & _ex.ToString())
            'EndTrace
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw _ex
        Finally
            ' Runs on every exit, early returns and exceptions included. commonTools is not
            ' created again elsewhere in the class, so InitComplete cannot run again on this
            ' instance after TestComplete.
            presentation = Nothing
            shapeTitle = Nothing
            customLayout = Nothing
            commonTools = Nothing
        End Try

        'EndTrace
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
