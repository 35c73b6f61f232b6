' Runs one graded Access exercise through the staged lifecycle PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Each stage calls the matching My.Component helpers in a fixed
' order and returns the first ReadyState that is not Ok; if every helper succeeds, it returns the
' base class result. The userParameters instance is filled during PreInit and read back during
' TestComplete, so both stages must run on the same object. Test opens the copied working database
' in Access, checks its tables, queries and relations, and then puts back whichever database was
' open before.
Imports System 
Imports System.Threading 
Imports System.IO 
Imports System.Resources 
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools


Class AU1x6115
    Inherits AssignedUnitModel

    'Here we define the different exception that can be raised 
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each stage's generic catch copies one of these values into ErrorNumber on the
        ''' WindowsApplicationException it wraps around an unexpected error, so the number shows
        ''' which stage failed.
        ''' </summary>
        AU1x6115_PreInit_Error = 44506905
        AU1x6115_Init_Error = 44506906
        AU1x6115_InitComplete_Error = 44506907
        AU1x6115_PreTest_Error = 44506908
        AU1x6115_Test_Error = 44506909
        AU1x6115_TestComplete_Error = 44506910
    End Enum

    ''' <summary>
    ''' PreInit fills this instance through SaveRegistryValues and SaveParamUser, and TestComplete
    ''' reads it through RestoreParamDatabase and RestoreParamUser.
    ''' </summary>
    Private userParameters As New Tools.UserParameters  'Used to save the user parameters
    ''' <summary>
    ''' The only shown use is emptying the working folder at the start of PreInit.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. Code uses it both through members such as WorkingFolder and SourceFilePath
    ''' and through string keys such as "File_DestinationName_1" and "WebSite".
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' The two checks run in order, and the first one that is not Ok is returned as is. In
            ' that case MyBase.PreInit is skipped and none of the folder or parameter steps run.
            objReadyState = My.Component.PreInit.initAU(Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            objReadyState = My.Component.PreInit.IsValidApplication
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            ' Clears the temporary folder
            common.emptyTheFolder(Paths.WorkingFolder)
            ' Registry values and user parameters are saved into userParameters before FinalTasks,
            ' so TestComplete has the earlier state to restore.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParameters)

            ' *** End of common tasks ***

            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged, so
            ' an inner stage's error number is kept rather than wrapped twice.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this class name and the PreInit error number,
            ' logged, and thrown. The same pattern is used in each later stage with its own
            ' number.
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                    Me.GetType.ToString, ex)

            objException.ErrorNumber = enuExceptionNumber.AU1x6115_PreInit_Error

            Trace.TraceError("Error : " & objException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fiSource As Client.Plugin.Base.Component.FileInfos
        Dim foDestination As Client.Plugin.Base.Component.FolderInfos

        Try

            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' CommonTasks gets the unit's resources, and a result that is not Ok stops Init before
            ' any file is copied.
            objReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return objReadyState
            End If

            ' Copies the exercise files from the source path into the working folder that PreInit
            ' emptied. Test later looks for the file named by "File_DestinationName_1", which must
            ' come from this copy or from the learner's work on it.
            foDestination = New Client.Plugin.Base.Component.FolderInfos
            foDestination.SourceFolder = Paths.SourceFilePath
            foDestination.DestinationFolder = Paths.WorkingFolder

            Client.Plugin.Base.Component.FileSystem.FileCopy(foDestination, False)

            My.Component.Init.FinalTasks()

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType.ToString, ex)

            objException.ErrorNumber = enuExceptionNumber.AU1x6115_Init_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objException
        Finally
            ' Both locals are cleared whether Init succeeds, returns early or throws.
            fiSource = Nothing
            foDestination = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' CommonTasks and FinalTasks are checked in turn, and the first result that is not Ok
            ' is returned without calling MyBase.InitComplete.
            objReadyState = My.Component.InitComplete.CommonTasks()
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return objReadyState
            End If

            objReadyState2 = My.Component.InitComplete.FinalTasks()
            If objReadyState2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return objReadyState2
            End If

            ' *** End of initcomplete tasks ***

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType.ToString, ex)

            objException.ErrorNumber = enuExceptionNumber.AU1x6115_InitComplete_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            objReadyState = My.Component.PreTest.CommonTasks()

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Access is activated after CommonTasks passes and before the edit-mode check, so
            ' IsInEditMode runs against the active application.
            My.Component.ApplicationManager.Activate()

            ' A result that is not Ok from IsInEditMode(False) stops PreTest before FinalTasks.
            objReadyState = My.Component.PreTest.IsInEditMode(False)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.FinalTasks()
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            '*** End of pretest tasks ***  

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                    Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU1x6115_PreTest_Error
            Trace.TraceError("Error : " & objException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The two flags start True, meaning "nothing to undo". The Finally block acts only on a
        ' flag that the checks below set to False.
        Dim DBOpenedByDesigner As Boolean = True
        Dim CurDbClosedByDesigner As Boolean = True
        Dim OtherDatabase As String = String.Empty

        ' A new Result is always given back through the ByRef parameter. Score is set only on full
        ' success, so the early answers A and B carry a message without a score.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' When the expected working file is missing, answer A is given with an Ok ReadyState.
            ' Both flags are still True here, so Finally leaves Access alone.
            If Not System.IO.File.Exists(Paths("File_DestinationName_1")) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With no database open in the first workspace, the target file is opened below and
            ' Finally closes it again.
            If My.Component.ApplicationManager.Application.DBEngine.Workspaces(0).Databases.Count = 0 Then   'no opened database
                DBOpenedByDesigner = False

            Else
                ' Both sides are lowered, so the comparison ignores case. The current database
                ' name is first mapped through formatLocalSkyDrivePath and encodePath, so that a
                ' path under the "WebSite" location can match the local destination path.
                If Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.CurrentDb.Name, Paths.removeURLPrefix((Paths("WebSite")))).ToLower) <> Paths("File_DestinationName_1").ToLower Then
                    ' The other database's path is kept so that Finally can reopen it after the
                    ' check.
                    OtherDatabase = Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.CurrentDb.Name, Paths.removeURLPrefix((Paths("WebSite"))).ToLower))
                    My.Component.ApplicationManager.Application.DoCmd.Save()

                    ' The open database is saved and closed. UserControl is set to False before
                    ' the database is closed, the same order Finally uses when it closes the
                    ' target it opened.
                    My.Component.ApplicationManager.Application.UserControl = False
                    My.Component.ApplicationManager.Application.DoCmd.CloseDatabase()

                    CurDbClosedByDesigner = False
                End If
            End If

            ' The target is opened only when this method changed Access's state. If the target was
            ' already current, it is checked in place and not reopened.
            If Not DBOpenedByDesigner Or Not CurDbClosedByDesigner Then
                My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")
            End If

            ' The check fails with answer B if any user table was modified, if any query exists,
            ' or if the relation count is not exactly two. For example, one query with two
            ' relations still gives answer B.
            If hasTables() Or (My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Count <> 0) Or (My.Component.ApplicationManager.Application.CurrentDb.Relations.Count <> 2) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' All checks passed, so the full score of 100 and the well-done message are set.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

            '' si tout est bon 
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                 Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU1x6115_Test_Error
            Trace.TraceError("Error : " & objException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objException
        Finally
            ' This runs on every exit, including the returns for answer B and any thrown error, so
            ' Access is always put back as it was: a database this method opened is closed.
            If Not DBOpenedByDesigner Then
                My.Component.ApplicationManager.Application.UserControl = False
                My.Component.ApplicationManager.Application.DoCmd.CloseDatabase()
            End If


            ' If another database was closed earlier, the target is closed and that database is
            ' reopened by its saved path.
            If Not CurDbClosedByDesigner Then
                My.Component.ApplicationManager.Application.DoCmd.CloseDatabase()
                My.Component.ApplicationManager.Application.OpenCurrentDatabase(OtherDatabase, False, "")
            End If

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' When CommonTasks is not Ok, TestComplete stops early. The value None additionally
            ' triggers closing every file in the working folder, and a failure from that close is
            ' returned in place of the original result.
            Dim ReadyState = My.Component.TestComplete.CommonTasks
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

                    If closeResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
            ' The database parameters are restored before the working file is closed. User
            ' parameters are restored only after CloseOtherFiles succeeds, and each close result
            ' that is not Ok ends the stage early without the later restores.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            ReadyState = My.Component.TestComplete.CloseOtherFiles()

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' finalTasks on the working folder runs last, only after every earlier close step has
            ' reported Ok.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU1x6115_TestComplete_Error
            Trace.TraceError("Error : " & objException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns True as soon as a table whose name does not start with "msys" (ignoring case) has
    ''' DateCreated different from LastUpdated, which Test treats as a modified table. It returns
    ''' False at once if either date is not a Date, and also returns False when no table qualifies,
    ''' for example when the database holds only system tables.
    ''' </summary>
    Private Function hasTables() As Boolean
        Dim TableDef As Dao.TableDef
        Dim creatDate As Date
        Dim updateDate As Date
        For Each TableDef In My.Component.ApplicationManager.Application.CurrentDb.TableDefs
            ' Names starting with "msys" in any case are skipped, so Access's system tables never
            ' count toward the check.
            If Not TableDef.Name.ToLower.StartsWith("msys") Then
                If TypeOf (TableDef.DateCreated) Is Date Then
                    creatDate = TableDef.DateCreated
                Else
                    Return False
                End If

                If TypeOf (TableDef.LastUpdated) Is Date Then
                    updateDate = TableDef.LastUpdated
                Else
                    Return False
                End If
                ' Equal creation and update times mean the table was never changed after it was
                ' created, so the loop moves on to the next table.
                If creatDate <> updateDate Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

End Class
