' Grades one PowerPoint exercise through the lifecycle phases of AssignedUnitModel. PreInit checks
' and cleans up the application and saves its settings, Init copies the exercise file into the
' working folder and opens it, and InitComplete tags the slide 1 shapes and saves the file.
' PreTest validates the presentation and records the JALRALOR1 and JALRALOR2 shape states, which
' Test uses to score slide 1's animations as 0 or 100. TestComplete closes files and restores
' settings. The fields carry state from phase to phase, so the phases must run in this order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component.ApplicationManager
#Region "AU :8519"
Friend Class AU2x8519
    Inherits AssignedUnitModel
#Region "Variables"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete passes it to the restore calls, so PreInit must have run before
    ''' those phases.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Passed to TagShapeOk in PreTest for the shape tagged JALRALOR1. Test reads its ShapeIndex as
    ''' the title shape index, and TestComplete sets it back to Nothing.
    ''' </summary>
    Private shapeStateJALRALOR1 As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tag.ShapeState
    ''' <summary>
    ''' Passed to TagShapeOk in PreTest for the shape tagged JALRALOR2. Test reads its ShapeIndex,
    ''' and TestComplete sets it back to Nothing.
    ''' </summary>
    Private shapeStateJALRALOR2 As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tag.ShapeState
    ''' <summary>
    ''' Set by openFile in Init, handed to GetPresentation in PreTest and read by Test and its
    ''' helpers. The Finally block of TestComplete clears it.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' Passed to HasNumberAnimationsVisible in PreTest together with the two Boolean fields below.
    ''' When isTabAnimationSelected is True, the Finally blocks of PreTest and Test reselect this
    ''' element through SelectionItemPattern.
    ''' </summary>
    Private tabAnimation As System.Windows.Automation.AutomationElement = Nothing
    ''' <summary>
    ''' Becomes True when HasNumberAnimationsVisible returns True. Only then do the Finally blocks
    ''' of PreTest and Test restore the tab selection and the visibility of the Custom Animation
    ''' pane.
    ''' </summary>
    Private isInitialViewModified As Boolean = False
    ''' <summary>
    ''' Value written back to the Visible property of the Custom Animation command bar when the view
    ''' is restored.
    ''' </summary>
    Private isAnimationPaneVisible As Boolean = False
    Private isTabAnimationSelected As Boolean = False
#End Region
#Region "Property"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'GUID de l'unité actuelle
            Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' Typed view over the inherited pioPaths field, used for the source, working and template
    ''' folders. The getter uses CType, so it throws InvalidCastException if pioPaths holds an
    ''' object of an incompatible type.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#Region "Enumeration & Constants"
    ''' <summary>
    ''' Error numbers stamped on the WindowsApplicationException that each phase or helper raises
    ''' when it wraps an unexpected exception. Each method has its own value, so a logged error
    ''' shows where it arose.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8519_preinit_error = 74532041
        AU2x8519_init_error = 74532042
        AU2x8519_initcomplete_error = 74532043
        AU2x8519_pretest_error = 74532044
        AU2x8519_test_error = 74532045
        AU2x8519_testcomplete_error = 74532046
        AU2x8519_checkanimobject_error = 74532047
        AU2x8519_recuptimeanimobject_error = 74532048
    End Enum
