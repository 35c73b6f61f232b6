' Runs one graded PowerPoint exercise through the plugin lifecycle. PreInit checks the application
' and saves its settings, Init copies the exercise file and opens it, and InitComplete tags shapes
' and the layout and records baselines. PreTest checks that the working file is still intact, Test
' scores a tab stop on slide 2, and TestComplete closes files and restores settings. Fields set in
' earlier phases are read by later ones, so the phases must run in order on one instance. Each
' phase returns the first non-Ok ReadyState it gets, rethrows WindowsApplicationException
' unchanged, and wraps any other exception with its own error number.
Imports System.Globalization
Imports Microsoft.Office.Core

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Imports PpInterop = Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Each overridden phase returns the base class result only after its own checks have all passed.
''' Every early return goes back to the caller without calling the base.
''' </summary>
Class AU2x6210
    Inherits AssignedUnitModel

#Region " Defines "
    ''' <summary>
    ''' Captured by SaveParamApplication in PreInit, given the paragraph count in InitComplete, and
    ''' passed back in TestComplete to restore application and presentation settings. If PreInit
    ''' returns before the save, it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Count returned by TagDesignSM in InitComplete; CheckLayout passes it to CheckDesignSM to
    ''' detect changes to the slide master design.
    ''' </summary>
    Private shapeCount As Int32
    ''' <summary>
    ''' Value returned by TagSlideMasterLayout for slide 2's custom layout; CheckLayout compares the
    ''' re-fetched layout against it.
    ''' </summary>
    Private shapelayout As Int32
    ''' <summary>
    ''' Test requires paragraph 3 of the tagged shape to match these two values exactly, or it gives
    ''' response F.
    ''' </summary>
    Private tabLeft As Single
    Private tabFirst As Single
    ''' <summary>
    ''' Handed to TagShapeOk in PreTest. Test then uses its ShapeIndex to reach the edited shape, so
    ''' Test depends on PreTest having run on this instance.
    ''' </summary>
    Private shapeStateJALRALOR2 As Tag.ShapeState

    ''' <summary>
    ''' Both helpers are created with the instance and set to Nothing only at the end of a
    ''' TestComplete that gets through.
    ''' </summary>
    Private tagHelper As New Tag
    Private commonHelper As New Tools.Common
    ''' <summary>
    ''' Found in InitComplete and replaced by CheckLayout, through its ByRef parameter, on every
    ''' PreTest. Test reads the value as PreTest left it.
    ''' </summary>
    Private customLayout As PpInterop.CustomLayout = Nothing
    ''' <summary>
    ''' Opened in Init; PreTest, Test and CheckLayout all work on this reference.
    ''' </summary>
    Private presentation As PpInterop.Presentation = Nothing

#End Region

#Region " ReadOnly Property "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim instanceGuid As System.Guid
            Return instanceGuid
        End Get
    End Property

#End Region

#Region " Properties "

    ''' <summary>
    ''' Narrows the inherited pioPaths to Component.Paths. CType throws if the stored object is of
    ''' another type, and the phase that reads it wraps that error.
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

