' Grades a PowerPoint exercise through the lifecycle PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. Each phase hands its work to shared helpers under My.Component and returns
' early with their ReadyState when it is not Ok. Init copies the exercise file into the working
' folder and opens it. InitComplete shows slide 2, tags its shapes, records a paragraph baseline
' and saves. PreTest validates the presentation and fills the shape states that Test then reads to
' score the animations. Fields carry state between phases, so the phases must run in this order,
' and TestComplete restores settings, closes the files and clears the per-run fields.
Option Strict On
Option Explicit On


Imports System.Windows
Imports System.Windows.Automation
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tag

Imports Microsoft.Office.Interop.PowerPoint
''' <summary>
''' Grades slide 2 of the practice copy. The JALRALOR1 shape must have exactly 1 effect and the
''' JALRALOR2 shape exactly 4. The JALRALOR2 text must be grouped by its deepest text level,
''' with no automatic advance time, and no effect may hide after animating. Any failed check
''' scores 0 with its own message.
''' </summary>
Friend Class AU2x8518
    Inherits AssignedUnitModel
#Region " Private Fields "

    ''' <summary>
    ''' Set in PreInit by SaveParamApplication and given NumberParagraph in InitComplete, then
    ''' passed to the restore helpers in TestComplete. If PreInit has not run, InitComplete
    ''' dereferences Nothing when it writes NumberParagraph.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled by TagShapeOk in PreTest. Test reads the JALRALOR2 ShapeIndex, so PreTest must
    ''' run before Test.
    ''' </summary>
    Private shapeStateJALRALOR1 As ShapeState
    ''' <summary>
    ''' Its ShapeIndex indexes slide 2's Shapes for the paragraph check in PreTest and for every
    ''' text-level and timing check in Test. The JALRALOR1 state is filled and reset but never read
    ''' in this class.
    ''' </summary>
    Private shapeStateJALRALOR2 As ShapeState
    ''' <summary>
    ''' Assigned by openFile in Init and passed to the PreTest helpers. Test reads slide 2 directly
    ''' from it. TestComplete's Finally sets it to Nothing, so a new run must go through Init again.
    ''' </summary>
    Private presentation As Presentation = Nothing
    ''' <summary>
    ''' Passed with the two flags below to HasNumberAnimationsVisible in PreTest. The Finally blocks
    ''' of PreTest and Test use it to reselect the ribbon tab through UI Automation.
    ''' </summary>
    Private tabAnimation As AutomationElement = Nothing
    ''' <summary>
    ''' Set to True only when HasNumberAnimationsVisible returns True. Nothing in this class sets it
    ''' back to False, so once set it triggers the view restore on every later PreTest failure and
    ''' every Test.
    ''' </summary>
    Private isInitialViewModified As Boolean = False
    ''' <summary>
    ''' Value written back to the "Custom Animation" command bar's Visible property when the view is
    ''' restored.
    ''' </summary>
    Private isAnimationPaneVisible As Boolean = False
    ''' <summary>
    ''' When True, the restore step selects tabAnimation again through its SelectionItemPattern.
    ''' </summary>
    Private isTabAnimationSelected As Boolean = False
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#Region " Exception Enumeration "

    ''' <summary>
    ''' Represents the exception number used by this component.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One consecutive number per phase. Each is stored in ErrorNumber only when a phase wraps
        ''' an exception that is not already a WindowsApplicationException.
        ''' </summary>
        AU2x8518_preinit_error = 74532035
        AU2x8518_init_error = 74532036
        AU2x8518_initcomplete_error = 74532037
        AU2x8518_pretest_error = 74532038
        AU2x8518_test_error = 74532039
        AU2x8518_testcomplete_error = 74532040
    End Enum

    Protected Property Paths() As Component.Paths
        Get
            ' Narrows the inherited pioPaths to Component.Paths. CType throws InvalidCastException
            ' if another type is stored there.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property


#End Region

#Region " PreInit "

    ''' <summary>
    ''' Preinitialise the Assigned Unit
    '''</summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path below calls FinTrace before leaving, so each DebutTrace is paired with
        ' exactly one FinTrace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim ipiReadyState As AssignedUnit.ReadyState

            'Launch the common Application Level checks.
            ipiReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' A non-Ok state, for example when the application is missing, is handed back
            ' unchanged and the later steps are skipped.
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ipiReadyState
            End If

            ipiReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ipiReadyState
            End If

            ' The ReadyState returned here is not examined, unlike the checks around it.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            'Save the user's parameters in the userParameters variable and set them to their default value.
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Final Tasks
            ipiReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ipiReadyState
            End If

        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch objException As Exception
            ' Any other exception is wrapped with this phase's error number and traced before it
            ' is thrown, with the original kept as the inner exception.
            Dim objBaseException As WindowsApplicationException
            objBaseException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objException)
            objBaseException.ErrorNumber = enuExceptionNumber.AU2x8518_preinit_error
            Trace.TraceError("Error : " & objBaseException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objBaseException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok; the base implementation supplies the final
        ' state.
        Return MyBase.PreInit
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Initializes the Assigned Unit
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it on every path.
        Dim objFileInfos As FileInfos

        Try
            Dim ipiReadyState As AssignedUnit.ReadyState
            'Launch the Common Tasks
            ipiReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return ipiReadyState
            End If

            ' Describes a single copy: the resource-named source file from the source path into
            ' the working folder under the destination name.
            Dim objFolderInfos As New FolderInfos

            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)


            objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos, False)

            ' Brings the application forward before the copied file is opened.
            My.Component.ApplicationManager.Application.Activate()

            ' Opens the copy by its resource key. A Nothing result skips the maximize below, and
            ' Init still continues.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            If presentation Is Nothing = False Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'Save the presentation state parameters
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            'Final tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)


        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch objException As Exception
            Dim objBaseException As WindowsApplicationException
            objBaseException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objBaseException.ErrorNumber = enuExceptionNumber.AU2x8518_init_error
            Trace.TraceError("Error : " & objBaseException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objBaseException
        Finally
            objFileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

#End Region

#Region " InitComplete "


    '''<summary>
    ''' Use to initialize the Assigned Unit in a state where the user can interact with the target application.
    '''</summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Runs after Init, so presentation already refers to the opened working copy.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim ipiReadyState As AssignedUnit.ReadyState

            'Launch the Common Tasks
            My.Component.InitComplete.CommonTasks(Me.presentation)


            ' Switches to normal view on slide 2, the slide that PreTest and Test grade.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 2, True)

            ' Tags the shapes of slide 2. PreTest and Test then find the shapes by the
            ' "Identite" tag values JALRALOR1 and JALRALOR2, not by position.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            ' This baseline is taken by position, from shape 2 of slide 2. PreTest compares it
            ' with the paragraph count of the shape tagged JALRALOR2, so the text must not
            ' change before grading.
            Me.userParameters.NumberParagraph = My.Component.ApplicationManager.Application.ActivePresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs.Count
            ' Saves the working file through the FileSave ribbon command once the shapes are
            ' tagged and the baseline is read.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Do final tasks
            ipiReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' Only FinalTasks decides the outcome here; the earlier calls return no state.
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ipiReadyState
            End If

        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch objException As Exception
            Dim objBaseException As WindowsApplicationException
            objBaseException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objBaseException.ErrorNumber = enuExceptionNumber.AU2x8518_initcomplete_error
            Trace.TraceError("Error : " & objBaseException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objBaseException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    '''    Test the state of the element before the test
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Stays False on any early return or exception, which makes the Finally block restore the
        ' animation view. It becomes True only after every check passes, and then Test restores
        ' the view instead.
        Dim hasReturnOK As Boolean = False
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim ipiReadyState As AssignedUnit.ReadyState
            'Effectue les vérifications a faire avant le test

            'Launch the Common Tasks.
            ipiReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ipiReadyState
            End If

            'Activate the Application
            My.Component.ApplicationManager.Activate(False)

            'Get the presentation object
            ipiReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ipiReadyState
            End If

            'Verifie la visibilite des boutons d'animation
            If My.Component.PreTest.HasNumberAnimationsVisible(Me.Resources, Me.presentation, Me.tabAnimation, Me.isAnimationPaneVisible, Me.isTabAnimationSelected) Then isInitialViewModified = True

            'Check if the Presentation window is active
            ipiReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ipiReadyState
            End If

            ipiReadyState = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ipiReadyState
            End If

            'Check if the number of slides is correct. Exactly 8 slides must be present.
            ipiReadyState = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 8)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ipiReadyState
            End If

            'Check the tag for the shape
            ipiReadyState = My.Component.PreTest.TagShapeOk(Me.Resources, Me.presentation, 2, "JALRALOR1", Me.shapeStateJALRALOR1, False)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ipiReadyState
            End If

            'Check the tag for the shape
            ipiReadyState = My.Component.PreTest.TagShapeOk(Me.Resources, Me.presentation, 2, "JALRALOR2", Me.shapeStateJALRALOR2, False)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ipiReadyState
            End If


            ' Compares the tagged shape's paragraphs on slide 2 with the baseline saved in
            ' InitComplete.
            ipiReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, Me.presentation, 2, Me.shapeStateJALRALOR2.ShapeIndex, userParameters.NumberParagraph)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ipiReadyState
            End If

            ipiReadyState = My.Component.PreTest.AnimationVisibleOk(Me.Resources, Me.presentation)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ipiReadyState
            End If

            'Do final tasks
            ipiReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ipiReadyState
            End If

            ' Reached only after FinalTasks returns Ok.
            hasReturnOK = True

        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch objException As Exception
            Dim objBaseException As WindowsApplicationException
            objBaseException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objException)
            objBaseException.ErrorNumber = enuExceptionNumber.AU2x8518_pretest_error
            Trace.TraceError("Error : " & objBaseException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objBaseException
        Finally
            ' Not binds more tightly than And, so the view is restored only when PreTest did not
            ' finish Ok and the view was changed.
            If Not hasReturnOK And isInitialViewModified Then
                If isTabAnimationSelected Then
                    ' Reselects the ribbon tab that was selected before PreTest, through the UI
                    ' Automation selection pattern.
                    CType(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If

                ' Puts the "Custom Animation" pane back to its saved visibility.
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible

            End If
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Test the state of the element
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Result) As ReadyState
        ' Set by any main-sequence effect that hides after animating; it is checked last, so
        ' earlier failures decide the message first.
        Dim presence_entree_salariale_effect As Boolean = False
        Dim countJALRALOR1 As Integer = 0
        Dim countJALRALOR2 As Integer = 0
        Dim maxIndentNumber As Integer = 0
        Dim indentLevel As Integer = 0

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'creation de l'objet resultat
        result = New Result

        Try
            'Count the JALRALOR1 occurrences
            For i As Integer = 1 To presentation.Slides(2).TimeLine.MainSequence.Count
                ' Effects are counted by the Identite tag of their target shape, so the shape's
                ' position on the slide does not matter. For example, 1 JALRALOR1 effect and 4
                ' JALRALOR2 effects pass; 1 and 3 fail.
                If presentation.Slides(2).TimeLine.MainSequence.Item(i).Shape.Tags.Item("Identite") = "JALRALOR1" Then
                    countJALRALOR1 += 1
                End If


                If presentation.Slides(2).TimeLine.MainSequence.Item(i).Shape.Tags.Item("Identite") = "JALRALOR2" Then
                    countJALRALOR2 += 1
                End If


                'Check for the entree salariale effect
                If presentation.Slides(2).TimeLine.MainSequence.Item(i).EffectInformation.AfterEffect = MsoAnimAfterEffect.msoAnimAfterEffectHide Then
                    presence_entree_salariale_effect = True
                End If

            Next i

            'Check if the number of animations is correct
            If countJALRALOR1 <> 1 Or countJALRALOR2 <> 4 Then
                'No animation on the shape
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Re - initialize the variables
            maxIndentNumber = presentation.Slides(2).Shapes.Item(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(1).IndentLevel

            'loop on each paragraphs to set the right IndentNumber
            For i As Integer = 1 To presentation.Slides(2).Shapes.Item(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs.Count()
                indentLevel = presentation.Slides(2).Shapes.Item(shapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(i).IndentLevel

                If indentLevel > maxIndentNumber Then
                    maxIndentNumber = indentLevel
                End If

            Next

            ' TextLevelEffect is compared as a number with the indent level. With a maximum of 3,
            ' none (0) or first and second level (1, 2) fail here. All levels (16) also fails here
            ' through the second clause, before it can reach the greater-than test.
            If presentation.Slides(2).Shapes.Item(shapeStateJALRALOR2.ShapeIndex).AnimationSettings.TextLevelEffect < maxIndentNumber Or presentation.Slides(2).Shapes.Item(shapeStateJALRALOR2.ShapeIndex).AnimationSettings.TextLevelEffect = PpTextLevelEffect.ppAnimateByAllLevels Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Reached only for a level above the deepest paragraph and other than all levels. With
            ' a maximum of 3, levels 4 and 5 land here, so only exactly 3 passes both checks.
            If presentation.Slides(2).Shapes.Item(shapeStateJALRALOR2.ShapeIndex).AnimationSettings.TextLevelEffect > maxIndentNumber Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Any non-zero AdvanceTime on the JALRALOR2 animation counts as an automatic advance
            ' and fails.
            If presentation.Slides(2).Shapes.Item(shapeStateJALRALOR2.ShapeIndex).AnimationSettings.AdvanceTime <> 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If


            'Check the entree salariale effect

            If presence_entree_salariale_effect Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'The test is successful

            result.Score = 100
            ' The full score is reached only after all five checks above have passed.
            result.Message = Me.Resources.HtmlWellDone

        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch objException As Exception
            Dim objBaseException As WindowsApplicationException
            objBaseException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objException)
            objBaseException.ErrorNumber = enuExceptionNumber.AU2x8518_test_error
            Trace.TraceError("Error : " & objBaseException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objBaseException

        Finally
            ' Unlike in PreTest, this restore runs after every outcome, including the early
            ' Returns and exceptions, whenever the view was changed.
            If isInitialViewModified Then
                If isTabAnimationSelected Then
                    CType(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If

                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible

            End If
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "


    ''' <summary>
    ''' Effectue les verifications apres le test et ferme le document
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim ipiReadyState As AssignedUnit.ReadyState

            'Launch the Common Tasks
            ipiReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state restores the application settings and returns that same state. The
            ' one exception is a failed file closing in the None case below, which returns its own
            ' state.
            If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Only the None state tries to close files in the working and template folders
                ' before the settings are restored.
                If ipiReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    'IF a Help message was returned by the verification function it means that the user has other files open other than files corresponding to templates. Close them.
                    Dim IpiReadyStateOverload As AssignedUnit.ReadyState
                    ' A failure here restores the application settings before its state is
                    ' returned.
                    IpiReadyStateOverload = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                    If IpiReadyStateOverload.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return IpiReadyStateOverload
                    End If


                End If

                ' Restore the paramètres users
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ipiReadyState

            Else
                ' Restore the paramètres users
                My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

                ' Fermeture du fichier de travail
                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

                'Close the other files
                ipiReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
                If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return ipiReadyState
                End If

                'Restore the paramètres users
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                'Close all files in JALRALOR folder
                ipiReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return ipiReadyState
                End If
                'Quit the application
                My.Component.TestComplete.QuitAppForHiddenPresentation()

                'Do final tasks
                ipiReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Paths)
                If ipiReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return ipiReadyState
                End If
            End If

        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch objException As Exception
            Dim objBaseException As WindowsApplicationException
            objBaseException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objException)
            objBaseException.ErrorNumber = enuExceptionNumber.AU2x8518_testcomplete_error
            Trace.TraceError("Error : " & objBaseException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objBaseException
        Finally
            ' Runs on every exit, including the early Returns, so a later Test without a fresh
            ' Init and PreTest has no presentation. userParameters is not cleared here.
            presentation = Nothing
            ' Resets both shape states to their default value, so ShapeIndex must be filled again
            ' by PreTest.
            shapeStateJALRALOR1 = CType(Nothing, ShapeState)
            shapeStateJALRALOR2 = CType(Nothing, ShapeState)
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region


End Class
