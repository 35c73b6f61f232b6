' Drives one PowerPoint exercise through the plugin lifecycle and grades it. PreInit checks the
' application and captures its settings into userParameters. Init copies the exercise file into
' the working folder and opens it into presentation2013, which InitComplete then saves. PreTest
' requires an open presentation, and Test scores a second file by its tags and its window caption.
' TestComplete restores the captured settings and closes files. Each phase returns the first
' non-Ok ReadyState it meets, rethrows WindowsApplicationException unchanged and wraps any other
' exception with its own ErrorNumber.
#Region " Imports "

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports System.IO

#End Region

''' <summary>
''' The lifecycle methods below are overrides of AssignedUnitModel. They share two fields:
''' userParameters, filled in PreInit and restored in TestComplete, and presentation2013, set in
''' Init and cleared in TestComplete.
''' </summary>
Friend Class AU2x6605
    Inherits AssignedUnitModel

#Region " Enumérations "

    ' Liste exhaustive et volontairement exceptionnelle pour rester
    ' précis sur la localisation des exceptions déclanchées
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The values are consecutive, starting at 22493084, one per method of this class. Each is
        ''' set only in the generic Exception catch of its method, so a logged ErrorNumber
        ''' identifies the phase that failed.
        ''' </summary>
        AU2x6605_PreInit_Error = 22493084
        AU2x6605_Init_Error = 22493085
        AU2x6605_InitComplete_Error = 22493086
        AU2x6605_PreTest_Error = 22493087
        AU2x6605_Test_Error = 22493088
        AU2x6605_TestComplete_Error = 22493089
        AU2x6605_HasOnePresentationOpen_Error = 22493090
    End Enum

