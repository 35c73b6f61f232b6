' Runs one graded PowerPoint exercise through the host's fixed phases, each overriding
' AssignedUnitModel: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks
' that the application is ready and saves the user's application settings. Init copies the
' exercise file into the working folder and opens it, and InitComplete tags the shapes on slide 2
' and saves. PreTest checks the presentation can still be graded, Test scores the table style, and
' TestComplete restores settings and closes everything. State passes between phases only through
' the userParameters and presentation fields, so the phases must run in this order.
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component

Friend Class AU2x6409
	Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase; only the first has an explicit
    ''' value, so the rest count up by one, e.g. Init_Error is 22492847 and TestComplete_Error is
    ''' 22492851.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6409_PreInit_Error = 22492846
        AU2x6409_Init_Error
        AU2x6409_InitComplete_Error
        AU2x6409_PreTest_Error
        AU2x6409_Test_Error
        AU2x6409_TestComplete_Error
    End Enum

    ''' <summary>
    ''' Filled by PreInit and handed to the Init, InitComplete and TestComplete helpers so that
    ''' settings changed for the exercise can be put back at the end.
    ''' </summary>
    Private userParameters As UserParameters

    ''' <summary>
    ''' The opened working copy; set in Init, read by InitComplete, PreTest and Test, and cleared in
    ''' TestComplete's Finally, so Init must run again before any later phase can use it.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Component.Paths type and stores into pioPaths; a call made
    ''' through a base-typed reference reaches the base member, not this one.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Stops at the first check that is not Ok and returns that state without calling the base, so
    ''' a closed-dialog check never runs when the application is missing.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim R As AssignedUnit.ReadyState
            R = My.Component.PreInit.isApplicationInstalled(Resources)
            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return R
            End If

            R = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return R
            End If

            ' Common preparation runs only after both readiness checks passed; Nothing is passed
            ' as its last argument.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Captures the user's application settings before the exercise can change them;
            ' TestComplete restores them from this object.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            R = My.Component.PreInit.FinalTasks(Resources)

            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return R
            End If

#Region "customization code... (leave this comment)..."

#End Region

#Region "Default code/generated code. Do not modify this region (leave this comment)..."

        Catch e As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As System.Exception

            Dim new_ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            new_ex.ErrorNumber = enuExceptionNumber.AU2x6409_PreInit_Error

            Trace.TraceError("Error : " & new_ex.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw new_ex

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check was Ok; the phase result then comes from the base class.
        Return MyBase.PreInit()

#End Region

    End Function

    ''' <summary>
    ''' Copies the source exercise file to the working folder under its destination name, opens that
    ''' copy in PowerPoint and records presentation settings; FolderSrc and FileList are released in
    ''' Finally on every exit.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim FolderSrc As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim FileList As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try
            Dim R As AssignedUnit.ReadyState

            R = My.Component.Init.CommonTasks(Resources, Paths)
            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return R
            End If

#Region "customization code... (leave this comment)..."

            FolderSrc = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            FolderSrc.SourceFolder = Paths.SourceFilePath
            FolderSrc.DestinationFolder = Paths.WorkingFolder(Resources)

            ' Source and destination file names come from resources; the same destination name is
            ' used to build the path opened below and the file PreTest later looks for.
            FileList = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            FolderSrc.FileInfosList.Add(FileList)
            Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderSrc, False)

            ' The application is activated first so the window that opens is the active one the
            ' maximize step acts on.
            My.Component.ApplicationManager.Application.Activate()
            ' ReadOnly is left at its default and Untitled is False, so the copy keeps its own
            ' file name and the FileSave in InitComplete writes back to that path.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), , False)

            ' The window is maximized only when Open returned a presentation.
            If (Not presentation Is Nothing) Then

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            End If
            ' Runs after the presentation is open so the settings it records belong to that
            ' presentation; TestComplete restores them with RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

#End Region

#Region "Default code/generated code. Do not modify this region (leave this comment)..."

        Catch e As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As System.Exception

            Dim new_ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            new_ex.ErrorNumber = enuExceptionNumber.AU2x6409_Init_Error

            Trace.TraceError("Error : " & new_ex.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw new_ex

        Finally

            FolderSrc = Nothing
            FileList = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

#End Region

    End Function

    ''' <summary>
    ''' Prepares the opened presentation for the user: shows slide 2 in normal view, tags the shapes
    ''' on slide 2 and saves, so the tags are stored in the working file before the user edits it.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            Dim R As AssignedUnit.ReadyState

            My.Component.InitComplete.CommonTasks(presentation)

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            ' Runs the ribbon Save command on the active presentation so the tags just written are
            ' saved with the file.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Only this final step's state is checked; the earlier calls in this phase report
            ' failure only by throwing.
            R = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return R
            End If

#Region "customization code... (leave this comment)..."

#End Region

