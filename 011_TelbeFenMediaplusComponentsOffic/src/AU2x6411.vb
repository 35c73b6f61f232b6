' Runs one graded PowerPoint exercise through a fixed phase cycle: it checks the host application,
' copies and opens a working presentation, tags a shape on slide 2 and saves, then checks that the
' user's table has the expected size, row heights and column widths, and finally restores settings
' and closes files. The phases share two fields. The user parameters saved in PreInit are restored
' in TestComplete, and the presentation opened in Init is used by every later phase until
' TestComplete clears it. Each phase wraps unexpected exceptions with its own error number.
Imports System.Globalization
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Ppt = Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Overrides each phase of the base assigned-unit cycle. A phase that gets a non-Ok ReadyState from
''' a helper returns it at once, so the caller has to check each phase's result before running the
''' next one.
''' </summary>
Friend Class AU2x6411
    Inherits AssignedUnitModel

#Region "Declaration of objects"

    ''' <summary>
    ''' Saved in PreInit before any presentation is opened. Init stores presentation settings into
    ''' it, and TestComplete reads it back on every exit path that gets past CommonTasks, so it must
    ''' be filled before TestComplete runs.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in Init, passed to the PreTest helpers, read by Test, and set to Nothing in
    ''' TestComplete's Finally block.
    ''' </summary>
    Private presentation As Ppt.Presentation = Nothing

    ''' <summary>
    ''' One error number per phase. Each is attached only to exceptions that this class wraps
    ''' itself, which tells a log reader which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6411_PreInit_Error = 22492859
        AU2x6411_Init_Error = 22492860
        AU2x6411_InitComplete_Error = 22492861
        AU2x6411_PreTest_Error = 22492862
        AU2x6411_Test_Error = 22492863
        AU2x6411_TestComplete_Error = 22492864
    End Enum

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths and reads and writes the inherited pioPaths field directly. Every
    ''' phase passes it to the helpers, so it must be set before PreInit.
    ''' </summary>
    Protected Shadows Property Paths() As [Component].Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As [Component].Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "AssignedUnit cycle"

    ''' <summary>
    ''' Runs its checks in order: the application is installed, then no dialog box is open, then
    ''' common tasks, then saving the user parameters, then the final tasks. The first non-Ok result
    ''' stops the phase, and only a full pass reaches the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim Result As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Result
            End If

            Result = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Result
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' Must come after CommonTasks and before Init. Init and TestComplete use this object,
            ' and without it TestComplete would restore Nothing.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            Result = My.Component.PreInit.FinalTasks(Resources)

            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Result
            End If

        Catch wae As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown as they are,
            ' which keeps the error number set deeper down. Only other exceptions are wrapped
            ' below.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The message is kept in French to match the other phases. The original exception
            ' becomes the inner exception, and the full text is written to the trace before it is
            ' thrown.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6411_PreInit_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens it in PowerPoint and records the
    ''' presentation settings. A non-Ok result from CommonTasks stops the phase before any file is
    ''' touched.
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim Files As Plugin.Base.Component.FileInfos
        Dim folders As Plugin.Base.Component.FolderInfos
        Try
            Dim Result As ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return Result
            End If

            folders = New Plugin.Base.Component.FolderInfos
            ' The source comes from Paths.SourceFilePath, and the destination is the folder that
            ' Paths gives for these resources. TestComplete later closes files in that same
            ' folder.
            folders.SourceFolder = Paths.SourceFilePath
            folders.DestinationFolder = Paths(Resources)

            ' The source and destination file names both come from resources. The destination name
            ' is used again below to build the path to open, and PreTest uses it to find the
            ' presentation.
            Files = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'ajout du fils et copy de celui-ci
            folders.FileInfosList.Add(Files)
            Plugin.Base.Component.FileSystem.FileCopy(folders, False)

            ' The application is activated before Open, so the presentation that is opened becomes
            ' the one shown in the active window. The next step then maximizes that window.
            My.Component.ApplicationManager.Application.Activate()

            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' If Open gives back no presentation, maximizing is skipped. The phase still goes on,
            ' and the field stays Nothing for the later phases.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Ppt.PpWindowState.ppWindowMaximized
            End If

            ' Runs after the file is open, so the settings recorded belong to the working
            ' presentation. TestComplete restores them with RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6411_Init_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            folders = Nothing
            Files = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Sets up slide 2 of the opened presentation, tags its shapes, saves the file, and then runs
    ''' the final tasks.
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            My.Component.InitComplete.CommonTasks(presentation)

            My.Component.InitComplete.ActiveSlide(Ppt.PpViewType.ppViewNormal, 2, True)
            ' Tags are set on slide 2 before the save below, so the saved file holds them when
            ' PreTest and Test look for "JALRALOR2".
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            ' The save goes through the ribbon's FileSave command on the application's
            ' CommandBars. It always saves the presentation that is active at that moment.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")  'Sauvegarde du document

            Dim Result As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return Result
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6411_InitComplete_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks, in order, that the working presentation can be found and is active, that it carries
    ''' the tag, that it has 5 slides, and that the tagged object on slide 2 is still there. The
    ''' first check that fails returns its result, so Test only runs when everything passed.
    ''' </summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim Result As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            My.Component.ApplicationManager.Activate(False)

            Result = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            Result = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            Result = My.Component.PreTest.TagOk(Resources, presentation)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            Result = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' Looks on slide 2 for the shape tagged "JALRALOR2" in InitComplete, and passes 1 and
            ' the resource object name as the other arguments. A non-Ok result here stops the
            ' phase before Test.
            Result = My.Component.PreTest.ObjectDeletedOrAdded(Resources, presentation, 2, "JALRALOR2", True, 1, Resources.GetBaseStringValue("Var_ObjectName2"))
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            Result = My.Component.PreTest.FinalTasks(Resources)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6411_PreTest_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the table in the shape tagged on slide 2. The first check that fails sets Score to 0
    ''' and its own message. The return is Ok whether the grade passed or failed, and only
    ''' exceptions signal an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        Dim common As New Tools.Common
        Dim tag As New Tools.Tag
        Dim ShapeState As New Tools.Tag.ShapeState
        Dim Table As Ppt.Table = Nothing
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Plugin.Interfaces.AssignedUnit.Result
        Try
            ShapeState = tag.CheckPresentationShape(presentation, 2, "JALRALOR2", True)
            ' ShapeIndex from the tag lookup picks the shape on slide 2 whose Table is checked.
            ' This relies on that shape holding a table.
            Table = DirectCast(presentation.Slides(2), Ppt.Slide).Shapes.Item(ShapeState.ShapeIndex).Table

            ' Requires exactly 4 rows and 3 columns. Or does not short-circuit in Visual Basic, so
            ' both counts are always read. A 4 by 2 table fails here with response A.
            If Table.Rows.Count <> 4 Or Table.Columns.Count <> 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            For i As Integer = 2 To 4
                ' And binds tighter than Or, so this reads as (metric region and rounded height is
                ' not 56.69) or (non-metric region and height is not exactly 72). For example, a
                ' height of 56.6929 rounds to 56.69 and passes in a metric region, but fails in a
                ' non-metric one. Rows 2 to 4 are checked, and row 1 is checked on its own below.
                If RegionInfo.CurrentRegion.IsMetric And Math.Round(Table.Rows(i).Height, 2) <> 56.69 Or Not RegionInfo.CurrentRegion.IsMetric And Table.Rows(i).Height <> 72 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' The header row is rounded to one decimal whatever the region. A height of 29.16
            ' rounds to 29.2 and passes, while 29.3 fails with response C.
            If Math.Round(Table.Rows(1).Height, 1) <> 29.2 Then
                result.Score = 0
                result.Message = (Resources.GetStringValue("Html_Response_C"))
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            For i As Integer = 2 To 3
                ' This has the same precedence as the row check. In a metric region, columns 2 and
                ' 3 must round to 170.08 at two decimals. Otherwise they must be exactly 144.
                If RegionInfo.CurrentRegion.IsMetric And Math.Round(Table.Columns(i).Width, 2) <> 170.08 Or Not RegionInfo.CurrentRegion.IsMetric And Table.Columns(i).Width <> 144 Then
                    result.Score = 0
                    result.Message = (Resources.GetStringValue("Html_Response_D"))
                    Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Column 1 is compared exactly, with no rounding and no region test, so a width of
            ' 264.01 fails with response E.
            If Table.Columns(1).Width <> 264 Then
                result.Score = 0
                result.Message = (Resources.GetStringValue("Html_Response_E"))
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' This is reached only when every check above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6411_Test_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            common = Nothing
            tag = Nothing

            Table = Nothing
            ShapeState = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the user's settings and closes the files the exercise opened. When CommonTasks is
    ''' not Ok, it skips the normal cleanup, but it still restores the application settings before
    ''' returning. In the None case it also tries to close the files in the working and template
    ''' folders, and if that fails it returns that failure instead.
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        Dim Result As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Result = My.Component.TestComplete.CommonTasks(Resources)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If Result.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim Result2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Result2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return Result2
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

            ' Presentation settings are restored before the working file is closed, while the
            ' presentation they apply to is still open. Application settings are restored only
            ' after the other files are closed.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            Result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Closes whatever is still open in the working folder and the template folder that
            ' Paths gives. Any non-Ok result stops the phase before the application is quit.
            Result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            Result = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6411_TestComplete_Error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        Finally
            ' Runs on every exit, including returns and exceptions, so later phases never reuse a
            ' presentation from this run.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
