' Runs one PowerPoint exercise through a fixed series of phases. PreInit checks the application
' and saves its settings. Init copies a source presentation into a working folder and opens that
' copy maximized. InitComplete prepares and tags slide 4 and saves, PreTest validates the
' presentation, Test scores the user's shape selection, and TestComplete restores settings and
' closes files. The phases share userParameters (captured in PreInit, restored in TestComplete)
' and presentation (opened in Init, read by later phases, cleared at the end). Each phase stops at
' the first helper that returns a non-Ok ReadyState, rethrows WindowsApplicationException as is,
' wraps every other exception with a phase-specific error number, and on full success returns the
' base class result, except Test, which returns its own Ok state.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1


''' <summary>
''' Assigned unit whose phases depend on being called in order, because InitComplete, PreTest, Test
''' and TestComplete read the fields that PreInit and Init fill in.
''' </summary>
Friend Class AU2x6402
    Inherits AssignedUnitModel

#Region "enum"

    ''' <summary>
    ''' Error numbers set on the wrapped exception in each phase's general catch block. They run
    ''' consecutively in phase order, so each phase has exactly one code.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6402_PreInit_Error = 22492800
        AU2x6402_Init_Error = 22492801
        AU2x6402_InitComplete_Error = 22492802
        AU2x6402_PreTest_Error = 22492803
        AU2x6402_Test_Error = 22492804
        AU2x6402_TestComplete_Error = 22492805
    End Enum

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Settings returned by SaveParamApplication in PreInit. Init passes them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands them back to
    ''' RestoreParamPresentation and RestoreParamApplication. It stays Nothing if PreInit returns
    ''' before the save step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' The working copy opened in Init and passed to InitComplete, PreTest and Test. TestComplete
    ''' resets it to Nothing in its Finally block, so it is cleared whether that phase returns
    ''' early, succeeds or throws.
    ''' </summary>
    Private presentation As Presentation = Nothing

#End Region

#Region "Construtors"

#End Region

