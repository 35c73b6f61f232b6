' Sets up, grades and tears down a PowerPoint exercise that asks for a custom slide show of four
' specific slides in a set order. The host calls the overrides in lifecycle order: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. State is shared across that sequence through
' fields. The user parameters saved in PreInit are restored in TestComplete. The presentation
' opened in Init is graded in Test. The animation-pane view captured in PreTest is put back by the
' Finally blocks of PreTest or Test. Each phase stops early with a non-Ok ReadyState when a shared
' check fails; otherwise it ends by returning the base implementation's result.
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint
Imports System.Windows.Automation

Friend Class AU2x6522
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error codes attached to wrapped exceptions, one per phase or helper, so a trace shows where
    ''' the failure happened; for example, a failure in PreInit carries 22493035 and one in
    ''' CorrectSlides carries 22493042.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6522_PreInit_Error = 22493000 + 35
        AU2x6522_Init_Error = 22493000 + 36
        AU2x6522_InitComplete_Error = 22493000 + 37
        AU2x6522_PreTest_Error = 22493000 + 38
        AU2x6522_Test_Error = 22493000 + 39
        AU2x6522_TestComplete_Error = 22493000 + 40
        AU2x6522_ElementEqualsinTab_Error = 22493000 + 41
        AU2x6522_CorrectSlides_Error = 22493000 + 42
    End Enum

#Region "   Attributs "
    ''' <summary>
    ''' Application settings captured by SaveParamApplication in PreInit, then handed to the Init
    ''' and TestComplete helpers so the user's configuration can be put back at the end.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Working presentation opened in Init and used by InitComplete, PreTest and Test; TestComplete
    ''' clears it in its Finally block.
    ''' </summary>
    Dim presentation As PowerPointInterop.Presentation = Nothing
    ''' <summary>
    ''' UI Automation element passed to HasNumberAnimationsVisible in PreTest; when
    ''' isTabAnimationSelected is True, the Finally blocks select it again through its
    ''' SelectionItemPattern.
    ''' </summary>
    Dim tabAnimation As AutomationElement = Nothing
    ''' <summary>
    ''' Set to True when HasNumberAnimationsVisible reports True; the Finally blocks of PreTest and
    ''' Test restore the tab and pane only while this is True.
    ''' </summary>
    Dim isInitialViewModified As Boolean = False
    ''' <summary>
    ''' Visibility given back to the "Custom Animation" command bar when the initial view is
    ''' restored.
    ''' </summary>
    Dim isAnimationPaneVisible As Boolean = False
    Dim isTabAnimationSelected As Boolean = False
#End Region

