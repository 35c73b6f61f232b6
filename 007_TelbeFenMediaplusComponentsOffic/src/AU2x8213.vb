' Runs one PowerPoint exercise through the AssignedUnitModel phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, which rely on running in that order on one instance. PreInit
' saves the user's settings into userParameters. Init copies the exercise file into the working
' folder and opens it into the presentation field. InitComplete switches to the outline view, tags
' the shapes and saves the file. PreTest gets the presentation again, Test scores it 0 or 100, and
' CheckLayout leaves the user's view as it was through ReInitView. TestComplete restores the saved
' settings, closes the files and clears the field, and every phase rethrows
' WindowsApplicationException unchanged but wraps any other exception with its own
' enuExceptionNumber.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' The fields carry state from one phase to the next, so a phase called out of order sees Nothing
''' where an earlier phase should have stored a value.
''' </summary>
Friend Class AU2x8213
    Inherits AssignedUnitModel
#Region "Properties"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, passed to SaveParamPresentation and
    ''' Init.FinalTasks in Init, and handed back to the restore helpers in TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by openFile in Init and stays Nothing if that call returns Nothing. PreTest passes it to
    ''' GetPresentation, and TestComplete sets it back to Nothing in its Finally block.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Gives typed access to the pioPaths field as the PowerPoint Paths type. Because it is
    ''' declared Overloads, calls inside this class use this version.
    ''' </summary>
    Protected Overloads Property Paths() As V2016.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As V2016.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "PreInit"
    ''' <summary>
    ''' Returns the first non-Ok state unchanged. If the application is missing or a dialog is open,
    ''' CommonTasks and SaveParamApplication never run and userParameters stays unset.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'VERIFICATIONS PREALABLES :
            '1 - Application correctement installee
            Dim objReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Any state other than Ok, including None, ends the phase here.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            '2 - Pas de fenêtre pop-up ouverte (suite à une erreur par exemple)
            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            ' TACHES COMMUNES
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'SPECIFICITES :
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            ' TACHES FINALES 
            objReadyState = My.Component.PreInit.FinalTasks(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' An error that is already wrapped is rethrown with a bare Throw, which keeps its
            ' ErrorNumber and stack. Only the trace bracket is closed.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch myEx As Exception
            ' Any other exception becomes a WindowsApplicationException with this phase's number
            ' and the original as inner exception. It is logged before it is thrown.
            Dim myError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, myEx) With {.ErrorNumber = enuExceptionNumber.AU2x8213_preinit_error}
            Trace.TraceError("Error : " & myError.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myError
        End Try

        ' Reached only after every check returned Ok, so the final state comes from the base
        ' class.
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' If CommonTasks is not Ok, the method returns before any file is copied or opened.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try block so that the Finally block can clear it on every exit
        ' path.
        Dim myFile As FileInfos
        Try

            ' TACHES COMMUNES
            Dim objReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return objReadyState
            End If

            ' SPECIFICITES 
            Dim myFolders = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            ' The file names come from the resource keys. The destination key is read again by
            ' openFile and by PreTest, so both must name the same file.
            myFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            myFolders.FileInfosList.Add(myFile)
            ' The copy has to finish before openFile looks for the destination file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolders, False)

            ' The application is brought forward before opening, so ActiveWindow refers to the
            ' newly opened window when it is maximized.
            My.Component.ApplicationManager.Application.Activate()
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
            ' When openFile returns Nothing, only the maximizing is skipped. The remaining Init
            ' steps still run.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(userParameters)


            ' TACHES FINALES 
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch myEx As Exception
            Dim myError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, myEx) With {.ErrorNumber = enuExceptionNumber.AU2x8213_init_error}
            Trace.TraceError("Error : " & myError.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myError
        Finally
            ' Runs on success, on early return and on exceptions alike.
            myFile = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Leaves the opened presentation in normal view with the outline control pressed and every
    ''' slide's shapes tagged. The file is then saved.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' TACHES COMMUNES
            My.Component.InitComplete.CommonTasks(presentation)

            ' SPECIFICITES 
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)
            ' This is the same control that Test reads with GetPressedMso, so the exercise starts
            ' in the state that Test's view check expects.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewOutlineViewPowerPoint")
            ' Loops over ActivePresentation rather than the presentation field, so it tags
            ' whichever presentation is active. Slide indexes start at 1.
            For i As Integer = 1 To My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, i, False)
            Next
            ' Saving after tagging stores the tags in the destination file that PreTest and Test
            ' work on.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' TACHES FINALES 
            Dim objreadystate = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok final state is returned as is, so MyBase.InitComplete is not called.
            If objreadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return objreadystate
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch myEx As Exception
            Dim myError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, myEx) With {.ErrorNumber = enuExceptionNumber.AU2x8213_initcomplete_error}
            Trace.TraceError("Error : " & myError.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myError
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Stops at the first non-Ok state. GetPresentation runs before IsPresentationActive, TagOk and
    ''' SlidesOk because all three take the presentation field.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' TACHES COMMUNES
            Dim objreadystate = My.Component.PreTest.CommonTasks(Resources)
            If objreadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objreadystate
            End If

            'SPECIFICITES
            My.Component.ApplicationManager.Activate(False)

            ' Passes the current field together with the destination name read from the resources.
            objreadystate = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If objreadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objreadystate
            End If

            objreadystate = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If objreadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objreadystate
            End If

            objreadystate = My.Component.PreTest.TagOk(Resources, presentation)
            If objreadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objreadystate
            End If

            ' The 5 matches the slides 1 to 5 that Test indexes directly.
            objreadystate = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If objreadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objreadystate
            End If

            ' TACHES FINALES 
            objreadystate = My.Component.PreTest.FinalTasks(Resources)
            If objreadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objreadystate
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch myEx As Exception
            Dim myError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, myEx) With {.ErrorNumber = enuExceptionNumber.AU2x8213_pretest_error}
            Trace.TraceError("Error : " & myError.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myError
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Only after every check is Ok does the base class decide the returned state.
        Return MyBase.PreTest

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades by early return: the first failing check sets Score to 0 and a resource message.
    ''' Every grading path returns an Ok ReadyState, so pass or fail is carried only in result.
    ''' Exceptions are the only other outcome.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim myTag As New Tools.Tag
        Dim myCommon As New Tools.Common

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result replaces whatever the caller passed in, so a value left over from an
        ' earlier call never comes back.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            '1
            If Not myCommon.getSlideShowWindowPresentation(presentation) Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '2
            If Not (presentation.Windows(1).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal And My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewOutlineViewPowerPoint")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '3
            For i As Integer = 1 To 5
                ' This count check comes first so that Shapes(2) below exists. A slide with one
                ' shape gets response C instead of an index error.
                If presentation.Slides(i).Shapes.Count < 2 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Or evaluates both CheckTag calls. Shape 1 must carry JALRALOR1 and shape 2 must
                ' carry JALRALOR2, so reordering the two shapes on any slide fails here.
                If myTag.CheckTag(presentation.Slides(i).Shapes(1), "JALRALOR1") = False Or myTag.CheckTag(presentation.Slides(i).Shapes(2), "JALRALOR2") = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Both shapes must hold text. One empty shape on any of the five slides gives
                ' response C.
                If presentation.Slides(i).Shapes(1).TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Or presentation.Slides(i).Shapes(2).TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' These reads cannot hit a missing or textless shape, because the loop above already
            ' proved shape 1 exists and has text on each slide.
            Dim title1 As String = presentation.Slides(1).Shapes(1).TextFrame.TextRange.Text
            Dim title2 As String = presentation.Slides(2).Shapes(1).TextFrame.TextRange.Text
            Dim title3 As String = presentation.Slides(3).Shapes(1).TextFrame.TextRange.Text
            Dim title4 As String = presentation.Slides(4).Shapes(1).TextFrame.TextRange.Text
            Dim title5 As String = presentation.Slides(5).Shapes(1).TextFrame.TextRange.Text

            ' A wrong outline text gives its own message, SRF, which is separate from the
            ' structural response C.
            If CheckLayout(title1, title2, title3, title4, title5) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch myEx As Exception
            Dim myError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, myEx) With {.ErrorNumber = enuExceptionNumber.AU2x8213_test_error}
            Trace.TraceError("Error : " & myError.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myError
        Finally
            ' Cleared on every exit path, including the early returns.
            myTag = Nothing
        End Try

        ' The trace records "Ok" only for the full-score path. The early returns record the
        ' response key instead.
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "Testcomplete"
    ''' <summary>
    ''' On the Ok path the order is fixed: presentation settings, then the working file, then the
    ''' other files, then application settings, then the folder files. The application is quit only
    ''' after all of these.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' TACHES COMMUNES
            Dim myReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks is not Ok, cleanup is cut short. On RetryCancel all files in
            ' the folders are closed first; if that fails, the application settings are restored
            ' and its state is returned. Otherwise the settings are restored and the original
            ' state is returned.
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The extra pass that closes folder files runs only when the state is None. Any
                ' other non-Ok state goes straight to the settings restore.
                If myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objReadyState
                    End If
                End If

                ' SPECIFICITES 
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            ' SPECIFICITES 
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' Returns here if other files could not be closed. The application settings restore
            ' and the later steps are then skipped.
            myReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            ' The same folder pair is used here as on the early path above, so both paths close
            ' the same files.
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            'La méthode QuitApp n'est pas binaire compatible avec Userform.Hide 
            'Hide sur une repasse en activeWindow et plus en activePresentation
            My.Component.TestComplete.QuitAppForHiddenPresentation()


            ' TACHES FINALES
            myReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch myEx As Exception
            Dim myError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, myEx) With {.ErrorNumber = enuExceptionNumber.AU2x8213_testcomplete_error}
            Trace.TraceError("Error : " & myError.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myError
        Finally
            ' The field no longer refers to the presentation after this phase, whether it ended
            ' normally, returned early or threw.
            presentation = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base class supplies the final state only after FinalTasks returned Ok.
        Return MyBase.TestComplete
    End Function
#End Region

#Region "org_test_checklayout"

    ''' <summary>
    ''' Checks the outline text against the five titles. It moves focus to the outline pane to read
    ''' the text, and every normal return goes through ReInitView to bring back the user's slide,
    ''' pane and text selection.
    ''' </summary>
    Private Function CheckLayout(textTitle1 As String, textTitle2 As String, textTitle3 As String, textTitle4 As String, textTitle5 As String) As Boolean

        Dim app As Microsoft.Office.Interop.PowerPoint.Application
        Dim curSlide As Integer
        Dim myActivePane As Microsoft.Office.Interop.PowerPoint.Pane = Nothing
        Dim myActiveTextRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing
        Dim myOutlinePane As Microsoft.Office.Interop.PowerPoint.Pane = Nothing
        Dim myOutlineRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing
        Dim title1 As String = String.Empty

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
        Try
            app = My.Component.ApplicationManager.Application
            ' The slide number is saved before focus moves, so ReInitView can return to it.
            ' Reading it needs a selection that has a slide range.
            curSlide = app.ActiveWindow.Selection.SlideRange.SlideNumber
            myActivePane = app.ActiveWindow.ActivePane

            ' Text is saved only when the selection is text. Otherwise the value stays Nothing and
            ' ReInitView does not reselect anything.
            If app.ActiveWindow.Selection.Type = Microsoft.Office.Interop.PowerPoint.PpSelectionType.ppSelectionText Then
                myActiveTextRange = app.ActiveWindow.Selection.TextRange
            End If

            ' Takes the first pane whose view type is outline. Test calls this only after it has
            ' confirmed the outline control is pressed.
            For i As Integer = 1 To app.ActiveWindow.Panes.Count
                If app.ActiveWindow.Panes(i).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline Then
                    myOutlinePane = My.Component.ApplicationManager.Application.ActiveWindow.Panes(i)
                    Exit For
                End If
            Next

            ' The panes are compared by reference, so Activate is called only when the outline
            ' pane is not already the active one.
            If myActivePane IsNot myOutlinePane Then
                myOutlinePane.Activate()
            End If

            ' SelectAll runs inside the outline pane, so the selection's TextRange covers the
            ' whole outline text.
            app.CommandBars.ExecuteMso("SelectAll")
            myOutlineRange = app.ActiveWindow.Selection.TextRange

            ' Only a Count of 1 or 5 is accepted. Any other count fails, and the view is restored
            ' first.
            If myOutlineRange.Count <> 1 And myOutlineRange.Count <> 5 Then
                ReInitView(curSlide, myActivePane, myActiveTextRange)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            ' With a Count of 1, the text must equal the titles joined with a carriage return
            ' after each one, ignoring case. For titles A to E that is "A", CR, "B", CR, "C", CR,
            ' "D", CR, "E", CR, so lowercase "a" through "e" pass but a missing final CR fails.
            ' With a Count of 5, no text is compared.
            If myOutlineRange.Count = 1 Then
                title1 = textTitle1 + Chr(13) + textTitle2 + Chr(13) + textTitle3 + Chr(13) + textTitle4 + Chr(13) + textTitle5 + Chr(13)
                If title1.ToLower <> myOutlineRange.Text.ToLower Then
                    ReInitView(curSlide, myActivePane, myActiveTextRange)
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                    Return False
                End If
            End If

            ReInitView(curSlide, myActivePane, myActiveTextRange)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "True")
            Return True

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch myEx As Exception
            Dim myError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", myEx) With {.ErrorNumber = enuExceptionNumber.AU2x8213_checklayout_error}
            Trace.TraceError("Error : " & myError.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw myError
        Finally
            ' Cleared on every exit path. The saved active pane and text range have already been
            ' handed to ReInitView.
            app = Nothing
            myOutlinePane = Nothing
            myOutlineRange = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Reverses CheckLayout's focus change: it goes back to the saved slide number, makes the saved
    ''' pane active again and reselects the saved text.
    ''' </summary>
    Private Sub ReInitView(numSlide As Integer, activePane As Microsoft.Office.Interop.PowerPoint.Pane, activeTextRange As Microsoft.Office.Interop.PowerPoint.TextRange)
        Try
            Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "ReInitView")
            My.Component.ApplicationManager.Application.ActiveWindow.View.GotoSlide(numSlide)
            activePane.Activate()

            ' AndAlso short-circuits, so Text is never read on Nothing. A saved selection with
            ' empty text is not reselected.
            If Not activeTextRange Is Nothing AndAlso activeTextRange.Text <> String.Empty Then
                activeTextRange.Select()
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "ReInitView")
            Throw
        Catch myEx As Exception
            Dim myError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction ReInitView", myEx) With {.ErrorNumber = enuExceptionNumber.AU2x8213_reinitview_error}
            Trace.TraceError("Error : " & myError.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "ReInitView")
            Throw myError
        Finally
            ' Both are ByVal parameters, so clearing them drops only this method's references.
            activePane = Nothing
            activeTextRange = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "ReInitView")
    End Sub

#End Region

    ''' <summary>
    ''' Each method of the class has its own consecutive value, so a logged ErrorNumber shows which
    ''' step failed. A new method needs a new value that no other member uses.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8213_preinit_error = 74531651
        AU2x8213_init_error = 74531652
        AU2x8213_initcomplete_error = 74531653
        AU2x8213_pretest_error = 74531654
        AU2x8213_test_error = 74531655
        AU2x8213_testcomplete_error = 74531656
        AU2x8213_checklayout_error = 74531657
        AU2x8213_reinitview_error = 74531658
    End Enum

End Class
