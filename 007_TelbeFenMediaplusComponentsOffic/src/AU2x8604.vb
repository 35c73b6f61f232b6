' Drives one PowerPoint exercise through the host's fixed phase sequence: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the environment and stores the
' user's application settings in userParameters. Init copies the exercise file and opens it into
' the presentation field, and InitComplete prepares and saves that presentation. Test scores the
' learner by looking for a specific open dialog window. TestComplete closes windows and files and
' restores the saved settings, so userParameters and presentation carry state from earlier phases
' into later ones.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.PowerPointHelp
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU2x8604

    Inherits AssignedUnitModel

    ' ******************************************************************************************************************************
    ' Enumeration of specific errors codes for this AU
    ' ******************************************************************************************************************************
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase and the private helper has its own error number. A phase sets it on the
        ''' WindowsApplicationException it builds when it wraps an unexpected exception, so the
        ''' logged number shows which phase failed.
        ''' </summary>
        AU2x8604_preinit_error = 74532102
        AU2x8604_init_error = 74532103
        AU2x8604_initcomplete_error = 74532104
        AU2x8604_pretest_error = 74532105
        AU2x8604_test_error = 74532106
        AU2x8604_testcomplete_error = 74532107
        AU2x8604_ispowerpointopened_error = 74532108
    End Enum

    ' ******************************************************************************************************************************
    ' Class specific variables
    ' ******************************************************************************************************************************
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by Init from the opened copy and consumed by InitComplete. TestComplete resets it to
    ''' Nothing whether that phase succeeds or fails.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths member with a typed view of the inherited pioPaths field. CType throws
    ''' InvalidCastException if pioPaths holds an object that is not a Component.Paths, and that
    ''' exception would then be wrapped by the calling phase.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ' Methods for the standard phases
    ' *********************************************************************************************************
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' The checks run in order and stop at the first state that is not Ok, which goes back to
        ' the caller without reaching MyBase.PreInit.
        Try
            Dim returnObj As AssignedUnit.ReadyState
            returnObj = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnObj
            End If
            returnObj = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnObj
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            ' The settings captured here are read again by Init and restored by TestComplete, so
            ' PreInit must complete before those phases run.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)


            returnObj = My.Component.PreInit.FinalTasks(Resources)

            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnObj
            End If


        Catch MyExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Exp As Exception
            Dim Exp2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), Exp)
            Exp2.ErrorNumber = enuExceptionNumber.AU2x8604_preinit_error
            Trace.TraceError("Error : " + Exp2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Exp2
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return (MyBase.PreInit())
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileToCopy As FileInfos

        Try
            Dim returnObj As AssignedUnit.ReadyState

            returnObj = My.Component.Init.CommonTasks(Resources, Paths)
            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return returnObj
            End If

            ' Builds a copy job with one file: the name under File_SourceName_1 in the source
            ' folder is copied into the folder given by indexing Paths with Resources, under the
            ' name from File_DestinationName_1.
            Dim folderInfos As New FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)
            fileToCopy = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileToCopy)
            FileCopy(folderInfos, False)

            'Open file
            '-----------------------------------------------------------------------------------------------
            ApplicationManager.Application.Activate()
            ' Opens the copied file by its resource key. The window is maximized only when a
            ' presentation comes back. A Nothing result is not treated as an error here and
            ' reaches InitComplete as is.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

            If presentation IsNot Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' Only the state from FinalTasks decides the early return, because the state assigned
            ' on this line is replaced on the next line before it is checked.
            returnObj = My.Component.Init.SaveParamPresentation(userParameters)

            returnObj = My.Component.Init.FinalTasks(Resources, Paths, userParameters)

            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return returnObj
            End If

        Catch MyExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Exp As Exception
            Dim Exp2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), Exp)
            Exp2.ErrorNumber = enuExceptionNumber.AU2x8604_init_error
            Trace.TraceError("Error : " & Exp2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Exp2
            ' -------------------------------------------------------------------------------------------------------------
        Finally
            ' Runs on success, early return and exception alike, dropping the local file
            ' descriptor.
            fileToCopy = Nothing
        End Try
        ' -------------------------------------------------------------------------------------------------------------

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return (MyBase.Init())
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        Try
            Dim returnObj As AssignedUnit.ReadyState

            ' Works on the presentation opened by Init, so Init must have run first. The view is
            ' then set to normal on slide 1.
            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' Runs PowerPoint's built-in FileSave command through CommandBars.ExecuteMso, so the
            ' prepared state is saved to disk before the learner starts.
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            returnObj = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return returnObj
            End If

        Catch MyExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Exp As Exception
            Dim Exp2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), Exp)
            Exp2.ErrorNumber = enuExceptionNumber.AU2x8604_initcomplete_error
            Trace.TraceError("Error : " & Exp2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Exp2
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return (MyBase.InitComplete())
        '-------------------------------------------------------------------------------------------------------------

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim returnObj As AssignedUnit.ReadyState
            ' PowerPoint must still be running and visible before the test phase. Otherwise the
            ' helper's ShowDialogAndStartAgain state, with its warning message, is returned as is.
            returnObj = IsPowerPointOpened()
            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnObj
            End If

            returnObj = My.Component.PreTest.FinalTasks(Resources)

            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnObj
            End If

        Catch MyExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Exp As Exception
            Dim Exp2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), Exp)
            Exp2.ErrorNumber = enuExceptionNumber.AU2x8604_pretest_error
            Trace.TraceError("Error : " + Exp2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Exp2
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return (MyBase.PreTest())
        ' -------------------------------------------------------------------------------------------------------------

    End Function

    ' -------------------------------------------------------------------------------------------------------------
    ' Test if the expected dialog box is opened. If found, the AU sends a 100 score and a message
    ' -------------------------------------------------------------------------------------------------------------

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim w32Dialogs As DialogBox = New DialogBox()

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The result is created before the Try, so the ByRef argument already holds a new, empty
        ' Result if an exception escapes later.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try

            ' Success means a window of class NUIDialog is open whose title matches the
            ' Var_WindowTitle resource. When it is absent the score is 0 with the
            ' Html_Response_SRF message. The phase state is still Ok, so the outcome is carried
            ' only by Score and Message.
            If Not w32Dialogs.IsWindowOpened("NUIDialog", Resources.GetStringValue("Var_WindowTitle")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Found: full score of 100 with the standard well-done message. This path reaches the
            ' Ok return at the end of the method.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch MyExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Exp As Exception
            Dim Exp2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), Exp)
            Exp2.ErrorNumber = enuExceptionNumber.AU2x8604_test_error
            Trace.TraceError("Error : " & Exp2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Exp2
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
    End Function

    ' -------------------------------------------------------------------------------------------------------------
    ' Sequence of operations after the result of the AU
    ' -------------------------------------------------------------------------------------------------------------

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim w32Dialogs As DialogBox = New DialogBox()

        Try
            Dim returnObj As AssignedUnit.ReadyState

            ' Process.Refresh discards cached process data so MainWindowHandle is read fresh
            ' before PowerPoint's windows are closed around it.
            ApplicationManager.getProcess.Refresh()
            w32Dialogs.CloseAllPowerPointWindows(ApplicationManager.getProcess.MainWindowHandle)

            returnObj = My.Component.TestComplete.CommonTasks(Resources)
            ' Every exit from this branch restores the saved application settings first. A None
            ' state additionally tries to close all files in the exercise and template folders. If
            ' that close fails, its state is returned in place of the CommonTasks state.
            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tests On file name requested
                If returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim returnObjClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not returnObjClose.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return returnObjClose
                    End If
                End If
                ' Closing App
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnObj
            End If

            ' Closing Work file
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources)

            ' Closing other Opened Files in JalralorFolder (class work file )
            returnObj = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' This return happens before RestoreParamApplication runs further down, so on this
            ' path the saved application settings are not put back.
            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnObj
            End If

            ' Closing App
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Tests On file name requested
            returnObj = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnObj
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            returnObj = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not returnObj.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnObj
            End If

        Catch MyExp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Exp As Exception
            Dim Exp2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), Exp)
            Exp2.ErrorNumber = enuExceptionNumber.AU2x8604_testcomplete_error
            Trace.TraceError("Error : " & Exp2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Exp2
        Finally
            ' Clears the presentation from Init on every exit, so a later InitComplete would
            ' receive Nothing unless Init runs again.
            presentation = Nothing
            w32Dialogs = Nothing
        End Try
        ' -------------------------------------------------------------------------------------------------------------

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return (MyBase.TestComplete())
    End Function

    ' -------------------------------------------------------------------------------------------------------------
    ' Check if PowerPoint.exe is in memory
    ' -------------------------------------------------------------------------------------------------------------

    Private Function IsPowerPointOpened() As AssignedUnit.ReadyState
        Dim w32Dialogs As DialogBox = New DialogBox()

        Dim messageContent As MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType.ToString, "IsPowerPointOpened")
        Try
            ' One warning message is built up front and attached to each of the three failure
            ' states below. Each failure asks the host to show it and restart the sequence.
            messageContent = New MessageBoxContent()
            messageContent.Message = Resources.GetStringValue("General_Message_AM")
            messageContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
            messageContent.Buttons = MessageBoxButtons.OK
            messageContent.Icon = MessageBoxIcon.Warning

            If ApplicationManager.Application Is Nothing Then
                Trace.TraceInformation("Retour : is Nothing")
                Tracehelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent)
            End If

            ' The exit check must come before the visibility check, because reading
            ' MainWindowHandle from a process that has exited throws InvalidOperationException.
            If ApplicationManager.getProcess.HasExited Then
                Trace.TraceInformation("Retour : HasExited")
                Tracehelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent))

            End If

            ' A running PowerPoint whose main window is not visible counts the same as one that is
            ' not running.
            If Not w32Dialogs.IsVisibleWindow(ApplicationManager.getProcess.MainWindowHandle) Then
                Trace.TraceInformation("Retour : NotVisible")
                Tracehelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent))
            End If
            Tracehelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "Ok")
            Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))

        Catch Exp As Exception
            Dim Exp2 As New WindowsApplicationException("Une erreur est survenue lors de la fonction IsPowerPointOpened", Exp)
            Exp2.ErrorNumber = enuExceptionNumber.AU2x8604_ispowerpointopened_error
            Trace.TraceError("Error : " + Exp2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened")
            Throw Exp2
        Finally

            w32Dialogs = Nothing
        End Try
    End Function

End Class