#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and handed to the Init helpers and the
    ''' TestComplete restore calls. It stays Nothing if PreInit returns or throws before that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the value returned by Presentations.Open in Init and is passed to
    ''' InitComplete.CommonTasks. The Finally block of TestComplete resets it to Nothing on every
    ''' exit path.
    ''' </summary>
    Private presentation2013 As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    'Raccourci pour l'accés aux objets
    Protected Shadows Property Paths As Component.Paths
        Get
            ' Typed view over the base pioPaths field. CType throws if the base holds an object
            ' that is not a Component.Paths, and the setter writes the same field, so both views
            ' always agree.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region " Déroulement de la classe "

    Public Overrides Function PreInit() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim pisRetour As ReadyState
            ' The checks run in a fixed order and the first non-Ok state is returned as is. If the
            ' application is not installed, nothing after this line runs.
            pisRetour = My.Component.PreInit.isApplicationInstalled(Resources)
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return pisRetour
            End If

            pisRetour = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return pisRetour
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' The captured settings object is what TestComplete later passes to
            ' RestoreParamApplication and RestoreParamPresentation. It must be taken before
            ' FinalTasks so that a later restore has a value, even when FinalTasks returns a
            ' non-Ok state.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)
            pisRetour = My.Component.PreInit.FinalTasks(Resources)
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return pisRetour
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' WindowsApplicationException is rethrown untouched so that its own ErrorNumber
            ' survives; only other exception types are wrapped below.
            Throw
        Catch ex As Exception
            ' The wrapper keeps the original exception as its inner exception and tags it with
            ' 22493084. Every method of this class repeats this pattern with its own enum value.
            Dim lioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU2x6605_PreInit_Error}
            Trace.TraceError("Error : " & lioNewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw lioNewException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check returned Ok. Those intermediate states are discarded and
        ' the base implementation supplies the result.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim loFileInfos As FileInfos
        Dim loFolderInfos As FolderInfos

        Try
            Dim pisRetour As ReadyState

            ' If the common init tasks fail, no file is copied and nothing is opened.
            pisRetour = My.Component.Init.CommonTasks(Resources, Paths)
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return pisRetour
            End If

            ' The copy job holds one file: File_SourceName_1, taken from the source folder, is
            ' written into the working folder under the name File_DestinationName_1.
            loFolderInfos = New FolderInfos
            loFolderInfos.SourceFolder = Paths.SourceFilePath
            loFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            loFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            loFolderInfos.FileInfosList.Add(loFileInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos, False)

            ' Ouverture du fichier d'exercice
            My.Component.ApplicationManager.Application.Activate()
            ' The arguments follow the PowerPoint Open signature (FileName, ReadOnly, Untitled,
            ' WithWindow). The copy is opened editable, keeps its file name and gets a visible
            ' window.
            presentation2013 = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation. The code sets
            ' ActiveWindow on the assumption that the freshly opened window is the active one.
            If presentation2013 IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Presentation-level settings are saved into the same userParameters object that
            ' PreInit created. If PreInit stopped before filling it, the object passed here is
            ' Nothing.
            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim lioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU2x6605_Init_Error}

            Trace.TraceError("Error : " & lioNewException.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw lioNewException
        Finally
            ' Runs on every exit path, including the early return and both throws, so the copy
            ' descriptors are always dropped.
            loFolderInfos = Nothing
            loFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim pisRetour As ReadyState

            My.Component.InitComplete.CommonTasks(presentation2013)
            ' ExecuteMso("FileSave") saves whichever presentation is active, not presentation2013
            ' by reference. It must run before FinalTasks reports this phase as done.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave") 'Save to initialize the doc
            pisRetour = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return pisRetour
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim lioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU2x6605_InitComplete_Error}
            Trace.TraceError("Error : " & lioNewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw lioNewException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim pisRetour As ReadyState
            ' A non-Ok state from the common tasks is passed straight up, without the
            ' open-presentation check or FinalTasks running.
            pisRetour = My.Component.PreTest.CommonTasks(Resources)
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pisRetour
            End If

            ' PermitActivation of the Power Point 2013 app even if save of document error
            My.Component.ApplicationManager.Activate(False)

            ' With no presentation open, this returns ShowDialogAndStartAgain and the message box
            ' content. The state is passed on unchanged and FinalTasks is skipped.
            pisRetour = HasOnePresentationOpen()
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pisRetour
            End If

            pisRetour = My.Component.PreTest.FinalTasks(Resources)
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pisRetour
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim lioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU2x6605_PreTest_Error}
            Trace.TraceError("Error : " & lioNewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw lioNewException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim piNbrTags As Integer
        Dim psFileName As String
        Dim psTagTestValue As String
        Dim psActivePresentation As String
        Dim pblnpresentation2003 As Boolean = False
        Dim pblnprofhid As Boolean = False
        Dim pobjDocW As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing
        Dim pobjDocW2 As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing
        Dim doubleinstancehid As Boolean = False
        Dim pobjPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' Result is ByRef and replaced here, so anything the caller passed in is discarded. Every
        ' return path below leaves a score in this fresh object.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            'test succes?
            psFileName = IO.Path.GetFullPath(IO.Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("File_DestinationName_2")))
            psTagTestValue = Resources.GetStringValue("File_DestinationName_2")
            ' A missing file is a failed exercise, not an error. The score is 0 with message
            ' Html_Response_A, yet the method still returns Ok.
            If Not File.Exists(psFileName) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' PowerPoint collections are 1-based. Names are compared lower-cased, so a
            ' presentation already open under the same name with different case still counts as
            ' open.
            For I As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                If My.Component.ApplicationManager.Application.Presentations(I).Name.ToLower = psTagTestValue.ToLower Then
                    pblnprofhid = True
                    Exit For
                End If
            Next
            ' The file is opened only when the user does not already have it open. The code reads
            ' ActivePresentation instead of the value Open returns, so it relies on the opened
            ' file becoming active. A file that cannot be opened scores 0, like a missing one.
            If pblnprofhid = False Then
                Try
                    My.Component.ApplicationManager.Application.Presentations.Open(psFileName, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
                    pobjPres = My.Component.ApplicationManager.Application.ActivePresentation
                Catch ex As Exception
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End Try

            End If
            If pblnprofhid = True Then
                ' Fetches the already open presentation by name through the COM collection.
                pobjPres = My.Component.ApplicationManager.Application.Presentations(psTagTestValue)
            End If
            ' Récupération & contrôle du paramétrage
            piNbrTags = pobjPres.Tags.Count
            ' A presentation with no window, for example one opened windowless, gets a temporary
            ' minimized window just to read a caption. doubleinstancehid records that this window
            ' must be closed again.
            If pobjPres.Windows.Count = 0 Then
                doubleinstancehid = True
                pobjDocW2 = pobjPres.NewWindow()
                pobjDocW2.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMinimized
            Else
                pobjDocW2 = pobjPres.Windows(1)
            End If

            psActivePresentation = pobjDocW2.Caption
            If doubleinstancehid = True Then
                ' Only the temporary window created above is closed. A window that already existed
                ' is left as it was.
                pobjDocW2.Close()
                pobjDocW2 = Nothing
            End If
            If pblnprofhid = False Then
                ' Only a presentation opened by this method is closed; one the user already had
                ' open stays open.
                pobjPres.Close()
            End If
            ' Vérifie la présence de tags et que la légende de la fenêtre indique le format 2003. Puis écriture d'une erreur si ces conditions ne sont pas réunies
            If piNbrTags = 0 Or ((Not psActivePresentation.Contains(Resources.GetStringValue("Var_Presentation2003_1"))) And (Not psActivePresentation.Contains(Resources.GetStringValue("Var_Presentation2003_2")))) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only when the file exists, can be opened, has at least one tag and shows one
            ' of the caption markers.
            result.Score = 100

            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim lioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU2x6605_Test_Error}
            Trace.TraceError("Error : " & lioNewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw lioNewException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim pisRetour As ReadyState
            ' The branch below handles a failed common task. In every case it restores the
            ' application settings before returning.
            pisRetour = My.Component.TestComplete.CommonTasks(Resources)
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On None, the files in the working and template folders are closed first.
                ' If that fails, the application settings are restored and its state is
                ' returned. Any other non-Ok state skips closing files but still restores the
                ' application settings.
                If pisRetour.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim lisRetourMessageBox As ReadyState
                    lisRetourMessageBox = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If lisRetourMessageBox.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return lisRetourMessageBox
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return pisRetour
            End If

            ' On the normal path the presentation settings are restored first. The working file is
            ' closed next, then any other files.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 2)

            pisRetour = My.Component.TestComplete.CloseOtherFiles(Resources)
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return pisRetour
            End If

            ' Fermeture de l'application
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' A non-Ok state here returns before QuitAppForHiddenPresentation and FinalTasks run.
            ' The application settings have already been restored by then.
            pisRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return pisRetour
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            pisRetour = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If pisRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return pisRetour
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim lioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU2x6605_TestComplete_Error}
            Trace.TraceError("Error : " & lioNewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw lioNewException
        Finally
            ' Runs on every exit path, including the early returns and the throws.
            Me.presentation2013 = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

    Private Function HasOnePresentationOpen() As ReadyState
        ' The message content is built on every call but is attached to the returned state only
        ' when no presentation is open.
        Dim msgboxContent As New V1.Forms.MessageBoxContent

        Tracehelp.DebutTrace(Me.GetType().ToString(), "HasOnePresentationOpen")

        Try
            ' Any open presentation satisfies this check, not only the exercise file opened in
            ' Init.
            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
                With msgboxContent
                    .Message = Resources.GetStringValue("General_Message_C")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Tracehelp.FinTrace(Me.GetType().ToString(), "HasOnePresentationOpen", "ShowDialogAndStartAgain")
                ' The caller receives the dialog content inside the ReadyState, together with the
                ' ShowDialogAndStartAgain state.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgboxContent)
            End If

            Tracehelp.FinTrace(Me.GetType().ToString(), "HasOnePresentationOpen", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "HasOnePresentationOpen")
            Throw
        Catch ex As Exception
            Dim lioNewException As New WindowsApplicationException("Une erreur est survenue durant la fonction HasOnePresentationOpen de la classe : " + Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU2x6605_HasOnePresentationOpen_Error}
            Trace.TraceError("Error : " & lioNewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "HasOnePresentationOpen")
            Throw lioNewException
        End Try
    End Function

    ''' <summary>
    ''' Empties a folder without deleting the folder itself. A path that does not exist as a
    ''' directory returns True at once.
    ''' </summary>
    Private Function DeleteFile(ByVal sPathFile As String) As Boolean
        Dim sFiles() As String
        Dim fileinfotest As FileInfo
        Dim e As Exception
        Dim ea As Exception
        Dim sDirectory() As String

        Tracehelp.DebutTrace("TestComplete", "DeleteComplete")

        If Directory.Exists(sPathFile) Then
            ' Files are collected recursively, so files in subfolders are deleted one by one
            ' before the subfolders themselves are removed.
            sFiles = Directory.GetFiles(sPathFile, "*", SearchOption.AllDirectories)
            ' Only the top-level subdirectories are listed; each one is later removed with all of
            ' its remaining contents.
            sDirectory = Directory.GetDirectories(sPathFile)

            For Each aFile As String In sFiles
                Try
                    fileinfotest = New FileInfo(aFile)
                    fileinfotest.Delete()
                Catch e
                    Tracehelp.FinTrace("TestComplete", "DeleteComplete", "False")
                    ' The first file that cannot be deleted stops the method with False. Files
                    ' already deleted stay deleted and the rest are left in place.
                    Return False
                End Try
            Next

            For Each aDirectory As String In sDirectory
                Try
                    My.Computer.FileSystem.DeleteDirectory(aDirectory, FileIO.DeleteDirectoryOption.DeleteAllContents)
                Catch ea
                    Tracehelp.FinTrace("TestComplete", "DeleteComplete", "False")
                    ' A failed directory removal also returns False at once and leaves the later
                    ' directories in place. The trace uses the labels TestComplete and
                    ' DeleteComplete, not this method's name.
                    Return False
                End Try
            Next

        End If
        Tracehelp.FinTrace("TestComplete", "DeleteComplete", "True")
        Return True

    End Function

#End Region

End Class
