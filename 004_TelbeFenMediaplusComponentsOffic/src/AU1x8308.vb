' Runs one Access exercise through the plugin's lifecycle phases. PreInit validates the
' environment and saves settings. Init copies three resource-named files into the working folder
' and opens a database. InitComplete captures the field lists of two tables, PreTest checks the
' open database and those tables against the lists, Test grades by row counts, and TestComplete
' restores settings and closes files. State crosses phases through the fields: userParameters is
' filled in PreInit and restored in TestComplete, and the field lists are captured in InitComplete
' and consumed in PreTest, so those phases must run in that order. Each phase returns the first
' helper ReadyState that is not Ok and defers to the base class only after every step passes.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Class AU1x8308

    Inherits AssignedUnitModel

#Region "Descriminator"

    ''' <summary>
    ''' Error numbers stamped on wrapped exceptions, one per phase; only the first value is given,
    ''' so each later member is one higher: init is 74685426, pretest 74685428 and testcomplete
    ''' 74685430.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU1x8308_preinit_error = 74685425
        AU1x8308_init_error
        AU1x8308_initcomplete_error
        AU1x8308_pretest_error
        AU1x8308_test_error
        AU1x8308_testcomplete_error

    End Enum

#End Region '' Descriminator

#Region "Parameter"

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and handed back to
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete, so the same instance must live
    ''' from the first phase to the last.
    ''' </summary>
    Private userParameters As New Tools.UserParameters

    ''' <summary>
    ''' Shared helper used by PreInit to empty the working folder and by InitComplete to read the
    ''' fields of the two tables.
    ''' </summary>
    Private commonTool As New Tools.Common

    Private dialogBoxTool As New Tools.DialogBox

    ''' <summary>
    ''' Fields of the Var_TableCommandes table as read in InitComplete; PreTest passes this list to
    ''' FieldTableOK as the reference for that table.
    ''' </summary>
    Private initFieldTable1 As New MyListOfString

    ''' <summary>
    ''' Fields of the Var_TableLignesCommandes table as read in InitComplete, checked by PreTest in
    ''' the same way as initFieldTable1.
    ''' </summary>
    Private initFieldTable2 As New MyListOfString

#End Region ' Parameter

#Region "Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' Views the base-class pioPaths as Component.Paths; DirectCast throws
            ' InvalidCastException if pioPaths holds another type, and Nothing passes through
            ' unchanged.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region ' Properties

