' Runs a PowerPoint exercise through a fixed sequence of phases: PreInit checks the application
' and saves its settings, Init copies the exercise file and opens it, InitComplete selects the
' first slide and saves, PreTest re-checks the open presentation, Test grades the user's view and
' slide selection, and TestComplete restores settings and closes files. The presentation and
' userParameters fields carry state from one phase to the next, so the phases must run in that
' order. Every phase stops at the first helper that returns a non-Ok ReadyState and returns that
' state unchanged. Any exception that is not already a WindowsApplicationException is wrapped in
' one carrying a phase-specific error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools


Friend Class AU2x6105
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamPresentation and
    ''' FinalTasks in Init and to the restore calls in TestComplete; it stays Nothing if PreInit
    ''' returns before reaching that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Present Ppt
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' <summary>
    ''' Only the first member has an explicit value, so each later one is one higher: Init_Error is
    ''' 22492429 and TestComplete_Error is 22492433.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6105_PreInit_Error = 22492428
        AU2x6105_Init_Error
        AU2x6105_InitComplete_Error
        AU2x6105_PreTest_Error
        AU2x6105_Test_Error
        AU2x6105_TestComplete_Error
    End Enum

    ''' <summary>
    ''' Returns a local System.Guid that is never assigned, so the result is the default value of
    ''' the structure.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim oGuid As System.Guid
            Return oGuid

        End Get
    End Property

    ''' <summary>
    ''' Exposes the base pioPaths field typed as Component.Paths; the getter's CType throws
    ''' InvalidCastException if pioPaths holds an object of another type. The phases use its
    ''' SourceFilePath, its default indexer keyed by Resources (destination and working folder),
    ''' WorkingFile and TemplateFolder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " INITIALISATION "

    ''' <summary>
    ''' Order matters here: the installed-application and dialog checks run before any shared task,
    ''' and userParameters is captured before FinalTasks.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path below, whether return or throw, calls the matching FinTrace so that each
        ' start trace is closed.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oReadyState As AssignedUnit.ReadyState

            ' startup : does the application exist ?
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' A non-Ok state stops PreInit right away; nothing is saved and userParameters keeps
            ' its previous value.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Logged By function

                ' exit function and return error code to cyberUp
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState

            End If

            ' Is the windows dialogbox closed ?
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Logged By function

                ' exit function and return error code to cyberUp
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState

            End If

            ' Tasks executed by every components
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            ' Save param application
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' This is the last gate; its result is returned only when it is not Ok.
            oReadyState = My.Component.PreInit.FinalTasks(Me.Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Logged By function

                ' exit function and return error code to cyberUp
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState

            End If

        Catch oEx As WindowsApplicationException

            ' A WindowsApplicationException from a helper is rethrown as is, so it keeps its own
            ' error number instead of being wrapped a second time.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch oEx As System.Exception

            ' Any other failure is wrapped with the original exception as the inner exception,
            ' keeping its stack trace for the log.
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            ApplicationException.ErrorNumber = AU2x6105.enuExceptionNumber.AU2x6105_PreInit_Error

            Trace.TraceError("Error : " & ApplicationException.ToString)

            ' Logged By RaiseEvent
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw ApplicationException

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok, so the base class supplies the final state.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder and opens that copy, so the learner never
    ''' edits the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so that the Finally block can clear them on every path.
        Dim myFileInfos As FileInfos
        Dim myFolderInfos As FolderInfos

        Try

            Dim oReadyState As AssignedUnit.ReadyState

            ' Tasks executed by every components
            oReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            ' If the shared init tasks fail, nothing is copied or opened and presentation keeps
            ' its previous value.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Logged By function
                ' exit function and return error code to cyberUp
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return oReadyState
            End If

            '-------------------------------------------------------
            ' Copies files
            '-------------------------------------------------------

            myFolderInfos = New FolderInfos()
            ' A single source/destination pair is configured; both file names come from the
            ' resource keys File_SourceName_1 and File_DestinationName_1.
            myFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            myFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos, False)

            '--------------------------------------------------
            ' Set the application focus
            '--------------------------------------------------

            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copied file by its destination name, read-write and inside a window; the
            ' returned object is kept in the presentation field for InitComplete, PreTest and
            ' Test.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(FileName:=Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), ReadOnly:=Microsoft.Office.Core.MsoTriState.msoFalse, WithWindow:=Microsoft.Office.Core.MsoTriState.msoTrue)

            ' ActiveWindow is maximised only when Open returned an object, on the assumption that
            ' the new window is the active one.
            If Not (presentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '----------------------------------------
            My.Component.Init.SaveParamPresentation(userParameters)

            '-----------------------------------------
            ' Tasks excuted by every components
            '-----------------------------------------

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch oEx As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch oEx As System.Exception

            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU2x6105_Init_Error

            Trace.TraceError("Error : " & ApplicationException.ToString)

            ' Logged By RaiseEvent

            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ApplicationException

        Finally
            ' Runs after the returns and throws above as well, dropping the local copy settings.
            myFolderInfos = Nothing
            myFileInfos = Nothing
        End Try

        ' Logged By MyBase.Init
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Uses the presentation opened by Init, so it must not run before Init has succeeded.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Tasks executed by every components
            My.Component.InitComplete.CommonTasks(presentation)

            ' Puts the application in normal view with slide 1 selected, the starting point the
            ' learner must change into a selection of slide 2 for Test to pass.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Triggers PowerPoint's built-in save command through the ribbon, which acts on the
            ' active presentation rather than on the presentation field directly.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave") ' (enregistrer)

            Dim oState As AssignedUnit.ReadyState

            ' Tasks executed by every components
            oState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Only a non-Ok result from the shared final tasks ends the phase early; the earlier
            ' calls here return nothing that is checked.
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Logged By function
                ' exit function and return error code to cyberUp
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oState
            End If

        Catch oEx As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch oEx As System.Exception

            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU2x6105_InitComplete_Error

            Trace.TraceError("Error : " & ApplicationException.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

            ' Logged By RaiseEvent

            Throw ApplicationException

        End Try

        ' Logged By MyBase.InitComplete
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region

#Region "TEST"
    ''' <summary>
    ''' The checks run in a fixed order and the first one that does not return Ok decides the phase
    ''' result.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim oReadyState As AssignedUnit.ReadyState

            ' Tasks executed by every components
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Logged By function
                ' exit function and return error code to cyberUp
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Activates the application through the manager before the presentation is looked up.
            My.Component.ApplicationManager.Activate(False)

            ' Looks up the presentation using the working folder and the same destination file
            ' name that Init opened; the later checks are given the presentation field.
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Logged By function

                ' exit function and return error code to cyberUp
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Logged By function

                ' exit function and return error code to cyberUp
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            oReadyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Logged By function

                ' exit function and return error code to cyberUp
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            ' The count 3 is passed to the slide check together with the presentation.
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 3)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Logged By function

                ' exit function and return error code to cyberUp
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            ' Runs only after every presentation check has passed.
            oReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Logged By function

                ' exit function and return error code to cyberUp
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

        Catch oEx As WindowsApplicationException

            ' Logged By function
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch oEx As System.Exception

            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU2x6105_PreTest_Error

            Trace.TraceError("Error : " & ApplicationException.ToString)

            ' Logged By RaiseEvent
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw ApplicationException

        End Try

        ' Logged By MyBase.PreTest
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' The result object is created before the Try, so the caller gets a fresh Result even if a
    ''' check throws. A failed check is a normal outcome: it sets Score to 0 with message A or B and
    ''' still returns an Ok ReadyState. Example: normal view, a pane in slide view and slide 3
    ''' selected gives score 0 with Html_Response_A; the same state with slide 2 selected gives 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Set by the pane loop below; it decides whether the slide-view check passes.
        Dim Presentationfound As Boolean = False
        Dim oCommon As New Tools.Common

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' We check that no slide show is running and that the outline view is not displayed.
            If Not oCommon.getSlideShowWindowPresentation(presentation) Is Nothing OrElse _
                presentation.Windows(1).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal And My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewOutlineViewPowerPoint") Then
                ' In the condition above, And binds tighter than OrElse, so it means "a slide show
                ' window exists" OrElse ("window 1 is in normal view" And "the outline button is
                ' pressed"). And does not short-circuit, so both sides of it are evaluated
                ' whenever no slide show is found.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' We check that the file view is normal.
            If Not (presentation.Windows(1).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal) Then
                ' Any view type other than normal for the first window, for example slide sorter,
                ' gives the same Response_B failure.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' We check that at least 1 pane is in Slide view.
            For Each oPanes As Microsoft.Office.Interop.PowerPoint.Pane In presentation.Windows(1).Panes
                ' Only the first pane with a slide view is needed, so the loop stops as soon as it
                ' finds one.
                If oPanes.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlide Then
                    Presentationfound = True
                    Exit For
                End If
            Next

            ' If none of the panes of window 1 is in slide view, the answer fails with Response_B.
            If Not Presentationfound Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' We check that the selected slide is the second one.
            Try
                ' With a SlideRange that is Nothing, the index check is skipped and control falls
                ' through to the passing score below.
                If Not (presentation.Windows(1).Selection.SlideRange Is Nothing) Then
                    ' SlideIndex counts from 1, so 2 means the second slide of the presentation.
                    If presentation.Windows(1).Selection.SlideRange.SlideIndex <> 2 Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Catch ex As System.Runtime.InteropServices.COMException

                ' This exception handling is necessary because the "Selection.SlideRange.SlideIndex" raise an "unk error" if the user don't have a slide selected.
                result.Score = 0
                ' Only COMException is caught here; any other exception from the selection goes to
                ' the outer handler and is wrapped with the Test error number.
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End Try

            ' Reached only when every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oEx As WindowsApplicationException

            ' Logged By function
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            ' Grading failures never come here; they return early with a score, so this path only
            ' handles exceptions raised by helpers.
            Throw

        Catch oEx As System.Exception

            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU2x6105_Test_Error

            Trace.TraceError("Error : " & ApplicationException.ToString)

            ' Logged By RaiseEvent
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            Throw ApplicationException

        End Try

        ' Logged By function
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Unlike the other phases, Test returns its own Ok state instead of the base class result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the saved settings and closes the files in a fixed order: presentation settings,
    ''' then the working file, then other files, then application settings, then the working and
    ''' template folders. The application is quit only after that.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oCurrState As AssignedUnit.ReadyState

            ' Tasks executed by every components
            oCurrState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Exit function and execute TestCompleteFailed
            If oCurrState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None result from the common tasks also closes the files in the working and
                ' template folders; if that close is not Ok, its state is returned instead of the
                ' None state.
                If (oCurrState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then

                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If

                End If

                ' Application settings are restored on this failure path too, before the
                ' common-tasks state is returned.
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oCurrState

            End If

            '-----------------------------------------------

            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            ' Closes the working file; the value 1 is passed through to the helper unchanged.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' A non-Ok result here returns straight away, before the application settings are
            ' restored and the folders are closed.
            oCurrState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If oCurrState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oCurrState
            End If

            ' Application settings are restored only after the working file and other files are
            ' closed.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Closes whatever is still open in the working folder and in the template folder.
            oCurrState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If oCurrState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oCurrState
            End If

            ' Runs only after every file close above has returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            oCurrState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)

            If oCurrState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oCurrState
            End If

        Catch oEx As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch oEx As System.Exception

            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU2x6105_TestComplete_Error

            Trace.TraceError("Error : " & ApplicationException.ToString)

            ' Logged By RaiseEvent
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ApplicationException

        Finally

            ' Runs on every exit, including early returns and throws, so the presentation field is
            ' Nothing after this phase and Init must run again before any phase that uses it.
            presentation = Nothing

        End Try

        ' Logged By function
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when all the close and final steps returned Ok.
        Return MyBase.TestComplete

    End Function

#End Region

End Class
