' Runs one graded PowerPoint exercise through a fixed lifecycle: PreInit checks the environment
' and saves user settings, Init copies a source presentation to a working folder and opens it, and
' InitComplete prepares a slide, saves, and removes a chart template file. PreTest validates the
' presentation, Test scores 100 or 0 depending on whether that template file exists again, and
' TestComplete restores settings, closes files and deletes the template. The phases share the
' userParameters and presentation fields, so they rely on being called in that order. Every phase
' returns the first non-Ok ReadyState it meets, rethrows WindowsApplicationException unchanged,
' and wraps any other exception with a phase-specific error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Microsoft.Office.Core

Friend Class AU2x6406
    Inherits AssignedUnitModel

#Region "Variables"
    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication; Init, InitComplete and TestComplete read it, so
    ''' PreInit must run first for it to hold the saved settings.
    ''' </summary>
    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set by Init when the working copy is opened; later phases read it, and TestComplete's
    ''' Finally block clears it on every exit.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Supplies every location used below: the source file path, the destination folder (indexed by
    ''' Resources), the working file, the template folder and the app data template path.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' One consecutive error number per lifecycle phase, assigned to the wrapping
    ''' WindowsApplicationException in that phase's generic catch so a logged error identifies the
    ''' phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6406_PreInit_Error = 22492827
        AU2x6406_Init_Error = 22492828
        AU2x6406_InitComplete_Error = 22492829
        AU2x6406_PreTest_Error = 22492830
        AU2x6406_Test_Error = 22492831
        AU2x6406_TestComplete_Error = 22492832
    End Enum

    ''' <summary>
    ''' Checks run in sequence; the first check whose ReadyState is not Ok is returned as is, and
    ''' MyBase.PreInit is reached only when all of them pass.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Dim oRes As AssignedUnit.ReadyState
        Try
            oRes = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oRes
            End If

            oRes = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oRes
            End If

            ' Runs before SaveParamApplication, so the shared setup is done by the time the user's
            ' application settings are captured.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' The settings captured here are given back by RestoreParamApplication in
            ' TestComplete, on its normal path and on its early-failure path.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            oRes = My.Component.PreInit.FinalTasks(Me.Resources)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oRes
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exc = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6406_PreInit_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw exc
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens it in PowerPoint, then records
    ''' presentation settings; a non-Ok result from CommonTasks stops the phase before any file is
    ''' copied.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Try
            Dim oRes As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)

            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return oRes
            End If

            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos()

            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder is the Paths value indexed by Resources; TestComplete passes
            ' the same expression to CloseAllFilesInJalralorFolders.
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Source and destination file names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1; the destination name is used again below to build the
            ' working file path and in PreTest.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            ' Activates the application before opening the presentation, so the window that
            ' ActiveWindow returns below is PowerPoint's.
            My.Component.ApplicationManager.Application.Activate()

            ' The tri-state arguments map to PowerPoint's ReadOnly, Untitled and WithWindow
            ' parameters: the copy opens editable, keeps its file name, and is shown in a window.
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation.
            If Me.presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Needs userParameters from PreInit and runs after the presentation is open.
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6406_Init_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw exc
        Finally
            ' Runs on every exit, including a rethrow, releasing the local file and folder
            ' descriptors.
            oFolderInfos = Nothing
            oFileInfos = Nothing
        End Try
        ' Only the successful path reaches this call into the base Init.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            ' Operates on the presentation opened in Init, so Init must have run first.
            My.Component.InitComplete.CommonTasks(Me.presentation)

            ' Slide index 4 is the same value later passed to TagShapes and to PreTest's
            ' ObjectDeletedOrAdded check.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            ' Runs PowerPoint's built-in Save command on the active presentation, so the prepared
            ' slide and tagged shapes are written to the working file before the learner starts.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Removing the chart template after saving means any such file found by Test appeared
            ' after this point.
            Me.DeleteGraphModel()

            Dim oRes As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return oRes
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6406_InitComplete_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw exc
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each validation returns a ReadyState; the first non-Ok one ends the phase, and checks after
    ''' it do not run.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim oRes As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oRes
            End If

            ' Brings the application forward before the presentation checks that follow.
            My.Component.ApplicationManager.Activate(False)

            oRes = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oRes
            End If

            oRes = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oRes
            End If

            oRes = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oRes
            End If

            ' The counts 5 and 1 and the name "JALRALOR2" are passed as given; how they are
            ' compared is decided inside the PreTest helpers.
            oRes = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 5)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oRes
            End If

            ' Uses slide index 4 again, and takes the object name from the base resource value
            ' Var_ObjectName1 rather than from GetStringValue.
            oRes = My.Component.PreTest.ObjectDeletedOrAdded(Me.Resources, Me.presentation, 4, "JALRALOR2", True, 1, Me.Resources.GetBaseStringValue("Var_ObjectName1"))
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oRes
            End If

            ' Runs after the structural checks above, so the chart series are examined only once
            ' the presentation, tags, slides and objects have passed.
            oRes = My.Component.PreTest.SeriesGraph(Me.Resources, Me.presentation, Me.Paths)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oRes
            End If

            oRes = My.Component.PreTest.FinalTasks(Me.Resources)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oRes
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exc = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6406_PreTest_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw exc
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The caller's result is replaced with a new Result on entry, and both outcomes return
    ''' ReadyState Ok: the score, not the ready state, carries the grade.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' The path is built exactly as in DeleteGraphModel; changing one without the other
            ' would make the test look for a different file than the one cleaned up.
            If Not IO.File.Exists(IO.Path.Combine(Me.Paths.AppDataTemplatePath, "Charts\JALRALOR.crtx")) Then
                ' Missing template file: score 0 with the Html_Response_A message, and the method
                ' returns at once, so the score-100 lines below are skipped.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the file exists: score 100 with the resource's well-done message.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exc = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6406_Test_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw exc
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' On the normal path, presentation settings are restored before the working file is closed,
    ''' and application settings are restored before the folder files are closed; the template file
    ''' is deleted before the application is quit.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim oRes As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None rather than another non-Ok state, files in the
                ' working and template folders are still closed. If that also fails, its result is
                ' returned instead of oRes, after application settings are restored.
                If oRes.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oRes2 As AssignedUnit.ReadyState
                    oRes2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oRes2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oRes2
                    End If
                End If
                ' Reached for any non-Ok state from CommonTasks, so the user's application
                ' settings are given back even when the phase stops early.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oRes
            End If

            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            ' Closes the working file through the helper with argument 1, then checks for any
            ' other open files.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oRes = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oRes
            End If

            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' Same folder pair as the None branch above: the Paths value indexed by Resources and
            ' the template folder.
            oRes = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oRes
            End If

            ' Deleted again here so the chart template does not remain after the exercise, whether
            ' or not the learner created it.
            Me.DeleteGraphModel()

            ' Runs after all files are closed and the template is removed.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            oRes = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oRes
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x6406_TestComplete_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw exc
        Finally
            ' Finally also runs on the early Return statements, so the presentation reference is
            ' cleared on every exit from this phase.
            Me.presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#Region "Services"

    ''' <summary>
    ''' Removes the chart template from the app data Charts folder if present. Any exception is
    ''' caught and passed only to FinTrace with its text, so a failed delete never aborts
    ''' InitComplete or TestComplete.
    ''' </summary>
    Private Sub DeleteGraphModel()
        Tracehelp.DebutTrace(Me.GetType().ToString, "DeleteGraphModel")
        Try
            If IO.File.Exists(IO.Path.Combine(Me.Paths.AppDataTemplatePath, "Charts\JALRALOR.crtx")) Then
                IO.File.Delete(IO.Path.Combine(Me.Paths.AppDataTemplatePath, "Charts\JALRALOR.crtx"))
            End If
            Tracehelp.FinTrace(Me.GetType().ToString, "DeleteGraphModel", "OK")
        Catch ex As Exception
            Tracehelp.FinTrace(Me.GetType().ToString, "DeleteGraphModel", "Error :" & ex.ToString)
        End Try
    End Sub
#End Region

End Class
