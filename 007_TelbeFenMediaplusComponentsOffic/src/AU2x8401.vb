' Runs one graded PowerPoint exercise as a fixed sequence of phases (PreInit, Init, InitComplete,
' PreTest, Test, TestComplete), each handing work to the matching My.Component helper group.
' PreInit saves the application settings and Init copies and opens the working presentation.
' InitComplete tags the presentation and saves it, and PreTest checks that it is still fit to
' grade. Test scores the charts on slide 4, and TestComplete restores settings and closes files.
' appUserParameters and currentPresentation carry state between phases, so the phases only work
' when called in this order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Friend Class AU2x8401
    Inherits AssignedUnitModel

#Region "Variables & Properties"

    ''' <summary>
    ''' Receives the value returned by TagDesignSM in InitComplete and stays 0 before that call.
    ''' </summary>
    Private iShapeCount As Integer = 0
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init and TestComplete reuse the same object, so
    ''' it must exist before Init runs.
    ''' </summary>
    Private appUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in Init from the opened copy and used by InitComplete, PreTest and Test. The Finally
    ''' block in TestComplete sets it back to Nothing.
    ''' </summary>
    Private currentPresentation As Presentation = Nothing

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths and reads and writes the base field pioPaths. Paths values set here
    ''' or in the base class are therefore the same object, and every phase helper receives that
    ''' object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' One error number per phase. Each Catch block that wraps a non-application exception stamps
    ''' it with the number of the phase where it occurred.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8401_preinit_error = 74531820
        AU2x8401_init_error = 74531821
        AU2x8401_initcomplete_error = 74531822
        AU2x8401_pretest_error = 74531823
        AU2x8401_test_error = 74531824
        AU2x8401_testcomplete_error = 74531825
    End Enum


