' Runs one PowerPoint exercise through the host's assigned-unit lifecycle. PreInit checks the
' application and saves its settings, and Init copies a resource file into the working folder and
' opens it maximized. InitComplete prepares the view and saves, PreTest finds and validates the
' presentation again, Test grades slide markers, and TestComplete restores settings and closes
' files. Two fields carry state between these calls: userParameters, captured in PreInit and
' restored in TestComplete, and presentation, opened in Init, passed to GetPresentation in PreTest
' and cleared when TestComplete ends. Each lifecycle method and Slides111Ok rethrows a
' WindowsApplicationException as it is, and wraps any other exception in one carrying its own
' number from enuExceptionNumber.
Imports System.Windows.Forms
Imports Microsoft.Office
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Asp.HtmlControl
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools


''' <summary>
''' Instances keep state between calls: the two fields below are filled by earlier phases and read
''' by later ones, so one instance has to go through its phases in order.
''' </summary>
Class AU2x6111
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Only PreInit fills this. Init passes it to SaveParamPresentation and FinalTasks, and
    ''' TestComplete restores from it on both its failure and success paths, so those methods depend
    ''' on PreInit having run first.
    ''' </summary>
    Dim userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Starts as Nothing and is set by Init's Open call. Test reads slides from it, so if Test runs
    ''' while it is Nothing, the slide access throws and is wrapped as AU2x6111_Test_Error.
    ''' </summary>
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Seven consecutive error numbers, one for each method that wraps unexpected exceptions.
    ''' Callers can tell the failing method apart by ErrorNumber even where two messages share the
    ''' same text, as Init and InitComplete do.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6111_PreInit_Error = 22492467
        AU2x6111_Init_Error = 22492468
        AU2x6111_InitComplete_Error = 22492469
        AU2x6111_PreTest_Error = 22492470
        AU2x6111_Test_Error = 22492471
        AU2x6111_TestComplete_Error = 22492472
        AU2x6111_Slides111Ok_Error = 22492473
    End Enum

    ''' <summary>
    ''' Gives a typed view over the base class's pioPaths field. The getter casts it with CType, and
    ''' the setter writes straight back, so this property and the base class share one object.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get

        Set(value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' The installation and dialog-box checks return before CommonTasks and SaveParamApplication
    ''' run, so on those early exits userParameters is not assigned by this call.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Dim state As AssignedUnit.ReadyState
        Dim endOfFunction As WindowsApplicationException

        Try

            ' verify environment
            state = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

            ' check dialog box 
            state = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

            ' common tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName,
                                             Me.Resources,
                                             Me.Paths,
                                             Nothing)

            ' save applications parameters 
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' A non-Ok FinalTasks state is returned after userParameters has already been saved.
            ' MyBase.PreInit is reached only when all three checked states are Ok.
            state = My.Component.PreInit.FinalTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Exceptions that are already WindowsApplicationException pass through unchanged, so
            ' the ErrorNumber set by the helper that raised them survives; only the exit trace is
            ' added.
            Throw
        Catch ex As Exception

            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' numbered AU2x6111_PreInit_Error, which is logged through Trace.TraceError before it
            ' is thrown.
            endOfFunction = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            endOfFunction.ErrorNumber = enuExceptionNumber.AU2x6111_PreInit_Error
            Trace.TraceError("Error : " & endOfFunction.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw endOfFunction
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Relies on PreInit having filled userParameters, which is handed to SaveParamPresentation and
    ''' FinalTasks after the presentation is open.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim FolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim FileInfos As Client.Plugin.Base.Component.FileInfos
        Dim endOfFunction As WindowsApplicationException
        Dim state As AssignedUnit.ReadyState


        Try

            ' common tasks
            state = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return state
            End If

            ' copy resource file in working folder
            FolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' One file entry is copied from SourceFilePath into the working folder, renamed from
            ' File_SourceName_1 to File_DestinationName_1. The same destination name is used to
            ' open the copy below and to look it up again in PreTest.
            FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            FolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            FileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos, False)

            ' The Open call that follows passes ReadOnly msoFalse, Untitled msoFalse and
            ' WithWindow msoTrue. The copy therefore opens editable, under its own file name, in a
            ' visible window that the next step maximizes.
            My.Component.ApplicationManager.Application.Activate()
            ' open presentation
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' maximize window
            If Not presentation Is Nothing Then
                ' This addresses ActiveWindow, not a window taken from presentation. The maximize
                ' is skipped when Open returned Nothing.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' save presentation parameters 
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception

            endOfFunction = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            endOfFunction.ErrorNumber = enuExceptionNumber.AU2x6111_Init_Error
            Trace.TraceError("Error : " & endOfFunction.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw endOfFunction

        Finally
            ' The path holders are cleared in Finally, so they are released on every exit,
            ' including rethrown errors.
            FolderInfos = Nothing
            FileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the state the user starts from: the thumbnails pane focused, slides 3 and 4
    ''' selected in normal view, and the file saved by running the FileSave ribbon command as a user
    ''' click would. The selection uses ActivePresentation, not the presentation field.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Dim state As AssignedUnit.ReadyState
        Dim endOfFunction As WindowsApplicationException
        Dim i As Integer

        Try

            ' common tasks
            My.Component.InitComplete.CommonTasks(presentation)

            ' activate the thumbnails pane
            For i = 1 To My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count
                ' Panes is a 1-based COM collection, and the loop stops at the first thumbnails
                ' pane. If there is none, no pane is activated, and the slide selection below
                ' still runs.
                If (My.Component.ApplicationManager.Application.ActiveWindow.Panes.Item(i).ViewType = PpViewType.ppViewThumbnails) = True Then
                    My.Component.ApplicationManager.Application.ActiveWindow.Panes(i).Activate()
                    Exit For
                End If
            Next i

            ' select slides 3 and 4
            CType(My.Component.ApplicationManager.Application.ActivePresentation, Presentation).Slides.Range(New Object() {3, 4}).Select()

            ' the view to normal 
            My.Component.ApplicationManager.Application.ActiveWindow.ViewType = PpViewType.ppViewNormal
            ' save document (special save, look CmdBars)
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Reached only after the save command has run, so a non-Ok state returned here leaves
            ' the file already saved.
            state = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception

            ' The message text is the same as Init's, so AU2x6111_InitComplete_Error is what tells
            ' this phase's failures apart.
            endOfFunction = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            endOfFunction.ErrorNumber = enuExceptionNumber.AU2x6111_InitComplete_Error
            Trace.TraceError("Error : " & endOfFunction.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw endOfFunction
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first non-Ok state unchanged, so a
    ''' presentation that cannot be found is reported before a wrong tag or slide count. The
    ''' presentation field is handed to GetPresentation together with File_DestinationName_1, the
    ''' same name Init copied to.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Dim state As AssignedUnit.ReadyState
        Dim endOfFunction As WindowsApplicationException

        Try
            state = My.Component.PreTest.CommonTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            ' activate application
            My.Component.ApplicationManager.Activate(False)

            ' retrieve current presentation
            state = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            ' check that the presentation still has its 5 slides
            state = Slides111Ok(presentation, 5)
            ' A slide-count mismatch comes back as ShowDialogAndStartAgain with message box
            ' content, and this method passes it on to the caller unchanged.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            ' FinalTasks runs only after every presentation check has returned Ok.
            state = My.Component.PreTest.FinalTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception

            endOfFunction = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            endOfFunction.ErrorNumber = enuExceptionNumber.AU2x6111_PreTest_Error
            Trace.TraceError("Error : " & endOfFunction.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw endOfFunction

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' On every path without an exception the returned ReadyState is Ok, whether the work passed or
    ''' failed; the grade travels only in result. Result is replaced with a new object first, so no
    ''' earlier score carries over. The score is all or nothing: 0 with one of three response
    ''' messages, or 100 with HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim tag As New AssignedUnits.Tools.Tag
        Tracehelp.DebutTrace(Me.GetType().ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Marker numbers do not follow slide positions. Slide 2 must carry JALRALOR3, slide 3
        ' JALRALOR4 and slide 4 JALRALOR2, while slides 1 and 5 keep JALRALOR1 and JALRALOR5.
        ' Slides 2 and 3 are checked first, so responses A and B take priority over C.
        Try
            ' test if slides english for page 2 have right language 
            If Not tag.CheckTag(presentation.Slides(2), "JALRALOR3") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' test if slides english for page 3 have right language 
            If Not tag.CheckTag(presentation.Slides(3), "JALRALOR4") Then
                ' For example, if slides 3 and 4 still hold each other's markers, slide 2 passes
                ' and this check fails. The result is then Html_Response_B, even though slide 4 is
                ' also wrong.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '  test : verify three french pages have right language 
            'set resource result and homework
            If Not tag.CheckTag(presentation.Slides(1), "JALRALOR1") Or
                Not tag.CheckTag(presentation.Slides(5), "JALRALOR5") Or
                Not tag.CheckTag(presentation.Slides(4), "JALRALOR2") Then

                ' The condition uses Or rather than OrElse, so all three CheckTag calls run even
                ' after one fails. A single mismatch on slide 1, 4 or 5 is enough to give
                ' Html_Response_C.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all five slides carry their expected markers.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim endOfFunction As WindowsApplicationException

            endOfFunction = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            endOfFunction.ErrorNumber = enuExceptionNumber.AU2x6111_Test_Error
            Trace.TraceError("Error : " & endOfFunction.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw endOfFunction
        Finally

            ' Runs on every exit from the Try, including the three early grading returns above.
            tag = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' When CommonTasks returns a non-Ok state, only the settings restore, and for None also the
    ''' folder close, run before that state is returned. Otherwise the file-closing sequence runs,
    ''' and each checked step in it can end the method early with its own state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim endOfFunction As WindowsApplicationException
        Dim state As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            state = My.Component.TestComplete.CommonTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On Fatal, files in the working and template folders are closed first. If
                ' that close fails, the application settings are restored and its own state is
                ' returned.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' close all files from jalralor folder : mandatory when Powerpoint or dialog box of key to activate is opened
                    Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources),
                                                        Me.Paths.TemplateFolder(Me.Resources),
                                                        Me.Resources)
                    If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return ReadyState
                    End If
                End If
                ' restore the user parameter 
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                ' Any non-Ok CommonTasks state other than None skips the folder close and comes
                ' straight to this return, after settings have been restored.
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            ' restore save presentation parameters 
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            ' without saving close all presentation needed for check 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)


            ' close all files not from jalralor folder 
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before the RestoreParamApplication call below has run.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            ' avoid the recovery files 
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' close all office files in resource and work path
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources),
                                                                        Me.Paths.TemplateFolder(Me.Resources),
                                                                        Me.Resources)

            ' On this path the working and template folders are closed after the application
            ' settings are restored; the None branch above does these two steps in the reverse
            ' order.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            ' quit the hidden presentation 
            My.Component.TestComplete.QuitAppForHiddenPresentation()


            ' Runs only after the hidden-presentation application has been quit and every earlier
            ' checked step returned Ok.
            state = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception

            endOfFunction = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            endOfFunction.ErrorNumber = enuExceptionNumber.AU2x6111_TestComplete_Error
            Trace.TraceError("Error : " & endOfFunction.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw endOfFunction

        Finally
            ' Runs on every exit, including the early returns above, so the field is Nothing once
            ' this method ends.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Compares the presentation's slides against iStartSlidesCount through
    ''' Tag.CheckPresentationSlides. Either a TooSlide or a LessSlide flag turns into a
    ''' ShowDialogAndStartAgain state carrying an OK-only warning box with an exclamation icon. The
    ''' parameter shadows the presentation field, so only the object passed in is checked.
    ''' </summary>
    Private Overloads Function Slides111Ok(presentation As Microsoft.Office.Interop.PowerPoint.Presentation, iStartSlidesCount As Integer) As AssignedUnit.ReadyState
        Dim resourceTagWork As New Tools.Tag
        Dim MsgBoxContent As New V1.Forms.MessageBoxContent
        Dim resourceTagSlides As Tools.Tag.SlideState
        Tracehelp.DebutTrace(Me.GetType().ToString, "Slides111Ok")

        ' check resource
        resourceTagSlides = resourceTagWork.CheckPresentationSlides(presentation, iStartSlidesCount)

        ' CheckPresentationSlides runs above this Try, so an exception from it leaves the method
        ' without the wrapping and exit trace below.
        Try
            ' Or makes either flag enough to show the warning. With the 5 passed from PreTest, any
            ' count the helper flags as too high or too low gives the dialog state.
            If (resourceTagSlides.TooSlide = True Or resourceTagSlides.LessSlide = True) Then
                With MsgBoxContent
                    .Message = Me.Resources.GetStringValue("General_Message_B")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Tracehelp.FinTrace(Me.GetType().ToString, "Slides111Ok", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MsgBoxContent)
            Else
                ' The message box content built at the top goes unused on this path.
                Tracehelp.FinTrace(Me.GetType().ToString, "Slides111Ok", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Slides111Ok")
            Throw
        Catch ex As Exception
            Dim endOfFunction As WindowsApplicationException

            ' Unlike the phase methods, this message names the function rather than the class
            ' type; AU2x6111_Slides111Ok_Error still identifies it.
            endOfFunction = New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction Slides111Ok", ex)
            endOfFunction.ErrorNumber = enuExceptionNumber.AU2x6111_Slides111Ok_Error
            Trace.TraceError("Error : " & endOfFunction.ToString)
            Tracehelp.FinTrace(Me.GetType().ToString, "Slides111Ok")
            Throw endOfFunction
        End Try

    End Function


End Class
