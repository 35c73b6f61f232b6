' Drives one graded PowerPoint exercise through the plugin lifecycle: PreInit checks that
' PowerPoint is installed and its dialog box is closed, then saves the user's settings. Init
' copies the exercise file, opens it and maximizes its window, and InitComplete tags the shapes on
' slide 1 and saves the file. PreTest gets the working presentation back, records the state of the
' animation pane and ribbon tab, and runs helper checks on tags, slides and the two named shapes.
' Test then grades the slide-1 animation sequence, writing a score of 0 or 100 with a message, and
' TestComplete closes files and restores the saved settings. The phases share the presentation,
' the saved user parameters, the two shape states and the view flags, so they must run in that
' order.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports System.Windows.Automation

''' <summary>
''' Phase methods share one pattern: start a trace, run helper steps and return the first ready
''' state that is not Ok, rethrow a WindowsApplicationException untouched, and wrap any other
''' exception with this unit's number for that phase. On full success every phase except Test
''' returns the base class result, while Test returns a new Ok state.
''' </summary>
Friend Class AU2x6516
    Inherits AssignedUnitModel


#Region "Déclaration des énumerations, variables et constantes"

    ''' <summary>
    ''' One error number per lifecycle phase, consecutive from PreInit to TestComplete; the
    ''' catch-all handler of each phase stamps the matching value on the wrapped exception, so the
    ''' failing phase can be read from the number alone.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x6516_PreInit_Error = 22492994
        AU2x6516_Init_Error = 22492995
        AU2x6516_InitComplete_Error = 22492996
        AU2x6516_PreTest_Error = 22492997
        AU2x6516_Test_Error = 22492998
        AU2x6516_TestComplete_Error = 22492999

    End Enum

    ''' <summary>
    ''' Settings captured by SaveParamApplication in PreInit; Init hands the same object to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands it to the restore helpers, so
    ''' PreInit must run before those phases.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Both shape states are passed to TagShapeOk in PreTest; Test reads ShapeIndex from them, and
    ''' TestComplete sets both back to Nothing.
    ''' </summary>
    Private shapeStateJALRALOR1 As Tools.Tag.ShapeState
    Private shapeStateJALRALOR2 As Tools.Tag.ShapeState

    ''' <summary>
    ''' Opened by Init, passed to GetPresentation and the later checks in PreTest, read for slide 1
    ''' throughout Test, and set back to Nothing by TestComplete.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' tabAnimation, isAnimationPaneVisible and isTabAnimationSelected are handed to
    ''' HasNumberAnimationsVisible in PreTest, and the Finally blocks of PreTest and Test use them
    ''' to reselect the ribbon tab and reset the Custom Animation pane. isInitialViewModified turns
    ''' True only when that call returns True, and it gates both restores.
    ''' </summary>
    Private tabAnimation As AutomationElement = Nothing
    Private isInitialViewModified As Boolean = False
    Private isAnimationPaneVisible As Boolean = False
    Private isTabAnimationSelected As Boolean = False

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a typed view of the same pioPaths field, so reads cast the base
    ''' storage to Component.Paths and writes go straight back into it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Constructeur"

#End Region

#Region "Méthodes d'initialisation"

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Checks run in a fixed order and stop at the first non-Ok state: PowerPoint installed,
        ' its dialog box closed, common checks, saving user parameters, then final tasks. A non-Ok
        ' state is returned to the caller rather than thrown.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim iomReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Teste que powerpoint est installé
            iomReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If iomReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return iomReadyState
            End If

            'Teste que la boite de dialogue powerpoint est fermé
            iomReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If iomReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return iomReadyState
            End If

            'Lance les vérifications communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Appel de la fonction centralisée de sauvegarde des paramètres utilisateur Powerpoint
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'set Final Tasks
            iomReadyState = My.Component.PreInit.FinalTasks(Resources)
            If iomReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return iomReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6516_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Copies the exercise file from the source folder into the destination folder, opens the
        ' copy and saves presentation settings. The key File_DestinationName_1 names both the
        ' copied file and the file PreTest later asks GetPresentation for.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Try
            ' Init common tasks run first and can end the phase before any file is copied.
            Dim iomReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If iomReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return iomReadyState
            End If

            'Init tasks
            folderInfos = New Client.Plugin.Base.Component.FolderInfos

            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)
            ' One source-to-destination pair is queued, so one file is copied per run.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            '////////////////////Intervention spécifique UT 2x6516////////////////////
            'Activation de l'application
            My.Component.ApplicationManager.Application.Activate()

            '/////////////////////////FIN Intervention spécifique UT 2x6516////////////////////////

            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Presentations.Open was called with ReadOnly false, Untitled false and WithWindow
            ' true; the active window is maximized only when a presentation came back.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Relies on the userParameters saved in PreInit.
            My.Component.Init.SaveParamPresentation(userParameters)

            'Final tasks
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6516_Init_Error
            Trace.TraceError("Error : " & oEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oEx
        Finally
            ' Locals are cleared on every exit path, including the early return and both rethrows.
            folderInfos = Nothing
            fileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Prepares the opened file in order: common tasks on the presentation, normal view on
        ' slide 1, tagging of slide-1 shapes, then a save through the ribbon's FileSave command so
        ' the tagging is written to the working file.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            My.Component.InitComplete.CommonTasks(presentation)

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Works on ActivePresentation rather than the presentation field, so the working file
            ' must still be the active presentation at this point.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            'Save file
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Final Tasks
            Dim iomReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            iomReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If iomReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return iomReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6516_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region "Méthodes de test"

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' isPreTestOk turns True only after every check has passed, and the Finally block reads it
        ' to decide whether to undo view changes.
        Dim isAnimationsVisiblesOk As Boolean = True
        Dim isPreTestOk As Boolean = False

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim imState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return imState
            End If

            'Activate the currently hidden powerpoint application
            My.Component.ApplicationManager.Activate(False)

            'Set presentation
            imState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return imState
            End If

            ' The three fields passed here are what both Finally blocks later put back.
            isAnimationsVisiblesOk = My.Component.PreTest.HasNumberAnimationsVisible(Resources, presentation, tabAnimation, isAnimationPaneVisible, isTabAnimationSelected)
            'If it's a success, indicate that initial view has to be restored (in case of an error, just in case if modifications were made)
            If isAnimationsVisiblesOk Then isInitialViewModified = True

            'Set active
            imState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return imState
            End If

            'Tags Ok
            imState = My.Component.PreTest.TagOk(Resources, presentation)
            If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return imState
            End If

            'Slide ok data
            imState = My.Component.PreTest.SlidesOk(Resources, presentation, 8)
            If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return imState
            End If

            'Shape JALRALOR1 ok data
            imState = My.Component.PreTest.TagShapeOk(Resources, presentation, 1, "JALRALOR1", shapeStateJALRALOR1, True)
            ' Each named shape on slide 1 is checked through TagShapeOk with its own ShapeState
            ' field; Test later takes its shape indexes from these two fields.
            If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return imState
            End If

            'Shape JALRALOR2 ok data
            imState = My.Component.PreTest.TagShapeOk(Resources, presentation, 1, "JALRALOR2", shapeStateJALRALOR2, True)
            If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return imState
            End If

            ' Any non-Ok state from here on returns early with isPreTestOk still False, so the
            ' Finally block restores the view.
            imState = My.Component.PreTest.AnimationVisibleOk(Resources, presentation)
            If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return imState
            End If

            'Final Tasks
            imState = My.Component.PreTest.FinalTasks(Resources)
            If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return imState
            End If

            ' Only reached when every check returned Ok; the Finally block then leaves the view as
            ' it is for Test, whose own Finally restores it.
            isPreTestOk = True

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6516_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oEx
        Finally
            'Restore the initial settings of the powerpoint app
            If Not isPreTestOk And isInitialViewModified Then
                ' Restore runs only when PreTest did not finish and HasNumberAnimationsVisible
                ' succeeded. The ribbon tab is reselected through UI Automation's
                ' SelectionItemPattern only if it was selected before.
                If isTabAnimationSelected Then
                    DirectCast(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If
                ' Example: with the pane hidden and the tab not selected at the start, no Select
                ' call is made and Visible is set back to False.
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible
            End If
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Grades slide 1. It counts effects per tagged shape, checks JALRALOR1's
        ' AnimationSettings, checks the Fly and Wave effects named after JALRALOR2's text, then
        ' requires exactly three effects in the order JALRALOR1, JALRALOR2, JALRALOR2. The first
        ' failed check sets score 0 with its lettered message and returns Ok, so a wrong answer is
        ' a normal result, not an error.
        Dim intJALRALOR1shapeIndex As Integer = 0
        Dim intJALRALOR2shapeIndex As Integer = 0
        Dim intJALRALOR1_Count As Integer = 0
        Dim intJALRALOR2_Count As Integer = 0

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        'reset score and message
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' result was replaced just above, so a score or message from an earlier run never carries
        ' into this one.
        Try
            '/////////////////////////////////////Intervention spécifique UT 2x6516////////////////////////////////////////////////

            For index = 1 To CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).TimeLine.MainSequence.Count
                ' Each main-sequence effect is attributed by the Identite tag of its shape;
                ' effects on shapes with any other tag value add to neither count but still count
                ' toward the total checked later. For example, effects tagged JALRALOR1,
                ' JALRALOR2, JALRALOR2 give counts of 1 and 2.
                Select Case (CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).TimeLine.MainSequence(index)).Shape.Tags.Item("Identite")
                    Case "JALRALOR1"
                        intJALRALOR1_Count += 1
                    Case "JALRALOR2"
                        intJALRALOR2_Count += 1
                End Select
            Next

            ' JALRALOR1 must have exactly one effect: none gives A, and two or more give B.
            If intJALRALOR1_Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf intJALRALOR1_Count <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Teste les propriétés d'animation de l'objet animé
            intJALRALOR1shapeIndex = shapeStateJALRALOR1.ShapeIndex
            ' The index comes from shapeStateJALRALOR1, so the TagShapeOk call in PreTest must
            ' have run in this cycle.
            With (CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).Shapes(intJALRALOR1shapeIndex)).AnimationSettings
                ' Six settings must all match: Split Vertical In entry, animate by all levels, not
                ' in reverse, by paragraph, no sound and no after effect. VB's Or evaluates every
                ' operand, so each property is read even after a mismatch. Any mismatch gives C.
                If .EntryEffect <> Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectSplitVerticalIn Or .TextLevelEffect <> Microsoft.Office.Interop.PowerPoint.PpTextLevelEffect.ppAnimateByAllLevels Or .AnimateTextInReverse <> Microsoft.Office.Core.MsoTriState.msoFalse Or .TextUnitEffect <> Microsoft.Office.Interop.PowerPoint.PpTextUnitEffect.ppAnimateByParagraph Or .SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundNone Or .AfterEffect <> Microsoft.Office.Interop.PowerPoint.PpAfterEffect.ppAfterEffectNothing Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End With

            ' JALRALOR2 must have exactly two effects: none gives D, and any other count gives
            ' E. JALRALOR2 is only looked at once JALRALOR1 has passed.
            If intJALRALOR2_Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf intJALRALOR2_Count <> 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Index of the JALRALOR2 shape, whose text the effect display names are compared
                ' against below.
                intJALRALOR2shapeIndex = shapeStateJALRALOR2.ShapeIndex

                ' intJALRALOR2_Count enters this loop at 2 and is reused as a step marker. The
                ' first effect whose name matches JALRALOR2's text must be Fly, and the count
                ' then drops to 1. Every later match must be Wave. For example, Fly then Wave
                ' passes, while Wave then Fly gives F on the first match.
                For index = 1 To CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).TimeLine.MainSequence.Count
                    ' Matching is by display name against the shape's text, both trimmed and
                    ' lowercased, not by tag; an effect whose name differs from the text is
                    ' skipped.
                    If (CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).TimeLine.MainSequence(index).DisplayName.Trim.ToLower) = (CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).Shapes(intJALRALOR2shapeIndex).TextFrame2.TextRange.Text.ToLower.Trim) Then
                        If intJALRALOR2_Count <> 1 Then
                            If (CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).TimeLine.MainSequence(index)).EffectType <> Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectFly Then
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_F")
                                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                            Else
                                ' The marker drops to 1 after the Fly effect, so every later
                                ' matching effect is checked against Wave.
                                intJALRALOR2_Count = 1
                            End If
                        Else
                            ' Every match after the Fly one lands here; a matching effect of any
                            ' type other than Wave gives G.
                            If CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).TimeLine.MainSequence(index).EffectType <> Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectWave Then
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_G")
                                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_G")
                                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                            End If
                        End If
                    End If
                Next

                '///////////////////// FIN Intervention spécifique UT 2x6516//////////////////////////////////////////////////////////

                If CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).TimeLine.MainSequence.Count <> 3 Then
                    ' The total counts effects of any shape on slide 1; with JALRALOR1 at 1 and
                    ' JALRALOR2 at 2, a fourth effect on an untagged shape gives H.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_H")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_H")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ElseIf (CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).TimeLine.MainSequence(1).DisplayName.Trim.ToLower <> CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).Shapes(intJALRALOR1shapeIndex).TextFrame2.TextRange.Text.ToLower.Trim) Or (CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).TimeLine.MainSequence(2).DisplayName.Trim.ToLower <> CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).Shapes(intJALRALOR2shapeIndex).TextFrame2.TextRange.Text.ToLower.Trim) Or (CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).TimeLine.MainSequence(3).DisplayName.Trim.ToLower <> CType(presentation.Slides(1), Microsoft.Office.Interop.PowerPoint._Slide).Shapes(intJALRALOR2shapeIndex).TextFrame2.TextRange.Text.ToLower.Trim) Then

                    ' Order check: effect 1 must be named after JALRALOR1's text, and effects 2
                    ' and 3 after JALRALOR2's text, each compared trimmed and lowercased. For
                    ' example, the order JALRALOR2, JALRALOR1, JALRALOR2 passes the counts but
                    ' gives I.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_I")
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_I")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            'End Test
            result.Score = 100
            ' Reached only when every check above passed; the Finally block still runs before the
            ' Ok return.
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6516_Test_Error
            Trace.TraceError("Error : " & oEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oEx
        Finally
            'restore the initial settings of the powerpoint app
            If isInitialViewModified Then
                ' Unlike in PreTest, this restore runs after every Test once
                ' HasNumberAnimationsVisible has succeeded, whether grading passed, failed or
                ' threw.
                If isTabAnimationSelected Then
                    DirectCast(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If
                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible
            End If
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The cleanup path depends on CommonTasks. A non-Ok state restores application settings
        ' and returns that state, first closing the Jalralor folder files when the state is None.
        ' An Ok state restores presentation settings, closes the working file and other files,
        ' restores application settings, closes the folder files and calls
        ' QuitAppForHiddenPresentation, then runs final tasks.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            'Tasks tests
            Dim imState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If imState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Close all files in the Jalralor folder
                    Dim returnState As Client.Plugin.Base.AssignedUnit.ReadyState
                    returnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If returnState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' When closing the folder files fails, application settings are still
                        ' restored, and that failure state is returned instead of imState.
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return returnState
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return imState
            Else

                ' Presentation settings are restored while the working file is still open, before
                ' CloseWorkingFile.
                My.Component.TestComplete.RestoreParamPresentation(userParameters)

                'CLOSE THE PRESENTATION
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)

                'close all other files
                imState = My.Component.TestComplete.CloseOtherFiles(Resources)
                ' A failure here returns before RestoreParamApplication, so application settings
                ' are not restored on this path.
                If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return imState
                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)

                'Close all files in the Jalralor folder
                imState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return imState
                End If

                My.Component.TestComplete.QuitAppForHiddenPresentation()

            End If

            'Final Tasks
            imState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If imState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return imState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6516_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oEx
        Finally
            ' Cleared on every exit path; Test dereferences the presentation and shape states, so
            ' they must be set again before another Test.
            presentation = Nothing
            shapeStateJALRALOR1 = Nothing
            shapeStateJALRALOR2 = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

End Class