#Region "Méthodes publiques"

    ''' <summary>
    ''' Checks that the application is installed and that no dialog box is open, before anything is
    ''' changed. The first check that does not return Ok is returned as is, and the later steps are
    ''' skipped.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            '  ------------------------------- Common Tasks -----------------------------
            Dim readyTaskResult As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' The same guard is used everywhere in this class. A non-Ok state closes the trace and
            ' is returned to the caller instead of being thrown, so the caller decides whether to
            ' retry or stop.
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyTaskResult
            End If
            readyTaskResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyTaskResult
            End If
            ' Runs only after both gates pass. The application settings are captured next, before
            ' FinalTasks, so TestComplete has the state from before the exercise to restore.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            '_____________________________ Specific Tasks _________________________________
            appUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
            '  ------------------------------- Final Tasks ------------------------------
            readyTaskResult = My.Component.PreInit.FinalTasks(Resources)
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyTaskResult
            End If
        Catch AppException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the phase number, logged through
            ' Trace.TraceError, and thrown. A failure always reaches the caller as a
            ' WindowsApplicationException.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8401_preinit_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Control reaches the base implementation only when every gate returned Ok, and its state
        ' becomes this phase's result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source file into the destination folder, then opens the copy, so the exercise
    ''' works on a copy.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim ff As FileInfos
        Try
            '  ------------------------------- Common Tasks -----------------------------
            Dim readyTaskResult As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return readyTaskResult
            End If
            '  ------------------------------- Initialisation des dossiers et fichiers ---------------
            Dim sourcefolder As String = Paths.SourceFilePath
            ' Paths(Resources) is the same folder that TestComplete later passes to
            ' CloseAllFilesInJalralorFolders, so files opened from here are closed there.
            Dim destinationFolder As String = Paths(Resources)
            Dim fi As FolderInfos = New FolderInfos With {.SourceFolder = sourcefolder, .DestinationFolder = destinationFolder}
            ' A single source/destination name pair, both read from resources. FileCopy gets False
            ' as its second argument, and the copy must finish before openFile looks for
            ' File_DestinationName_1.
            ff = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fi.FileInfosList.Add(ff)
            FileSystem.FileCopy(fi, False)
            ' Brings the application forward before the document is opened in it.
            My.Component.ApplicationManager.Application.Activate()
            '  _____________________________ OUVERTURE DU DOCUMENT ________________________________
            currentPresentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
            ' The window is maximized only when a presentation came back. SaveParamPresentation
            ' and FinalTasks still run either way.
            If currentPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If
            '  ___________________ Sauvegarde des parametres de la présentation ______________________
            My.Component.Init.SaveParamPresentation(appUserParameters)
            '  ------------------------------- Final Tasks ------------------------------
            My.Component.Init.FinalTasks(Resources, Paths, appUserParameters)
        Catch AppException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8401_init_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newEx
        Finally
            ' Clears the local reference on every exit path, including early returns and
            ' exceptions.
            ff = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened presentation for grading by showing slide 4 in normal view, tagging its
    ''' shapes, and tagging the design and two layouts. It then saves the file, so the tags are
    ''' stored in the working copy before the learner edits it.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim objTag As New Tag
        Dim objCommon = New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            '  ------------------------------- Common Tasks -----------------------------
            My.Component.InitComplete.CommonTasks(currentPresentation)
            '  ------------------------------- Active slide -----------------------------
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 4, True)
            '  ------------------------------- Show TagFormes ---------------------------
            My.Component.InitComplete.TagShapes(currentPresentation, 4, False)
            '  ------------------------------- Tag master MasterLayout ----------------
            iShapeCount = objTag.TagDesignSM(currentPresentation, 0)
            ' Slides.Item is 1-based in PowerPoint interop. The presentation therefore needs at
            ' least 4 slides, or the call fails and is wrapped with AU2x8401_initcomplete_error.
            ' The layouts used by slides 1 and 4 are looked up in master 1 and tagged.
            Dim objCustom As CustomLayout = objCommon.GetMasterCustomLayout(currentPresentation.Slides.Item(1).CustomLayout.Name, currentPresentation, 1)
            objTag.TagSlideMasterLayout(objCustom)
            objCustom = objCommon.GetMasterCustomLayout(currentPresentation.Slides.Item(4).CustomLayout.Name, currentPresentation, 1)
            objTag.TagSlideMasterLayout(objCustom)
            '  ------------------------------- Save file ---------------------------
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            '  ------------------------------- Final Tasks ------------------------------
            Dim readyTaskResult As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' The FinalTasks state is returned only when it is not Ok. Otherwise the base
            ' InitComplete result is returned.
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return readyTaskResult
            End If
        Catch AppException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8401_initcomplete_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newEx
        Finally
            objTag = Nothing
            objCommon = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of readiness checks before grading. The first check that is not Ok is returned,
    ''' and the later checks do not run.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            '  ------------------------------- Common Tasks -----------------------------
            Dim readyTaskResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyTaskResult
            End If
            '  ------------------------------- Get Present ----------------------
            My.Component.ApplicationManager.Activate(False)
            ' Looks up the working presentation again by its destination file name. It also
            ' receives currentPresentation, which the following checks then use.
            readyTaskResult = My.Component.PreTest.GetPresentation(Resources, Paths, currentPresentation, Resources.GetStringValue("File_DestinationName_1"))
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyTaskResult
            End If
            '  ------------------------------- Is presentation Active -------------------
            readyTaskResult = My.Component.PreTest.IsPresentationActive(Resources, currentPresentation)
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyTaskResult
            End If
            '  --------------------------- Tag ok ---------------------------
            readyTaskResult = My.Component.PreTest.TagOk(Resources, currentPresentation)
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyTaskResult
            End If

            '  --------------------------- Slide ok ---------------------------
            readyTaskResult = My.Component.PreTest.SlidesOk(Resources, currentPresentation, 5)
            ' SlidesOk gets 5 as its count argument. The tag and slide checks both run before the
            ' mask check.
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyTaskResult
            End If
            '  --------------------------- Shape in Mask NewLayout ------------------
            readyTaskResult = My.Component.PreTest.NewShapeInMask(Resources, 1, currentPresentation, 4, 0, 0)
            ' Checks the layout mask through NewShapeInMask, with 1 and 4 as its index arguments
            ' and zeros for the last two.
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyTaskResult
            End If
            '  ------------------------------- Final Tasks ------------------------------
            readyTaskResult = My.Component.PreTest.FinalTasks(Resources)
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyTaskResult
            End If
        Catch AppException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8401_pretest_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the charts that GetGraphCount finds on slide 4. result is always replaced with a new
    ''' instance before any check runs. Every graded outcome, including a score of 0, returns
    ''' ReadyState Ok, so the score and message carry the verdict.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim objCommon = New Tools.Common
        Dim graphs As List(Of Tools.Common.GraphResult) = Nothing
        Dim isValid As Boolean = False
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
        result = New AssignedUnit.Result
        Try
            ' Returns a list of GraphResult for slide 4. Each entry exposes IsTag, which the loop
            ' below reads.
            graphs = objCommon.GetGraphCount(currentPresentation, 4)
            ' No chart scores 0 with Html_Response_SRF.
            If graphs.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' For example, two charts on slide 4 score 0 with Html_Response_B, whatever their tags
            ' are.
            If graphs.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only with exactly one chart. isValid becomes True only if that chart has
            ' IsTag False. A chart with IsTag True ends with the same SRF message as having no
            ' chart.
            For Each g In graphs
                If Not (g.IsTag) Then
                    isValid = True
                    Exit For
                End If
            Next

            If Not isValid Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Full score requires exactly one chart, and that chart must not be tagged.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch AppException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8401_test_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx
        Finally
            objCommon = Nothing
            graphs = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Same Ok state as the early returns, so callers tell passing from failing only through
        ' result.Score.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the exercise on the normal path in a fixed order. The steps are: restore presentation
    ''' settings, close the working file and other files, restore application settings, close files
    ''' in the platform folders, quit the application for a hidden presentation, and run FinalTasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            '  ------------------------------- Common Tasks -----------------------------
            Dim readyTaskResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' When the common step fails, files in the platform folders are closed only for
            ' TestCompleteError. Application settings are then restored, also when that close
            ' fails. Presentation settings are not restored on this path.
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If readyTaskResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(appUserParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(appUserParameters)
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyTaskResult
            End If
            '  _____________________________ Specific Tasks _________________________________
            My.Component.TestComplete.RestoreParamPresentation(appUserParameters)
            ' Presentation settings are restored before the working file is closed. The working
            ' file is passed as index 1.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' A failure here returns before RestoreParamApplication runs, so the application
            ' settings saved in PreInit stay unrestored on this path.
            readyTaskResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyTaskResult
            End If
            ' Application settings are restored only after the working file and other files are
            ' closed, and before the folder sweep.
            My.Component.TestComplete.RestoreParamApplication(appUserParameters)
            readyTaskResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyTaskResult
            End If
            ' Runs only after every close step returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()
            '  ------------------------------- Final Tasks ------------------------------
            readyTaskResult = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If readyTaskResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyTaskResult
            End If
        Catch AppException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8401_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx
        Finally
            ' Clears the presentation on every exit, including early returns and exceptions. A
            ' later run must go through Init again to get a presentation.
            currentPresentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
