' Runs one PowerPoint exercise through a fixed sequence of phases (PreInit, Init, InitComplete,
' PreTest, Test, TestComplete), each delegating its steps to helpers under My.Component. PreInit
' checks that the application is installed and that no dialog box is open, then captures the
' application settings into userParameters. Init copies a source file into the working folder and
' opens it maximized in PowerPoint. InitComplete turns the ruler off and saves the file. Test
' scores 100 if the ruler is on and 0 if it is off. TestComplete restores the captured settings
' and closes every file opened along the way.
Imports Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
''' Every overridden phase follows one pattern: open a trace, run helper steps in order, close the
''' trace and return the first ready state that is not Ok, and on full success close the trace and
''' return the base implementation's result.
''' </summary>
Friend Class AU2x6208
    Inherits AssignedUnitModel
    #Region "Declarations"

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then read by Init, the InitComplete-saved state
    ''' and both restore calls in TestComplete; if PreInit stops before that step, later phases
    ''' receive whatever the field held before, Nothing on a fresh instance.
    ''' </summary>
    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working copy, handed to the InitComplete and PreTest helpers, and
    ''' cleared in TestComplete's Finally block on every exit path.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation
    #End Region

    ''' <summary>
    ''' One error number per phase, stamped on the WindowsApplicationException that a phase builds
    ''' when it wraps an unexpected exception, so a logged error names the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6208_PreInit_Error = 22492590
        AU2x6208_Init_Error = 22492591
        AU2x6208_InitComplete_Error = 22492592
        AU2x6208_PreTest_Error = 22492593
        AU2x6208_Test_Error = 22492595
        AU2x6208_TestComplete_Error = 22492596
    End Enum

    Public Sub New()
        MyBase.New()
        presentation = Nothing
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member with a typed view; the getter uses DirectCast on the base's
    ''' pioPaths, so a stored object of another type raises InvalidCastException, while Nothing
    ''' passes through as Nothing.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    #Region " PreInit "
    ''' <summary>
    ''' The order matters: the installed and dialog checks come first and return early, so the
    ''' common tasks and the settings capture run only when both report Ok.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Vérification que l'application est installée 
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning here skips SaveParamApplication, leaving userParameters unchanged for the
            ' later phases.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            'Vérifie que la boîte de dialogue n'est pas ouverte
            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            'Tâches à tous les actions
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'Sauvegarder les paramétres
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Traitement final
            objReadyState = My.Component.PreInit.FinalTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If
        Catch excpWin As WindowsApplicationException
            AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, so its message and stack trace
            ' appear in the text written by TraceError.
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = AU2x6208.enuExceptionNumber.AU2x6208_PreInit_Error
            Trace.TraceError("Error : " & objException.ToString)
            AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objException
        End Try
        AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step reported Ok; the base class supplies the final ready state.
        Return MyBase.PreInit()
    End Function
    #End Region

    #Region "Init"
    Public Overrides Function Init() As AssignedUnit.ReadyState
        AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can release both references on
        ' success, early return and exception alike.
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim objFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Try
            ' Exécution des tâches communes à tous les actions
            Dim objreadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If objreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return objreadyState
            End If

            'Créer le répertoire de travail
            objFolderInfos = New Client.Plugin.Base.Component.FolderInfos()

            'Le dossier source et le dossier destination
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination is the working folder, so PowerPoint opens a copy and the source
            ' file is left unchanged.
            objFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            ' The resource key File_DestinationName_1 names the copied file; the same key is used
            ' below to open it and in PreTest to find it, so the three uses must stay in step.
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos, False)

            'Force Powerpoint à prendre le focus
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture de la presentation
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            'Affichage agrandi de la fenêtre
            If Not presentation Is Nothing Then
                ' Open is called with ReadOnly and Untitled set to msoFalse and WithWindow set to
                ' msoTrue, so the copy opens editable under its own name in a visible window;
                ' ActiveWindow is read right after Open, which makes it the window that gets
                ' maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarder les paramétres
            My.Component.Init.SaveParamPresentation(userParameters)

            'Traitement final
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch objWindowsApplicationException As WindowsApplicationException
            AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = AU2x6208.enuExceptionNumber.AU2x6208_Init_Error
            Trace.TraceError("Error : " & objException.ToString)
            AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objException
        Finally
            ' Clearing the locals here runs on every path out of the Try, including the rethrow
            ' branches.
            objFolderInfos = Nothing
            objFileInfos = Nothing
        End Try
        AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    #End Region

    #Region "InitComplete"
    ''' <summary>
    ''' Sets up the state that Test later inspects: the ruler is forced off and the file is saved,
    ''' so Test's check for a pressed ruler only passes once the ruler has been turned back on.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Actions réalisées
            My.Component.InitComplete.CommonTasks(presentation)

            'Mode d'affichage Normal
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            'Désactiver la règle horizontal
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint") Then
                ' ExecuteMso on this control toggles it, so it runs only when GetPressedMso
                ' reports the ruler as on; running it unconditionally would switch an off ruler
                ' on.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewRulerPowerPoint")
            End If

            'Sauvegarder la présentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Traitement final
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from the final tasks is returned with the trace closed, and the base
            ' InitComplete is not called.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return objReadyState
            End If

        Catch objWindowsApplicationException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = AU2x6208.enuExceptionNumber.AU2x6208_InitComplete_Error
            Trace.TraceError("Error : " & objException.ToString)
            AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objException
        End Try
        AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    #End Region

    #Region "PreTest"
    ''' <summary>
    ''' Checks run in a chain: common tasks, bringing PowerPoint forward, locating the working
    ''' presentation by its destination file name, checking that it is active, then TagOk, SlidesOk
    ''' and the final tasks; the first non-Ok state ends the chain and is returned.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Tâches communes à toutes les pre-actions
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Force Powerpoint à prendre le focus
            My.Component.ApplicationManager.Activate(False)

            'Récupère la présentation
            objReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, Me.presentation, Resources.GetStringValue("File_DestinationName_1"))
            ' GetPresentation receives the same destination name that Init used when copying and
            ' opening the file.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Présentation active
            objReadyState = My.Component.PreTest.IsPresentationActive(Resources, Me.presentation)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Tag ok
            objReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Diapositives ok
            objReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Traitement final
            objReadyState = My.Component.PreTest.FinalTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch objWindowsApplicationException As WindowsApplicationException
            AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = AU2x6208.enuExceptionNumber.AU2x6208_PreTest_Error
            Trace.TraceError("Error : " & objException.ToString)
            AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objException
        End Try
        AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    #End Region

    #Region "Test"
    ''' <summary>
    ''' Scoring depends only on the ruler's pressed state. The ByRef result is replaced with a new
    ''' Result before the Try, so even when an exception is thrown the caller holds a fresh Result
    ''' instead of the one it passed in.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' Vérifie que la règle horizontale est affichée.
            If Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint") Then
                ' Ruler off: score 0 and the Html_Response_A message; the ready state is still Ok
                ' because the check itself ran correctly.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' This early return records Html_Response_A instead of Ok as the trace outcome,
                ' which separates a wrong answer from a right one in the trace.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Ruler on: score 100 with the resource's well-done message, then execution falls
                ' through to the Ok return after the Try.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch objWindowsApplicationException As WindowsApplicationException
            AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = AU2x6208.enuExceptionNumber.AU2x6208_Test_Error
            Trace.TraceError("Error : " & objException.ToString)
            AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objException
        End Try
        AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    #End Region

    #Region "TestComplete"
    ''' <summary>
    ''' Cleanup runs in this order: restore the presentation settings, close the working file, close
    ''' the other files, restore the application settings, close what remains in the working and
    ''' template folders, quit PowerPoint if no visible window is left, then the final tasks. Both
    ''' restore calls read userParameters, so it must still hold what PreInit saved.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Tâches communes à toutes les testcomplete
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' On this failing path the application settings are still put back before returning,
            ' but RestoreParamPresentation is not called.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only readyNO closes the files left in the working and template folders. If that
                ' closing fails, the application settings are restored and its state is returned
                ' at once.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If objReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objReadyState2
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Restaurer les paramétres
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Fermer les fichiers de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les autres fichiers
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here comes before RestoreParamApplication, so on this path the captured
            ' application settings are not put back.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Restaurer les paramétres
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Fermer les fichiers restants
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This second pass over the working and template folders runs after the specific
            ' closes above and catches files they did not close.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Quitter l'application s'il n'y a plus aucune fenêtre visible
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Traitement final
            objReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If
        Catch objWindowsApplicationException As WindowsApplicationException
            AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ' The TestComplete number is stamped here even though the cleanup steps above may have
            ' run only partly.
            objException.ErrorNumber = AU2x6208.enuExceptionNumber.AU2x6208_TestComplete_Error
            Trace.TraceError("Error : " & objException.ToString)
            AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objException
        Finally
            'Active presentation
            presentation = Nothing

        End Try
        ' The Finally block has already set presentation to Nothing, so a later PreTest would find
        ' the field empty until Init opens the file again.
        AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
    #End Region

End Class
