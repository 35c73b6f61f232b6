' Runs one Word exercise through the plugin lifecycle. PreInit checks the application, empties the
' working folder and saves the user's parameters. Init copies a source file into the working
' folder, opens it and sets up the view. InitComplete records the view type and moves to bookmark
' e03. PreTest checks that the working document is found, active and holds its bookmarks. Test
' scores the current window view, and TestComplete restores parameters and closes files. The
' fields carry state between phases: oParams goes from PreInit to Init and TestComplete, and
' nViewType goes from InitComplete to Test, so these phases only make sense in that order.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions

Friend Class AU3x8801
    Inherits AssignedUnitModel

#Region "Local attributes"

    ''' <summary>
    ''' One error number per lifecycle phase; each generic catch block puts its own phase's value on
    ''' the wrapping WindowsApplicationException, so the failing phase can be told from the number
    ''' alone.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8801_PreInit_Error = 74522008
        AU3x8801_Init_Error = 74522009
        AU3x8801_InitComplete_Error = 74522010
        AU3x8801_PreTest_Error = 74522011
        AU3x8801_Test_Error = 74522012
        AU3x8801_TestComplete_Error = 74522013
    End Enum

    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit, then passed to SaveParamDocument in Init and to
    ''' both restore calls in TestComplete; it stays Nothing if PreInit returns early or throws
    ''' before that call.
    ''' </summary>
    Private oParams As Tools.UserParameters
    ''' <summary>
    ''' Assigned in Init and cleared again in the Finally blocks of Init and Test; PreTest hands it
    ''' to the GetDocument, IsDocumentActive and BookmarkExists helpers.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Captured in InitComplete; Test gives a score of 0 when the active window's view type no
    ''' longer equals this value.
    ''' </summary>
    Private nViewType As Microsoft.Office.Interop.Word.WdViewType

#End Region

