' Runs one PowerPoint exercise through the plug-in's phases: PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. PreInit checks the application and saves its settings. Init copies a
' template file into the working folder and opens it, and InitComplete tags the shapes on slide 1
' and saves the file. PreTest finds the presentation again, validates it and locates the tagged
' rectangle, and Test scores that rectangle's height and width against a size that depends on the
' region. TestComplete restores the saved settings and closes files. The phases share
' savedParameters, currentPresentation and returnShape, so they must run in that order on the same
' instance.
Option Strict On
Option Explicit On
Option Infer On
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports System.IO
Imports System.Threading
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Friend Class AU2x8306
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase's catch block stamps wrapped exceptions with its own code from this list, so the
    ''' ErrorNumber shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8306_preinit_error = 74531711
        AU2x8306_init_error = 74531712
        AU2x8306_initcomplete_error = 74531713
        AU2x8306_pretest_error = 74531714
        AU2x8306_test_error = 74531715
        AU2x8306_testcomplete_error = 74531716
        AU2x8306_isformdeleted306_error = 74531717
    End Enum

    ''' <summary>
    ''' Filled by PreInit from the application settings, passed to Init for the presentation
    ''' settings, and handed back in TestComplete on both its normal path and its early-exit path.
    ''' </summary>
    Dim savedParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in PreTest by CheckPresentationShape; Test reads its ShapeIndex to pick the rectangle it
    ''' measures, so Test needs a PreTest that got past that call.
    ''' </summary>
    Dim returnShape As Tag.ShapeState
    ''' <summary>
    ''' Helper that finds the tagged rectangle in PreTest; cleared with the other fields at the end
    ''' of a TestComplete that gets through.
    ''' </summary>
    Dim shapeTag As New Tools.Tag
    ''' <summary>
    ''' Assigned in Init from openFile and may stay Nothing if the file did not open; PreTest hands
    ''' it to GetPresentation and the validation steps, and Test reads its slide 1 directly.
    ''' </summary>
    Dim currentPresentation As Presentation = Nothing

#Region "Public"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Re-types the base pioPaths as Component.Paths; the CType throws if the stored object is of
    ''' another type. Indexed with Resources, it gives the folder that Init copies into and that
    ''' TestComplete closes files in.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Inherited"

    ''' <summary>
    ''' Runs its checks in a fixed order, and the first check that is not Ok returns its ReadyState
    ''' as is; the base PreInit is only reached when all checked steps pass.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' check if application is installed
            result = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            End If

            ' check if dialog box are closed
            result = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            End If

            ' Pre Initiatization
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' save parameter application
            savedParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' Tasks common to all units: close other files, delete JALRALOR files in My Documents Folder , ...
            result = My.Component.PreInit.FinalTasks(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation " & _
                                                       "de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x8306_preinit_error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw exp
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' The fixed order is common tasks, then copying the template into the working folder, then
    ''' opening the copy, then saving the presentation settings. A copy that fails throws and is
    ''' wrapped with the init error code.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it whichever way the method
        ' leaves.
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tasks common to all units - Delete filr from jalralor folder - reset apps ...
            result = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return result
            End If

            '' initialization specific to the unit : Copy file from template To jalralor folder
            Dim folderInfo As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos() _
                With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Me.Resources)}
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                          Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfos)
            ' The second argument is passed as False; the file list holds just the one entry added
            ' above.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo, False)

            '' set focus to application main window
            My.Component.ApplicationManager.Application.Activate()

            '' initialization specific to the unit : open File : File_DestinationName_1
            currentPresentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            ' The window is maximized only when a presentation came back; a Nothing result is
            ' still stored and only shows up as a problem in later phases.
            If currentPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            '' save parameters presentation
            My.Component.Init.SaveParamPresentation(savedParameters)

            ' Tasks common to all units: close other files, delete JALRALOR files in My Documents Folder , ...
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.savedParameters)
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation " & _
                                                      "de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x8306_init_error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw exp
        Finally
            fileInfos = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened copy: common clean-up on currentPresentation, then slide 1 in normal
    ''' view, then tagging of slide 1's shapes, then a save so the file on disk carries the tags.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            '' Tasks common to all units - Remove Movies,Sounds,Shapes - Remove WaterMark - Remove Macros - Reset Ellipse ...
            My.Component.InitComplete.CommonTasks(Me.currentPresentation)

            '' Project specific initialization
            '' Activates White Slide 1 In Current View
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            '' Tags the shapes of slide 1
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            '' Save the active presentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tasks common to all units: close other files, delete JALRALOR files in My Documents Folder , ...
            result = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return result
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation " & _
                                                      "de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x8306_initcomplete_error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw exp
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check returns its first non-Ok state at once. The order matters: the presentation must
    ''' be found and active before the tag, slide-count and shape checks read it.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tasks common to all units - close othes file - reset power point preferences
            result = My.Component.PreTest.CommonTasks(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            '' set focus to application main window
            My.Component.ApplicationManager.Activate(False)

            ' Get presentation in application active windows SendMessage
            result = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.currentPresentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            '' checks if document Is the Active window
            result = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.currentPresentation)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            '' checks if tag is ok
            result = My.Component.PreTest.TagOk(Me.Resources, Me.currentPresentation)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' check if number of slide = 4
            result = My.Component.PreTest.SlidesOk(Me.Resources, Me.currentPresentation, 4)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' Looks on slide 1 for the shape tagged with the Var_TagRectangle value; the result
            ' goes into returnShape, which the deleted and grouped checks and Test all use.
            returnShape = shapeTag.CheckPresentationShape(Me.currentPresentation, _
                                                         1, _
                                                         Me.Resources.GetStringValue("Var_TagRectangle"), True)

            '' checks if shape is deleted Or Not
            result = My.Component.PreTest.IsFormDeleted(Me.Resources, Me.currentPresentation, 1, returnShape, MsoAutoShapeType.msoShapeRectangle)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            '' checks if shape is copied
            result = My.Component.PreTest.IsFormCopied(Me.Resources, Me.currentPresentation, 1, _
                                                       Me.Resources.GetStringValue("Var_TagRectangle"))
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' check if shape is grouped or not
            result = My.Component.PreTest.IsFormGrouped(Me.Resources, Me.currentPresentation, 1, returnShape)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

            ' Tasks common to all units - minimize application - display slide show dialog
            result = My.Component.PreTest.FinalTasks(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test " & _
                                                      "de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x8306_pretest_error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw exp
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' A wrong size is a normal result, not a failure: it sets Score 0 and a message and still
    ''' returns Ok. Only exceptions stop the phase.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) _
     As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Test")
        ' A fresh Result is assigned before the Try, so the caller's ByRef variable is replaced
        ' even if an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            Dim size As Double
            ' The expected size depends only on whether the current region uses the metric system;
            ' the same value is required for both height and width.
            If System.Globalization.RegionInfo.CurrentRegion.IsMetric Then
                ' Metric
                size = 56.693
            Else
                ' Not Metric
                size = 57.6
            End If

            ' Height is checked before width, so a shape wrong in both gets the Html_Response_SRF
            ' message. Values are rounded to 3 decimals: in a metric region 56.6934 rounds to
            ' 56.693 and passes, while 56.6936 becomes 56.694 and fails.
            If System.Math.Round(currentPresentation.Slides(1).Shapes(returnShape.ShapeIndex).Height, 3) <> size Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf System.Math.Round(currentPresentation.Slides(1).Shapes(returnShape.ShapeIndex).Width, 3) <> size Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '' TEST OK:
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                                  Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x8306_test_error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw exp
        Finally
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Most steps return their first non-Ok state. The normal path restores the presentation
    ''' settings, closes the working file, closes the other files, restores the application
    ''' settings, closes the files in the working folders, quits the application used for the hidden
    ''' presentation and runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tasks common to all units - close Paths.HiddenPresentation , Normal powerpoint application is active
            result = My.Component.TestComplete.CommonTasks(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks gets an extra attempt to close the folders' files;
                ' if that fails, its state is returned instead of the original one.
                If result.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), _
                                                                                 Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        ' The application settings are restored on every early exit from
                        ' CommonTasks, whether or not the extra close was tried.
                        My.Component.TestComplete.RestoreParamApplication(Me.savedParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(Me.savedParameters)
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            '' Restaure presenation user parameters
            My.Component.TestComplete.RestoreParamPresentation(savedParameters)

            '' Close the working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '' Close all opened files except workingFile/ presentation page 4
            result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            '' Restore application user paramaters
            My.Component.TestComplete.RestoreParamApplication(savedParameters)

            ' Tasks common to all units - stops macro execution - close all opened files
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), _
                                                                         Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            '' Quit Powerpoint Application for Hidden Presentation
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Tasks common to all units: close test off application, Fin Hidden Presentation, delete files in JALRALOR folder, restart computer ...
            result = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                + Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x8306_testcomplete_error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw exp
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        currentPresentation = Nothing
        ' Clearing shapeTag means the same instance would need a new Tag before
        ' CheckPresentationShape could run again.
        shapeTag = Nothing
        returnShape = Nothing
        ' The fields are cleared first so the collection can reclaim the objects they held; the
        ' thread then pauses 500 ms before the base TestComplete runs.
        GC.Collect()
        Thread.Sleep(500)

        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Private"

#End Region

End Class