#Region "Functions"

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' 	The PreInit method is intended to be used to perform any validation, which MUST occur before the file transfer.
    ''' </summary>
    ''' <returns>A ReadyState, which contains the result of the initialization.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' initAU runs first and its failure is returned as is, before the working folder is
            ' emptied or any setting is saved.
            lReadyState = My.Component.PreInit.initAU(Me.Resources)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return lReadyState
            End If

            lReadyState = My.Component.PreInit.IsValidApplication
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return lReadyState
            End If

            ' The working folder is emptied here, before Init copies the exercise files into it;
            ' the settings saved right after are what TestComplete later restores.
            commonTool.emptyTheFolder(Paths.WorkingFolder)
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8308_preinit_error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every helper returned Ok; the base class then supplies the final
        ' ReadyState.
        Return MyBase.PreInit()
    End Function

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' 	The Init method is intended to be used to perform any transactions that must occur prior to the Visual Coach/Trainer getting started.
    '''     it let performing the file transfers and initializing any external applications.
    ''' </summary>
    ''' <returns>A ReadyState, which contains the result of the initialization.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim lfileInfos As FileInfos

        Try

            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' CommonTasks gets the same resource set that supplies the file names read below; a
            ' non-Ok result stops Init before any copy.
            lReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return lReadyState
            End If

            ' Builds a single copy job: three name pairs read from the resource keys
            ' File_SourceName_n and File_DestinationName_n, all going from the source path to the
            ' working folder in one FileCopy call.
            Dim lfolderInfos As New FolderInfos()

            lfolderInfos.SourceFolder = Paths.SourceFilePath()
            lfolderInfos.DestinationFolder = Paths.WorkingFolder()

            lfileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            lfolderInfos.FileInfosList.Add(lfileInfos)
            lfileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_2"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_2"))
            lfolderInfos.FileInfosList.Add(lfileInfos)
            lfileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_3"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_3"))
            lfolderInfos.FileInfosList.Add(lfileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(lfolderInfos, False)

            ' Opened through the Access interop with Exclusive set to False; PreTest and
            ' TestComplete later look up the same File_DestinationName_1 key in Paths, so the
            ' three phases stay tied to this one database.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8308_init_error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw exc
        Finally
            ' Runs on every exit, thrown ones included, and only drops the local reference to the
            ' last pair built.
            lfileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' 	The InitComplete method is equivalent to The Init method, but it is intended for phases // test (tests on same data base in different copies in different foldres user/student/working
    ''' </summary>
    ''' <returns>A ReadyState, which contains the result of the initialization.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            lReadyState = My.Component.InitComplete.CommonTasks()
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return lReadyState
            End If

            ' Selects the table named by var_TableSelected in the Access navigation pane (last
            ' argument True) before the two field lists are read.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_TableSelected"), True)
            ' Captures both lists now, before the user works, so PreTest has a reference to
            ' compare against; each run of InitComplete replaces the lists of an earlier run.
            initFieldTable1 = commonTool.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), Tools.Common.paramField.name, True)
            initFieldTable2 = commonTool.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), Tools.Common.paramField.name, True)

            ' Unlike Init, this FinalTasks returns a ReadyState, and a non-Ok one is returned
            ' instead of calling the base class.
            lReadyState = My.Component.InitComplete.FinalTasks()
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return lReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException( _
               "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8308_initcomplete_error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' 	The PreTest method is intended to be used to perform any validation, which MUST occur immediately before the user is allowed to complete the Assigned Unit.
    '''     it can be used to setup a specific environment just before performing the task.
    ''' </summary>
    ''' <returns>A ReadyState, which contains the result of the validation.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Checks run in a fixed order and the first non-Ok result is returned, so later ones
            ' are skipped; for example, if the Var_TableCommandes table is missing, edit mode,
            ' valid mode and field lists are never checked.
            lReadyState = My.Component.PreTest.CommonTasks()
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' Uses the same Paths key that Init opened, so a different or closed database is
            ' caught here before any table check.
            lReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"))
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"))
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.IsInEditMode(False)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"))
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"))
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lReadyState
            End If

            ' Each table is compared with the list captured in InitComplete; after a TestComplete
            ' that got through, the lists are Nothing until InitComplete runs again.
            lReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), initFieldTable1)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes"), initFieldTable2)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.FinalTasks()
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8308_pretest_error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' 	The Test method is intended to perform the actual task within the Student's document. 
    '''     This method is called by the Test function of the Execution pane (as soon as the student clicks the "GO" button)
    ''' </summary>
    ''' <returns>A ReadyState, which contains the result of the test.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' result is replaced at the start, so the caller holds a fresh Result even when an
        ' exception is thrown further down.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try

            ' Grading rule: Var_TableCommandes must hold exactly 25 records and
            ' Var_TableLignesCommandes exactly 34. For example 25 and 33 gives Html_Response_B,
            ' while 24 gives Html_Response_SRF whatever the second count. A wrong count goes into
            ' result.Message with Score left at the new Result's default, and the ReadyState is
            ' still Ok, so a wrong answer is not reported as a phase failure.
            If My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes")).RecordCount <> 25 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A table name not found in TableDefs makes the lookup throw, which surfaces as the
            ' test error number instead of a message.
            If My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_TableLignesCommandes")).RecordCount <> 34 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Score 100 is set only when both counts match.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8308_test_error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw exc
        End Try
        ' Unlike the other phases, success here returns Ok directly and never calls MyBase.Test.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' 	The testcomplete method is intended to be used to perform any transactions that mist occur when the VC/VT has been completed.
    ''' </summary>
    ''' <returns>A ReadyState, which contains the result of the completion.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            lReadyState = My.Component.TestComplete.CommonTasks()
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' None is handled apart from the other failures: files in the working folder are
                ' still closed, and if that close fails its own state is returned instead of the
                ' None state.
                If lReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If lCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return lCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lReadyState
            End If

            ' Cleanup order: database parameters are restored, the working file is closed, other
            ' files are closed, user parameters are restored, and then the working folder's files
            ' are closed and FinalTasks runs on that folder. A non-Ok from CloseOtherFiles returns
            ' before RestoreParamUser runs.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            lReadyState = My.Component.TestComplete.CloseOtherFiles()
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            lReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lReadyState
            End If

            ' FinalTasks returns nothing that is checked here, so only an exception from it stops
            ' the phase.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8308_testcomplete_error
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw exc
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        initFieldTable1 = Nothing
        initFieldTable2 = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only after every close step returned Ok; the base class supplies the final
        ' ReadyState.
        Return MyBase.TestComplete()
    End Function

#End Region ' Functions

End Class
