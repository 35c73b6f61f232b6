' Drives one assigned unit through its Word exercise phases. PreInit validates the application,
' empties the working folder and saves the user parameters. Init copies the source file into the
' working folder, opens that copy and sets up the view. PreTest checks that the document is still
' reachable, active, in a correct view and holds bookmark "e01". TestComplete restores settings
' and closes files. Every phase stops early with any non-Ok state from a helper, wraps unexpected
' exceptions in a numbered WindowsApplicationException, and calls the base implementation only
' after all of its own steps succeed.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>Classe d'unité affectée de l'assembly.</summary>
Friend Class AU3x8501
    Inherits AssignedUnitModel
#Region " Déclaration des Enum "
    ''' <summary>Énumération des numéros d'exceptions.</summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Later members count up from this value, so Init_Error is 74521676 and TestComplete_Error
        ''' is 74521680; reordering the members changes the numbers reported to callers.
        ''' </summary>
        AU3x8501_PreInit_Error = 74521675
        AU3x8501_Init_Error
        AU3x8501_InitComplete_Error
        AU3x8501_PreTest_Error
        AU3x8501_Test_Error
        AU3x8501_TestComplete_Error
    End Enum
#End Region
#Region " Déclarations "
    ''' <summary>
    ''' Set in PreInit, then read by Init and TestComplete, so PreInit must run first or those
    ''' phases receive Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Stays Nothing until Init opens the working copy; PreTest later passes it to GetDocument and
    ''' IsDocumentActive.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region
#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim guidReturn As System.Guid
            Return guidReturn
        End Get
    End Property
    ''' <summary>
    ''' Overloads hides the inherited Paths with a Word-specific type by casting the shared pioPaths
    ''' field; CType raises an InvalidCastException if that field holds an incompatible object.
    ''' </summary>
    Protected Overloads Property Paths() As Word.Component.Paths
        Get
            Return CType(pioPaths, Word.Component.Paths)
        End Get
        Set(ByVal value As Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#Region " Redefinable "
    ''' <summary>Exécute les tâches avant l'initialisation de la classe Aussignedunit.</summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim readStateTemp As AssignedUnit.ReadyState
            ' On a non-Ok state the method returns before any folder is touched, and the base
            ' PreInit is not called.
            readStateTemp = My.Component.PreInit.IsValidApplication(Resources)
            If readStateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readStateTemp
            End If

            ' Clears leftovers from an earlier run so that the copy made in Init starts from an
            ' empty folder.
            FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU3x8501_PreInit_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWindowsApplication
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check and task above has succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>Exécute les tâches d'initialisation de la classe Aussignedunit.</summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfos As FileInfos
        Try
            Dim folderInfos As New FolderInfos With { _
                .SourceFolder = Paths.SourceFilePath, _
                .DestinationFolder = Paths.WorkingFolder(Resources)}
            ' Source and destination names come from separate resource keys, so the copy may be
            ' renamed; the same destination key is reused later to rebuild the working file path.
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            FileSystem.FileCopy(folderInfos)
            ' Opens the copy in the working folder rather than the source file, writable, so the
            ' source stays unchanged.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), ReadOnly:=False)
            document.Activate()
            ' Runs after Activate so that the view is set on the document just opened.
            My.Component.Init.ManageInitialView(Paths)
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU3x8501_Init_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWindowsApplication
        Finally
            ' The Finally block runs on both success and failure, so the reference is cleared
            ' either way.
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>Exécute les tâches après l'initialisation de la classe Aussignedunit.</summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Has no tasks of its own beyond tracing; its result is the one returned by the base
        ' InitComplete.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU3x8501_InitComplete_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWindowsApplication
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>Exécute les tâches avant le test de la classe Aussignedunit.</summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim readStateTemp As AssignedUnit.ReadyState
            ' Each later check runs only if every earlier one returned Ok, so the first failing
            ' check decides the returned state.
            readStateTemp = My.Component.PreTest.CommonTasks(Resources, False)
            If readStateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readStateTemp
            End If
            My.Component.ApplicationManager.Activate()
            ' The path is rebuilt from File_DestinationName_1, the same key Init used, so it
            ' points to the file opened there.
            readStateTemp = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readStateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readStateTemp
            End If
            readStateTemp = My.Component.PreTest.IsDocumentActive(Resources, document)
            If readStateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readStateTemp
            End If
            readStateTemp = My.Component.PreTest.ViewIncorrect(Resources)
            If readStateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readStateTemp
            End If
            ' The exercise needs bookmark "e01" to be present in the document before testing can
            ' go on.
            readStateTemp = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            If readStateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readStateTemp
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                   Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU3x8501_PreTest_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWindowsApplication
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>Exécute les tâches après le test de la classe Aussignedunit.</summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim readyStateTemp As AssignedUnit.ReadyState
            ' The outcome of CommonTasks decides between a full teardown and an early return.
            readyStateTemp = My.Component.TestComplete.CommonTasks(Resources, False)
            If readyStateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers a folder cleanup: if that cleanup returns a non-Ok
                ' state, that state is returned; otherwise the original None is returned. Any
                ' other non-Ok state returns at once with no cleanup.
                If readyStateTemp.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyStateTemp2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
                    If readyStateTemp2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyStateTemp2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateTemp
            End If
            ' Document settings are restored while the working file is still open, before
            ' CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources)
            readyStateTemp = My.Component.TestComplete.CloseOtherFiles(Resources)
            If readyStateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateTemp
            End If
            ' User parameters are put back only after the other files have closed without error;
            ' an earlier non-Ok return skips this restore.
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            ' Runs the same folder cleanup as the None branch, here as part of the normal teardown
            ' path.
            readyStateTemp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
            If readyStateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateTemp
            End If
            readyStateTemp = My.Component.TestComplete.FinalTasks(Resources)
            If readyStateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateTemp
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
            Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU3x8501_TestComplete_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWindowsApplication
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only after every step above has returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
