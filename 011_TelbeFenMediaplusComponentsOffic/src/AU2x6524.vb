' Runs one assigned unit against a PowerPoint presentation through the base class's lifecycle
' overrides. PreInit checks the application and saves user settings. Init copies a working file
' and opens it maximized. InitComplete stamps a slide-show pointer colour and saves. PreTest
' validates the open presentation, Test grades whether that colour was changed, and TestComplete
' restores settings and closes files. The fields carry state from one call to the next, so the
' methods depend on PreInit filling userParameters and Init filling presentation before the later
' phases read them.
Imports System.Diagnostics

Imports enuReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports enuResult = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

Friend Class AU2x6524
    Inherits AssignedUnitModel

#Region "Properties / Attibutes"
    ''' <summary>
    ''' RGB value written to the slide-show pointer colour in InitComplete and compared in Test.
    ''' Both methods use this one constant, so a change here moves the preset value and the value
    ''' Test compares against together.
    ''' </summary>
    Private Const POINTER_COLOR As Integer = 13123980

    ''' <summary>
    ''' Filled by PreInit. Init passes it on when saving presentation parameters and running its
    ''' final tasks, and TestComplete restores from it on each path that restores settings.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init and read by InitComplete, PreTest and Test. TestComplete's Finally sets it
    ''' back to Nothing on every exit, including when an exception is thrown.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    Private pointerColorValue As Integer
    ''' <summary>
    ''' Passed to HasNumberAnimationsVisible in PreTest together with the two flags below it. The
    ''' Finally blocks of PreTest and Test use these three fields to select the tab again and reset
    ''' the "Custom Animation" command bar.
    ''' </summary>
    Private tabAnimation As System.Windows.Automation.AutomationElement = Nothing
    ''' <summary>
    ''' Only PreTest sets this to True, and nothing here sets it back to False. Once it is set,
    ''' Test's Finally also restores the view.
    ''' </summary>
    Private isInitialViewModified As Boolean = False
    Private isAnimationPaneVisible As Boolean = False
    Private isTabAnimationSelected As Boolean = False
#End Region