#Region " Enums "

    ''' <summary>
    ''' One consecutive error number per lifecycle phase, plus one for CheckLayout. Each is set only
    ''' on exceptions that the matching method wraps itself.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6210_PreInit_Error = &H15735BC
        AU2x6210_Init_Error = &H15735BD
        AU2x6210_InitComplete_Error = &H15735BE
        AU2x6210_PreTest_Error = &H15735BF
        AU2x6210_Test_Error = &H15735C0
        AU2x6210_TestComplete_Error = &H15735C1
        AU2x6210_CheckLayout_Error = &H15735C2
    End Enum

#End Region

#Region " Overrides Methods "

    ''' <summary>
    ''' Stops at the first failing check. Application presence and open dialogs are checked before
    ''' anything is changed, and settings are saved before FinalTasks runs.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim readyStateResult As ReadyState

        Try
            readyStateResult = My.Component.PreInit.isApplicationInstalled(resources)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyStateResult
            End If

            readyStateResult = My.Component.PreInit.IsDialogBoxClosed(resources)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyStateResult
            End If

            ' The results of CommonTasks and SaveParamApplication are not checked. Only the last
            ' of these three steps can end the phase with a non-Ok state.
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources, Paths, Nothing)
            userParameters = My.Component.PreInit.SaveParamApplication(resources)

            readyStateResult = My.Component.PreInit.FinalTasks(resources)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyStateResult
            End If

        Catch wae As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
            & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6210_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success, the base implementation decides the ReadyState that is returned.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fileInfosSource As FileInfos
        Dim folderInfos As FolderInfos

        Dim readyStateResult As ReadyState

        Try
            ' Common initialisation must succeed before any file is copied or opened.
            readyStateResult = My.Component.Init.CommonTasks(resources, Paths)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyStateResult
            End If

            'copy files
            folderInfos = New FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(resources)

            fileInfosSource = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfosSource)

            Base.Component.FileSystem.FileCopy(folderInfos, False)

            'open file
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copied file, not the source, with ReadOnly and Untitled both false and
            ' WithWindow true. Saves therefore go to the working copy, which has a visible window.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpInterop.PpWindowState.ppWindowMaximized
            End If

            ' Presentation-level settings are saved only after the file is open, because they
            ' belong to that open presentation.
            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(resources, Paths, userParameters)

        Catch wae As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
            & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6210_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            folderInfos = Nothing
            fileInfosSource = Nothing
        End Try

        tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim readyStateResult As ReadyState

        Try
            My.Component.InitComplete.CommonTasks(presentation)

            ' Shows slide 2 in normal view, the slide that Test and PreTest inspect.
            My.Component.InitComplete.ActiveSlide(PpInterop.PpViewType.ppViewNormal, 2, True)

            ' Tags the shapes of slide 2 first. TagDesignSM then returns the design count that
            ' CheckLayout later compares against.
            My.Component.InitComplete.TagShapes(presentation, 2, False)
            shapeCount = tagHelper.TagDesignSM(presentation, 0)

            ' Looks up the master custom layout that has the same name as slide 2's layout.
            ' CheckLayout repeats the same call with the same arguments.
            customLayout = commonHelper.GetMasterCustomLayout(presentation.Slides(2).CustomLayout.Name, presentation, 1)
            shapelayout = tagHelper.TagSlideMasterLayout(customLayout)

            ' Baseline indents, taken before the trainee edits, for the exact comparison in
            ' Test. Fixed shape 2 is used here, while Test finds the shape by its JALRALOR2
            ' tag index.
            tabLeft = presentation.Slides(2).Shapes(2).TextFrame2.TextRange.Paragraphs(3).ParagraphFormat.LeftIndent
            tabFirst = presentation.Slides(2).Shapes(2).TextFrame2.TextRange.Paragraphs(3).ParagraphFormat.FirstLineIndent

            ' ExecuteMso toggles the ruler, so it is called only when the ruler is not already
            ' shown. An unconditional call would hide a ruler that was already open.
            If Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint") Then
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewRulerPowerPoint")
            End If

            ' Becomes the reference for IsNumberparagraphOK in PreTest. For example, if shape 2
            ' has 5 paragraphs now, PreTest expects 5 in the tagged shape.
            userParameters.NumberParagraph = presentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs().Count
            ' Saves the working file after tagging, so the saved copy already carries the tags the
            ' PreTest checks look for.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Only the FinalTasks result can end this phase early; the steps before it report
            ' failure only by throwing.
            readyStateResult = My.Component.InitComplete.FinalTasks(resources, Paths)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyStateResult
            End If

        Catch wae As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
            & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6210_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try

        tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim readyStateResult As ReadyState

        Try
            readyStateResult = My.Component.PreTest.CommonTasks(resources)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' Activation happens before the working presentation is looked up, and every later
            ' check uses the presentation reference passed here.
            My.Component.ApplicationManager.Activate(False)
            readyStateResult = My.Component.PreTest.GetPresentation(resources, Paths, presentation, resources.GetStringValue("File_DestinationName_1"))
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            readyStateResult = My.Component.PreTest.IsPresentationActive(resources, presentation)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' The order of checks matters: tags, slide count, the tagged shape, the paragraph
            ' count and the layout, so that each later check can rely on the earlier ones.
            readyStateResult = My.Component.PreTest.TagOk(resources, presentation)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            readyStateResult = My.Component.PreTest.SlidesOk(resources, presentation, 5)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' Finds the shape tagged JALRALOR2 on slide 2. Its state stays in the field so Test
            ' can reach the same shape.
            readyStateResult = My.Component.PreTest.TagShapeOk(resources, presentation, 2, "JALRALOR2", shapeStateJALRALOR2, False)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' The shape index comes from the JALRALOR2 tag check just above, so the paragraph
            ' count is read from the tagged shape even if shapes were reordered.
            readyStateResult = My.Component.PreTest.IsNumberparagraphOK(resources, presentation, 2, shapeStateJALRALOR2.ShapeIndex, userParameters.NumberParagraph)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            ' The customLayout field is passed ByRef, so CheckLayout's fresh lookup replaces the
            ' one taken in InitComplete.
            readyStateResult = CheckLayout(resources, presentation, customLayout, tagHelper, commonHelper)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            readyStateResult = My.Component.PreTest.FinalTasks(resources)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

        Catch wae As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
            & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6210_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try

        tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Every graded outcome returns an Ok ReadyState. Pass or fail is carried only by result, with
    ''' score 0 and a lettered message, or 100. The checks run in a fixed order, and the first one
    ''' that fails decides the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Dim shapeStateJALRALOR1 As New Tag.ShapeState
        Dim tabStopPositionA As Double
        Dim tabStopPositionB As Double
        Dim textFrame As PpInterop.TextFrame2 = Nothing

        ' A fresh Result is assigned first, so no score left over from an earlier run can reach
        ' the caller.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Invariant parsing makes the resource bounds read the same under any culture. For
            ' example, "1.5" gives 1.5 even where a comma is the decimal separator.
            Dim provider As NumberFormatInfo = NumberFormatInfo.InvariantInfo

            ' Metric regions use the centimetre pair, others use the inch pair. In each pair, the
            ' first value is the lower bound of the accepted tab position and the second is the
            ' upper bound.
            If RegionInfo.CurrentRegion.IsMetric Then
                tabStopPositionA = Double.Parse(resources.GetStringValue("Var_TabstopPosition_Cm1"), provider)
                tabStopPositionB = Double.Parse(resources.GetStringValue("Var_TabstopPosition_Cm2"), provider)
            Else
                tabStopPositionA = Double.Parse(resources.GetStringValue("Var_TabstopPosition_Pouce1"), provider)
                tabStopPositionB = Double.Parse(resources.GetStringValue("Var_TabstopPosition_Pouce2"), provider)
            End If

            ' Any tab stop on paragraph 2 of the layout's second shape fails with response E,
            ' before the slide itself is examined.
            If customLayout.Shapes(2).TextFrame2.TextRange.Paragraphs(2).ParagraphFormat.TabStops.Count > 0 Then
                'ESSAI E - Ajout de tabulation sur un paragraphe
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_E")
                tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' All remaining paragraph checks use this frame of the shape located through the
            ' JALRALOR2 tag.
            textFrame = presentation.Slides(2).Shapes(shapeStateJALRALOR2.ShapeIndex).TextFrame2

            ' Paragraph 3 must stay at indent level 2 with indents exactly equal to the
            ' InitComplete baselines. Or evaluates all three reads, and the Single values are
            ' compared exactly.
            If textFrame.TextRange.Paragraphs(3).ParagraphFormat.IndentLevel <> 2 _
            Or textFrame.TextRange.Paragraphs(3).ParagraphFormat.LeftIndent <> tabLeft _
            Or textFrame.TextRange.Paragraphs(3).ParagraphFormat.FirstLineIndent <> tabFirst Then
                'ESSAI F - Déplacement du paragraphe
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_F")
                tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Exactly one tab stop is required on paragraph 3: zero gives response A and two or
            ' more give response B.
            If textFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Count = 0 Then
                'ESSAI A - Aucune tabulation
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_A")
                tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If textFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Count > 1 Then
                'ESSAI B - Ajout de deux tabualtions
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_B")
                tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Every paragraph except the third must have no tab stops. For example, with 4
            ' paragraphs, paragraphs 1, 2 and 4 are checked.
            For i As Integer = 1 To textFrame.TextRange.Paragraphs().Count

                If i <> 3 Then

                    If textFrame.TextRange.Paragraphs(i).ParagraphFormat.TabStops.Count <> 0 Then
                        'ESSAI G - Tabulation sur un autre paragraphe
                        result.Score = 0
                        result.Message = resources.GetStringValue("Html_Response_G")
                        tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If

                End If

            Next

            ' If a shape tagged JALRALOR1 exists on slide 2, its ruler must carry no tab stops. If
            ' no such shape is found, this check is skipped.
            shapeStateJALRALOR1 = tagHelper.CheckPresentationShape(presentation, 2, "JALRALOR1", False)

            If shapeStateJALRALOR1.ShapeFound Then
                If presentation.Slides(2).Shapes(shapeStateJALRALOR1.ShapeIndex).TextFrame.Ruler.TabStops.Count <> 0 Then
                    'ESSAI G - Tabulation sur un autre paragraphe
                    result.Score = 0
                    result.Message = resources.GetStringValue("Html_Response_G")
                    tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' The single tab stop is Item(1), since the earlier checks have confirmed that exactly
            ' one exists.
            If textFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Item(1).Type <> MsoTabStopType.msoTabStopLeft Then
                'ESSAI C - Saisie d'une tabulation différente de Gauche
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_C")
                tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The position is rounded to three decimals, and both bounds are inclusive. With
            ' bounds 2 and 3, for example, 2.0004 rounds to 2.000 and passes, while 3.0006 rounds
            ' to 3.001 and fails with response D.
            If Math.Round(textFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Item(1).Position, 3) < tabStopPositionA Or Math.Round(textFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Item(1).Position, 3) > tabStopPositionB Then
                'ESSAI D - Saisie d'une mauvaise valeur dans la tabulation
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_D")
                tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Paragraph 3 must wrap to exactly three lines, and the third must start with a tab.
            ' OrElse keeps Lines(3) from being read when there are fewer lines.
            If textFrame.TextRange.Paragraphs(3).Lines().Count <> 3 OrElse textFrame.TextRange.Paragraphs(3).Lines(3).Text.Substring(0, 1) <> vbTab Then
                'ESSAI H - Suppression de la tabulation et du paragraphe
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_H")
                tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A third line holding only a tab followed by a carriage return has nothing after the
            ' tab, so it fails with response I.
            If textFrame.TextRange.Paragraphs(3).Lines(3).Text = Convert.ToChar(9) & Convert.ToChar(13) Then
                'ESSAI I
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_I")
                tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'ESSAI OK
            result.Score = 100
            result.Message = resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
            & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6210_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            textFrame = Nothing
            shapeStateJALRALOR1 = Nothing
        End Try

        tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim readyStateResult As ReadyState

        Try
            ' If the common tasks are not Ok, application settings are still restored before
            ' returning. A None state first also closes every file in the working and template
            ' folders, and a failure of that close is returned in place of the original state.
            readyStateResult = My.Component.TestComplete.CommonTasks(resources)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If readyStateResult.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateResult
            End If

            ' Presentation settings are restored while the working file is still open, before it
            ' is closed.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'close file
            My.Component.TestComplete.CloseWorkingFile(resources, 1)
            readyStateResult = My.Component.TestComplete.CloseOtherFiles(resources)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateResult
            End If

            ' Application settings are restored only after the working file and other files have
            ' closed, and before the folders are swept for files still open.
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            readyStateResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateResult
            End If

            'need to quit application when presentation is hidden 
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            readyStateResult = My.Component.TestComplete.FinalTasks(resources, Paths)
            If readyStateResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateResult
            End If

        Catch wae As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
            & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6210_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        shapeStateJALRALOR2 = Nothing
        commonHelper = Nothing
        tagHelper = Nothing
        customLayout = Nothing

        tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Runs all three layout checks before deciding, so a single warning covers any of them. Any
    ''' failure returns ShowDialogAndStartAgain with a warning box. The parameters share the fields'
    ''' names, and customLayout is ByRef, so the caller's field receives the new layout.
    ''' </summary>
    Private Function CheckLayout(ByVal resources As Base.V1.ResourceManager, ByVal presentation As PpInterop.Presentation, ByRef customLayout As PpInterop.CustomLayout, ByVal tagHelper As Tag, ByVal commonHelper As Tools.Common) As ReadyState

        Dim messageBox As New MessageBoxContent
        Dim AllTagOk As Boolean = True

        tracehelp.DebutTrace(Me.GetType.ToString, "CheckLayout")

        Try
            ' Compares the current slide master design with the count recorded in InitComplete.
            If tagHelper.CheckDesignSM(presentation, shapeCount, 0).SlideMasterOk = False Then
                AllTagOk = False
            End If

            ' Re-fetches the layout by slide 2's current layout name, so a layout switched since
            ' InitComplete is checked as it is now.
            customLayout = commonHelper.GetMasterCustomLayout(presentation.Slides(2).CustomLayout.Name, presentation, 1)

            If tagHelper.CheckPresentationSlideMasterLayout(customLayout, shapelayout) = False Then
                AllTagOk = False
            End If

            ' The layout's second shape and the master body style each need at least two
            ' paragraphs, since Test reads paragraph 2 of that layout shape. Or evaluates both
            ' counts.
            If customLayout.Shapes(2).TextFrame.TextRange.Paragraphs().Count < 2 _
            Or presentation.SlideMaster.TextStyles(PpInterop.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs().Count < 2 Then
                AllTagOk = False
            End If

            ' The warning text and title come from resources; the OK button and exclamation icon
            ' are fixed.
            If AllTagOk = False Then
                With messageBox
                    .Message = resources.GetStringValue("General_Message_N")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBox)
            End If

            tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch wae As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch ex As System.Exception
            ' This message does not include the class name, unlike the phase methods' messages,
            ' but it carries its own CheckLayout error number.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6210_CheckLayout_Error
            Trace.TraceError("Error : " & wae.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw wae
        End Try

    End Function

#End Region

End Class
