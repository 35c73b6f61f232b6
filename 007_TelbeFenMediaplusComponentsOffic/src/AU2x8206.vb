' Grades one PowerPoint exercise through the assigned-unit phase overrides, whose shared fields
' only make sense if they run in order: PreInit, Init, InitComplete, PreTest, Test, TestComplete.
' PreInit checks the application and captures user settings, Init copies the exercise file into
' the working folder and opens it, and InitComplete tags slide 3, records reference values and
' saves. PreTest validates the candidate's file in a fixed sequence ending with CheckLayout, and
' Test reads the bullets of one tagged shape on slide 3 to score 0 or 100. TestComplete restores
' settings, closes files and clears the shared fields.
Imports Client = TelbeFen.Mediaplus.Client
Imports ClientInterfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component

''' <summary>
''' Every override follows one error pattern: a WindowsApplicationException is rethrown unchanged,
''' while any other exception is wrapped in a new one carrying that phase's enuExceptionNumber,
''' logged with Trace.TraceError and thrown. Each exit path, early returns included, pairs the
''' opening DebutTrace with a FinTrace.
''' </summary>
Friend Class AU2x8206
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' There is one error number per override plus one for CheckLayout. It is written to
    ''' ErrorNumber on the wrapping exception, so a logged failure points to the step that raised
    ''' it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8206_preinit_error = &H4714312
        AU2x8206_init_error = &H4714313
        AU2x8206_initcomplete_error = &H4714314
        AU2x8206_pretest_error = &H4714315
        AU2x8206_test_error = &H4714316
        AU2x8206_testcomplete_error = &H4714317
        AU2x8206_checklayout_error = &H4714318
    End Enum

    #End Region

#Region " Champs / Propriétés "

    ''' <summary>
    ''' Created by SaveParamApplication in PreInit. InitComplete writes NumberParagraph into it,
    ''' PreTest compares against that value, and TestComplete restores the application and
    ''' presentation settings from it.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the value TagDesignSM returns in InitComplete. It stays 0 until then and is handed to
    ''' IsSlideMasterOK in PreTest as the reference.
    ''' </summary>
    Private shapeCount As Integer = 0
    ''' <summary>
    ''' Holds the result of tagging the master layout that matches slide 3's layout in InitComplete.
    ''' It is a reference value for IsSlideMasterOK.
    ''' </summary>
    Private shapeLayout As Integer = 0
    ''' <summary>
    ''' Passed to IsSlideMasterOK and then to CheckLayout, which reads Shapes(2) on it. TestComplete
    ''' resets it to Nothing.
    ''' </summary>
    Private customlayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
    ''' <summary>
    ''' Filled through the TagShapeOk call in PreTest. Its ShapeIndex selects the graded shape on
    ''' slide 3 in both IsNumberparagraphOK and Test.
    ''' </summary>
    Private shapeStateJALRALOR2_3 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Opened in Init, tagged in InitComplete, passed to every PreTest check and read by Test.
    ''' TestComplete's Finally sets it to Nothing on every exit.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member and views the base field pioPaths as this component's Paths type.
    ''' DirectCast throws InvalidCastException if the field holds an unrelated type, and a Nothing
    ''' value passes through as Nothing.
    ''' </summary>
    Protected Shadows Property Paths As Paths
        Get
            Return DirectCast(Me.pioPaths, Paths)
        End Get
        Set(value As Paths)
            Me.pioPaths = value
        End Set
    End Property

    #End Region

