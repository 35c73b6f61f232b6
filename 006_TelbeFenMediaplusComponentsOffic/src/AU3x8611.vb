' Drives one Word-based unit through its lifecycle phases, each of which returns a ReadyState.
' PreInit validates the application, empties a folder and captures the user parameters. Init
' copies the source file into the working folder, opens it in Word and keeps the resulting
' Document in a field. InitComplete adjusts the active window, PreTest re-checks the document and
' its bookmark, and TestComplete restores settings and closes files. The userParameters field set
' in PreInit is read by Init and TestComplete, so PreInit must run first. Any non-Ok state returns
' early without calling the base phase, and other exceptions are wrapped with a phase-specific
' error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x8611
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers are consecutive values, one per phase, and each is set on the wrapping
    ''' exception in the catch block of the matching method.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Erreur durant la phase de PreInit
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8611_PreInit_Error = &H4711D1D

        ''' <summary>
        ''' Erreur durant la phase de Init
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8611_Init_Error = &H4711D1E

        ''' <summary>
        ''' Erreur durant la phase de InitComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8611_InitComplete_Error = &H4711D1F

        ''' <summary>
        ''' Erreur durant la phase de PreTest
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8611_PreTest_Error = &H4711D20

        ''' <summary>
        ''' Erreur durant la phase de Test
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8611_Test_Error = &H4711D21

        ''' <summary>
        ''' Erreur durant la phase de TestComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU3x8611_TestComplete_Error = &H4711D22
    End Enum


#Region "Attributs"
    ''' <summary>
    ''' Lecteur du fichier de paramètres XML
    ''' </summary>
    ''' <remarks></remarks>
    Dim userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Document principal
    ''' </summary>
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region


#Region "Propriétés"
    ''' <summary>
    ''' Récupère un GUID
    ''' </summary>
    ''' <remarks>UNIQUEMENT POUR COMPATIBILITE MULTIPLUGIN</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Every instance reports the same empty GUID, so callers cannot tell units apart by
            ' this value.
            Return System.Guid.Empty
        End Get
    End Property

    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            ' Re-types the base field pioPaths as the Word component Paths; if pioPaths holds
            ' another type, DirectCast throws an InvalidCastException, which the phase methods
            ' wrap with their own error number.
            Return DirectCast(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' The steps run in a fixed order: validate the application, empty the folder, run the common
    ''' tasks, then save the user parameters.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' An invalid application ends PreInit here with that state, so nothing is emptied or
            ' saved and the base PreInit is never called.
            Dim state As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If
            ' Passing arguments to Paths reaches the default member of the Paths object; the
            ' folder it yields is emptied before the common tasks run.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, au101)
            ' Init and TestComplete later pass this value on, so if PreInit did not run or failed
            ' before this line they receive Nothing.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8611_PreInit_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' The file is copied first and then opened from its working copy, so the original in
    ''' SourceFilePath is never opened by this method.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim sourceFile As FileInfos
        Try
            Dim copyInfos As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            ' The resource key File_DestinationName_1 names the copy and is also used to build the
            ' path that is opened below and checked in PreTest, so all three must agree.
            sourceFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            copyInfos.FileInfosList.Add(sourceFile)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(copyInfos)
            ' The opened Document is kept in a field because PreTest passes it on to locate and
            ' check the same document.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activation makes this the active document, which InitComplete relies on because it
            ' works only through ActiveWindow and ActiveDocument.
            document.Activate()
            My.Component.Init.ManageInitialView(Paths)
            ' Runs after the document is open, and uses the parameters captured in PreInit.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8611_Init_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw err
        Finally
            ' Clears only the local file description, on every path; the document field stays set
            ' for the later phases.
            sourceFile = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Scrolls the active window down by four units before the view and proofing display
            ' are changed.
            My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(4)
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False
            My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False
            My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message repeats the Init wording, but the error number identifies the
            ' InitComplete phase.
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8611_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check runs only if the previous one returned Ok, and the first non-Ok state is returned
    ''' as is, so the base PreTest is reached only when all five pass.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim state As ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
            ' Word is activated before the document is looked up, so the following checks act on
            ' the foreground application.
            My.Component.ApplicationManager.Activate()
            ' Receives the stored document together with the working file path built from the same
            ' resource key used in Init.
            state = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
            state = My.Component.PreTest.IsDocumentActive(Resources, document)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
            state = My.Component.PreTest.ViewIncorrect(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
            ' The document must contain the bookmark e01; if it is missing, PreTest stops here
            ' with the returned state.
            state = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8611_PreTest_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Restores parameters and closes files in order, stopping at the first non-Ok state; the base
    ''' TestComplete runs only after FinalTasks returns Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim state As ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers the folder cleanup. For example, if CommonTasks
                ' returns None and the cleanup returns Ok, None is returned; if the cleanup fails,
                ' its own state is returned instead.
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
            ' The document parameters are restored before the working file is closed, and the user
            ' parameters only after the other files are closed.
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            ' This is the same cleanup as the None branch, now run after every restore step has
            ' finished.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
            state = My.Component.TestComplete.FinalTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8611_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns the view to the main document story and then moves the selection to the start of the
    ''' current line.
    ''' </summary>
    Private Sub RestoreView()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "RestoreView")
        My.Component.ApplicationManager.Application.ActiveWindow.View.SeekView = Microsoft.Office.Interop.Word.WdSeekView.wdSeekMainDocument
        My.Component.ApplicationManager.Application.Selection.HomeKey(Microsoft.Office.Interop.Word.WdUnits.wdLine)
        TraceHelp.FinTrace(Me.GetType().ToString(), "RestoreView")
    End Sub
End Class