#Region "Guid"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "Paths"
    Protected Property Paths() As Component.Paths
        Get
            ' CType casts the base field pioPaths; if that field holds an object of another type,
            ' the property getter throws InvalidCastException.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Pre - Initialisation"
    ''' <summary>
    ''' Préinit
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As enuReadyState
        ' Each check runs only if the one before it returned Ok. The trace is closed before every
        ' exit, so each DebutTrace has a matching FinTrace.
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim etatReadyState As enuReadyState
            'Vérification si l'application est installée
            etatReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A non-Ok state is returned as it is, and the base PreInit is then not called.
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return etatReadyState
            End If
            'Vérification si la fenêtre modale est différente de Nothing
            etatReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return etatReadyState
            End If
            'Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            'Sauvegarde de la configuration utilisateur
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)
            'Tâches finales
            etatReadyState = My.Component.PreInit.FinalTasks(Resources)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return etatReadyState
            End If
        Catch appEx As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and keeps the original
            ' as its inner exception, so callers only ever see WindowsApplicationException.
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6524_PreInit_Error)
            Trace.TraceError("Error : " + wex.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wex
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only after the installation check, the dialog check and the final tasks have all
        ' returned Ok; the base class then decides the state that is returned.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As enuReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            'Tâches communes
            Dim etatReadyState As enuReadyState
            ' If the common init tasks are not Ok, the method returns before any file is copied or
            ' opened.
            etatReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return etatReadyState
            End If

            'Copie des fichiers
            folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            folderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) uses the default property to get the working folder, which receives
            ' the copy.
            folderInfos.DestinationFolder = Paths(Resources)

            ' Only one file pair is copied. The destination name from File_DestinationName_1 is
            ' reused below to open the working file, and PreTest uses it again to find the
            ' presentation.
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            'Affichage de la présentation

            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open is given ReadOnly, Untitled and WithWindow. The working copy
            ' opens editable, under its own file name, and in a visible window, so the result is
            ' read and written in that file.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The window is maximized only when Open returned an object.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.[Interop].PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde params
            My.Component.Init.SaveParamPresentation(userParameters)

            'Tâches finales
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch appEx As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6524_Init_Error)
            Trace.TraceError("Error : " + wex.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wex
        Finally
            ' The Finally releases the local file descriptors on every path, including the early
            ' return and both rethrows.
            folderInfos = Nothing
            fileInfos = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "Initialisation complete"
    ''' <summary>
    ''' Init Complete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As enuReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' The presentation opened in Init is handed to the common tasks, so Init must have run
            ' first.
            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)
            ' Sets the preset pointer colour on the active presentation. Test scores 100 only when
            ' the value it reads from the presentation field no longer equals POINTER_COLOR.
            My.Component.ApplicationManager.Application.ActivePresentation.SlideShowSettings.PointerColor.RGB = POINTER_COLOR
            ' Runs the FileSave ribbon command so the preset colour is stored in the working file
            ' before any test phase.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim etatReadyState As enuReadyState
            etatReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return etatReadyState
            End If
        Catch appEx As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6524_InitComplete_Error)
            Trace.TraceError("Error : " + wex.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wex
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Pré - test"
    ''' <summary>
    ''' Préztest
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As enuReadyState
        Dim hasNumberAnimationVisible As Boolean = True
        ' Becomes True only after every check below returns Ok. The Finally reads it to decide
        ' whether this method must restore the animation view.
        Dim isAu2x6524testOk As Boolean = False
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim etatReadyState As enuReadyState
            'Tâches communes
            etatReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etatReadyState
            End If

            'Gestion fichier
            My.Component.ApplicationManager.Activate(False)
            ' Gets the presentation again through the stored paths and the destination file name,
            ' using the same field that Test reads.
            etatReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etatReadyState
            End If

            ' A True result marks the initial view as modified. The tab and pane state saved in
            ' the passed fields is then put back by the Finally here or by the one in Test.
            hasNumberAnimationVisible = My.Component.PreTest.HasNumberAnimationsVisible(Resources, presentation, tabAnimation, isAnimationPaneVisible, isTabAnimationSelected)
            If hasNumberAnimationVisible = True Then
                isInitialViewModified = True
            End If

            'Test présentation active
            etatReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etatReadyState
            End If

            etatReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etatReadyState
            End If

            etatReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 8)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etatReadyState
            End If

            'Tâches finales
            etatReadyState = My.Component.PreTest.FinalTasks(Resources)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return etatReadyState
            End If

            isAu2x6524testOk = True

        Catch appEx As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6524_PreTest_Error)
            Trace.TraceError("Error : " + wex.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wex
        Finally
            ' On an early return or an exception, the view is restored here. When every check
            ' passes, it is left as it is so that the Test phase runs on the same view and
            ' restores it in its own Finally.
            If isAu2x6524testOk = False And isInitialViewModified = True Then
                If isTabAnimationSelected Then
                    ' Selects the saved animation tab again through UI Automation's
                    ' SelectionItemPattern; GetCurrentPattern throws if the element does not
                    ' support that pattern.
                    CType(tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).[Select]()
                End If

                ' Sets the pane's visibility back to what HasNumberAnimationsVisible recorded
                ' before PreTest changed it.
                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = isAnimationPaneVisible
            End If
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As enuReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A new Result always replaces whatever object the caller passed in, so only Score and
        ' Message set here reach the caller.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            Dim isPointerColorWrong As Boolean = False

            ' If reading the pointer colour throws a COMException, the colour counts as changed,
            ' so an unreadable setting also scores 100.
            Try
                If Not presentation.SlideShowSettings.PointerColor.RGB = POINTER_COLOR Then
                    isPointerColorWrong = True
                End If
            Catch comEx As System.Runtime.InteropServices.COMException
                isPointerColorWrong = True
            End Try
            ' Example: InitComplete wrote 13123980. If the reading still returns 13123980, the
            ' score is 0 with the Html_Response_C message and Ok is returned at once; the Finally
            ' still runs. Any other value scores 100 with HtmlWellDone.
            If Not isPointerColorWrong Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New enuReadyState(enuReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch appEx As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6524_Test_Error)
            Trace.TraceError("Error : " + wex.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wex
        Finally
            ' Unlike the one in PreTest, this restore runs whenever the view was modified,
            ' whatever the outcome of the test.
            If isInitialViewModified = True Then
                If isTabAnimationSelected Then
                    CType(tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).[Select]()
                End If

                My.Component.ApplicationManager.Application.CommandBars("Custom Animation").Visible = isAnimationPaneVisible
            End If
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Test returns Ok for both scores. The score and message are returned only through result,
        ' and an error is reported only by throwing.
        Return New enuReadyState(enuReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Tâches post - test"
    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As enuReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'Tâches communes
            Dim etatReadyState As enuReadyState
            etatReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When the common tasks are not Ready, only application parameters are restored, not
            ' presentation parameters. A Warning first closes every file in the working and
            ' template folders. If that close is not Ready, the application parameters are
            ' restored and its state is returned.
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                If etatReadyState.ReadyState = enuReadyState.EnuReadyState.None Then
                    Dim stateRS As enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not stateRS.ReadyState = enuReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return stateRS
                    End If
                End If

                'restore params
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return etatReadyState
            End If
            'restore params
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'close presentation
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Presentation parameters are restored and the working file closed first. Application
            ' parameters are restored only after the other files have closed with Ok.
            etatReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return etatReadyState
            End If
            'restore params
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Closes every file left in the working folder and the template folder that Paths
            ' gives, after the application parameters have been restored.
            etatReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return etatReadyState
            End If

            'Quit App for Hiddend presentation
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' The hidden-presentation instance is quit before the final tasks. A non-Ok result
            ' from the final tasks is returned in place of the base result.
            etatReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not etatReadyState.ReadyState = enuReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return etatReadyState
            End If


        Catch appEx As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = CInt(enuExceptionNumber.AU2x6524_TestComplete_Error)
            Trace.TraceError("Error : " + wex.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wex
        Finally
            ' Runs on every exit, so the next lifecycle run has to open the presentation again
            ' through Init or PreTest.
            presentation = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Exceptions"
    ''' <summary>
    ''' Each override sets its own member of this enum as the ErrorNumber of the exception it wraps,
    ''' so a caught error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6524_PreInit_Error = 22493049
        AU2x6524_Init_Error = 22493050
        AU2x6524_InitComplete_Error = 22493051
        AU2x6524_PreTest_Error = 22493052
        AU2x6524_Test_Error = 22493053
        AU2x6524_TestComplete_Error = 22493054
        AU2x6524_CountNewShape_Error = 22493055
    End Enum
#End Region
End Class