#End Region
#Region "Overridable Sub/Functions"
#Region "PreInit"
    Public Overrides Function PreInit() As ReadyState


        ' Each DebutTrace in this class is matched by a FinTrace on every exit path, including
        ' early returns and both catch branches, so the begin and end traces stay balanced.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim myReadyState As ReadyState

            'Check if Applicication is installed
            myReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' The checks run in order and stop at the first non-Ok state, which goes back to the
            ' caller unchanged. If the application is missing or a dialog is open, no process
            ' cleanup or parameter saving takes place.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            'Check if Dialog Opened
            myReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            'Kill process and make some cleaning
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' Application settings are captured only after CommonTasks has run. TestComplete
            ' restores them from this field with RestoreParamApplication.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            myReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is rethrown with Throw. It keeps
            ' its own error number and stack trace instead of being wrapped a second time.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's error number and logged through
            ' Trace.TraceError before being thrown. The other phases and helpers follow the same
            ' pattern.
            Dim wex As WindowsApplicationException
            wex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8519_preinit_error
            Trace.TraceError("Error : " & wex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class supplies the result only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function
#End Region
#Region "Init"

    Public Overrides Function Init() As ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside Try so that the Finally block can release it.
        Dim FilesToCopy As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try

            Dim myReadyState As ReadyState

            myReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return myReadyState
            End If

            ' One FolderInfos pairs the source folder with the working folder. The single
            ' FileInfos added below names the source file and the destination file, both read from
            ' resources.
            Dim sourceFolder As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With _
             {
             .SourceFolder = Me.Paths.SourceFilePath,
             .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
             }
            FilesToCopy = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
            Me.Resources.GetStringValue("File_SourceName_1"), _
            Me.Resources.GetStringValue("File_DestinationName_1"))

            sourceFolder.FileInfosList.Add(FilesToCopy)
            ' The copy has to exist before openFile runs below. openFile opens the file named by
            ' the same File_DestinationName_1 resource key.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(sourceFolder, False)

            'Active la fenetre Powerpoint
            application.Activate()

            'Open File
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            ' The window is maximized only when openFile returned a presentation. Either way,
            ' execution goes on to save the presentation parameters.
            If Not (Me.presentation Is Nothing) Then
                'Maximize Window
                application.ActiveWindow.WindowState = Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Save parameters presentation
            My.Component.Init.SaveParamPresentation(userParameters)

            myReadyState = My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return myReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException
            wex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8519_init_error
            Trace.TraceError("Error : " & wex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wex
        Finally
            ' Runs on every exit, including the early return and both catch branches.
            FilesToCopy = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function
#End Region
#Region "InitComplete"
    Public Overrides Function InitComplete() As ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim myReadyState As ReadyState

            My.Component.InitComplete.CommonTasks(Me.presentation)

            ' Slide index 1 here is the same slide that is passed to TagShapes below and checked
            ' by PreTest and Test.
            My.Component.InitComplete.ActiveSlide(Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' RecupTimeAnimObject and TagShapeOk look up shapes on slide 1 by the tag values
            ' JALRALOR1 and JALRALOR2, so tagging must happen before the file is saved.
            My.Component.InitComplete.TagShapes(application.ActivePresentation, 1, False)

            'Save presentation
            application.CommandBars.ExecuteMso("FileSave")

            myReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException
            wex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8519_initcomplete_error
            Trace.TraceError("Error : " & wex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region
#Region "PreTest"
    Public Overrides Function PreTest() As ReadyState

        Dim myReadyState As ReadyState
        ' Set to True only after every PreTest check has passed. The Finally block reads it to
        ' undo view changes when PreTest returns early or throws.
        Dim isPreTestOK As Boolean = False

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'On passe le focus sur l'application
            myReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'Active la fenetre PowerPoint
            Activate(False)

            ' The file name comes from the same resource key that Init used for the copy. The
            ' current presentation field is passed in along with it.
            myReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'Check si le livre apprenant a deja le volet Animation d'affiche
            If My.Component.PreTest.HasNumberAnimationsVisible(Me.Resources, Me.presentation, Me.tabAnimation, Me.isAnimationPaneVisible, Me.isTabAnimationSelected) Then
                ' Recorded so the view can be put back. This method's Finally block restores it if
                ' a later check fails, and otherwise Test's Finally block does.
                Me.isInitialViewModified = True
            End If

            myReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 8)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' Both tag lookups work on slide 1, the slide InitComplete tagged. The shape states
            ' they fill give Test the shape indexes it passes to CheckAnimObject.
            myReadyState = My.Component.PreTest.TagShapeOk(Me.Resources, Me.presentation, 1, "JALRALOR1", Me.shapeStateJALRALOR1, False)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.TagShapeOk(Me.Resources, Me.presentation, 1, "JALRALOR2", Me.shapeStateJALRALOR2, False)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' check animation pane is visible
            myReadyState = My.Component.PreTest.AnimationVisibleOk(Me.Resources, Me.presentation)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            isPreTestOK = True

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException
            wex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
            Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8519_pretest_error
            Trace.TraceError("Error : " & wex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wex
        Finally
            ' The Finally block also runs after each early Return above, so a failed check or an
            ' exception undoes the view change. When PreTest succeeds, the view stays as it is for
            ' Test, which restores it in its own Finally block.
            If Not isPreTestOK And Me.isInitialViewModified Then

                ' restore tab animation selection if animation tab was selected
                If (Me.isTabAnimationSelected) Then
                    ' Reselects the ribbon tab through the UI Automation SelectionItemPattern.
                    ' GetCurrentPattern throws if the element no longer supports that pattern.
                    DirectCast(Me.tabAnimation.GetCurrentPattern(Windows.Automation.SelectionItemPattern.Pattern), Windows.Automation.SelectionItemPattern).Select()
                End If

                'Restore initial view (close animation pane)
                application.CommandBars.Item("Custom Animation").Visible = Me.isAnimationPaneVisible
            End If
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region
#Region "Test"
    ''' <summary>
    ''' Scores slide 1 all-or-nothing. A wrong effect count gives Html_Response_A, wrong effects
    ''' give Html_Response_B and wrong start triggers give Html_Response_SRF. Only a slide that
    ''' passes all three checks gets 100 with HtmlWellDone. Each failure still returns an Ok
    ''' ReadyState, because a wrong answer is a grading result, not a run error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim numShapeJALRALOR1 As Integer = 0
        Dim numShapeJALRALOR2 As Integer = 0
        Dim numItemBrusque As Integer = 0
        Dim numItemWave As Integer = 0
        ' These flags start True because RecupTimeAnimObject can only clear them. An effect it
        ' never finds leaves its flag True.
        Dim hasAutoTitle As Boolean = True
        Dim hasAutoBrusque As Boolean = True
        Dim hasAutoWave As Boolean = True

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is assigned before any check, so the caller's ByRef variable is replaced
        ' even if an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            'Tag diapo 
            numShapeJALRALOR1 = Me.shapeStateJALRALOR1.ShapeIndex
            numShapeJALRALOR2 = Me.shapeStateJALRALOR2.ShapeIndex

            '3 animations présentes ?
            If Me.presentation.Slides(1).TimeLine.MainSequence.Count <> 3 Then
                ' Example: a title Split plus subtitle Fly and Wave gives a count of 3 and passes
                ' this check. Adding a fourth effect, or leaving one out, leads here with a score
                ' of 0.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' CheckAnimObject reads the title's animation settings through the JALRALOR1 shape
            ' index. It finds the subtitle effects by display name in the main sequence and only
            ' accepts Fly and Wave.
            If Not Me.CheckAnimObject(Me.presentation, numShapeJALRALOR1, numShapeJALRALOR2, numItemBrusque, numItemWave) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Runs only after the effect count and the effect types have passed, so it judges
            ' nothing but the start triggers.
            Me.RecupTimeAnimObject(Me.presentation, hasAutoTitle, hasAutoBrusque, hasAutoWave)

            ' Not and Or evaluate all three flags, and any single cleared flag leads to
            ' Html_Response_SRF. For example, a Wave effect on JALRALOR2 left On Click makes
            ' hasAutoWave False and the score 0.
            If Not hasAutoTitle Or Not hasAutoBrusque Or Not hasAutoWave Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException
            wex = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
            Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8519_test_error
            Trace.TraceError("Error : " & wex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wex
        Finally

            ' restore initial view if modified
            If Me.isInitialViewModified Then
                'Restore initial view (close animation pane)
                ' restore tab animation selection if animation tab was selected
                If (Me.isTabAnimationSelected) Then
                    ' Unlike in PreTest, this restore does not depend on the outcome. Whenever
                    ' PreTest flagged a view change, it runs after a score of 0, a score of 100 or
                    ' an exception alike.
                    DirectCast(Me.tabAnimation.GetCurrentPattern(Windows.Automation.SelectionItemPattern.Pattern), Windows.Automation.SelectionItemPattern).Select()
                End If
                application.CommandBars.Item("Custom Animation").Visible = Me.isAnimationPaneVisible
            End If

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region
#Region "TestComplete"
    ''' <summary>
    ''' When CommonTasks returns Ok, close-down runs in a fixed order. It restores the presentation
    ''' parameters, closes the working file and the other files, and restores the application
    ''' parameters. It then closes everything in the working and template folders, quits the
    ''' application for a hidden presentation and runs FinalTasks, stopping at the first non-Ok
    ''' state.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Dim myReadyState As ReadyState
        Dim closeReadyState As ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            myReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state from CommonTasks skips the normal close order. Only the None state
            ' still triggers the folder-wide close, and both early returns in this branch restore
            ' the application parameters first.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On anticipe la cloture des livres apprenants (mais seulement si on n'a pas d'erreur lors de CommonTask
                If myReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Cloture des livres apprenants et à la racine du dossier fichier
                    closeReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' A failed folder close takes precedence, so its state is returned instead of
                    ' the CommonTasks state.
                    If closeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returned even when the folder close succeeded, so a None state still reaches the
                ' caller.
                Return myReadyState
            Else
                ' Restore presentation parameters and view and close app if it wasn't open
                My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)
            End If

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            myReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            ' Reached only when CloseOtherFiles returned Ok.
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' Cloture des livres apprenants et à la racine du dossier fichier
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            myReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException
            wex = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
            Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8519_testcomplete_error
            Trace.TraceError("Error : " & wex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wex
        Finally
            ' Cleared on every exit so that a later run takes its presentation and shape states
            ' again from Init and PreTest, not from this run.
            Me.presentation = Nothing
            Me.shapeStateJALRALOR1 = Nothing
            Me.shapeStateJALRALOR2 = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region
#End Region
#Region "Methods"
#Region "CheckAnimObject"
    ''' <summary>
    ''' Returns True only when the title's animation settings match the expected values and the
    ''' subtitle effects on slide 1 are all Fly or Wave, with at least one of each. The indexes of
    ''' the matching Fly and Wave items in the main sequence go back to the caller through
    ''' iIndexBrusque and iIndexWave.
    ''' </summary>
    Private Function CheckAnimObject(ByVal presentation As Interop.PowerPoint.Presentation, _
                                     ByVal iNumTitle As Integer, _
                                     ByVal iNumSubtitle As Integer, _
                                     ByRef iIndexBrusque As Integer, _
                                     ByRef iIndexWave As Integer) As Boolean

        Dim animationSettings As Microsoft.Office.Interop.PowerPoint.AnimationSettings
        Dim isAutoWave As Boolean = False
        Dim isAutoBrusque As Boolean = False

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "CheckAnimObject")

        Try

            ' Check animation settings for title
            animationSettings = presentation.Slides(1).Shapes(iNumTitle).AnimationSettings
            ' VB's And evaluates all six conditions, so every property is read even after one has
            ' failed, and any mismatch returns False. The expected values are vertical split
            ' entry, animation by all levels, not reversed, by paragraph, no sound and no
            ' after-effect.
            If Not (animationSettings.EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectSplitVerticalIn And _
                    animationSettings.TextLevelEffect = Microsoft.Office.Interop.PowerPoint.PpTextLevelEffect.ppAnimateByAllLevels And _
                    animationSettings.AnimateTextInReverse = Microsoft.Office.Core.MsoTriState.msoFalse And _
                    animationSettings.TextUnitEffect = Microsoft.Office.Interop.PowerPoint.PpTextUnitEffect.ppAnimateByParagraph And _
                    animationSettings.SoundEffect.Type = Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundNone And _
                    animationSettings.AfterEffect = Microsoft.Office.Interop.PowerPoint.PpAfterEffect.ppAfterEffectNothing) Then

                ' L'animation du titre n'a pas été paramétrée conformément à l'exercice 
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                Return False

            End If

            animationSettings = Nothing

            ' An item counts as a subtitle effect when its DisplayName equals the Var_SubtitleText
            ' resource after both are lower-cased and trimmed. Items with other names are skipped.
            For ii As Integer = 1 To presentation.Slides(1).TimeLine.MainSequence.Count

                If presentation.Slides(1).TimeLine.MainSequence.Item(ii).DisplayName.ToLower.Trim = Me.Resources.GetStringValue("Var_SubtitleText").ToLower.Trim Then

                    ' Example: matches at items 2 (Fly) and 3 (Wave) give iIndexBrusque = 2,
                    ' iIndexWave = 3 and a True result. A matching item with any other effect
                    ' returns False at once, and a second Fly item overwrites the recorded index.
                    Select Case (presentation.Slides(1).TimeLine.MainSequence.Item(ii).EffectType)

                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectFly
                            ' Effet Brusque
                            iIndexBrusque = ii
                            isAutoBrusque = True
                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectWave
                            ' Effet ondulation
                            iIndexWave = ii
                            isAutoWave = True
                        Case Else
                            ' E.1 : On a choisi des effets non conformes 
                            ' 1 ou plusieurs effet présents dans la vidéo
                            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                            Return False

                    End Select
                End If
            Next

            ' Reached only when no disallowed effect was found, but both Fly and Wave must still
            ' have been seen. A subtitle with only Fly, or no matching item at all, fails here.
            If Not isAutoBrusque Or Not isAutoWave Then
                ' E.2 : Aucun effet paramétré
                ' Aucune animation paramétrée
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                Return False

            End If

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "True")
            Return True

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException
            wex = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckAnimObject du point : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8519_checkanimobject_error
            Trace.TraceError("Error : " & wex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            Throw wex
        End Try

    End Function
#End Region
#Region "RecupTimeAnimObject"
    ''' <summary>
    ''' Identifies shapes by their Identite tag, unlike CheckAnimObject, which uses DisplayName.
    ''' Each effect on JALRALOR1 or JALRALOR2 must start With Previous. The flags are only
    ''' cleared here, never set to True.
    ''' </summary>
    Private Sub RecupTimeAnimObject(ByVal presentation As Interop.PowerPoint.Presentation, _
                                     ByRef hasAutoTitle As Boolean, _
                                     ByRef hasAutoBrusque As Boolean, _
                                     ByRef hasAutoWave As Boolean)

        ' Value of the Identite tag on the shape of each effect, compared against JALRALOR1 and
        ' JALRALOR2.
        Dim identity As String

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "RecupTimeAnimObject")

        Try

            ' Every effect in the main sequence of slide 1 is visited. Effects whose shape carries
            ' another identity are ignored, because the outer Select has no Case Else.
            For i As Integer = 1 To presentation.Slides(1).TimeLine.MainSequence.Count
                identity = presentation.Slides(1).TimeLine.MainSequence.Item(i).Shape.Tags.Item("Identite")
                Select Case identity
                    Case "JALRALOR1"
                        ' Every effect on JALRALOR1, whatever its type, must start With Previous.
                        ' For example, a title effect set to start On Click clears hasAutoTitle.
                        If presentation.Slides(1).TimeLine.MainSequence.Item(i).Timing.TriggerType <> Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerWithPrevious Then
                            hasAutoTitle = False
                        End If

                    Case "JALRALOR2"
                        ' Only Fly and Wave are checked on JALRALOR2. CheckAnimObject has
                        ' already rejected other subtitle effects before this runs.
                        Select Case (presentation.Slides(1).TimeLine.MainSequence.Item(i).EffectType)
                            Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectFly
                                ' A Fly effect on JALRALOR2 that starts On Click or After Previous
                                ' clears hasAutoBrusque. Several Fly effects are each checked, and
                                ' one wrong trigger is enough.
                                If presentation.Slides(1).TimeLine.MainSequence.Item(i).Timing.TriggerType <> Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerWithPrevious Then
                                    ' -- Effet Brusque
                                    hasAutoBrusque = False
                                End If
                            Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectWave
                                ' Same rule for Wave: any Wave effect on JALRALOR2 that does not
                                ' start With Previous clears hasAutoWave.
                                If presentation.Slides(1).TimeLine.MainSequence.Item(i).Timing.TriggerType <> Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerWithPrevious Then
                                    '-- Effet ondulation
                                    hasAutoWave = False
                                End If
                        End Select
                End Select
            Next

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject", "OK")

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw
        Catch ex As Exception
            Dim wex As WindowsApplicationException
            wex = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupTimeAnimObject du point : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x8519_recuptimeanimobject_error
            Trace.TraceError("Error : " & wex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw wex
        End Try

    End Sub
#End Region
#End Region
End Class
#End Region