#Region "Property"

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member and casts the stored base pioPaths to Component.Paths on every read.
    ''' CType throws InvalidCastException if the stored object is some other type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Checks that the application is installed and that no dialog box is open, then runs the
    ''' common tasks, saves the settings and runs the final tasks. If either check fails, the method
    ''' returns before the settings are saved, so userParameters keeps its previous value.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oException As WindowsApplicationException
        Try
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed((Resources))
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            ' Captured after both checks pass so that TestComplete has these values to restore.
            userParameters = My.Component.PreInit.SaveParamApplication((Resources))

            oReadyState = My.Component.PreInit.FinalTasks((Resources))
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

        Catch oWindowsApplicationException As WindowsApplicationException

            ' A plain Throw keeps the stack trace and the error number the helper already set,
            ' instead of wrapping the exception a second time.
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch oException2 As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException. That exception gets the PreInit code and is logged
            ' through Trace.TraceError before it is thrown.
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), oException2)

            oException.ErrorNumber = AU2x6402.enuExceptionNumber.AU2x6402_PreInit_Error

            Trace.TraceError("Error : " & oException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw oException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when the install check, the dialog check and FinalTasks all returned Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' After the common tasks, copies the source file named by resource File_SourceName_1 into the
    ''' working folder as File_DestinationName_1. It then opens that copy, not the source, maximizes
    ''' its window and saves the presentation-level settings.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)

            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return oReadyState
            End If

            ' The folder descriptor pairs the source folder with the working folder and lists the
            ' single file to copy under its new name.
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()
            ' The PowerPoint Open arguments mean: not read-only, not untitled, and with a window.
            ' The file keeps its working-copy name, so the Save in InitComplete writes back to
            ' this copy.
            presentation = DirectCast(My.Component.ApplicationManager.Application, _Application).Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            If (Not presentation Is Nothing) Then
                ' Maximizes ActiveWindow, which assumes the window just opened is the active one.
                ' The step is skipped when Open returned Nothing.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch oWindowsApplicationException As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch oException2 As Exception
            Dim oException As WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oException2)

            oException.ErrorNumber = AU2x6402.enuExceptionNumber.AU2x6402_Init_Error

            Trace.TraceError("Error : " & oException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw oException
        Finally
            ' Clears the locals on every exit path: success, early return or exception.
            oFolderInfos = Nothing
            oFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Runs the common tasks on the opened presentation, shows slide 4 in normal view, tags the
    ''' shapes on slide 4 and saves, so the tags are stored in the working file before the user
    ''' starts.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            My.Component.InitComplete.CommonTasks(presentation)

            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 4, True)
            ' Tags ActivePresentation rather than the presentation field, so this relies on the
            ' working copy still being the active presentation.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            ' ExecuteMso runs PowerPoint's built-in Save command on the active presentation.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim oReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return oReadyState
            End If

        Catch oWindowsApplicationException As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch oException2 As Exception
            Dim oException As WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oException2)

            oException.ErrorNumber = AU2x6402.enuExceptionNumber.AU2x6402_InitComplete_Error

            Trace.TraceError("Error : " & oException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw oException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the validations in a fixed order. The first non-Ok ReadyState ends the phase, so later
    ''' checks such as SeriesGraph run only when every earlier one passed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' The application is brought forward before the presentation is located and checked
            ' for being active.
            My.Component.ApplicationManager.Activate(False)
            oReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If


            ' Checks slide 4 using the same tag value that Test compares against, together with
            ' the object name read from base resource Var_ObjectName1.
            oReadyState = My.Component.PreTest.ObjectDeletedOrAdded(Resources, presentation, 4, "JALRALOR2", True, 1, Resources.GetBaseStringValue("Var_ObjectName1"))
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If


            oReadyState = My.Component.PreTest.SeriesGraph(Resources, presentation, Paths)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.FinalTasks(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

        Catch oWindowsApplicationException As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch oException2 As Exception
            Dim oException As WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), oException2)

            oException.ErrorNumber = AU2x6402.enuExceptionNumber.AU2x6402_PreTest_Error

            Trace.TraceError("Error : " & oException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw oException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the current selection. result is always replaced with a new Result, and the method
    ''' returns an Ok ReadyState both for a right and a wrong answer. A wrong answer shows up only
    ''' as Score 0 with message Html_Response_A. For example, two selected shapes give Score 0,
    ''' while one selected shape tagged JALRALOR2 gives Score 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Used only to detect a slide show window for the presentation.
        Dim oCommon As Tools.Common = New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType().ToString, "Test")
        result = New AssignedUnit.Result

        Try
            Try
                ' While a slide show is running, the selection is not read, and the answer is
                ' Html_Response_A. Score is not set here, so it keeps whatever value a new Result
                ' starts with.
                If (Not oCommon.getSlideShowWindowPresentation(presentation) Is Nothing) Then
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Anything other than a shape selection, such as text or no selection, counts as
                ' wrong.
                If (My.Component.ApplicationManager.Application.ActiveWindow.Selection.Type <> PpSelectionType.ppSelectionShapes) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Only one shape may be selected, and its Identite tag is read only then. The
                ' expected value must match the one passed to ObjectDeletedOrAdded in PreTest.
                If (My.Component.ApplicationManager.Application.ActiveWindow.Selection.ShapeRange.Count <> 1 OrElse My.Component.ApplicationManager.Application.ActiveWindow.Selection.ShapeRange.Tags("Identite") <> "JALRALOR2") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As ArgumentOutOfRangeException
                ' Only ArgumentOutOfRangeException from these checks is graded as a wrong answer.
                ' Every other exception goes to the outer handlers and is rethrown.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            ' S'il n'y a eu aucune erreur
            result.Score = 100
            ' Reached only when no slide show is running and exactly one shape with the expected
            ' tag is selected.
            result.Message = Resources.HtmlWellDone

        Catch oWindowsApplicationException As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch oException2 As Exception
            Dim oException As WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), oException2)

            oException.ErrorNumber = AU2x6402.enuExceptionNumber.AU2x6402_Test_Error

            Trace.TraceError("Error : " & oException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw oException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Returns Ok directly and does not call the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the settings and closes files. When CommonTasks is not Ok, application settings are
    ''' restored and the method returns at once. Otherwise the order is: presentation settings,
    ''' working file, other open files, application settings, files in the working and template
    ''' folders, quitting the application, then the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' A None state first tries to close every file in the working and template
                ' folders. If that fails, its state is returned. If it succeeds, the original None
                ' is returned. For example, CommonTasks None and a close result of Ok means the
                ' method returns None after restoring settings.
                If (oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim oCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' When this step is not Ok, the method returns before RestoreParamApplication and the
            ' folder cleanup run.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Runs after the folder cleanup, as the last step before the final tasks.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

        Catch oWindowsApplicationException As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch oException2 As Exception
            Dim oException As WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), oException2)

            oException.ErrorNumber = AU2x6402.enuExceptionNumber.AU2x6402_TestComplete_Error

            Trace.TraceError("Error : " & oException.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw oException
        Finally
            ' Clears the field on every exit, including early returns and rethrown exceptions.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only when CommonTasks, CloseOtherFiles, the folder cleanup and FinalTasks all
        ' returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region
End Class
