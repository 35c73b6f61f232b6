' Runs one graded exercise on an Access database as a fixed sequence of lifecycle phases: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. Each phase calls helpers under My.Component.
' It stops and returns at the first helper whose ReadyState is not OK, and otherwise ends by
' returning the base result. PreInit empties the working folder and captures user parameters in
' userParameters. Init copies the exercise file into that folder, Test grades the database
' currently open, and TestComplete restores the captured parameters and closes the files. In every
' phase a WindowsApplicationException passes through unchanged, while any other exception is
' wrapped with a phase-specific error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions

Friend Class AU1x6101
    Inherits AssignedUnitModel


#Region "Declaration"

    ''' <summary>
    ''' Filled by PreInit (SaveRegistryValues, then SaveParamUser) and read back in TestComplete
    ''' (RestoreParamDatabase, RestoreParamUser), so the same instance of this class must run both
    ''' phases for the restore to see the captured values.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Used here only to empty the working folder at the start of PreInit.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Exposes the inherited pioPaths field typed as Component.Paths, which gives the phases
    ''' WorkingFolder, SourceFilePath, encodePath and the keyed default indexer Paths("...").
    ''' Because it is declared Shadows, code that reaches this object through a base-class reference
    ''' still gets the base property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase. Only the first has an explicit
    ''' value; each later member is one more than the previous, so Init_Error is &amp;H2A72FC1 and
    ''' TestComplete_Error is &amp;H2A72FC5.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6101_PreInit_Error = &H2A72FC0
        AU1x6101_Init_Error
        AU1x6101_InitComplete_Error
        AU1x6101_PreTest_Error
        AU1x6101_Test_Error
        AU1x6101_TestComplete_Error
    End Enum

#Region "MD20 : Pre - Initialisation de l'UA"
    ''' <summary>
    ''' The order matters. Resources are loaded and the application validated before anything on
    ''' disk or in the registry is touched, so a non-OK state from either check leaves the machine
    ''' unchanged.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim eta As AssignedUnit.ReadyState

            eta = My.Component.PreInit.initAU(Me.Resources)
            If eta.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return eta
            End If

            eta = My.Component.PreInit.IsValidApplication()
            If eta.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return eta
            End If

            ' Clearing the folder here means Init's copy lands in an empty working folder.
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            ' Called before the recent-file and recent-folder cleanup below and before
            ' SaveParamUser. The same userParameters object then carries what was saved to
            ' TestComplete.
            My.Component.PreInit.SaveRegistryValues(Me.userParameters)

            Dim clean_registry As New CleanRegistry

            ' Both arguments are resource values looked up by key. The first is the same
            ' destination file name that Init copies to and Test checks against.
            clean_registry.CleanRecentFiles(My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            clean_registry.CleanRecentFolders(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder"))

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(Me.userParameters)
            My.Component.PreInit.FinalTasks(Me.userParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim WAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WAppEx.ErrorNumber = enuExceptionNumber.AU1x6101_PreInit_Error
            Trace.TraceError("Error : " & WAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base implementation decides the final state rather than this method
        ' returning OK itself.
        Return MyBase.PreInit
    End Function
#End Region

#Region "D10 : Initialisation de l'UA"
    ''' <summary>
    ''' Copies the exercise source file from SourceFilePath into the working folder, renaming it to
    ''' the destination name, after the common init tasks report OK.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim filesInfos As Client.Plugin.Base.Component.FileInfos
        Dim foldersinfos As Client.Plugin.Base.Component.FolderInfos

        Try

            Dim eta As AssignedUnit.ReadyState

            eta = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If eta.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return eta
            End If

            foldersinfos = New Client.Plugin.Base.Component.FolderInfos
            foldersinfos.SourceFolder = Paths.SourceFilePath
            foldersinfos.DestinationFolder = Paths.WorkingFolder
            ' A single source/destination pair, so exactly one file is copied by FileCopy below.
            filesInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            foldersinfos.FileInfosList.Add(filesInfos)


            Client.Plugin.Base.Component.FileSystem.FileCopy(foldersinfos, False)

            My.Component.Init.FinalTasks()


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WAppEx.ErrorNumber = enuExceptionNumber.AU1x6101_Init_Error
            Trace.TraceError("Error : " & WAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WAppEx
        Finally
            ' The Finally block runs on every exit, including the early return and rethrows, so
            ' both locals are cleared in all cases.
            filesInfos = Nothing
            foldersinfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function
#End Region

#Region "MD30 : Initialisation complete de l'UA"

    ''' <summary>
    ''' Two helper steps run in sequence; the second runs only if the first returned OK.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim eta As AssignedUnit.ReadyState

            eta = My.Component.InitComplete.CommonTasks()
            If eta.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return eta
            End If
            eta = My.Component.InitComplete.FinalTasks()
            If eta.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return eta
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's, but the distinct error number tells the two phases
            ' apart.
            Dim WAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WAppEx.ErrorNumber = enuExceptionNumber.AU1x6101_InitComplete_Error
            Trace.TraceError("Error : " & WAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region


#Region "A10 : Pre - test de l'UA"

    ''' <summary>
    ''' The application is activated only after CommonTasks succeeds, and the edit-mode check runs
    ''' after activation.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim eta As AssignedUnit.ReadyState

            eta = My.Component.PreTest.CommonTasks()
            If eta.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eta
            End If

            ApplicationManager.Activate()


            eta = My.Component.PreTest.IsInEditMode(False)
            If eta.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eta
            End If


            eta = My.Component.PreTest.FinalTasks()
            If eta.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eta
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WAppEx.ErrorNumber = enuExceptionNumber.AU1x6101_PreTest_Error
            Trace.TraceError("Error : " & WAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "T10 : Test de l'UA"

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Replacing the ByRef result first means the caller never sees a previous run's score.
        ' Each grading failure below sets score 0 with a resource message and still returns OK,
        ' because a wrong answer is not a lifecycle error.
        result = New AssignedUnit.Result
        Dim strfilename As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' No database open in the first workspace gives response A, and nothing below touches
            ' CurrentDb in that case.
            If ApplicationManager.Application.DBEngine.Workspaces.Item(0).Databases.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Keeps only the last N characters of the normalised, lower-cased path of the open
            ' database, where N is the length of the expected file name. For example, a
            ' 10-character name compares the final 10 characters of the path.
            strfilename = Strings.Right(Paths.encodePath(Paths.formatLocalSkyDrivePath(ApplicationManager.Application.CurrentDb().Name, "")).ToLower, My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").Length)

            ' VB evaluates this left to right as (strfilename = expectedName.ToLower) = False, so
            ' the branch is taken when the tail of the path differs from the expected file name. A
            ' wrong file name gives response A.
            If strfilename = My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").ToLower = False Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' With the right file name already established, this compares the whole normalised
            ' path with the indexer's value for the same key. The same file opened from another
            ' folder therefore gives response B.
            If Paths.encodePath(Paths.formatLocalSkyDrivePath(ApplicationManager.Application.CurrentDb().Name, "")).ToLower <> (Paths("File_DestinationName_1")).ToLower Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' The count passes only when it is exactly 16 or 17, so 15 or 18 tables gives response
            ' C. And does not short-circuit, so TableDefs is read twice.
            If ApplicationManager.Application.CurrentDb.TableDefs.Count <> 16 And ApplicationManager.Application.CurrentDb.TableDefs.Count <> 17 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Reached only when every check above passed.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            WAppEx.ErrorNumber = enuExceptionNumber.AU1x6101_Test_Error
            Trace.TraceError("Error : " & WAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The success path returns OK explicitly instead of deferring to the base Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

#End Region

#Region "TC10 : Test complet de l'UA"

    ''' <summary>
    ''' The cleanup order is: restore database parameters, close the working file, close other
    ''' files, restore user parameters, close everything in the working folder, then run the final
    ''' tasks. A non-OK state from any close step returns at once, skipping the remaining restores.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim etb As AssignedUnit.ReadyState
            etb = My.Component.TestComplete.CommonTasks()
            If etb.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' On Ko, files in the working folder are still closed before the
                ' warning is returned. On any other non-OK state, it is returned at once. In
                ' both cases the parameter restores below are skipped.
                If etb.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim eta = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If eta.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return eta
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return etb
            End If

            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' The keyed indexer supplies the working file's path, and Paths itself is passed along
            ' as well.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            etb = My.Component.TestComplete.CloseOtherFiles()
            If etb.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return etb
            End If

            ' This runs only after CloseOtherFiles succeeds, so a failure there leaves user
            ' parameters unrestored.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            etb = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If etb.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return etb
            End If

            ' Runs last, once every file in the working folder has been reported closed.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WAppEx.ErrorNumber = enuExceptionNumber.AU1x6101_TestComplete_Error
            Trace.TraceError("Error : " & WAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' As in the earlier phases, a successful pass hands the final state to the base
        ' implementation.
        Return MyBase.TestComplete()

    End Function
#End Region


End Class
