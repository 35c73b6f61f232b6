' Checks one PowerPoint exercise through a fixed run of phase overrides. PreInit checks the
' application and saves its settings. Init copies the exercise file into the working folder and
' opens it. InitComplete tags and saves slide 2, PreTest checks the presentation's state, and Test
' scores where the tagged shape on slide 2 sits. TestComplete restores settings and closes files;
' the phases share the saved user parameters and the opened presentation, so they must run in this
' order. Each phase rethrows WindowsApplicationException unchanged and wraps any other exception
' with its own error number.
Option Explicit On


Imports Microsoft.Office.Interop.PowerPoint

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component

''' <summary>
''' Every phase pairs a DebutTrace with a FinTrace on each exit path, including early returns and
''' both catch blocks, so a new exit must also close the trace.
''' </summary>
Friend Class AU2x8412
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete restores both presentation and application settings from it, so
    ''' PreInit must run before those phases.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by Init from openFile and then read by InitComplete, the PreTest checks and Test.
    ''' TestComplete clears it in its Finally block, so after that phase it is Nothing until Init
    ''' runs again.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' Only the first member has an explicit value; each later one is one higher, so init_error is
    ''' 74531892 and testcomplete_error is 74531896. Each value is set as ErrorNumber only when the
    ''' matching phase wraps a non-WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8412_preinit_error = 74531891
        AU2x8412_init_error
        AU2x8412_initcomplete_error
        AU2x8412_pretest_error
        AU2x8412_test_error
        AU2x8412_testcomplete_error
    End Enum 'enuExceptionNumber

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name. Reads and writes both go through pioPaths,
    ''' so every phase here works with the same Paths object.
    ''' </summary>
    Protected Shadows Property Paths As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")
        Try
            Dim OReadyState As AssignedUnit.ReadyState

            ' Each check below returns as soon as it is not Ok. In that case MyBase.PreInit is
            ' never reached and userParameters stays unset.
            OReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                Return OReadyState
            End If

            OReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                Return OReadyState
            End If

            ' CommonTasks must come before SaveParamApplication, and the saved settings must exist
            ' before FinalTasks. Later phases depend on userParameters holding the values captured
            ' here.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            OReadyState = My.Component.PreInit.FinalTasks(Resources)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                Return OReadyState
            End If

        Catch Ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw
        Catch Ex As Exception
            ' Any exception other than WindowsApplicationException is wrapped here with the
            ' preinit error number and logged before rethrowing. Callers therefore see only
            ' WindowsApplicationException from this phase.
            Dim OEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.[GetType]().ToString(), Ex)
            OEx.ErrorNumber = AU2x8412.enuExceptionNumber.AU2x8412_preinit_error
            Trace.TraceError("Error : " + OEx.ToString())
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw OEx
        End Try
        Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function 'PreInit

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "Init")
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try
            ' A non-Ok result here stops Init before any file is copied or opened.
            oReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "Init")
                Return oReadyState
            End If

            ' Builds a one-file copy job from the source path to the working folder. The resource
            ' keys File_SourceName_1 and File_DestinationName_1 give the two file names.
            Dim oFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            oFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)


            ' The application is activated before the copied file is opened. openFile gets the
            ' resource key rather than the resolved name, which is the same key that supplied the
            ' copy's destination name.
            My.Component.ApplicationManager.Application.Activate()

            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
            ' If openFile returns Nothing, Init carries on without maximizing the window. The
            ' later phases then receive a Nothing presentation.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch Ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw
        Catch Ex As Exception
            Dim OEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString(), Ex)
            OEx.ErrorNumber = AU2x8412.enuExceptionNumber.AU2x8412_init_error
            Trace.TraceError("Error : " + OEx.ToString())
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw OEx
        Finally
            ' Runs on success and on both exception paths. It releases only the local file
            ' descriptor, not the opened presentation.
            oFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.[GetType]().ToString(), "Init")
        Return MyBase.Init()
    End Function 'Init

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")

        Try
            ' The presentation opened in Init is passed here. The tagging below works on the
            ' application's ActivePresentation, so it relies on that copy still being the active
            ' one.
            My.Component.InitComplete.CommonTasks(presentation)

            ' Moves to slide 2 in normal view, the slide that both TagShapes and the later Test
            ' inspect.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 2, True)
            ' La méthode SaveParamPresentation n'a pas été appelée car le fichier initialement ouvert est simultanément utilisé par le logiciel
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)


            ' Enregistrement du fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' The FileSave ribbon command runs before FinalTasks, so the tags written above are
            ' saved in the working file.
            Dim OReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
                Return OReadyState
            End If
        Catch Ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw
        Catch Ex As Exception
            Dim OEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString(), Ex)
            OEx.ErrorNumber = AU2x8412.enuExceptionNumber.AU2x8412_initcomplete_error
            Trace.TraceError("Error : " + OEx.ToString())
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw OEx
        End Try

        Tracehelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function 'InitComplete

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")
        Try
            ' The checks run in a fixed order and stop at the first result that is not Ok.
            ' GetPresentation comes first because IsPresentationActive, TagOk, SlidesOk and
            ' ObjectDeletedOrAdded all work on the presentation it handles.
            Dim OReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return OReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            OReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return OReadyState
            End If

            OReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return OReadyState
            End If

            OReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return OReadyState
            End If

            ' The literal 5 is passed to SlidesOk as it stands. A presentation that fails this
            ' check never reaches the slide 2 object check.
            OReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return OReadyState
            End If

            ' This rejects a slide 2 where the object tagged "JALRALOR2" was deleted or another
            ' object was added. Test depends on this, because it looks that tag up without
            ' checking it first.
            OReadyState = My.Component.PreTest.ObjectDeletedOrAdded(Resources, presentation, 2, "JALRALOR2", True, 1, Resources.GetBaseStringValue("Var_ObjectName2"))
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return OReadyState
            End If

            ' Only when every earlier check is Ok does FinalTasks run and PreTest fall through to
            ' MyBase.PreTest.
            OReadyState = My.Component.PreTest.FinalTasks(Resources)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return OReadyState
            End If

        Catch Ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw
        Catch Ex As Exception
            Dim OEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.[GetType]().ToString(), Ex)
            OEx.ErrorNumber = AU2x8412.enuExceptionNumber.AU2x8412_pretest_error
            Trace.TraceError("Error : " + OEx.ToString())
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw OEx
        End Try

        Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function 'PreTest

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim OTag As New Tag()
        Dim OShapeState As Tag.ShapeState = New Tag.ShapeState()
        Dim OShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        Dim OCommon As New Tools.Common()

        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "Test")
        ' The result passed by reference is replaced before any check. If an exception escapes,
        ' the caller still holds this fresh Result and not its earlier one.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' CheckPresentationShape finds the shape tagged JALRALOR2 on slide 2. Its ShapeIndex
            ' is then used to fetch that same shape from the slide's Shapes collection.
            OShapeState = OTag.CheckPresentationShape(presentation, 2, "JALRALOR2", True)
            OShape = presentation.Slides.Item(2).Shapes.Item(OShapeState.ShapeIndex)

            ' Both coordinates are rounded to two decimals before comparing, and Or makes a
            ' mismatch on either one fail the test. For example, a Left of 177.9249 rounds to
            ' 177.92 and passes, while 177.93 fails and scores 0.
            If Math.Round(OShape.Left, 2) <> 177.92 Or Math.Round(OShape.Top, 2) <> 177.17 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_SRF")
                ' A wrong position is reported through Score and Message, not through the
                ' ReadyState. Test returns Ok on this path just as it does on success.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when both rounded coordinates match exactly. This path
            ' returns a new Ok state rather than the base class result.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch Ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw
        Catch Ex As Exception
            Dim OEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.[GetType]().ToString(), Ex)
            OEx.ErrorNumber = AU2x8412.enuExceptionNumber.AU2x8412_test_error
            Trace.TraceError("Error : " + OEx.ToString())
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw OEx
        Finally
            OTag = Nothing
            OShapeState = Nothing
            OShape = Nothing
            OCommon = Nothing
        End Try

        Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function 'Test

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")
        Try
            ' CommonTasks decides the cleanup path. Any result that is not Ok restores application
            ' settings and returns. A None result also first tries to close every file in the
            ' working and template folders.
            Dim OReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If OReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' After a test error, all files in the working and template folders are closed
                    ' first. If that close fails, the application settings are restored and its state
                    ' is returned at once.
                    Dim OReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If OReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                        Return OReadyState2
                    End If
                End If

                ' Reached for any non-Ok state, and for None only once the folder close succeeded.
                ' The original CommonTasks state is returned, not the close result.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return OReadyState
            End If


            ' On the normal path, presentation settings are restored before the working file is
            ' closed. CloseWorkingFile is given the number 1.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' If other open files cannot be closed, the method returns here, and the steps below
            ' (application restore, folder close, app quit) do not run.
            OReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return OReadyState
            End If


            ' Application settings are restored before all files in the working and template
            ' folders are closed.
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            OReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return OReadyState
            End If

            ' This runs only after all Jalralor folders have been closed without error.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' FinalTasks runs only after the hidden-presentation quit. A non-Ok result is returned
            ' instead of the base class result.
            OReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return OReadyState
            End If
        Catch Ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw
        Catch Ex As Exception
            Dim OEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.[GetType]().ToString(), Ex)
            OEx.ErrorNumber = AU2x8412.enuExceptionNumber.AU2x8412_testcomplete_error
            Trace.TraceError("Error : " + OEx.ToString())
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw OEx
        Finally
            ' Runs on every exit from TestComplete, including early returns and exceptions.
            ' PreTest and Test cannot reuse the presentation afterwards.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function 'TestComplete

#End Region

End Class 'AU2x8412
