' Drives one PowerPoint exercise unit through the host's lifecycle phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. The two fields carry state between phases.
' userParameters is saved in PreInit, used in Init and restored in TestComplete. presentation is
' opened in Init, used in InitComplete and cleared in TestComplete. Each phase calls My.Component
' helpers in a fixed order and returns the first non-Ok ReadyState it gets. It defers to the base
' class only when every checked step is Ok. Test scores 100 or 0 depending on whether a specific
' dialog window is open.
Option Strict On
Option Explicit On
Option Infer On

Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports ppt = Microsoft.Office.Interop.PowerPoint

Friend Class AU2x6604
    Inherits AssignedUnits.AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamPresentation and
    ''' Init.FinalTasks, and finally to the Restore methods in TestComplete. It stays Nothing if
    ''' PreInit returned or threw before that step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by Presentations.Open in Init and handed to InitComplete.CommonTasks. TestComplete's
    ''' Finally resets it to Nothing on every exit, so a new Init is needed to reopen the file.
    ''' </summary>
    Private presentation As ppt.Presentation = Nothing

    ''' <summary>
    ''' Holds one code per lifecycle phase plus one for IsPowerPointOpened, with consecutive values.
    ''' Each general Catch block copies its phase's code into the ErrorNumber of the
    ''' WindowsApplicationException it builds. Exceptions that are already
    ''' WindowsApplicationException keep their own number.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x6604_PreInit_Error = 22493077
        AU2x6604_Init_Error = 22493078
        AU2x6604_InitComplete_Error = 22493079
        AU2x6604_PreTest_Error = 22493080
        AU2x6604_Test_Error = 22493081
        AU2x6604_TestComplete_Error = 22493082
        AU2x6604_IsPowerPointOpened_Error = 22493083

    End Enum
    
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Initialisation des Paths
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads and writes the base field pioPaths, so both properties share one value. CType
            ' returns Nothing for Nothing and throws InvalidCastException if the stored object is
            ' not a Component.Paths.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' The checks run in a fixed order: installed, dialog closed, display blocked, parameters
    ''' saved, final tasks. A non-Ok result from the installation or dialog check returns before
    ''' anything is blocked or saved. Only when all checked steps are Ok is the result of
    ''' MyBase.PreInit returned.
    ''' </summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim readyState As Plugin.Base.AssignedUnit.ReadyState

        Try
            'Vérification que l'application est bien installée
            readyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' FinTrace is called before every return and rethrow, so each DebutTrace is closed
                ' exactly once on any exit path.
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            'Vérification que la boite de dialogue est bien fermée
            readyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            'Bloque l'affichage de l'application
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Paths, Nothing)

            'Sauvegarde des paramètres de l'application
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Finaliser l'initialisation de l'unité
            readyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            Dim exAssignedUnit As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exAssignedUnit.ErrorNumber = CInt(AU2x6604.enuExceptionNumber.AU2x6604_PreInit_Error)
            ' The logged text is the wrapper's ToString, which includes the inner exception and
            ' its stack.
            Trace.TraceError("Error : " & exAssignedUnit.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exAssignedUnit

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies one file from SourceFilePath into the working folder, opens that copy in PowerPoint
    ''' and minimizes it. Only a non-Ok CommonTasks result or an exception prevents reaching
    ''' MyBase.Init, because the later helper results are not checked.
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim foldersInfos As Plugin.Base.Component.FolderInfos
        Dim fileInfo As Plugin.Base.Component.FileInfos
        Dim readyState As Plugin.Base.AssignedUnit.ReadyState

        Try
            ' Initialisation de l'unité
            readyState = My.Component.Init.CommonTasks(Me.Resources, Paths)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If

            ' Copier fichiers
            foldersInfos = New Plugin.Base.Component.FolderInfos
            foldersInfos.SourceFolder = Paths.SourceFilePath
            foldersInfos.DestinationFolder = Paths.WorkingFolder(Me.Resources)
            ' The same resource, File_DestinationName_1, names the copy here and the file opened
            ' below, so the presentation opened is the freshly copied one.
            fileInfo = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foldersInfos.FileInfosList.Add(fileInfo)
            Base.Component.FileSystem.FileCopy(foldersInfos)

            ' Ouvrir le premier fichier exo
            My.Component.ApplicationManager.Application.Activate()
            ' Activate runs before Open. WithWindow:=msoTrue gives the presentation a document
            ' window, which the minimize step below acts on through ActiveWindow.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), WithWindow:=Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Réduire la fenêtre powerpoint
            If Not (presentation Is Nothing) Then
                ' This minimizes whichever window is Application.ActiveWindow right after Open. It
                ' is skipped only when Open returned Nothing.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ppt.PpWindowState.ppWindowMinimized
            End If

            ' ouverture de la palette ribbon
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Finaliser l'initialisation de l'unité
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            Dim exAssignedUnit As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exAssignedUnit.ErrorNumber = CInt(AU2x6604.enuExceptionNumber.AU2x6604_Init_Error)
            Trace.TraceError("Error : " & exAssignedUnit.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exAssignedUnit

        Finally
            ' Runs on normal exit, early return and throw alike, dropping the local FolderInfos
            ' and FileInfos references.
            If Not (fileInfo Is Nothing) Then
                fileInfo = Nothing
            End If
            If Not (foldersInfos Is Nothing) Then
                foldersInfos = Nothing
            End If
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        Try
            ' Charger les options de la palette ribbon sur le fichier actif
            My.Component.InitComplete.CommonTasks(presentation)

            ' Saut de ligne + ouverture de la palette ribbon
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Sauvegarde du fichier ouvert
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Finaliser l'initialisation complète de l'unité
            Dim readyState As Plugin.Base.AssignedUnit.ReadyState
            readyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exAssignedUnit As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exAssignedUnit.ErrorNumber = CInt(AU2x6604.enuExceptionNumber.AU2x6604_InitComplete_Error)
            Trace.TraceError("Error : " & exAssignedUnit.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exAssignedUnit
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Confirms PowerPoint is still running and visible before testing. A ShowDialogAndStartAgain
    ''' state from IsPowerPointOpened, with its warning message, is returned to the caller
    ''' unchanged.
    ''' </summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim readyState As Plugin.Base.AssignedUnit.ReadyState

        Try

            ' IsPowerPointOpened throws its own WindowsApplicationException, which the first catch
            ' below rethrows. That error therefore carries AU2x6604_IsPowerPointOpened_Error
            ' rather than AU2x6604_PreTest_Error.
            readyState = IsPowerPointOpened()
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Finaliser le pré test de l'unité
            readyState = My.Component.PreTest.FinalTasks(Resources)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exAssignedUnit As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exAssignedUnit.ErrorNumber = CInt(AU2x6604.enuExceptionNumber.AU2x6604_PreTest_Error)
            Trace.TraceError("Error : " & exAssignedUnit.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exAssignedUnit
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grading is binary, and both outcomes return an Ok ReadyState. With no window of class
    ''' NUIDialog titled Var_WindowTitle, the result gets Score 0 and the Html_Response_A message.
    ''' Otherwise it gets Score 100 and HtmlWellDone. Only exceptions make Test fail.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        Dim dialogBox As New AssignedUnits.Tools.DialogBox
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The caller's result is replaced by a new Result before any check, so no score from an
        ' earlier call survives.
        result = New Plugin.Interfaces.AssignedUnit.Result

        Try
            If Not (dialogBox.IsWindowOpened("NUIDialog", Resources.GetStringValue("Var_WindowTitle"))) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exAssignedUnit As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exAssignedUnit.ErrorNumber = CInt(AU2x6604.enuExceptionNumber.AU2x6604_Test_Error)
            Trace.TraceError("Error : " & exAssignedUnit.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exAssignedUnit
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Tears the unit down in order: close dialogs, restore settings, close the exercise file and
    ''' other files, close files in the working and template folders, quit, and run final tasks. Any
    ''' non-Ok step returns at once and skips the steps after it.
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim dialogBox As New AssignedUnits.Tools.DialogBox
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Refreshing the process info makes MainWindowHandle reflect PowerPoint's current main
            ' window instead of a cached value.
            My.Component.ApplicationManager.getProcess.Refresh()
            dialogBox.CloseAllPowerPointWindows(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            ' Remettre les paramètres applicatifs dans l'état d'origine
            Dim readyState As Plugin.Base.AssignedUnit.ReadyState
            ' On any non-Ok result the application parameters are restored before returning.
            ' Closing the working file, closing other files and quitting are then skipped.
            readyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Si c'est une erreur sur les paramètres d'application, on essaie de fermer les fichiers d'JALRALOR
                If readyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' An ErrorParamApp state first tries to close the files in the working and
                    ' template folders. If that also fails, application settings are restored and
                    ' its state is returned. Otherwise settings are restored and the original error
                    ' state is still returned.
                    Dim CloseFile As Plugin.Base.AssignedUnit.ReadyState
                    CloseFile = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If CloseFile.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseFile
                    End If
                End If

                ' States other than None skip the folder-closing attempt and arrive here directly,
                ' so their original state is returned after the restore.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Presentation settings are restored before the exercise file is closed. Application
            ' settings are restored only after CloseOtherFiles returns Ok.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' Fermer le fichier d'exercice
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' FERMER TOUS LES FICHIERS EXCEPTE LES FICHIER "template.source"
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Returning here skips the RestoreParamApplication call below.
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' FERMER TOUTES LES WINDOWS OUVERTES DANS LES  DOSSIER JALRALOR
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Finaliser l'unité
            readyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exAssignedUnit As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exAssignedUnit.ErrorNumber = CInt(AU2x6604.enuExceptionNumber.AU2x6604_TestComplete_Error)
            Trace.TraceError("Error : " & exAssignedUnit.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exAssignedUnit
        Finally
            ' Clears both references on every exit, including early returns and thrown exceptions.
            presentation = Nothing
            dialogBox = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
    ''' <summary>
    ''' Vérifie que Powerpoint est bien ouvert
    ''' </summary>
    Private Function IsPowerPointOpened() As Plugin.Base.AssignedUnit.ReadyState
        Dim dialogBox As New AssignedUnits.Tools.DialogBox
        Dim msgContent As Plugin.Base.V1.Forms.MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType().ToString, "IsPowerPointOpened")

        Try
            Try
                ' The warning content is built before any check and is attached only to the
                ' ShowDialogAndStartAgain results. The Ok result carries no message.
                msgContent = New Plugin.Base.V1.Forms.MessageBoxContent With _
                    {.Message = Me.Resources.GetStringValue("General_Message_AM"), _
                     .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning"), _
                     .Buttons = Windows.Forms.MessageBoxButtons.OK, _
                     .Icon = Windows.Forms.MessageBoxIcon.Warning
                    }

                If My.Component.ApplicationManager.Application Is Nothing Then
                    Trace.TraceInformation("Retour : is Nothing")
                    Tracehelp.FinTrace(Me.GetType().ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
                End If

                If (My.Component.ApplicationManager.getProcess.HasExited = True) Then
                    Trace.TraceInformation("Retour : HasExited")
                    Tracehelp.FinTrace(Me.GetType().ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
                End If

                If Not (dialogBox.IsVisibleWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle)) Then
                    Trace.TraceInformation("Retour : NotVisible")
                    Tracehelp.FinTrace(Me.GetType().ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
                End If
                Tracehelp.FinTrace(Me.GetType().ToString, "IsPowerPointOpened", "Ok")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As Exception
                ' Every exception from the checks, including one already of
                ' WindowsApplicationException type, is wrapped with
                ' AU2x6604_IsPowerPointOpened_Error.
                Dim exAssignedUnit As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue lors de la fonction IsPowerPointOpened", ex)
                exAssignedUnit.ErrorNumber = CInt(AU2x6604.enuExceptionNumber.AU2x6604_IsPowerPointOpened_Error)
                Trace.TraceError("Error : " & exAssignedUnit.ToString)
                Tracehelp.FinTrace(Me.GetType().ToString, "IsPowerPointOpened")
                Throw exAssignedUnit
            End Try
        Finally
            ' The outer Finally clears the dialog helper whether the inner block returns or
            ' rethrows.
            dialogBox = Nothing
        End Try
    End Function


End Class
