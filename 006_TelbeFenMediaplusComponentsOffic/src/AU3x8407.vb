' Grades one Word exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, which share the saved user parameters and the opened document kept in fields.
' PreInit checks the application, empties a folder and saves the user's settings. Init copies the
' source file into the working folder, opens the copy and stores the document, and InitComplete
' hides the Style Inspector pane. PreTest runs checks in a fixed order and stops at the first one
' that is not Ok. Test scores 100 only if that pane is visible, and TestComplete restores the
' settings and closes the files.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component

Friend Class AU3x8407
    Inherits AssignedUnitModel

#Region " Declaration des variables de module "

    ''' <summary>
    ''' Filled by PreInit only after the application check passes. Init and TestComplete pass it on,
    ''' so they receive Nothing if PreInit returned early.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Set by Init when the working copy is opened, then handed to the PreTest checks. It stays
    ''' Nothing until Init reaches the Open call.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    ''' <summary>
    ''' One error number for each phase. It is put on the wrapper exception only when an exception
    ''' of another type is caught in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8407_PreInit_Error = 74521638
        AU3x8407_Init_Error = 74521639
        AU3x8407_InitComplete_Error = 74521640
        AU3x8407_PreTest_Error = 74521641
        AU3x8407_Test_Error = 74521642
        AU3x8407_TestComplete_Error = 74521643
    End Enum

#End Region

#Region " Définition des propriétés "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Dim value As Guid
            Return value
        End Get
    End Property
    ''' <summary>
    ''' Reads and writes pioPaths, which is not declared in this class. Init, PreTest and
    ''' TestComplete build the working folder and working file paths from it.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Implémentation des fonctions standard "

    ''' <summary>
    ''' When IsValidApplication is not Ok, its state is returned without emptying the folder or
    ''' saving parameters. Otherwise the base class's PreInit result decides readiness.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadyState

            End If

            ' The same folder is passed to CloseAllFilesInJalralorFolders during TestComplete.
            Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim objException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x8407_PreInit_Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw objException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Copies File_SourceName_1 from the source folder into the working folder as
    ''' File_DestinationName_1 and opens that copy, so the exercise works on the copy rather than on
    ''' the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim objFile As Plugin.Base.Component.FileInfos

        Try

            Dim objFolder As Plugin.Base.Component.FolderInfos = New Plugin.Base.Component.FolderInfos()

            objFolder.SourceFolder = Paths.SourceFilePath
            objFolder.DestinationFolder = Paths.WorkingFolder(Resources)

            objFile = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolder.FileInfosList.Add(objFile)
            Plugin.Base.Component.FileSystem.FileCopy(objFolder)

            ' The path is built from the working folder and the destination name, the same way
            ' PreTest rebuilds it to find the document again.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            document.Activate()

            My.Component.Init.ManageInitialView(Paths)

            ' Uses the parameters captured in PreInit, so PreInit must have completed first.
            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim objException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x8407_Init_Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw objException
        Finally
            objFile = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function
    ''' <summary>
    ''' Hides the Style Inspector pane, so Test, which reads the same pane, starts from the hidden
    ''' state. The pane has to be shown after this point for the exercise to score.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            My.Component.ApplicationManager.Application.TaskPanes(Microsoft.Office.Interop.Word.WdTaskPanes.wdTaskPaneStyleInspector).Visible = False

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim objException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x8407_InitComplete_Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw objException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function
    ''' <summary>
    ''' Each check returns early with its own state, so a later check runs only when every earlier
    ''' one returned Ok. The application is activated before the document is looked up.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' The working file path is built exactly as in Init, so this looks for the copy that
            ' Init opened.
            objReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' If no bookmark named e01 exists, PreTest ends with this check's state instead of the
            ' base result.
            objReadyState = My.Component.PreTest.BookmarkExists(Resources, document, "e01")
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim objException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x8407_PreTest_Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw objException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function
    ''' <summary>
    ''' Replaces result with a new instance before anything else, so the caller never sees an
    ''' earlier score. The returned ReadyState is Ok whether the answer is right or wrong; only
    ''' Score and Message carry the grade, and the base Test is not called.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        result = New Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' Example: if the pane is still hidden as InitComplete left it, Score becomes 0 and
            ' Message is the Html_Response_SRF text. If the pane was made visible, Score becomes
            ' 100 with the well-done message.
            If Not My.Component.ApplicationManager.Application.TaskPanes(Microsoft.Office.Interop.Word.WdTaskPanes.wdTaskPaneStyleInspector).Visible Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim objException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x8407_Test_Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw objException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    ''' Runs the cleanup steps in order and stops at the first non-Ok state. Parameters are restored
    ''' to the document while the working file is still open, and user parameters are restored only
    ''' after the other files are closed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim objReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still leads to closing the files in both folders.
                ' If that close fails, its state is returned instead of None. Any other non-Ok
                ' state is returned with no cleanup at all.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If objCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return objCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' Index 1 matches the single file that Init copied and opened.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Uses the same two folders as the None branch above, so both exit paths close files
            ' in the same places.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            objReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim objException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x8407_TestComplete_Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw objException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every cleanup step returned Ok; the base class then decides the final
        ' state.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