#Region "Default code/generated code. Do not modify this region (leave this comment)..."

        Catch e As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As System.Exception

            Dim new_ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            new_ex.ErrorNumber = enuExceptionNumber.AU2x6409_InitComplete_Error

            Trace.TraceError("Error : " & new_ex.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw new_ex

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

#End Region

    End Function
    ''' <summary>
    ''' Checks run in a fixed order and the first non-Ok state is returned unchanged, so e.g. a
    ''' wrong slide count stops the phase before the object and table checks run.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim R As AssignedUnit.ReadyState
            R = My.Component.PreTest.CommonTasks(Resources)

            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return R
            End If

            ' Activates the application before the presentation is looked up by the destination
            ' file name set in Init.
            My.Component.ApplicationManager.Activate(False)
            R = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return R
            End If

            R = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return R
            End If

            R = My.Component.PreTest.TagOk(Resources, presentation)
            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return R
            End If

            ' The presentation is expected to have 5 slides.
            R = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return R
            End If

            ' Uses slide 2 and the same tag string that Test passes to CheckPresentationShape, so
            ' the table Test reads is the object checked here.
            R = My.Component.PreTest.ObjectDeletedOrAdded(Resources, presentation, 2, "JALRALOR2", True, 1, Resources.GetBaseStringValue("Var_ObjectName2"))

            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return R
            End If

            R = My.Component.PreTest.isTableOk(Resources, presentation, 2, 2, 3, 4)

            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return R
            End If

            R = My.Component.PreTest.FinalTasks(Resources)

            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return R
            End If

#Region "customization code... (leave this comment)..."

#End Region

#Region "Default code/generated code. Do not modify this region (leave this comment)..."

        Catch e As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As System.Exception

            Dim new_ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            new_ex.ErrorNumber = enuExceptionNumber.AU2x6409_PreTest_Error

            Trace.TraceError("Error : " & new_ex.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw new_ex

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

#End Region

    End Function

    ''' <summary>
    ''' Grades by comparing the style name of the tagged table on slide 2 with the expected name
    ''' from resources; both outcomes return an Ok ReadyState, and the score in result tells them
    ''' apart.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim tagHelper As New Tag()
        Dim index As New Tag.ShapeState()
        Dim tab As Microsoft.Office.Interop.PowerPoint.Table = Nothing

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' result is ByRef and replaced before the Try, so the caller gets a new Result even when
        ' the check below throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' Locates the tagged shape on slide 2; its ShapeIndex picks the shape whose Table is
            ' read on the next lines.
            index = tagHelper.CheckPresentationShape(presentation, 2, "JALRALOR2", True)
            Dim slideIndex As Integer = 2
            ' Reading Table from a shape that holds no table raises an error, which the general
            ' catch below wraps with the Test error number.
            tab = presentation.Slides(slideIndex).Shapes(index.ShapeIndex).Table

            ' A mismatched style gives score 0 and the Html_Response_A message; it returns early,
            ' so the trace records that response instead of Ok.
            If (tab.Style.Name <> Resources.GetStringValue("Var_StyleName")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                ' Matching style gives the full score of 100 and the standard success message,
                ' then falls through to the Ok return at the end.
                result.Score = 100
                result.Message = Resources.HtmlWellDone

            End If

#Region "customization code... (leave this comment)..."

#End Region

#Region "Default code/generated code. Do not modify this region (leave this comment)..."

        Catch e As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As System.Exception

            Dim new_ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            new_ex.ErrorNumber = enuExceptionNumber.AU2x6409_Test_Error

            Trace.TraceError("Error : " & new_ex.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw new_ex

        Finally

            ' Drops the references to the table and tag helpers on every exit, including the early
            ' return and thrown exceptions.
            index = Nothing
            tab = Nothing
            tagHelper = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Test returns its own Ok state rather than the base result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

#End Region

    End Function

    ''' <summary>
    ''' Restores the user's settings and closes the working files and the application; the Finally
    ''' clears presentation on every exit, including the early returns.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim R As AssignedUnit.ReadyState

            R = My.Component.TestComplete.CommonTasks(Resources)

            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still closes all files in the working and template
                ' folders; a failed close wins and its state is returned, otherwise R is returned,
                ' e.g. None with a successful close returns None.
                If R.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ReturnCode As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Application settings are restored on both early-exit paths before
                        ' returning.
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return ReturnCode
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return R
            End If

            ' On the normal path presentation settings are restored first, while the working file
            ' is still open.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' The result of closing the working file is not checked; only CloseOtherFiles decides
            ' whether this phase stops here.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            R = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' seulement 1 action de fermeture du fichier de travail (dans Tasks\CloseWorkingFile)
            ' imposé par le code pour le retour html
            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return R
            End If

            ' Application settings are restored after the other files closed and before the
            ' folder-wide close and the quit.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            R = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return R
            End If
            ' Its result is not checked; FinalTasks follows whatever it does.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            R = My.Component.TestComplete.FinalTasks(Resources, Paths)

            If R.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return R
            End If

#Region "customization code... (leave this comment)..."


#End Region


#Region "Default code/generated code. Do not modify this region (leave this comment)..."

        Catch e As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As System.Exception

            Dim new_ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            new_ex.ErrorNumber = enuExceptionNumber.AU2x6409_TestComplete_Error

            Trace.TraceError("Error : " & new_ex.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw new_ex

        Finally

            ' Runs even on the early returns above, so after this phase presentation is always
            ' Nothing.
            presentation = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

#End Region

    End Function

End Class
