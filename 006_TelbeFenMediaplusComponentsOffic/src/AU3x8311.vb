' Runs one Word-based assigned unit through its lifecycle phases: PreInit checks the application,
' empties the working folder, starts Word and saves the user's parameters; Init copies the source
' file into the working folder, opens and activates it, sets the view and saves document
' parameters; PreTest checks state, active document, view and a bookmark before Test; TestComplete
' restores parameters and closes files. The document and userParameters fields carry state from
' the early phases to the later ones, so the phases must be called in order. Each phase passes
' project exceptions through unchanged and wraps any other exception with its own error number.
Option Explicit On
Option Strict On

Imports Word = Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreInit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.Init
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreTest


Class AU3x8311
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase has its own value, set as ErrorNumber on the wrapping exception, so a logged
    ''' error shows which phase failed; the values run consecutively from PreInit to TestComplete.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8311_PreInit_Error = 74521572

        AU3x8311_Init_Error = 74521573

        AU3x8311_InitComplete_Error = 74521574

        AU3x8311_PreTest_Error = 74521575

        AU3x8311_Test_Error = 74521576

        AU3x8311_TestComplete_Error = 74521577

    End Enum

#Region "Properties"

    ''' <summary>
    ''' Set in PreInit by SaveUserParameters, handed to SaveParamDocument in Init and restored in
    ''' TestComplete; it stays Nothing if PreInit stops before that assignment.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Set only by Init when the copied working file is opened, then read by the PreTest checks; it
    ''' remains Nothing until Init gets past the Open call.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Casts the inherited pioPaths to Component.Paths on every read, so an object of another type
    ''' stored there raises InvalidCastException here; the setter stores the value without any
    ''' check.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' A non-Ok state from IsValidApplication is returned at once, so the folder is not emptied and
    ''' Word is not started; MyBase.PreInit is reached only after every step succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim enuReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            'vérifie que c'est bien un document Word
            enuReadyState = IsValidApplication(Me.Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            'vide le dossier de travail
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Me.Resources, False))

            'instancie l'application word
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' Kept in a field because Init and TestComplete both use it; it must be filled before
            ' Init calls SaveParamDocument.
            userParameters = SaveUserParameters(Me.Resources)


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim exc As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)

            exc.ErrorNumber = CInt(enuExceptionNumber.AU3x8311_PreInit_Error)
            Trace.TraceError(String.Concat("Error : ", exc.ToString))
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exc

        End Try
        ' FinTrace runs on every exit path, including both catch blocks and the early return, so
        ' each DebutTrace has a matching end trace.
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it whether or not the copy and
        ' open succeed.
        Dim FileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            ' The source is the component's source folder and the destination is the working
            ' folder that PreInit emptied, so the copy lands in a clean folder.
            Dim FolderInfos As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Me.Resources)}

            ' A single entry is built from the File_SourceName_1 and File_DestinationName_1
            ' resources; the destination name is reused later to build the path of the opened
            ' file.
            FileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                                                   Resources.GetStringValue("File_DestinationName_1"))

            FolderInfos.FileInfosList.Add(FileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            'Open document
            Me.document = ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Activate document and views
            Me.document.Activate()

            ManageInitialView(Paths)

            ' Depends on userParameters from PreInit, so Init cannot work correctly if PreInit was
            ' skipped or stopped early.
            SaveParamDocument(Me.userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exc As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)

            exc.ErrorNumber = CInt(enuExceptionNumber.AU3x8311_Init_Error)
            Trace.TraceError(String.Concat("Error : ", exc.ToString))
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exc

        Finally
            ' Runs on success and on failure, so the FileInfos reference is always released when
            ' Init ends.
            FileInfos = Nothing
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first non-Ok state is returned without running the
    ''' later checks; MyBase.PreTest is reached only when all of them return Ok.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim enuReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            enuReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Word is activated before the document lookup and the activity and view checks, which
            ' all read the running application's state.
            ApplicationManager.Activate()

            ' Looks for the document under the same working file path that Init opened, built from
            ' the File_DestinationName_1 resource.
            enuReadyState = GetDocument(Me.Resources, Me.document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)

            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = IsDocumentActive(Me.Resources, document)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = ViewIncorrect(Me.Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Only the bookmark named e01 is required; a missing bookmark ends PreTest with that
            ' check's state.
            enuReadyState = BookmarkExists(Me.Resources, document, {"e01"})
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exc As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)

            exc.ErrorNumber = CInt(enuExceptionNumber.AU3x8311_PreTest_Error)
            Trace.TraceError(String.Concat("Error : ", exc.ToString))
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exc

        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Adds no behaviour of its own: the result is passed ByRef straight to the base Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Return MyBase.Test(result)
    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim enuReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            enuReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still closes every file in the working folders
                ' before returning; if that close fails, its state replaces None as the return
                ' value.
                If enuReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim closeReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources, False), Me.Resources)
                    If closeReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            ' Cleanup order: document parameters are restored while the working file is still
            ' open, then that file is closed, then other files, then the user parameters are
            ' restored, then the folder files are closed and the final tasks run.
            RestoreParamDocument(Me.userParameters)

            ' The result of this close is not checked, unlike the steps after it.
            CloseWorkingFile(Me.Resources, 1)

            ' Any non-Ok state from here on ends TestComplete at once, so the cleanup steps after
            ' it do not run.
            enuReadyState = CloseOtherFiles(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            RestoreUserParameters(userParameters)

            enuReadyState = CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources, False), Me.Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            enuReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exc As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)

            exc.ErrorNumber = CInt(enuExceptionNumber.AU3x8311_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", exc.ToString))
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exc

        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only when every cleanup step has returned Ok.
        Return MyBase.TestComplete()
    End Function
End Class
