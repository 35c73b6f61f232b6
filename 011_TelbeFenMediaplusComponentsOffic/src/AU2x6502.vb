' Runs one PowerPoint exercise through the plugin lifecycle of an assigned unit. PreInit checks
' the application and saves its settings. Init copies the source file into the working folder and
' opens it. InitComplete tags the slides and slide master layouts, records baseline counts and
' saves. PreTest checks that the presentation still matches that baseline. Test grades the
' visibility of slide numbers, and TestComplete restores settings and closes files. The phases
' share userParameters, presentation and the three counts through fields, so they depend on being
' called in that order.
Imports Microsoft.VisualBasic.ControlChars
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Windows.Forms.Application
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Overrides the AssignedUnitModel phase methods. When all checks pass, every override except Test
''' ends by returning the base implementation's result, and Test returns an Ok state of its own.
''' </summary>
Friend Class AU2x6502 : Inherits AssignedUnitModel

    ''' <summary>
    ''' Each method that wraps a general exception sets one of these numbers on the
    ''' WindowsApplicationException it throws, so logs show which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x6502_PreInit_Error = 22492905
        AU2x6502_Init_Error = 22492906
        AU2x6502_InitComplete_Error = 22492907
        AU2x6502_PreTest_Error = 22492908
        AU2x6502_Test_Error = 2214470
        AU2x6502_TestComplete_Error = 22492909
        AU2x6502_AreaNOK_Error = 22492910
        AU2x6502_TextBox_Error = 22492911

    End Enum

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Identifier de l'assigned unit
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid

        Get

        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Propriété encapsulant le path
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' DirectCast on the base pioPaths field throws InvalidCastException if the stored
            ' object is not a Component.Paths, instead of returning Nothing.
            Return DirectCast(MyBase.pioPaths, Component.Paths)

        End Get
        Set(ByVal Value As Component.Paths)
            ' Writes the same base field that the getter reads, so the base class and this
            ' shadowing property always see the same object.
            MyBase.pioPaths = Value

        End Set
    End Property

    ''' <summary>
    ''' Filled in PreInit, passed on to Init's SaveParamPresentation and FinalTasks, and restored in
    ''' TestComplete. It stays Nothing if PreInit returns before the save.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Baseline value returned by TagDesignSM in InitComplete. PreTest passes it to both
    ''' IsSlideMasterOK calls.
    ''' </summary>
    Private shapeCount As Integer
    Private customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
    ''' <summary>
    ''' Result of tagging custom layout 1 in InitComplete. PreTest pairs it with layout index 1.
    ''' </summary>
    Private layout1TagCount As Integer
    ''' <summary>
    ''' Result of tagging custom layout 2 in InitComplete. PreTest pairs it with layout index 2.
    ''' </summary>
    Private layout2TagCount As Integer
    ''' <summary>
    ''' Opened in Init, read by InitComplete, PreTest and Test, and set back to Nothing in
    ''' TestComplete's Finally block.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing


#Region "  UA methods - Ready-made code "


    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok, closing the
    ''' trace before it returns. The application settings are saved only after the installation
    ''' check, the dialog check and CommonTasks have passed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState


        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim stateReady As Client.Plugin.Base.AssignedUnit.ReadyState
            stateReady = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return stateReady
            End If

            stateReady = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return stateReady
            End If

            ' CommonTasks returns no state, so only an exception can stop PreInit at this step.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' Kept in a field so that TestComplete can hand the same object to
            ' RestoreParamApplication.
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            stateReady = My.Component.PreInit.FinalTasks(Me.Resources)

            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return stateReady
            End If

        Catch ex_wapp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows with the original stack and keeps the error number already set
            ' on the exception, instead of wrapping it again.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the original as its inner exception. It is
            ' traced as an error and tagged with the PreInit number before being thrown.
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - " & _
             "initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6502_PreInit_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wex

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check above returned Ok. The final state then comes from the
        ' base class.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy in PowerPoint and maximizes
    ''' its window, then records presentation settings into userParameters.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try block so that the Finally block can release them on every exit
        ' path.
        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos

        Try
            Dim stateReady As Client.Plugin.Base.AssignedUnit.ReadyState
            stateReady = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)

            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return stateReady
            End If

            ' Builds a copy request with one file pair: File_SourceName_1 in the source folder
            ' becomes File_DestinationName_1 in the working folder.
            folderInfo = New FolderInfos()
            folderInfo.SourceFolder = Me.Paths.SourceFilePath
            folderInfo.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            fileInfo = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
             Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)

            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo, False)

            My.Component.ApplicationManager.Application.Activate()

            ' Opens the file by the same destination name used for the copy, so the copy above
            ' must succeed first. The fourth positional argument of Presentations.Open is
            ' WithWindow, set to True so the presentation gets a visible window.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), , , True)

            ' ActiveWindow is maximized only when Open returned a presentation.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' Runs after the file is open, and uses the same userParameters object that PreInit
            ' filled.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch ex_wapp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation " & _
             "de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6502_Init_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wex

        Finally
            fileInfo = Nothing
            folderInfo = Nothing

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Tags every slide's shapes, switches to normal view on slide 1, then records the shape and
    ''' layout counts that PreTest later checks. It saves the file before the final tasks.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Created before the Try block and set to Nothing in Finally, so it is released even when
        ' tagging throws.
        Dim tags As New Tag
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim stateReady As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim i As Integer

            My.Component.InitComplete.CommonTasks(presentation)

            ' PowerPoint collections are indexed from 1, so the loop covers slides 1 to Count
            ' inclusive and is skipped when there are no slides.
            For i = 1 To presentation.Slides.Count
                My.Component.InitComplete.TagShapes(presentation, i, False)
            Next
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' These three results become PreTest's baseline. For example, if layout 1 yields 3,
            ' the first IsSlideMasterOK call receives 3 with layout index 1.
            shapeCount = tags.TagDesignSM(presentation, 0)
            ' Reads the first design only. Custom layouts 1 and 2 must both exist, or the COM
            ' error is rethrown with the InitComplete number.
            layout1TagCount = tags.TagSlideMasterLayout(presentation.Designs.Item(1).SlideMaster.CustomLayouts.Item(1))
            layout2TagCount = tags.TagSlideMasterLayout(presentation.Designs.Item(1).SlideMaster.CustomLayouts.Item(2))

            ' Runs the ribbon's FileSave command so that the tags written above are stored in the
            ' working file before the user works on it.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            stateReady = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return stateReady
            End If


        Catch ex_wapp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation " & _
                           "de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6502_InitComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wex
        Finally
            tags = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' Runs the presentation checks in a fixed order and returns the first state that is not Ok.
    ''' Later checks therefore run only on a presentation that passed the earlier ones.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim stateReady As Client.Plugin.Base.AssignedUnit.ReadyState

            stateReady = My.Component.PreTest.CommonTasks(Me.Resources)
            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateReady
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Receives the presentation field and the same destination file name that Init used to
            ' open the working copy.
            stateReady = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateReady
            End If

            stateReady = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateReady
            End If


            stateReady = My.Component.PreTest.TagOk(Me.Resources, presentation)
            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateReady
            End If

            stateReady = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)
            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateReady
            End If

            ' Compares the layout at index 1 with the layout 1 count and the shared shapeCount,
            ' all recorded in InitComplete.
            stateReady = My.Component.PreTest.IsSlideMasterOK(
            Me.Resources, presentation, shapeCount, _
            1, customLayout, layout1TagCount, 1)
            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateReady
            End If

            ' Repeats the check for the layout at index 2, using the layout 2 count.
            stateReady = My.Component.PreTest.IsSlideMasterOK(
            Me.Resources, presentation, shapeCount, _
            2, customLayout, layout2TagCount, 1)
            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateReady
            End If


            stateReady = My.Component.PreTest.FinalTasks(Me.Resources)

            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateReady
            End If

        Catch ex_wapp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test" & _
            " de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6502_PreTest_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check passed. The base class then supplies the returned state.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the presentation into result and returns Ok whenever grading finishes, whatever the
    ''' score. A failure shows only as Score 0 with a message, and an exception is thrown only when
    ''' the presentation cannot be read.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim customLayouts As Microsoft.Office.Interop.PowerPoint.CustomLayouts = Nothing
        Dim areaNotOk As Boolean = False
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result is assigned before the Try block, so the caller's ByRef variable is
        ' replaced even when grading throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            Dim i As Integer

            customLayouts = presentation.Designs.Item(1).SlideMaster.CustomLayouts

            ' The TextBox check comes first, so a matching text box gives response A even when the
            ' slide numbers are also wrong.
            If TextBox(presentation) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Slides 2 to Count must all show their slide number. With a single slide this loop is
            ' skipped, and only the slide 1 check below decides the result.
            For i = 2 To presentation.Slides.Count
                ' The first hidden number stops the scan. For example, with 4 slides where slide 3
                ' is hidden, the check returns response B even if slide 1 also shows its number.
                If presentation.Slides(i).HeadersFooters.SlideNumber.Visible = False Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Slide 1 must not show its number. This check runs only after every other slide
            ' passed.
            If presentation.Slides(1).HeadersFooters.SlideNumber.Visible = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            ' Full score is given only when none of the three checks returned early.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex_wapp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du test" & _
                                        " de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6502_Test_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wex
        Finally
            customLayouts = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Has two paths. If CommonTasks is not Ok, only application settings are restored and a state
    ''' is returned. Otherwise it restores presentation settings and then closes the working file,
    ''' the other files and the files in the folders. It then quits the application for a hidden
    ''' presentation and runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim stateReady As Client.Plugin.Base.AssignedUnit.ReadyState
            stateReady = My.Component.TestComplete.CommonTasks(Me.Resources)
            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On a UserException the Jalralor folders are closed first, and only
                ' application settings are restored. Presentation settings and the working
                ' file steps below are skipped on this path.
                If stateReady.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState

                    ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Application settings are restored before returning the state from
                        ' closing the folder files, and that state replaces the one from
                        ' CommonTasks.
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ready
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateReady
            End If

            ' Presentation settings are restored while the working file is still open, before it
            ' is closed.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' A return here happens before RestoreParamApplication, so application settings are
            ' not restored on this path.
            stateReady = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateReady
            End If

            ' On the Ok path, application settings are restored only after the working file and
            ' the other files are closed.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            stateReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateReady
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            stateReady = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)

            'if ReadyState's value is not 'Ok'
            If stateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateReady
            End If

        Catch ex_wapp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete" & _
             " de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6502_TestComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wex
        Finally
            ' Runs on every exit, including early returns and exceptions. Any later phase that
            ' reads the presentation needs Init to open it again.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Fonctions spécifiques "

    ''' <summary>
    ''' Returns True if any shape on the given custom layout has an "Identite" tag equal to the tag
    ''' argument. It returns False when none match or the layout has no shapes, and wraps other
    ''' errors with the AreaNOK number.
    ''' </summary>
    Private Function AreaNOK(ByVal customLayouts As Microsoft.Office.Interop.PowerPoint.CustomLayouts, ByVal customLayoutIndex As Integer, ByVal tag As String) As Boolean
        Tracehelp.DebutTrace(Me.GetType.ToString, "AreaNOK")

        Try
            Dim i As Integer

            ' Scans from the last shape to the first. Only a Boolean is returned, so the result is
            ' the same as a forward scan. For example, with 4 shapes and shape 2 matching, it
            ' checks 4, 3 and 2, then returns True.
            For i = customLayouts.Item(customLayoutIndex).Shapes.Count To 1 Step -1
                If customLayouts.Item(customLayoutIndex).Shapes.Item(i).Tags.Item("Identite") = tag Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "AreaNOK", "True")
                    Return True
                End If
            Next
            Tracehelp.FinTrace(Me.GetType.ToString, "AreaNOK", "False")
            Return False

        Catch ex_wapp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "AreaNOK")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException( _
             "Une erreur est survenue durant la vérification de la fonction AreaNOK du point : " & _
             Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6502_AreaNOK_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "AreaNOK")
            Throw wex

        End Try

    End Function

    ''' <summary>
    ''' Returns True for the first shape on any slide that passes tags.CheckTag and is a text box,
    ''' and False after scanning every shape. The parameter hides the field of the same name, and
    ''' Test passes that field in.
    ''' </summary>
    Private Function TextBox(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        Dim tags As New Tag
        Tracehelp.DebutTrace(Me.GetType.ToString, "TextBox")

        Try
            Dim i, j As Integer

            For i = 1 To presentation.Slides.Count
                For j = 1 To presentation.Slides(i).Shapes.Count
                    ' The VB And operator does not short-circuit, so CheckTag and the Type
                    ' property are both evaluated for every shape. An error from either one is
                    ' rethrown with the TextBox number.
                    If tags.CheckTag(presentation.Slides(i).Shapes(j), "") And presentation.Slides(i).Shapes(j).Type = MsoShapeType.msoTextBox Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "TextBox", "True")
                        Return True
                    End If
                Next
            Next
            Tracehelp.FinTrace(Me.GetType.ToString, "TextBox", "False")
            Return False

        Catch ex_wapp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TextBox")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException( _
             "Une erreur est survenue durant la vérification de la fonction TextBox du point : " & _
             Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x6502_TextBox_Error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TextBox")
            Throw wex

        Finally
            ' Finally releases the Tag helper on every exit, including the early True return.
            tags = Nothing
        End Try

    End Function

#End Region


End Class
