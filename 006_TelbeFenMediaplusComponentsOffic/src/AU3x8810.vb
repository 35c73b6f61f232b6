' Runs one assigned unit through its lifecycle phases against a Word document: PreInit validates
' the application, empties a folder and saves the user's Word parameters; Init copies a source
' file into the working folder and opens it; PreTest chains checks on that document; TestComplete
' restores the parameters and closes the files. State is shared across phases, so they must run in
' order: userParameters is set in PreInit and used by Init and TestComplete, and document is set
' in Init and used by PreTest. Every phase closes its trace on each exit path. Unexpected
' exceptions are wrapped in a WindowsApplicationException that carries a phase-specific error
' number, while a WindowsApplicationException is rethrown unchanged.
Option Explicit On
Option Strict On

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports System.Threading
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word


Friend Class AU3x8810
    Inherits AssignedUnitModel

#Region " VARIABLES DE CLASSE "

    ''' <summary>
    ''' Each phase has its own value so a caller can tell from ErrorNumber which phase failed; the
    ''' value is converted with CInt when it is assigned to the exception.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8810_PreInit_Error = 74522073
        AU3x8810_Init_Error = 74522074
        AU3x8810_InitComplete_Error = 74522075
        AU3x8810_PreTest_Error = 74522076
        AU3x8810_Test_Error = 74522077
        AU3x8810_TestComplete_Error = 74522078
        AU3x8810_HasHyperlink_Error = 74522079
    End Enum

    '******************
    '* Variables Ok *** 2.0.3
    '******************
    'Initialisées dans PreInit
    Private userParameters As Tools.UserParameters
    'Initialisées dans Init
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    '******************

#End Region


#Region "4 méthodes GUID + PATHS,  3 méthodes de base OK (PreInit, PreTest, Init) "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member and reads the inherited pioPaths field through DirectCast, so the
    ''' field must hold a Component.Paths or the getter throws InvalidCastException; the setter
    ''' writes the same field, keeping both views in step.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Point d'entrée pour l'initialisation de l'AU.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' When the application is not valid, that state is returned at once: the folder is not
            ' emptied, no parameters are saved and the base PreInit is never reached.
            Dim rsInitialisation As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If rsInitialisation.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsInitialisation
            End If

            ' Clears the folder that Paths resolves for these resources with False, the same
            ' folder TestComplete later passes to CloseAllFilesInJalralorFolders, so each run
            ' starts from an empty folder.
            FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            ' The user parameters saved right after this call stay in the field until TestComplete
            ' restores them; if PreInit did not run, the field is still Nothing when Init and
            ' TestComplete read it.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'sauvegarder les parmètres de Word en début d'AU et les restaures en fin d'AU
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch excwApp As WindowsApplicationException
            ' The exception already carries its own error number, so only the trace is closed and
            ' the bare Throw keeps the original stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch excGen As Exception
            ' Any other failure is wrapped with the original kept as the inner exception, given
            ' the PreInit error number and logged through Trace.TraceError before it is thrown.
            Dim excwGen As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, excGen)
            excwGen.ErrorNumber = CInt(enuExceptionNumber.AU3x8810_PreInit_Error)
            Trace.TraceError("Error : " & excwGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw excwGen
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded, so the base result is what a successful
        ' PreInit reports.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Point d'entrée pour l'initialisation de l'AU
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear it whether the copy
        ' succeeds or fails.
        Dim fsiInfosForCopy As FileInfos
        Try
            Dim fliListFiles As New FolderInfos

            ' Builds a copy job holding one file: the resource File_SourceName_1 from
            ' SourceFilePath goes to the working folder under the name File_DestinationName_1.
            With fliListFiles
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            End With

            fsiInfosForCopy = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            fliListFiles.FileInfosList.Add(fsiInfosForCopy)

            'Copie des fichiers
            FileSystem.FileCopy(fliListFiles)

            With Me
                ' Opens the copy under the same destination resource name that PreTest passes to
                ' GetDocument, so both places must use the same key; Activate makes it the
                ' document Word acts on.
                .document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
                Me.document.Activate()
            End With

            My.Component.Init.ManageInitialView(Me.Paths)

            ' Uses the parameters saved in PreInit, which is why Init must follow PreInit.
            My.Component.Init.SaveParamDocument(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch excwApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch excGen As Exception
            Dim excwGen As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, excGen)
            excwGen.ErrorNumber = CInt(enuExceptionNumber.AU3x8810_Init_Error)
            Trace.TraceError("Error : " & excwGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw excwGen
        Finally
            fsiInfosForCopy = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Only traces entry and exit and returns the base InitComplete result.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Point d'entrée pour l'initialisation de l'AU après avoir lu le modèle
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
        Catch excwApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch excGen As Exception
            Dim excwGen As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, excGen)
            excwGen.ErrorNumber = CInt(enuExceptionNumber.AU3x8810_InitComplete_Error)
            Trace.TraceError("Error : " & excwGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw excwGen
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


#End Region

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Point d'entrée pour le pré-test de l'AU.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks run as a chain, and the first state that is not Ok is returned as it is,
            ' so the later checks are skipped and the base PreTest is not called.
            Dim rsPreTest As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If rsPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsPreTest
            End If

            ' Word is activated before the document checks so they query the application in its
            ' current state.
            My.Component.ApplicationManager.Activate()

            ' GetDocument receives both the stored document and its working path, and
            ' IsDocumentActive runs after it, so the document is checked before anything reads its
            ' active state.
            rsPreTest = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If rsPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsPreTest
            End If

            rsPreTest = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If rsPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsPreTest
            End If

            rsPreTest = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If rsPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsPreTest
            End If

            ' Five bookmark names are checked: the literal s01, three names from
            ' ResourceManager.Bookmarks turned into strings, and one read from the base string
            ' resources.
            Dim bookmarkNames() As String = New String() {"s01", ResourceManager.Bookmarks.MacNeice.ToString, ResourceManager.Bookmarks.OBrien.ToString,
                                                               ResourceManager.Bookmarks.Yeats.ToString, Me.Resources.GetBaseStringValue("var_bookmarkInfo_Name")}
            rsPreTest = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, bookmarkNames)
            If rsPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsPreTest
            End If

        Catch excwApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch excGen As Exception
            Dim excwGen As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, excGen)
            excwGen.ErrorNumber = CInt(enuExceptionNumber.AU3x8810_PreTest_Error)
            Trace.TraceError("Error : " & excwGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw excwGen

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Point d'entrée pour la fin du test de l'AU.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim rsTestComplete As AssignedUnit.ReadyState

            ' The outcome of the common tasks decides the path: Ok runs the full cleanup below,
            ' while any other state returns early.
            rsTestComplete = My.Component.TestComplete.CommonTasks(Me.Resources, False)

            If rsTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only for None are the folder files still closed before returning; if that close
                ' fails its state is returned in place of None, otherwise None itself is returned.
                ' Other non-Ok states return without closing anything.
                If rsTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeFile As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If closeFile.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeFile
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsTestComplete

            End If

            ' Cleanup order: document parameters are restored before the working file (index 1) is
            ' closed, then the other files are closed, then the user parameters are restored, and
            ' only then are the folder files closed and the final tasks run.
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            rsTestComplete = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If rsTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsTestComplete
            End If

            ' Reached only when CloseOtherFiles returned Ok, so a failure there leaves the user
            ' parameters unrestored for this run.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)


            ' The same call as in the None branch, closing any file still open in the working
            ' folder and in the PreInit folder.
            rsTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If rsTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsTestComplete
            End If

            'Final tasks
            rsTestComplete = My.Component.TestComplete.FinalTasks(Me.Resources)
            If rsTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsTestComplete
            End If

        Catch excwApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch excGen As Exception
            Dim excwGen As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, excGen)
            excwGen.ErrorNumber = CInt(enuExceptionNumber.AU3x8810_TestComplete_Error)
            Trace.TraceError("Error : " & excwGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw excwGen
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Returned only after every cleanup step reported Ok.
        Return MyBase.TestComplete()
    End Function

End Class
