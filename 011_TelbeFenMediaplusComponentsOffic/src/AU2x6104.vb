' Runs one PowerPoint exercise through the lifecycle that AssignedUnitModel defines. PreInit
' checks the application and saves the user's settings. Init copies the exercise file into the
' working folder and opens the copy. InitComplete resets that copy to slide 1 at 100% zoom and
' saves it. PreTest confirms the presentation is still open and usable, Test grades the window's
' view and zoom, and TestComplete closes files and restores settings. The userParameters and
' presentation fields carry state from one phase to the next, so the phases must run in that
' order; each phase returns the first non-Ok ReadyState it meets and otherwise ends with the base
' class result.
#Region " Imports "

Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

#End Region

Friend Class AU2x6104
    Inherits AssignedUnitModel

#Region " Enumération "

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException raised when a phase fails with any
    ''' other exception type; there is one per phase, so the number in a trace tells which phase
    ''' failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6104_PreInit_Error = 22492422
        AU2x6104_Init_Error = 22492423
        AU2x6104_InitComplete_Error = 22492424
        AU2x6104_PreTest_Error = 22492425
        AU2x6104_Test_Error = 22492426
        AU2x6104_TestComplete_Error = 22492427
    End Enum

#End Region

#Region " Attributes/Properties "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Filled in PreInit by SaveParamApplication, extended in Init by SaveParamPresentation, and
    ''' handed back to the restore calls in TestComplete, so PreInit must have run before Init uses
    ''' it.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' The opened working copy: set when Init opens it, passed to GetPresentation in PreTest, read
    ''' by Test, and cleared in TestComplete's Finally block.
    ''' </summary>
    Private presentation As Presentation = Nothing
    ''' <summary>
    ''' Shadows hides the inherited Paths member, so code in this class sees the PowerPoint-specific
    ''' Paths type, which is kept in pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Function "

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace with the same name, so each DebutTrace has a
        ' matching end trace, even when an error is rethrown.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim rdyReady As ReadyState
        Try
            ' The checks run in order, and the first non-Ok state goes back to the caller
            ' unchanged, so no setup happens unless PowerPoint is installed and no dialog box is
            ' open.
            rdyReady = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdyReady
            End If
            rdyReady = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdyReady
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            ' Captures the user's application settings before the exercise changes anything;
            ' TestComplete restores them from this field.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            rdyReady = My.Component.PreInit.FinalTasks(Me.Resources)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdyReady
            End If

        Catch ex As WindowsApplicationException
            ' Errors that are already wrapped are rethrown with Throw, which keeps their number
            ' and stack trace; only other exception types are wrapped below with this phase's
            ' number.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x6104_PreInit_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw AppEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok; the base class then supplies the final state.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfo As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim foldersInfo As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            Dim rdyReady As Client.Plugin.Base.AssignedUnit.ReadyState
            rdyReady = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return rdyReady
            End If
            ' Describes a single copy from File_SourceName_1 in the source folder to
            ' File_DestinationName_1 in the working folder; the presentation opened below is that
            ' copy, not the source.
            foldersInfo = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            foldersInfo.SourceFolder = Me.Paths.SourceFilePath
            foldersInfo.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            fileInfo = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            foldersInfo.FileInfosList.Add(fileInfo)
            FileSystem.FileCopy(foldersInfo, False)

            'Value presentation
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy using the same destination resource name as the copy step, so the two
            ' must agree; False goes to the ReadOnly argument, so the file opens for editing.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), False)
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Relies on userParameters having been filled by PreInit; presentation settings are
            ' added only once the copy is open.
            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x6104_Init_Error
            Trace.TraceError("Error : " + AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppEx
        Finally
            foldersInfo = Nothing
            fileInfo = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Puts the copy into a known starting state: normal view on slide 1, zoom 100, nothing
            ' selected, then saved. Test measures the user's change against this state.
            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, False)
            ' Slide 1 needs at least one shape, because Shapes(1) throws otherwise and the phase
            ' then fails with the InitComplete error number; the selection is cleared two lines
            ' below.
            My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(1).Select()
            ' Zoom 100 is the starting value, and Test awards full marks only when it reads 50, so
            ' a file the user has not touched gets Html_Response_A.
            presentation.Windows.Item(1).View.Zoom = 100
            My.Component.ApplicationManager.Application.ActiveWindow.Selection.Unselect()
            ' Saves through the ribbon FileSave command, so the reset state is stored in the
            ' working copy.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim rdyReady As Client.Plugin.Base.AssignedUnit.ReadyState
            rdyReady = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rdyReady
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x6104_InitComplete_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw AppEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim rdyReady As ReadyState
            ' Checks go from the application down to the file: the working presentation must be
            ' found, active, carry the expected tag and pass SlidesOk with a count of 3. The first
            ' failure is returned and the later checks are skipped.
            rdyReady = My.Component.PreTest.CommonTasks(Me.Resources)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdyReady
            End If
            My.Component.ApplicationManager.Activate(False)
            rdyReady = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdyReady
            End If
            rdyReady = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdyReady
            End If
            rdyReady = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdyReady
            End If
            rdyReady = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 3)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdyReady
            End If
            rdyReady = My.Component.PreTest.FinalTasks(Me.Resources)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdyReady
            End If


        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x6104_PreTest_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw AppEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim cmn As New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is assigned before any check, so the caller's reference is replaced even
        ' when an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' And binds tighter than OrElse here, so the test reads: a slide show window exists
            ' for the presentation, or the first window is in normal view with the outline view
            ' button pressed. Because And does not short-circuit, GetPressedMso is called whenever
            ' no slide show window is found.
            If Not cmn.getSlideShowWindowPresentation(presentation) Is Nothing _
            OrElse presentation.Windows.Item(1).ViewType = PpViewType.ppViewNormal And My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewOutlineViewPowerPoint") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' Failing answers still return Ok, because the ReadyState only reports that
                ' grading ran; the score and message hold the verdict.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf presentation.Windows.Item(1).ViewType <> PpViewType.ppViewNormal Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf presentation.Windows.Item(1).View.Zoom <> 50 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                ' Unlike the failure branches, this branch does not return; it falls through to
                ' the "Ok" trace after the Try block.
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x6104_Test_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw AppEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only from the Else branch that scored 100.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim rdyReady As ReadyState
            ' If CommonTasks is not Ok, application settings are restored and its state is
            ' returned. A None state first tries to close every file in the working and template
            ' folders, and if that close is not Ok, its state is returned instead.
            rdyReady = My.Component.TestComplete.CommonTasks(Me.Resources)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If rdyReady.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim rdyReadyReturn As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If rdyReadyReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rdyReadyReturn
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdyReady
            End If
            ' On the normal path, presentation settings are restored first and application
            ' settings later, the reverse of the order in which PreInit and Init saved them.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            rdyReady = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdyReady
            End If
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            ' The folder-wide close runs after application settings are restored and before the
            ' application quits, so no file from the working or template folder is left open.
            rdyReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdyReady
            End If
            My.Component.TestComplete.QuitAppForHiddenPresentation()
            rdyReady = My.Component.TestComplete.FinalTasks(Me.Resources, Paths)
            If rdyReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdyReady
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU2x6104_TestComplete_Error
            Trace.TraceError("Error : " + AppEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw AppEx
        Finally
            ' Finally runs on every exit, including the early returns and the exceptions, so the
            ' presentation reference never outlives TestComplete.
            Me.presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
