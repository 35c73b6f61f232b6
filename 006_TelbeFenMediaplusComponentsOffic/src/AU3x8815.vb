' Prepares and tears down a Word working session for one test unit, following the lifecycle of
' AssignedUnitModel. PreInit validates the application, empties a folder and captures the user's
' parameters into userParameters. Init copies three resource-named files into the working folder,
' then opens and activates the first. PreTest checks that this document is present, active and
' holds the bookmarks "e01" and "s01". TestComplete restores the captured parameters and closes
' the files. Every phase pairs DebutTrace with FinTrace on each exit path, rethrows
' WindowsApplicationException unchanged, and wraps any other exception with that phase's number
' from enuExceptionNumber.
#Region " Imports "

Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Reflection

Imports Microsoft.Office.Interop

Imports TelbeFen.Common.ApplicationArguments
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Components.Office

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
#End Region

Friend Class AU3x8815
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Captured by SaveUserParameters in PreInit, then handed to SaveParamDocument in Init and to
    ''' both restore calls in TestComplete, so PreInit must have finished with Ok before those
    ''' phases run; if PreInit returns early it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the first destination file, and passed to the PreTest checks.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing


    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the pioPaths field; both the working folder and the working-file path are
    ''' derived from this object.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " Méthodes "
    ' PreInit (Déroulement du test)
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)


        Try
            ' A non-Ok state is returned as is, so the folder is not emptied and userParameters is
            ' not filled.
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return ReadyState
            End If
            ' Clears whatever folder the Paths object yields for Resources with False, before any
            ' files are copied or opened.
            FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped so the caller always receives a
            ' WindowsApplicationException whose ErrorNumber names this phase.
            Dim theNewException As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType.ToString), ex)
            theNewException.ErrorNumber = enuExceptionNumber.AU3x8815_PreInit_Error
            Trace.TraceError(String.Format("Error : {0}", theNewException.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw theNewException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        ' On success the base class result is returned rather than Ok directly.
        Return MyBase.PreInit()
    End Function

    ' Init (Déroulement du test)
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        ' One variable is reused for all three entries; each New creates a distinct instance
        ' before Add, so the list ends up holding three separate pairs.
        Dim theFileInfos As FileInfos
        Try
            ' Files are copied from the source path into the working folder that Paths computes
            ' for these resources.
            Dim theFoldersInfos As New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Me.Resources)}

            theFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            theFoldersInfos.FileInfosList.Add(theFileInfos)
            theFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            theFoldersInfos.FileInfosList.Add(theFileInfos)
            theFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_3"), Me.Resources.GetStringValue("File_DestinationName_3"))
            theFoldersInfos.FileInfosList.Add(theFileInfos)
            FileSystem.FileCopy(theFoldersInfos)
            ' Only the file named by File_DestinationName_1 is opened; the other two copies are
            ' only placed beside it in the working folder.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes this the ActiveDocument, which InitComplete saves and PreTest
            ' checks.
            document.Activate()
            ' Init
            My.Component.Init.ManageInitialView(Me.Paths)
            ' Depends on userParameters having been set by PreInit.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim theNewException As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType.ToString), ex)
            theNewException.ErrorNumber = enuExceptionNumber.AU3x8815_Init_Error
            Trace.TraceError(String.Format("Error : {0}", theNewException.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw theNewException
        Finally
            ' Runs on success and on failure alike, clearing the local reference.
            theFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try


            ' Reading ActiveDocument raises an error when Word has no open document, so the save
            ' is skipped when the count is zero.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim theNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            theNewException.ErrorNumber = enuExceptionNumber.AU3x8815_InitComplete_Error
            Trace.TraceError("Error : " & theNewException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw theNewException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.InitComplete()
    End Function

    ' PreTest (Déroulement du test)
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try
            ' Each check below runs only if the previous one returned Ok; the first non-Ok state
            ' is returned and the remaining checks are skipped.
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return ReadyState
            End If
            ' Brings the Word application forward before the document is looked up and its active
            ' state is tested.
            My.Component.ApplicationManager.Activate()

            ' Looks for the document again using the same working-file path that Init opened.
            ReadyState = My.Component.PreTest.GetDocument(Me.Resources, document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return ReadyState
            End If
            ReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return ReadyState
            End If
            ' Both bookmarks must exist in the document for the pre-test to succeed.
            ReadyState = My.Component.PreTest.BookmarkExists(Me.Resources, document, New String() {"e01", "s01"})
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return ReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim theNewException As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré-test de la classe : {0}", Me.GetType.ToString), ex)
            theNewException.ErrorNumber = enuExceptionNumber.AU3x8815_PreTest_Error
            Trace.TraceError(String.Format("Error : {0}", theNewException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw theNewException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.PreTest()
    End Function

    ' TestComplete (Déroulement du test)
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state triggers cleanup of the working folders before returning. For
                ' example, if CommonTasks gives None and the cleanup gives Ok, the method returns
                ' None; if the cleanup fails, its own state is returned instead. Any other non-Ok
                ' state returns at once, with no cleanup.
                If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim state2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If state2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                        Return state2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return ReadyState
            End If

            ' Document parameters are restored while working file 1 is still open; that file is
            ' closed right after.
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' If closing the other files fails, its state is returned and RestoreUserParameters,
            ' the folder cleanup and FinalTasks do not run.
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return ReadyState
            End If
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Cleans the same two folders that the None branch above cleans.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return ReadyState
            End If

            ' FinalTasks runs last, and only after every earlier step has returned Ok.
            ReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim theNewException As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du testcomplete de la classe : {0}", Me.GetType.ToString), ex)
            theNewException.ErrorNumber = enuExceptionNumber.AU3x8815_TestComplete_Error
            Trace.TraceError(String.Format("Error : {0}", theNewException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw theNewException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Consecutive codes from 74522110 to 74522115, one named for each phase; the catch blocks
    ''' above assign them as ErrorNumber on wrapped exceptions.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8815_PreInit_Error = 74522110
        AU3x8815_Init_Error = 74522111
        AU3x8815_InitComplete_Error = 74522112
        AU3x8815_PreTest_Error = 74522113
        AU3x8815_Test_Error = 74522114
        AU3x8815_TestComplete_Error = 74522115
    End Enum

End Class
