' Prepares, checks and grades an exercise on a Microsoft Access table, following the lifecycle of
' the assigned-unit base class. PreInit clears the working folder and saves the user's settings.
' Init copies the source database into that folder and opens the copy. InitComplete opens the
' target table and records its field names and row count, and PreTest compares against those
' values before grading. Test passes only if the table's TotalsRow property is true, and
' TestComplete restores the saved settings and closes the files. Each phase returns early with the
' first non-Ok ReadyState it gets.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

Friend Class AU1x6114
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by PreInit through SaveRegistryValues and SaveParamUser, then handed back to
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete, so one instance must live through
    ''' the whole lifecycle.
    ''' </summary>
    Private userParameters As New UserParameters
    Private commonTools As New Tools.Common
    Private dialogbox As New DialogBox
    ''' <summary>
    ''' Field names captured in InitComplete and compared by FieldTableOK in PreTest; until
    ''' InitComplete runs it holds only the empty list created here.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' Row count captured in InitComplete and passed to PreTest.CountRecord; it stays 0 if
    ''' InitComplete has not run.
    ''' </summary>
    Private countRecord As Integer = 0

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per lifecycle phase, so a logged error shows
    ''' which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6114_PreInit_Error = 44506899
        AU1x6114_Init_Error = 44506900
        AU1x6114_InitComplete_Error = 44506901
        AU1x6114_PreTest_Error = 44506902
        AU1x6114_Test_Error = 44506903
        AU1x6114_TestComplete_Error = 44506904
    End Enum
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Hides the base Paths to expose the Access-specific type over the same pioPaths field;
    ''' DirectCast throws if pioPaths holds any other type.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return DirectCast(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#Region "Méthodes"
#Region "MediaPlus.IClientComponent Implementation"
    ''' <summary>
    ''' Sets up the environment before the exercise file exists and saves the user's settings so
    ''' TestComplete can restore them later.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "PreInit")
        Try
            Dim rs As ReadyState

            ' Resource loading and the application check must both return Ok before anything on
            ' disk or in the registry is touched.
            rs = V2013.Access.AssignedUnits.My.Component.PreInit.initAU(Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreInit")
                Return rs
            End If

            rs = V2013.Access.AssignedUnits.My.Component.PreInit.IsValidApplication
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreInit")
                Return rs
            End If

            ' Clears what is left in the working folder before Init copies a fresh database there.
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            ' Settings are saved before CommonTasks runs, and user parameters are saved after it,
            ' and the same userParameters object is filled both times.
            V2013.Access.AssignedUnits.My.Component.PreInit.SaveRegistryValues(userParameters)

            V2013.Access.AssignedUnits.My.Component.PreInit.CommonTasks()

            V2013.Access.AssignedUnits.My.Component.PreInit.SaveParamUser(userParameters)

            V2013.Access.AssignedUnits.My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "PreInit")
            ' Exceptions already in the plugin's own type are rethrown unchanged so their error
            ' number is kept. This catch must stay before the general one, or they would be
            ' wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and logged. FinTrace is
            ' called on every exit path to match the DebutTrace at the top.
            Dim excep As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & [GetType].ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x6114_PreInit_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace([GetType].ToString, "PreInit")
            Throw excep
        End Try
        TraceHelp.FinTrace([GetType].ToString, "PreInit")
        ' On success the base class's PreInit result is returned, not a fixed Ok.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source database into the working folder and opens the copy, so the user works on
    ''' a throwaway file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "Init")
        Dim myFile1 As FileInfos
        Dim myFolder As FolderInfos
        Try
            Dim rs As ReadyState = V2013.Access.AssignedUnits.My.Component.Init.CommonTasks(V2013.Access.AssignedUnits.My.Component.Resources.AuResources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "Init")
                Return rs
            End If
            ' A folder descriptor with one source/destination file pair. Source and destination
            ' names come from resource keys File_SourceName_1 and File_DestinationName_1.
            myFolder = New FolderInfos()
            myFolder.SourceFolder = Paths.SourceFilePath
            myFolder.DestinationFolder = Paths.WorkingFolder
            myFile1 = New FileInfos(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            myFolder.FileInfosList.Add(myFile1)
            FileSystem.FileCopy(myFolder, False)

            ' The copied file is looked up through the Paths indexer under the same destination
            ' key. It is opened non-exclusively with an empty password.
            V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            V2013.Access.AssignedUnits.My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "Init")
            Throw
        Catch ex As Exception
            Dim excep As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType].ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x6114_Init_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace([GetType].ToString, "Init")
            Throw excep
        Finally
            ' Runs whether Init returns or throws, releasing the two descriptors.
            myFile1 = Nothing
            myFolder = Nothing
        End Try
        TraceHelp.FinTrace([GetType].ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Puts the table into the state the user starts from and records the baseline that PreTest
    ''' checks against.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "InitComplete")
        Try
            Dim rs As ReadyState

            rs = V2013.Access.AssignedUnits.My.Component.InitComplete.CommonTasks
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "InitComplete")
                Return rs
            End If

            ' The table named by resource Var_Table is selected and then opened in datasheet view
            ' for editing, so it becomes the active datasheet used below.
            V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)

            V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.DoCmd.OpenTable(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)


            ' Takes a snapshot of the table's field names for the FieldTableOK check.
            initFieldTable = commonTools.getFields(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' Row count at start, read from the table definition. For example, 25 rows here means
            ' PreTest later passes 25 to CountRecord.
            countRecord = V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.CurrentDb.TableDefs(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount

            ' Applies to Screen.ActiveDatasheet, so it depends on OpenTable having just made this
            ' table the active one.
            V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn = True


            rs = V2013.Access.AssignedUnits.My.Component.InitComplete.FinalTasks
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "InitComplete")
                Return rs
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim excep As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType].ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x6114_InitComplete_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace([GetType].ToString, "InitComplete")
            Throw excep
        End Try
        TraceHelp.FinTrace([GetType].ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks before grading. The first check that is not Ok is returned, so later
    ''' checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "PreTest")
        Try
            Dim rs As ReadyState

            rs = V2013.Access.AssignedUnits.My.Component.PreTest.CommonTasks
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return rs
            End If

            ' The application is brought to the front before the database, object and view checks
            ' that follow.
            V2013.Access.AssignedUnits.My.Component.ApplicationManager.Activate()

            ' The database check, then the table checks below, all use the same Paths key and
            ' Var_Table name that Init and InitComplete used.
            rs = V2013.Access.AssignedUnits.My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return rs
            End If

            rs = V2013.Access.AssignedUnits.My.Component.PreTest.isObjectExist(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return rs
            End If

            rs = V2013.Access.AssignedUnits.My.Component.PreTest.isObjectOpened(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return rs
            End If

            rs = V2013.Access.AssignedUnits.My.Component.PreTest.isObjectActivated(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return rs
            End If

            ' The check runs with False and must return Ok before the mode and view checks.
            rs = V2013.Access.AssignedUnits.My.Component.PreTest.IsInEditMode(False)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return rs
            End If

            rs = V2013.Access.AssignedUnits.My.Component.PreTest.IsValidMode(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return rs
            End If

            ' Passes the pivot-table view constant as the view to check for the table.
            rs = V2013.Access.AssignedUnits.My.Component.PreTest.isTableViewOk(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPivotTable)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return rs
            End If

            ' Compares the table against the field snapshot and then the row count taken in
            ' InitComplete, so InitComplete must have run first.
            rs = V2013.Access.AssignedUnits.My.Component.PreTest.FieldTableOK(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return rs
            End If

            rs = V2013.Access.AssignedUnits.My.Component.PreTest.CountRecord(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return rs
            End If

            rs = V2013.Access.AssignedUnits.My.Component.PreTest.FinalTasks
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim excep As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & [GetType].ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x6114_PreTest_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace([GetType].ToString, "PreTest")
            Throw excep
        End Try
        TraceHelp.FinTrace([GetType].ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades by one property of the table definition. A checker step that fails makes the method
    ''' return Ok with a hint message, not throw.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' Created before anything else, so the caller's result is always a new object, even when
        ' an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace([GetType].ToString, "Test")
        Try
            ' CBool converts the TotalsRow property value. When it is false, the message comes
            ' from resource Html_Response_A and Score is left as the new Result set it.
            If Not CBool(V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.CurrentDb.TableDefs(V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table")).Properties("TotalsRow").Value) Then
                result.Message = V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when TotalsRow is true: full score of 100 with the well-done message.
            result.Score = 100
            result.Message = V2013.Access.AssignedUnits.My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "Test")
            Throw
        Catch ex As Exception
            Dim excep As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & [GetType].ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x6114_Test_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace([GetType].ToString, "Test")
            Throw excep
        End Try
        TraceHelp.FinTrace([GetType].ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes what the earlier phases set up: saved settings are restored and the opened files are
    ''' closed.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "TestComplete")

        Try
            Dim rs As ReadyState = V2013.Access.AssignedUnits.My.Component.TestComplete.CommonTasks
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' If CommonTasks returns None, files in the working folder are still closed. A
                ' failure there replaces the None state; otherwise None itself is returned.
                If rs.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim rsClose As ReadyState = V2013.Access.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If rsClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                        Return rsClose
                    End If
                End If
                TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                Return rs
            End If
            ' restore parametres database
            V2013.Access.AssignedUnits.My.Component.TestComplete.RestoreParamDatabase(userParameters)

            V2013.Access.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            rs = V2013.Access.AssignedUnits.My.Component.TestComplete.CloseOtherFiles
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                Return rs
            End If

            V2013.Access.AssignedUnits.My.Component.TestComplete.RestoreParamUser(userParameters)

            ' A second pass over the working folder after the targeted closes. It must return Ok
            ' before finalTasks runs on that folder.
            rs = V2013.Access.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                Return rs
            End If

            V2013.Access.AssignedUnits.My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim excep As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & [GetType].ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x6114_TestComplete_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace([GetType].ToString, "TestComplete")
            Throw excep
        End Try
        TraceHelp.FinTrace([GetType].ToString, "TestComplete")
        ' As in the other phases, success defers to the base class's TestComplete result.
        Return MyBase.TestComplete()
    End Function

#End Region
#End Region

End Class