#Region "   Proprietes"
    ''' <summary>Gets the unit identifier.</summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>Gets or sets the paths.</summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "   Methodes interface"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is called before the initialization of the office. 
    ''' It aims to do all the required modifications to optimize the conditions of tests.
    ''' </summary>
    ''' <returns>UnitUtilities.ReadyState</returns>
    ''' <remarks>ReadyState</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each exit path below calls FinTrace before leaving, so every DebutTrace is matched
        ' whether the method returns early, succeeds or throws.
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim ReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Checks run in order and the first non-Ok state is returned unchanged: the
            ' application must be installed and no dialog box may be open before any settings are
            ' touched.
            ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If
            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            ' Settings are saved after CommonTasks and before FinalTasks; Init and TestComplete
            ' depend on this saved object.
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            ReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If
        Catch ioEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6522_PreInit_Error)
            Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oEx
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Only reached when all three checks returned Ok, so the final state comes from the base
        ' class.
        Return MyBase.PreInit()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is called to initialize the office.
    ''' </summary>
    ''' <returns>UnitUtilities.ReadyState</returns>
    ''' <remarks>ReadyState</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oFiInfo As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim ofoInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            ' Traces tasks
            Dim ReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Init's shared tasks run before anything is copied; a non-Ok state stops the phase
            ' before the working file exists.
            ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return ReadyState
            End If

            ' Builds a single-file copy job: File_SourceName_1 in SourceFilePath is copied into
            ' the folder given by Paths(Resources) under the name File_DestinationName_1.
            ofoInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ofoInfos.SourceFolder = Me.Paths.SourceFilePath
            ofoInfos.DestinationFolder = Me.Paths(Me.Resources)
            oFiInfo = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ofoInfos.FileInfosList.Add(oFiInfo)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ofoInfos)

            '	Ouvre le fichier à partir d'un template
            My.Component.ApplicationManager.Application.Activate()


            ' Opens the copied file through WorkingFile with ReadOnly and Untitled off and
            ' WithWindow on, so the user edits the copy in a visible window.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(CType(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), String), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The window is maximized only if Open returned an object; a Nothing result skips this
            ' step without raising an error.
            If Not presentation Is Nothing Then
                ' Affiche la présentation
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointInterop.PpWindowState.ppWindowMaximized
            End If

            ' Enregistre les paramêtres utilisateur
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Traces tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)
        Catch ioEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6522_Init_Error)
            Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oEx
        Finally
            ' Finally's for cleaning
            ofoInfos = Nothing
            oFiInfo = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is called after initialisation of the office.
    ''' </summary>
    ''' <returns> UnitUtilities.ReadyState</returns>
    ''' <remarks>ReadyState</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Shared post-open tasks run on the working presentation, then slide 1 is shown in
            ' normal view so the user starts from a known position.
            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.ActiveSlide(PowerPointInterop.PpViewType.ppViewNormal, 1, True)
            ' Runs the FileSave command after the view is set, so the copied file is saved before
            ' FinalTasks runs.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            ' Tasks for all units
            Dim ReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ReadyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6522_InitComplete_Error)
            Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oEx
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is called before the test it allows to check things not controlled
    ''' by the tests.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>ReadyState</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Receives the result of HasNumberAnimationsVisible; only a True result marks the view as
        ' modified.
        Dim EmptyPresId As Boolean = True
        ' Stays False until every check has passed; the Finally block uses it to decide whether to
        ' undo the view changes.
        Dim isTestOk As Boolean = False
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            '	Tasks for all units
            Dim ReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            'Activate Powerpoint
            My.Component.ApplicationManager.Activate(False)

            ' 	Test tasks
            ReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            'Save a copy of initial view to restore it later
            EmptyPresId = My.Component.PreTest.HasNumberAnimationsVisible(Me.Resources, presentation, tabAnimation, isAnimationPaneVisible, isTabAnimationSelected)
            If EmptyPresId Then
                isInitialViewModified = True
            End If

            ' 	Test tasks
            ReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            'Teste la balise
            ReadyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Test minimum slide number
            ReadyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 8)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Traces tasks
            ReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            isTestOk = True
        Catch ioEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ioException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            ioException.ErrorNumber = CInt(enuExceptionNumber.AU2x6522_PreTest_Error)
            Diagnostics.Trace.TraceError("Error : " & ioException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ioException
        Finally
            ' The view is restored here only when PreTest did not finish, through an early return
            ' or an exception. On success the changed view is left in place for Test, whose
            ' Finally block restores it. `And` is not short-circuiting, but both operands are
            ' simple Booleans.
            If isTestOk = False And isInitialViewModified Then
                If isTabAnimationSelected Then
                    ' Selects the animation tab again through UI Automation, but only if it was
                    ' selected when the view was captured.
                    CType(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If
                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = isAnimationPaneVisible

            End If
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function test conditions to the realization of the exercise.
    ''' </summary>
    ''' <param name="result">AssignedUnit.Result</param>
    ''' <returns> UnitUtilities.ReadyState</returns>
    ''' <remarks>ReadyState</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iCpt As Integer
        Dim CustomSlideShow As PowerPointInterop.NamedSlideShow = Nothing
        ' The array is replaced by SlideIDs below; the size given here is not used by the grading.
        Dim Tab2(4) As Object
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A new Result is assigned to the caller's variable before grading starts, so the caller
        ' receives a Result even when the method returns early.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            With presentation
                ' Checks run from the most basic requirement to the most specific, and the first
                ' one that fails sets score 0 and its message. Every failure path still returns an
                ' Ok ReadyState, because a wrong answer is a graded outcome and not an error.
                If .SlideShowSettings.NamedSlideShows.Count = 0 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' --- 1er point
                For iCpt = 1 To .SlideShowSettings.NamedSlideShows.Count
                    If .SlideShowSettings.NamedSlideShows(iCpt).Name.ToLower = Me.Resources.GetStringValue("Var_CustomSlideShow").ToLower() Then
                        CustomSlideShow = .SlideShowSettings.NamedSlideShows(iCpt)
                    End If
                Next

                ' --- point a
                If CustomSlideShow Is Nothing Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' --- Point b
                If CustomSlideShow.Count <> 4 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' --- Point C et D
                Tab2 = CustomSlideShow.SlideIDs
                ' Tab2 now holds the show's slide IDs in play order, and the checks below read
                ' them at indices 1 to 4. The first check rejects a show that contains the same
                ' slide more than once.
                If ElementEqualsinTab(Tab2) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' Every ID must map to slide number 1, 2, 5 or 7. Duplicates were ruled out
                    ' just above and there are exactly four IDs, so passing here means the show
                    ' uses exactly those four slides. For example, slides 1, 2, 3 and 7 count only
                    ' 3 matches and get Html_Response_C.
                    If Not CorrectSlides(presentation, Tab2) Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_C")
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                    ' Right slides, wrong order: each ID must sit at its expected position, giving
                    ' 1, 2, 5, 7 in play order. For example, 1, 5, 2, 7 passes CorrectSlides but
                    ' fails here with Html_Response_D. `Or` evaluates all four lookups even after
                    ' the first mismatch.
                    ElseIf .Slides.FindBySlideID(CType(Tab2(1), Integer)).SlideNumber <> 1 Or .Slides.FindBySlideID(CType(Tab2(2), Integer)).SlideNumber <> 2 Or .Slides.FindBySlideID(CType(Tab2(3), Integer)).SlideNumber <> 5 Or .Slides.FindBySlideID(CType(Tab2(4), Integer)).SlideNumber <> 7 Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If

                ' Reached only when every check above passed.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End With
        Catch ioEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim ioException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            ioException.ErrorNumber = CInt(enuExceptionNumber.AU2x6522_Test_Error)
            Diagnostics.Trace.TraceError("Error : " & ioException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ioException
        Finally
            CustomSlideShow = Nothing
            Tab2 = Nothing
            ' Puts the animation tab and pane back on every exit path of Test, whether it returns
            ' early, succeeds or throws, whenever PreTest recorded a modified view.
            If isInitialViewModified Then
                If isTabAnimationSelected Then
                    CType(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If
                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = isAnimationPaneVisible

            End If
        End Try

        ' Every normal exit, pass or fail, returns Ok; only exceptions signal a real failure to
        ' the caller.
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is called at the end of the test. She attend to delete all modifications
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>ReadyState</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim ReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' When the shared tasks do not return Ok, the method skips the normal cleanup and
            ' restores only the application settings. The saved settings are restored on both
            ' branches, so the user's configuration comes back even when the sequence is cut
            ' short.
            ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'check if OK to restore param PowerPoint
                If ReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Normal cleanup order: restore presentation settings, close the working file, then
            ' close any other open files. If closing other files fails, the method returns before
            ' RestoreParamApplication runs.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources)

            ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Application settings are restored before the folder files are closed and before
            ' PowerPoint may be quit.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            'Close the application Powerpoint if it wasn't displayed on the user screen
            'If user parameter "visible" is true, then the application must stay opened 
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Tasks for all units
            ReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If
        Catch ioEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ioException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            ioException.ErrorNumber = CInt(enuExceptionNumber.AU2x6522_TestComplete_Error)
            Diagnostics.Trace.TraceError("Error : " & ioException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ioException
        Finally
            ' Drops the presentation reference on every exit path, so later phases of this object
            ' see Nothing.
            presentation = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "   Methodes locales"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function check if the first element is equal to the second.
    ''' </summary>
    ''' <param name="vTab">Array</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>boolean</remarks>
    ''' -----------------------------------------------------------------------------
    Private Function ElementEqualsinTab(ByVal vTab() As Object) As Boolean
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "ElementEqualsinTab")
        Try
            Dim iCpt1, iCpt2 As Integer
            ' Compares each pair of elements once, with iCpt2 always after iCpt1; four IDs take
            ' six comparisons. The method returns True at the first equal pair and False when none
            ' match or the array has zero or one element.
            For iCpt1 = 0 To vTab.Length - 1
                For iCpt2 = iCpt1 + 1 To vTab.Length - 1
                    ' Each element is converted to Integer before comparing; an element that
                    ' cannot be converted throws, and the error is wrapped below with the
                    ' ElementEqualsinTab code.
                    If CType(vTab(iCpt1), Integer) = CType(vTab(iCpt2), Integer) Then
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "ElementEqualsinTab", "True")
                        Return True
                    End If
                Next
            Next
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "ElementEqualsinTab", "False")
            Return False
        Catch ioEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "ElementEqualsinTab")
            Throw
        Catch ex As Exception
            Dim oEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ElementEqualsinTab du point : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x6522_ElementEqualsinTab_Error)
            Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "ElementEqualsinTab")
            Throw oEx
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function check if the Array is equal to the specified array.
    ''' </summary>
    ''' <param name="presentation">Presentation</param>
    ''' <param name="vTab">Object[]</param>
    ''' <returns>boolean</returns>
    ''' <remarks>boolean</remarks>
    ''' -----------------------------------------------------------------------------
    Private Function CorrectSlides(ByVal presentation As PowerPointInterop.Presentation, ByVal vTab() As Object) As Boolean

        Dim iCpt1 As Integer
        Dim iCpt3 As Integer = 0
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "CorrectSlides")
        Try
            ' LBound and UBound follow whatever bounds the array actually has, so the loop covers
            ' every element whether the array starts at 0 or 1.
            For iCpt1 = LBound(vTab) To UBound(vTab)
                ' Each element is counted at most once if its slide number is 1, 2, 5 or 7.
                ' FindBySlideID can run up to four times per element because `Or` does not
                ' short-circuit. An ID that matches no slide makes the lookup fail, and the
                ' exception is wrapped with the CorrectSlides code.
                If presentation.Slides.FindBySlideID(CType(vTab(iCpt1), Integer)).SlideNumber = 1 Or presentation.Slides.FindBySlideID(CType(vTab(iCpt1), Integer)).SlideNumber = 2 Or presentation.Slides.FindBySlideID(CType(vTab(iCpt1), Integer)).SlideNumber = 5 Or presentation.Slides.FindBySlideID(CType(vTab(iCpt1), Integer)).SlideNumber = 7 Then
                    iCpt3 += 1
                End If
            Next
            ' Requires exactly four matches. For example, IDs for slides 1, 2, 5 and 7 count 4 and
            ' return True, while slides 1, 2, 5 and 8 count 3 and return False. The count does not
            ' prove the four slides are distinct; Test rules out duplicates before calling this.
            If iCpt3 <> 4 Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CorrectSlides", "False")
                Return False
            Else
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CorrectSlides", "True")
                Return True
            End If
        Catch ioEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CorrectSlides")
            Throw
        Catch ex As Exception
            Dim ioException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CorrectSlides du point : " & Me.GetType.ToString(), ex)
            ioException.ErrorNumber = CInt(enuExceptionNumber.AU2x6522_CorrectSlides_Error)
            Diagnostics.Trace.TraceError("Error : " & ioException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CorrectSlides")
            Throw ioException
        End Try
    End Function
#End Region

End Class