#Region "Interface properties"

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property

    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            ' CType on this reference throws InvalidCastException if pioPaths holds an object that
            ' is not the Word component Paths type.
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region
#Region "Interface methods"

    ''' <summary>
    ''' When the application check is not Ok, its ReadyState is returned unchanged and the folder
    ''' cleanup and parameter save are skipped; otherwise the final state comes from the base
    ''' PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreInit")

        Try

            'Teste que les applications nécessaires sont démarrées
            Dim oReadyStateResponse As Base.AssignedUnit.ReadyState

            oReadyStateResponse = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyStateResponse.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return oReadyStateResponse
            End If

            'Supprime tout ce qu'il y a dans le répertoire de travail (tmp/ [Id_Saisi]_eniep)
            Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            'Tasks to complete for all applications (quit other E. Word files + Start E. Word application)
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'Save User Parameters and set to Mediaplus values
            oParams = My.Component.PreInit.SaveUserParameters(Resources)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            ' WindowsApplicationException passes through unwrapped, keeping its own error number;
            ' only the trace is closed here.
            Throw
        Catch exp As Exception
            'Exception générique
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, exp)
            ' Any other exception is wrapped with the phase number, logged, and rethrown, with the
            ' original kept as the inner exception.
            oExcept.ErrorNumber = enuExceptionNumber.AU3x8801_PreInit_Error
            Trace.TraceError("Error : " + oExcept.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw oExcept
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
        ' The helpers' results are not folded into this return; success is whatever the base
        ' PreInit reports.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the single file pair named by the File_SourceName_1 and File_DestinationName_1
    ''' resources from SourceFilePath into the working folder, then opens the copy; PreTest later
    ''' looks for the working file under the same destination name.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")

        Try
            'Copier le ou les fichiers source
            Dim oFilesInfos As Base.Component.FolderInfos = New Base.Component.FolderInfos
            oFilesInfos.SourceFolder = Paths.SourceFilePath
            oFilesInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            Dim oFileInfos1 As Base.Component.FileInfos
            oFileInfos1 = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFilesInfos.FileInfosList.Add(oFileInfos1)

            Base.Component.FileSystem.FileCopy(oFilesInfos)


            'Ouvir le fichier word de travail 
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The opened document is activated before the view setup and final tasks run.
            document.Activate()

            'Manage the initial view
            My.Component.Init.ManageInitialView(Paths)
            'save the current user parameters
            My.Component.Init.SaveParamDocument(oParams)
            'Final tasks (balloon + set the ready flag
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, exp)
            oExcept.ErrorNumber = enuExceptionNumber.AU3x8801_Init_Error
            Trace.TraceError("Error : " + oExcept.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw oExcept
        Finally
            ' Runs on success and on failure alike, so the field never keeps the opened document
            ' after Init returns or throws.
            document = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Dim oCommons As New Tools.Common
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")

        Try

            ' Read before the zoom is touched, so Test compares against the view type shown when
            ' initialisation finished.
            nViewType = ApplicationManager.Application.ActiveWindow.View.Type

            ' Etat activer de fonctionnement
            If ApplicationManager.Application.ActiveWindow.View.Zoom.PageColumns <> 1 Then
                ApplicationManager.Application.ActiveWindow.View.Zoom.PageColumns = 1
                ApplicationManager.Application.ActiveWindow.View.Zoom.Percentage = 100
            End If

            ' Descendre la page en bas initiale
            oCommons.PageScroll(1)
            ' Bookmark e03 is one of the three bookmarks PreTest insists on, so the jump target is
            ' checked before each test.
            ApplicationManager.Application.Selection.GoTo(Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, , , "e03")

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, exp)
            oExcept.ErrorNumber = enuExceptionNumber.AU3x8801_InitComplete_Error
            Trace.TraceError("Error : " + oExcept.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw oExcept
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' The checks run in sequence and the first non-Ok state is returned at once, so a missing
    ''' bookmark is only reported once the document has been found and is active.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")

        Try

            'Tasks to complete for all applications (quit other E. Word files + Start E. Word application)
            Dim oReadyStateResponse As Base.AssignedUnit.ReadyState

            ' The False argument matches the one passed to TestComplete.CommonTasks.
            oReadyStateResponse = My.Component.PreTest.CommonTasks(Resources, False)
            If oReadyStateResponse.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oReadyStateResponse
            End If

            'Activate the Word window
            My.Component.ApplicationManager.Activate()

            'Check that the good File is open
            oReadyStateResponse = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oReadyStateResponse.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oReadyStateResponse
            End If

            'Check that the document is active
            oReadyStateResponse = My.Component.PreTest.IsDocumentActive(Resources, document)
            If oReadyStateResponse.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oReadyStateResponse
            End If

            'Check that the bookmaks exists
            oReadyStateResponse = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "e02", "e03"})
            If oReadyStateResponse.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return oReadyStateResponse
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, exp)
            oExcept.ErrorNumber = enuExceptionNumber.AU3x8801_PreTest_Error
            Trace.TraceError("Error : " + oExcept.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw oExcept
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function


    ''' <summary>
    ''' The first failing check wins, and every outcome returns an Ok ReadyState, so the state says
    ''' the test ran while the score carries the verdict. Example: magnifier off, view type
    ''' unchanged, page boundaries hidden and two page columns gives Html_Response_SRF, because the
    ''' boundaries check comes before the columns check.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")
        ' Created before the Try, so the ByRef caller always gets a Result object even if an
        ' exception is thrown afterwards.
        result = New Interfaces.AssignedUnit.Result

        Try

            'test magnétic
            If (ApplicationManager.Application.ActiveWindow.View.Magnifier = True) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'teste le type de vue 
            If (ApplicationManager.Application.ActiveWindow.View.Type <> nViewType) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' test la visualisation des marges
            If (ApplicationManager.Application.ActiveWindow.View.DisplayPageBoundaries = False) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'test du reduction mode page 
            If (ApplicationManager.Application.ActiveWindow.View.Zoom.PageColumns <> 1) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all four checks pass: magnifier off, view type unchanged, page
            ' boundaries shown and one page column.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, exp)
            oExcept.ErrorNumber = enuExceptionNumber.AU3x8801_Test_Error
            Trace.TraceError("Error : " + oExcept.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw oExcept
        Finally
            ' Clears the document reference after every outcome, including the early returns with
            ' a score of 0.
            document = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the document parameters while the working file is still open, then closes the
    ''' working file and the other files, restores the user parameters, closes every file in the
    ''' working folders and runs the final tasks, stopping at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")

        Try
            'Common tasks
            Dim oReadyStateResponse As Base.AssignedUnit.ReadyState

            oReadyStateResponse = My.Component.TestComplete.CommonTasks(Resources, False)
            If oReadyStateResponse.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state gets one extra step: the working folders are still closed, and if
                ' that fails its state is returned instead of the original one.
                If oReadyStateResponse.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyStateResponse2 As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If oReadyStateResponse2.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return oReadyStateResponse2
                    End If
                End If
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return oReadyStateResponse
            End If

            'Restore document parameters
            My.Component.TestComplete.RestoreParamDocument(oParams)
            'Close current working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Close all other files
            oReadyStateResponse = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok result here returns before RestoreUserParameters, leaving the user
            ' parameters as set in PreInit.
            If oReadyStateResponse.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return oReadyStateResponse
            End If

            'Restore User parameters
            My.Component.TestComplete.RestoreUserParameters(oParams)

            'ensure all jalralor files are closed
            oReadyStateResponse = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            ' This runs after the user parameters are restored, so a failure here returns with
            ' them already put back.
            If oReadyStateResponse.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return oReadyStateResponse
            End If

            'Final tasks
            oReadyStateResponse = My.Component.TestComplete.FinalTasks(Resources)
            If oReadyStateResponse.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return oReadyStateResponse
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, exp)
            oExcept.ErrorNumber = enuExceptionNumber.AU3x8801_TestComplete_Error
            Trace.TraceError("Error : " + oExcept.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw oExcept
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
        ' As in the other phases, success is reported by the base TestComplete rather than by the
        ' helpers' Ok states.
        Return MyBase.TestComplete

    End Function

#End Region


End Class
