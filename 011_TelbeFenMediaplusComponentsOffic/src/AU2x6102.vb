' Sets up a PowerPoint exercise, grades whether the learner has shown the notes pane in normal
' view, then restores settings and closes files, over six lifecycle phases meant to run in order:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the application and
' captures the user's settings into userParameters. Init copies the exercise file and opens it
' into presentation. InitComplete hides the notes pane and saves, so the learner starts from a
' known state. PreTest checks the presentation again, Test scores it, and TestComplete restores
' userParameters, closes files and clears presentation.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Friend Class AU2x6102
    Inherits AssignedUnitModel


#Region "Variables"

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then used by Init and by every restore in
    ''' TestComplete, so PreInit must succeed past that call before those phases run or they receive
    ''' Nothing.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Opened in Init and read by InitComplete, PreTest and Test; TestComplete sets it back to
    ''' Nothing in its Finally block, so Test cannot run again without a new Init.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Assigned Unit's properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            ' A new Guid is built on each call, but it always parses the same literal, so every
            ' read compares equal.
            Return New System.Guid("{958D1F0D-039F-461d-9536-EF8692F86041}")
        End Get
    End Property

    ''' <summary>
    ''' Casts the inherited pioPaths field on each read, and the setter writes that same field, so
    ''' both names share one object; if pioPaths holds another type the cast throws, and the phase
    ''' methods wrap that error.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

    Public Overrides Function PreInit() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Dim state As ReadyState
        Dim appException As WindowsApplicationException
        ' Each check returns its non-Ok state at once, so a failure here skips everything after
        ' it, including the capture of userParameters.
        Try
            state = My.Component.PreInit.isApplicationInstalled(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If
            state = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If
            ' Runs before the settings are captured, so whatever it changes in the application
            ' comes before the saved snapshot.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)
            ' The settings are captured before FinalTasks, so a non-Ok state here still leaves
            ' userParameters set for TestComplete to restore.
            state = My.Component.PreInit.FinalTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Return MyBase.PreInit()
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            appException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU2x6102_PreInit_Error
            Trace.TraceError("Error : " & appException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw appException
        End Try
    End Function

    Public Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fileInfos As FileInfos
        Dim folderInfos As FolderInfos
        Try
            Dim state As ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return state
            End If
            ' Builds one copy job: the file named by File_SourceName_1 in Paths.SourceFilePath
            ' goes to the folder Paths(Resources) under the name File_DestinationName_1, which is
            ' then opened.
            folderInfos = New FolderInfos()
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)
            My.Component.ApplicationManager.Application.Activate()
            ' The arguments follow Presentations.Open(FileName, ReadOnly, Untitled, WithWindow):
            ' the copy opens editable, keeps its file name and gets a visible window.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' ActiveWindow is maximized only when Open returned a presentation, on the assumption
            ' that the window just opened is the active one.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If
            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException
            appException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU2x6102_Init_Error
            Trace.TraceError("Error : " & appException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw appException
        Finally
            folderInfos = Nothing
            fileInfos = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            My.Component.InitComplete.CommonTasks(presentation)
            ' Puts the window in normal view on slide 1, the view that Test later requires.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, False)
            ' ShowNotes is a toggle, so running it only while it is pressed hides the notes pane.
            ' The learner then starts with notes hidden, and Test passes only once they are shown.
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ShowNotes") Then
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ShowNotes")
            End If
            ' Saves after the view changes so the file on disk starts in this state.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Dim state As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return state
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException
            appException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU2x6102_InitComplete_Error
            Trace.TraceError("Error : " & appException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw appException
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim state As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
            ' The application is activated before the presentation is fetched and checked, and
            ' each later check returns its non-Ok state at once.
            My.Component.ApplicationManager.Activate(False)
            state = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
            state = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
            state = My.Component.PreTest.TagOk(Resources, presentation)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
            state = My.Component.PreTest.FinalTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException
            appException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU2x6102_PreTest_Error
            Trace.TraceError("Error : " & appException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw appException
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim commonTools As New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' The ByRef result is replaced before any check, so the caller never sees a Result from an
        ' earlier run. Every grading path returns Ok; the grade travels in result.
        result = New Result()
        Try
            ' And binds tighter than OrElse, so this reads "slide show running" OrElse ("normal
            ' view" And "outline pressed"). And evaluates both operands, so GetPressedMso is still
            ' queried when the view is not normal. For example, a running slide show or an outline
            ' shown in normal view both give Html_Response_B with score 0.
            If commonTools.getSlideShowWindowPresentation(presentation) IsNot Nothing OrElse presentation.Windows(1).ViewType = PpViewType.ppViewNormal And My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewOutlineViewPowerPoint") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Any other non-normal view, such as slide sorter, also gets Html_Response_B; only
            ' normal view without the outline goes on to the notes check.
            If presentation.Windows(1).ViewType <> PpViewType.ppViewNormal Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' In normal view with the notes pane still hidden, as InitComplete left it, the
            ' learner gets Html_Response_A and score 0.
            If Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ShowNotes") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when every earlier branch was skipped: no slide show, normal view, no
            ' outline and notes shown.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException
            appException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU2x6102_Test_Error
            Trace.TraceError("Error : " & appException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw appException
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim state As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only the None state tries to close the files in both the destination and
                ' template folders; other non-Ok states skip that. Either way the application
                ' settings are restored before returning.
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        ' A failed close returns the close state, not the original one; a
                        ' successful close still returns the original non-Ok state.
                        Return closeState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
            ' Presentation-level settings are restored while the working file is still open,
            ' before window 1's file is closed.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
            ' Application settings are restored only after the other files close; a non-Ok
            ' CloseOtherFiles returns before this call and before the folder cleanup.
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
            My.Component.TestComplete.QuitAppForHiddenPresentation()
            state = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException
            appException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU2x6102_TestComplete_Error
            Trace.TraceError("Error : " & appException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw appException
        Finally
            ' Cleared on every exit, including early returns and exceptions, so presentation never
            ' outlives one lifecycle.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function


    ''' <summary>
    ''' One error number per phase, consecutive in method order, set on ErrorNumber when a phase
    ''' wraps an unexpected exception.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6102_PreInit_Error = 22492410
        AU2x6102_Init_Error = 22492411
        AU2x6102_InitComplete_Error = 22492412
        AU2x6102_PreTest_Error = 22492413
        AU2x6102_Test_Error = 22492414
        AU2x6102_TestComplete_Error = 22492415
    End Enum

End Class
