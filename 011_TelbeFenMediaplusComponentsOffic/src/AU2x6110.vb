' Takes one assigned unit through the plugin lifecycle against PowerPoint. PreInit saves the
' user's application settings, Init copies a source file to the working folder and opens it,
' InitComplete saves it and removes a slide, PreTest checks the open presentation, Test scores it,
' and TestComplete restores settings and closes files. The phases share the userParameters
' snapshot and the presentation field, so they depend on this order. Each phase returns any non-Ok
' helper state at once, rethrows WindowsApplicationException unchanged, and wraps any other
' exception with that phase's number from enuExceptionNumber. A phase calls its base
' implementation only when every step passes.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports Microsoft.Office.Core
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint

Friend Class AU2x6110
    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamPresentation and
    ''' FinalTasks in Init. TestComplete reads it back to restore the user's settings, so PreInit
    ''' must have run first.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set only by the Open call in Init, and stays Nothing if Open returns nothing. PreTest, Test
    ''' and getSlidesCount read it, and the Finally block of TestComplete clears it on every exit.
    ''' </summary>
    Private presentation As PowerPointInterop.Presentation = Nothing

    ''' <summary>
    ''' Wraps the pioPaths backing field. Indexed with Resources, it yields the destination folder
    ''' that Init copies into and that TestComplete sweeps.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal pVal As Component.Paths)
            Me.pioPaths = pVal
        End Set
    End Property

    ''' <summary>
    ''' One number per lifecycle phase, from 22492460 for PreInit up to 22492465 for TestComplete.
    ''' It is set as ErrorNumber on the wrapped exception, so the caller can tell which phase
    ''' failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6110_PreInit_Error = 22492460
        AU2x6110_Init_Error = 22492461
        AU2x6110_InitComplete_Error = 22492462
        AU2x6110_PreTest_Error = 22492463
        AU2x6110_Test_Error = 22492464
        AU2x6110_TestComplete_Error = 22492465
    End Enum



    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' The installation check and the dialog check run first. Either one can end PreInit
            ' with its own state, and then no settings are saved.
            Dim oUserrc As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources) : If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oUserrc

            oUserrc = My.Component.PreInit.IsDialogBoxClosed(Me.Resources) : If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oUserrc

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' The snapshot is taken before FinalTasks, so the settings are already held for
            ' TestComplete even when FinalTasks returns a non-Ok state.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            oUserrc = My.Component.PreInit.FinalTasks(Me.Resources)
            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oUserrc
        Catch oEx As WindowsApplicationException
            ' An exception already of this type keeps its own ErrorNumber and stack, because a
            ' bare Throw passes it on without wrapping it again.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oEx As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, so the original cause stays reachable.
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x6110_PreInit_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oNewEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base state is returned only after every check above has passed.
        Return MyBase.PreInit()



    End Function
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        ' These are declared outside the Try so that the Finally block can release them whether
        ' the copy succeeds or throws.
        Dim fichier As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Try
            Dim oUserrc As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "Init") : Return oUserrc

            oFolderInfos = New Base.Component.FolderInfos

            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' One source/destination pair is read from resources. The same File_DestinationName_1
            ' value is used again to open the working copy and in PreTest.
            fichier = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(fichier)
            Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()
            ' The Open arguments are ReadOnly false, Untitled false and WithWindow true. The copy
            ' therefore opens editable, under its own name and in a visible window, which the next
            ' line relies on through ActiveWindow.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointInterop.PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings are saved after the file is open, into the same userParameters
            ' that PreInit filled.
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)
        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x6110_Init_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oNewEx
        Finally
            oFolderInfos = Nothing
            fichier = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Normal view is set through ActiveSlide before any ribbon command runs, because
            ' ExecuteMso acts on the active window.
            My.Component.InitComplete.ActiveSlide(PowerPointInterop.PpViewType.ppViewNormal, 5, True)


            ' The ribbon Save command runs first, and a 500 ms pause follows each command before
            ' the slides are counted again.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            System.Threading.Thread.Sleep(500)

            ' The loop deletes a slide only while the count is exactly 5, and it tries at most 3
            ' times. For example, with 5 slides, one delete leaves 4 and the next pass exits. If
            ' the delete has not yet taken effect, the count is still 5 and the command runs
            ' again. A count of 0 from getSlidesCount ends the loop at once.
            For cpt As Integer = 1 To 3
                If Me.getSlidesCount() <> 5 Then
                    Exit For
                End If

                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("SlideDelete")
                System.Threading.Thread.Sleep(500)
            Next

            My.Component.InitComplete.testSave = False

            Dim oUserrc As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete") : Return oUserrc

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x6110_InitComplete_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oNewEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks run in a fixed order: common tasks, activation, locating the
            ' presentation, whether it is active, the tag check, then FinalTasks. The first non-Ok
            ' state ends PreTest.
            Dim oUserrc As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oUserrc

            My.Component.ApplicationManager.Activate(False)

            ' The presentation field opened in Init and the same destination file name are passed
            ' here, so the check targets the working copy made in Init.
            oUserrc = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oUserrc

            oUserrc = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oUserrc

            oUserrc = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oUserrc

            oUserrc = My.Component.PreTest.FinalTasks(Me.Resources)
            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oUserrc

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x6110_PreTest_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oNewEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' This is created before the Try so that the Finally block can release it on every exit.
        Dim tagObject As New Tag()

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is assigned before the Try. Because result is ByRef, the caller's
        ' variable is already replaced even if a later step throws.
        result = New Interfaces.AssignedUnit.Result()
        Try

            ' Scoring is all or nothing. The score is 0 when no slide in the presentation carries
            ' the tag "JALRALOR5", otherwise 100. A missing slide is an expected outcome, so this
            ' path returns Ok instead of throwing.
            If (tagObject.getSlideByTagName(presentation.Slides, "JALRALOR5") Is Nothing) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' This line is reached only when a slide with the tag exists. If presentation is
            ' Nothing, reading Slides throws instead, and the error is wrapped with
            ' AU2x6110_Test_Error.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x6110_Test_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oNewEx
        Finally
            tagObject = Nothing
        End Try
        ' Success returns a new Ok state directly, rather than the base Test result.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim oUserrc As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' On any non-Ok state, the user's application settings are restored before that state
            ' is returned. Files in the working and template folders are force-closed only when
            ' the state is Error, and if that close fails, the settings are restored and its own
            ' state is returned.
            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The folder sweep in this branch runs only when the state is None. Any other
                ' non-Ok state skips it and goes straight to restoring the application settings.
                If oUserrc.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rc As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If rc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then My.Component.TestComplete.RestoreParamApplication(Me.userParameters) : Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return rc
                End If

                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oUserrc
            End If


            ' On the Ok path the order is fixed: presentation settings, then working file 1, then
            ' the other files, then application settings, then the folder sweep, then quitting for
            ' the hidden presentation.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oUserrc = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before RestoreParamApplication runs, so the application
            ' settings are left as they were.
            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oUserrc

            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            oUserrc = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oUserrc

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            oUserrc = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oUserrc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oUserrc

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x6110_TestComplete_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oNewEx
        Finally
            ' This runs on every exit, so any later call that reads presentation, such as Test,
            ' meets Nothing and throws.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Retries Slides.Count up to 30 times, pausing 100 ms after each failure, so it waits about 3
    ''' seconds at most. The first successful read ends the loop. If all 30 reads fail, slidesCount
    ''' keeps its default of 0, and the caller treats that as "not 5".
    ''' </summary>
    Private Function getSlidesCount() As Integer
        Dim slidesCount As Integer

        For i As Integer = 1 To 30
            Try
                slidesCount = Me.presentation.Slides.Count
            Catch ex As Exception
                System.Threading.Thread.Sleep(100)
                Continue For
            End Try
            Exit For
        Next

        Return slidesCount
    End Function
End Class