#Region " Méthodes surchargées "

    ''' <summary>
    ''' Runs the installation check, the dialog check and FinalTasks, and returns the first non-Ok
    ''' ReadyState unchanged. MyBase.PreInit is reached only when all of them pass.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState

            ready = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ready
            End If

            ready = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ready
            End If

            Dim appliName As String = Me.Resources.ApplicationProcessName

            My.Component.PreInit.CommonTasks(appliName, Me.Resources, Me.Paths, Nothing)

            ' The settings are captured here, before any later phase touches the application.
            ' TestComplete restores from this object, so it must exist before Init and
            ' InitComplete use it.
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ready = My.Component.PreInit.FinalTasks(Me.Resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ready
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch exc As Exception
            ' Wraps the original exception itself. Init and TestComplete wrap
            ' exc.GetBaseException() instead, which is the innermost cause.
            Dim we As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                + Me.GetType.ToString, exc)
            we.ErrorNumber = enuExceptionNumber.AU2x8206_preinit_error
            Trace.TraceError("Error : " + we.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw we
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source file into the destination folder under its destination name, then opens
    ''' that copy. The copy and the open use the same resource key, File_DestinationName_1, so the
    ''' opened file is always the fresh copy.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim finfos As Client.Plugin.Base.Component.FileInfos

        Try
            Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState

            ready = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return ready
            End If

            ' The destination folder comes from Paths' indexer applied to the resources. The
            ' source is SourceFilePath.
            Dim finfosCollection As New Client.Plugin.Base.Component.FolderInfos With
            {
                .SourceFolder = Me.Paths.SourceFilePath,
                .DestinationFolder = Me.Paths(Me.Resources)
            }

            finfos = New Client.Plugin.Base.Component.FileInfos(
                    Me.Resources.GetStringValue("File_SourceName_1"),
                    Me.Resources.GetStringValue("File_DestinationName_1"))

            finfosCollection.FileInfosList.Add(finfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(finfosCollection, False)

            My.Component.ApplicationManager.Application.Activate()
            ' The application is activated first so that ActiveWindow, used on the next lines,
            ' refers to its window.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)

            ' The window is maximized only when a presentation was returned. With Nothing,
            ' InitComplete's first access to presentation.Slides throws and ends up in its generic
            ' catch.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch exc As Exception
            ' GetBaseException strips wrapper layers, so the logged inner exception is the
            ' innermost cause, often the COM error from the interop call.
            Dim we As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " +
                    Me.GetType.ToString, exc.GetBaseException())
            we.ErrorNumber = enuExceptionNumber.AU2x8206_init_error
            Trace.TraceError("Error : " + we.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw we
        Finally
            ' Runs on success, on early return and on throw alike.
            finfos = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Records, from the freshly opened copy, the reference values that PreTest later checks the
    ''' candidate's edits against. It then saves the file so the tags it set are stored.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim tagTools As New Tools.Tag
        Dim commonTools As New Tools.Common
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            ' Tags conditionnant la suite de l'UA
            My.Component.InitComplete.CommonTasks(presentation)

            ' Slide index 3 here is the same slide PreTest checks and Test grades. PowerPoint's
            ' Slides collection is 1-based, so this is the third slide.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
            My.Component.InitComplete.TagShapes(presentation, 3, False)
            ' The returned count is kept in shapeCount for IsSlideMasterOK. The meaning of the 0
            ' argument is defined by TagDesignSM.
            shapeCount = tagTools.TagDesignSM(presentation, 0)

            ' Looks up the master custom layout whose name matches slide 3's layout, passing 1 as
            ' the last argument, and tags it. For example, if slide 3 uses a layout named "Titre
            ' et contenu", the master layout with that name is tagged and the result is stored in
            ' shapeLayout.
            shapeLayout = tagTools.TagSlideMasterLayout(commonTools.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation, 1))

            ' Récupère le nombre de paragraphe du slide de la soeur jumelle.
            userParameters.NumberParagraph = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs().Count

            ' Enregistrement de la présentation avant de la fermer !
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Fin step
            Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' The result of InitComplete.CommonTasks above is not checked. Only FinalTasks can end
            ' this phase early.
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return ready
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch exc As Exception
            Dim we As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " +
                   Me.GetType.ToString, exc)
            we.ErrorNumber = enuExceptionNumber.AU2x8206_initcomplete_error
            Trace.TraceError("Error : " + we.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw we
        Finally
            tagTools = Nothing
            commonTools = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Validates the candidate's presentation in a fixed order and returns the first non-Ok
    ''' ReadyState, so later checks can assume earlier ones passed. Only when every check,
    ''' CheckLayout included, returns Ok does it fall through to MyBase.PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState

            ready = My.Component.PreTest.CommonTasks(Me.Resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Looks the presentation up again by its destination file name, receiving the
            ' presentation field as an argument. The field therefore points at the file in its
            ' current state before any other check reads it.
            ready = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If


            ready = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If


            ' The argument 5 is shared with IsSlideMasterOK below. Its meaning is defined by the
            ' called checks.
            ready = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If


            ' IsNumberparagraphOK and Test both use shapeStateJALRALOR2_3.ShapeIndex after
            ' this call, so this check must stay ahead of them.
            ready = My.Component.PreTest.TagShapeOk(Me.Resources, presentation, 3, "JALRALOR2", shapeStateJALRALOR2_3, False)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

            ' Compares the paragraph count of the tagged shape on slide 3 against the
            ' NumberParagraph value InitComplete read from the reference shape.
            ready = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, userParameters.NumberParagraph)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

            ' Receives the reference values InitComplete stored, shapeCount and shapeLayout,
            ' together with slide 3 and customlayout. CheckLayout reads the same customlayout
            ' afterwards.
            ready = My.Component.PreTest.IsSlideMasterOK(Me.Resources, presentation, shapeCount, 3, 5, customlayout, shapeLayout)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

            ' Runs after every component check, so its warning dialog appears only when the file
            ' has passed everything else.
            ready = CheckLayout(Me.Resources, presentation, customlayout)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.FinalTasks(Me.Resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ready
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch exc As Exception
            Dim we As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " +
                 Me.GetType.ToString, exc)
            we.ErrorNumber = enuExceptionNumber.AU2x8206_pretest_error
            Trace.TraceError("Error : " + we.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw we
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades paragraph 8 of the tagged shape and the bullets around it, stopping at the first
    ''' failed rule. Each failure sets Score 0 and a distinct message key but still returns
    ''' ReadyState Ok, because a wrong answer is a graded result, not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As ClientInterfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim textRange As Microsoft.Office.Interop.PowerPoint.TextFrame = Nothing
        Dim i As Integer
        Dim isPresent4 As Boolean = False

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Test")
        ' Created before the Try, so the caller's ByRef variable holds a fresh Result even if an
        ' exception follows.
        result = New ClientInterfaces.AssignedUnit.Result

        Try
            ' shapeStateJALRALOR2_3.ShapeIndex is used here as it stands after PreTest's
            ' TagShapeOk step. Slide 3 is the slide InitComplete tagged.
            textRange = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame

            ' Rule 1: paragraph 8 must show a bullet. When it does not, response C is returned.
            If textRange.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Visible = Microsoft.Office.Core.MsoTriState.msoFalse Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Rule 2: paragraph 8 must not carry the unnumbered &HF075 bullet in Wingdings 3, and
            ' response SRF is returned when all three conditions hold. VB's And evaluates every
            ' operand, so all three bullet properties are read each time.
            If (textRange.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character = &HF075 And textRange.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Font.Name = "Wingdings 3" And
                textRange.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Type = Microsoft.Office.Interop.PowerPoint.PpBulletType.ppBulletUnnumbered) Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            ' Rule 3: paragraph 8 must use character &H24 or &HF024 in the Wingdings font, or
            ' response B is returned. For example, &HF024 in Wingdings passes, while &H24 in
            ' Symbol fails on the font alone.
            If ((textRange.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character <> &H24 And textRange.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character <> &HF024) Or
                textRange.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Font.Name <> "Wingdings") Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Rule 4 scans paragraphs 1 to 7 and then paragraph 9 for the same two character codes
            ' required on paragraph 8. Any match sets isPresent4, because that bullet must appear
            ' on paragraph 8 only.
            i = 1
            Do While (i <= 7)
                If (textRange.TextRange.Paragraphs(i).ParagraphFormat.Bullet.Character = &H24 OrElse textRange.TextRange.Paragraphs(i).ParagraphFormat.Bullet.Character = &HF024) Then
                    isPresent4 = True
                End If
                i = (i + 1)
            Loop

            If textRange.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Character = &H24 OrElse textRange.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Character = &HF024 Then
                isPresent4 = True
            End If

            ' For example, if paragraph 3 also uses &H24, isPresent4 is True and response F is
            ' returned even though paragraph 8 is correct.
            If (isPresent4 = True) Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Comparing Bullet.Visible to True works because VB's True converts to -1, the value
            ' of msoTrue. Paragraph 9 with a visible bullet other than &HF075 gives response E.
            If ((textRange.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Character <> &HF075) And (textRange.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Visible = True)) Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Reaching this line means any visible bullet on paragraph 9 is &HF075. Any visible
            ' bullet on paragraph 9 therefore gives response D, so paragraph 9 must have no bullet
            ' to pass.
            If (textRange.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Visible = True) Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Rule 6 requires every paragraph from 1 to 7 to keep a visible bullet. The first one
            ' without a bullet gives response G.
            i = 1
            Do While (i <= 7)

                If (textRange.TextRange.Paragraphs(i).ParagraphFormat.Bullet.Visible = Microsoft.Office.Core.MsoTriState.msoFalse) Then

                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_G")

                    Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                i = (i + 1)
            Loop

            ' Reached only when every rule above passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch exc As Exception
            Dim we As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " +
                    Me.GetType.ToString, exc)
            we.ErrorNumber = enuExceptionNumber.AU2x8206_test_error
            Trace.TraceError("Error : " + we.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw we
        Finally
            textRange = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the exercise files and restores the user's settings. How it proceeds depends on
    ''' CommonTasks: None first closes all files in the working and template folders,
    ''' ShowDialogAndWaitForManualAction restores the application settings and returns at once, and
    ''' any other state continues directly.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState
            ready = My.Component.TestComplete.CommonTasks(Me.Resources)

            Select Case ready.ReadyState
            Case Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None
                ' A non-Ok close result still restores the application settings before returning,
                ' so the user's settings are not left modified.
                ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    My.Component.TestComplete.RestoreParamApplication(userParameters)
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                    Return ready
                End If
            Case Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ready
            ' Every other state, Ok included, falls through to the normal close sequence below.
            Case Else
            End Select

            ' The presentation settings are restored before the working file is closed, and the
            ' application settings only after the other files are closed.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ready = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ready
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Runs for every path that reaches this point, including the None case above. The None
            ' case therefore calls CloseAllFilesInJalralorFolders twice.
            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ready
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ready = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ready
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch exc As Exception
            Dim we As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " +
              Me.GetType.ToString, exc.GetBaseException())
            we.ErrorNumber = enuExceptionNumber.AU2x8206_testcomplete_error
            Trace.TraceError("Error : " + we.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw we
        Finally
            ' Finally also runs on the early Returns, so after TestComplete these fields are
            ' Nothing until Init assigns presentation again.
            presentation = Nothing
            shapeStateJALRALOR2_3 = Nothing
            customlayout = Nothing

        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    #End Region

#Region " Méthodes privées "
    ''' <summary>
    ''' Checks that the body bullets of the slide master and of customLayout's second shape match
    ''' the expected style. On a mismatch it returns ShowDialogAndStartAgain carrying a warning
    ''' message box. The customLayout parameter shadows the field of the same name, and PreTest
    ''' passes the field in.
    ''' </summary>
    Private Function CheckLayout(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The same box is attached to every result, the Ok result included, so the caller always
        ' receives message content.
        Dim msgBox As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "CheckLayout")
        Try
            msgBox.Message = resources.GetStringValue("General_Message_N")
            msgBox.Title = resources.GetStringValue("MessageBox_Title_Warning")
            msgBox.Buttons = System.Windows.Forms.MessageBoxButtons.OK
            msgBox.Icon = System.Windows.Forms.MessageBoxIcon.Warning

            ' Level 1 passes if either the character is &HF075 or the font is Wingdings 3, because
            ' And joins the two mismatches. For example, &HF075 in Arial passes. Level 2 must also
            ' show a bullet, or the candidate is sent back.
            If ((presentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).Levels(1).ParagraphFormat.Bullet.Character <> &HF075 And
                presentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).Levels(1).ParagraphFormat.Bullet.Font.Name <> "Wingdings 3") Or
                presentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).Levels(2).ParagraphFormat.Bullet.Visible = Microsoft.Office.Core.MsoTriState.msoFalse) Then

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckLayout", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgBox)
            End If

            ' This applies the same rule to paragraphs 1 and 2 of customLayout's second shape. A
            ' layout with no second shape, or a Nothing customLayout, throws and is rethrown with
            ' the checklayout error number.
            If ((customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Bullet.Character <> &HF075 And
                customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Bullet.Font.Name <> "Wingdings 3") Or
                customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.Bullet.Visible = Microsoft.Office.Core.MsoTriState.msoFalse) Then

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckLayout", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgBox)
            End If

            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckLayout", "OK")
            ' The Ok result also carries msgBox, which the caller can ignore because the state is
            ' Ok.
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok, msgBox)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckLayout")
            Throw
        Catch exc As Exception
            Dim we As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", exc)
            we.ErrorNumber = enuExceptionNumber.AU2x8206_checklayout_error
            Trace.TraceError("Error : " + we.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckLayout")
            Throw we
        End Try
    End Function
    #End Region

End Class
