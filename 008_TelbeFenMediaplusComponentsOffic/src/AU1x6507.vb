' Grades whether the user has set the left and right print margins of an Access report to expected
' values, inside a working copy of a database. Each lifecycle override delegates to My.Component
' helpers and returns early with any ReadyState that is not Ok. Wrapped errors carry a number from
' enuExceptionNumber. The overrides share field state, so their order matters: PreInit captures
' the user's Access settings and custom margin registry values in userParameters, InitComplete
' records the table's field names in initFieldTable, PreTest checks against them, and TestComplete
' puts the captured registry values back. Three registry helpers read, write and delete those
' values under the current user's Access Settings key.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Win32


''' <summary>
''' Each override uses the same error pattern. A WindowsApplicationException is rethrown unchanged.
''' Any other exception is wrapped in a WindowsApplicationException that keeps the original as its
''' inner exception and carries the matching enuExceptionNumber. Every exit path closes the trace
''' opened by DebutTrace.
''' </summary>
Class AU1x6507
    Inherits AssignedUnitModel

#Region "Variables"

    ''' <summary>
    ''' Holds the user's state, including the four custom margin registry values, from PreInit until
    ''' TestComplete restores it. A margin value of -1 means the registry value did not exist or
    ''' could not be read.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Filled in InitComplete with the client table's field names, before the user acts. PreTest
    ''' later compares the current fields against this snapshot, so InitComplete must run first.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Casts the base class's pioPaths to this component's Paths type. WorkingFolder,
    ''' SourceFilePath and the named-file indexer used below all come through this property.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#Region "User defined"
    ''' <summary>
    ''' Prepares the environment before the working database exists. It validates resources and the
    ''' application, empties the working folder, captures registry and user settings, and checks
    ''' that a printer exists. The four custom margins are read after SaveParamUser, so
    ''' userParameters holds their pre-test values when FinalTasks receives it.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim autestReadyState As Client.Plugin.Base.AssignedUnit.ReadyState


            ' First fonction to init the parmeters. 
            autestReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' A failed check returns the helper's ReadyState as it is, so the caller sees why
            ' preparation stopped and the base PreInit is not reached.
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return autestReadyState
            End If


            ' Check the valid application
            autestReadyState = My.Component.PreInit.IsValidApplication()
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return autestReadyState
            End If

            ' Empty folders
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            ' retrieve value from Registry 
            My.Component.PreInit.SaveRegistryValues(userParameters)


            ' Check the common tasks :
            '								- Stop directives and close application.
            My.Component.PreInit.CommonTasks()

            ' The report's margins depend on a printer being available, so the unit stops here
            ' when IsPrinterExist reports a state other than Ok.
            autestReadyState = My.Component.ApplicationManager.IsPrinterExist(Me.Resources)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If

            My.Component.PreInit.SaveParamUser(userParameters)
            ' Each call returns -1 when the value is absent. For example, if only CustomLeftMargin
            ' exists and holds 500, the left field gets 500 and the other three get -1.
            ' TestComplete uses those -1 values to decide which registry values to delete.
            userParameters.regCustomLeftMargin_Value = getCustomMarginValue("CustomLeftMargin")
            userParameters.regCustomRightMargin_Value = getCustomMarginValue("CustomRightMargin")
            userParameters.regCustomTopMargin_Value = getCustomMarginValue("CustomTopMargin")
            userParameters.regCustomBottomMargin_Value = getCustomMarginValue("CustomBottomMargin")

            ' Save the initiales values
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6507_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base implementation runs only after every local step has succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source database into the working folder under the destination name from
    ''' resources, then opens that copy in Access. The user therefore works on a copy and never on
    ''' the source file.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim f As FileInfos
        Dim folderInfo As FolderInfos
        Try
            Dim CI As Client.Plugin.Base.AssignedUnit.ReadyState


            ' Check the common tasks :
            CI = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If CI.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return CI
            End If

            ' Init the working file
            ' *********************
            folderInfo = New FolderInfos
            folderInfo.SourceFolder = Me.Paths.SourceFilePath
            folderInfo.DestinationFolder = Me.Paths.WorkingFolder
            f = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                              My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(f)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo, False)

            ' Opens the copied database in Access as the current database, not exclusive and with
            ' an empty password. PreTest and Test rely on it being the database open here.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), _
                                                        False, "")


            ' Check the final tasks : 
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6507_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wae
        Finally
            f = Nothing
            folderInfo = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Runs after the database is open. It selects the client-by-department report, snapshots the
    ''' client table's field names, opens the report in design view, and may overwrite two custom
    ''' margin registry values before the user acts.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim autestReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            autestReadyState = My.Component.InitComplete.CommonTasks()
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return autestReadyState
            End If

            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, _
                                                                   AuResources.GetStringValue("var_ReportClientsDep_Name"), _
                                                                   True)
            ' Captures the field names now, before the user edits anything, so PreTest's
            ' FieldTableOK has an unchanged baseline to compare against.
            initFieldTable = common.getFields(AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(AuResources.GetStringValue("var_ReportClientsDep_Name"), AcView.acViewDesign)


            ' Only an existing registry value equal to exactly 1080135 is replaced with 720090.
            ' Any other value, or -1 for an absent one, is left alone. userParameters still holds
            ' the original, so TestComplete writes 1080135 back.
            If userParameters.regCustomLeftMargin_Value <> -1 Then
                If userParameters.regCustomLeftMargin_Value = 1080135 Then
                    setCustomMarginValue("CustomLeftMargin", 720090)
                End If
            End If
            ' Same rule for the right margin. Only an existing 360045 is replaced with 720090, and
            ' TestComplete's comparison restores the original from userParameters.
            If userParameters.regCustomRightMargin_Value <> -1 Then
                If userParameters.regCustomRightMargin_Value = 360045 Then
                    setCustomMarginValue("CustomRightMargin", 720090)
                End If
            End If

            autestReadyState = My.Component.InitComplete.FinalTasks()
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return autestReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6507_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs before grading. It activates Access, rechecks the printer, confirms the working
    ''' database is open, and checks that the table and report exist. It also checks the report is
    ''' open and active, the edit-mode and view-mode conditions, the table's fields and the report's
    ''' source. The first check that fails stops the sequence, and its ReadyState is returned.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim autestReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Check the common tasks :
            '              - Stop directives and close application.
            autestReadyState = My.Component.PreTest.CommonTasks()
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If

            ' Brings Access forward before the state checks that follow.
            My.Component.ApplicationManager.Activate()

            ' Check printer:
            autestReadyState = My.Component.ApplicationManager.IsPrinterExist(Me.Resources)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If

            ' Check the Working database
            autestReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), _
                                                                            Me.Paths)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If


            ' Check if Table exists 
            autestReadyState = My.Component.PreTest.isObjectExist(AuResources.GetStringValue("var_tableClients_Name"), _
                                                                        AcObjectType.acTable)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If

            ' Check if Report exists 
            autestReadyState = My.Component.PreTest.isObjectExist(AuResources.GetStringValue("var_ReportClientsDep_Name"), _
                                                                        AcObjectType.acReport)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If

            ' if the report is open
            autestReadyState = My.Component.PreTest.isObjectOpened(AuResources.GetStringValue("var_ReportClientsDep_Name"), _
                                                                             AcObjectType.acReport)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If
            ' if the report is activated
            autestReadyState = My.Component.PreTest.isObjectActivated(AuResources.GetStringValue("var_ReportClientsDep_Name"), _
                                                                             AcObjectType.acReport)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If

            ' Add : is in edit mode
            autestReadyState = My.Component.PreTest.IsInEditMode(False)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If

            ' Add : mode
            autestReadyState = My.Component.PreTest.IsValidMode(AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If

            autestReadyState = My.Component.PreTest.IsValidMode(AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If

            ' Check if the fields names are good 
            autestReadyState = My.Component.PreTest.FieldTableOK(AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If
            ' Check 3 : filter
            autestReadyState = My.Component.PreTest.SourceReportOK(AuResources.GetStringValue("var_ReportClientsDep_Name"), _
                                                                    AuResources.GetStringValue("var_tableClients_Name"))
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If
            ' Save the initiales values
            autestReadyState = My.Component.PreTest.FinalTasks()
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return autestReadyState
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6507_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the report's print margins from Access's PrtMip property, read as a byte array. Bytes
    ''' 0 and 1 are compared with the left-margin resource values, and bytes 8 and 9 with the
    ''' right-margin ones. A mismatch is still a successful run. Only the feedback message differs,
    ''' and the score is set to 100 only when both pairs match.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' A new Result is assigned first, so the caller always gets a fresh object through the
        ' ByRef parameter, even on an early return.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            Dim reportClientsDep As Report = _
               My.Component.ApplicationManager.Application.Reports.Item(AuResources.GetStringValue("var_ReportClientsDep_Name"))
            Dim LeftMargin1 As Integer
            Dim LeftMargin2 As Integer
            Dim RightMargin1 As Integer
            Dim RightMargin2 As Integer
            ' The expected byte values come from one of two resource sets, picked by whether the
            ' current region uses metric units. The resource strings are converted implicitly to
            ' Integer.
            If System.Globalization.RegionInfo.CurrentRegion.IsMetric Then
                LeftMargin1 = AuResources.GetStringValue("Var_LeftMargin1Cm")
                LeftMargin2 = AuResources.GetStringValue("Var_LeftMargin2Cm")
                RightMargin1 = AuResources.GetStringValue("Var_RightMargin1Cm")
                RightMargin2 = AuResources.GetStringValue("Var_RightMargin2Cm")
            Else
                LeftMargin1 = AuResources.GetStringValue("Var_LeftMargin1P")
                LeftMargin2 = AuResources.GetStringValue("Var_LeftMargin2P")
                RightMargin1 = AuResources.GetStringValue("Var_RightMargin1P")
                RightMargin2 = AuResources.GetStringValue("Var_RightMargin2P")
            End If
            ' In case of bad marge
            If CType(reportClientsDep.PrtMip, Byte())(0) <> LeftMargin1 Or CType(reportClientsDep.PrtMip, Byte())(1) <> LeftMargin2 Then
                result.Message = AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                ' Returns Ok without setting Score, so a wrong margin is reported through the
                ' message and not through a failed ReadyState.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when the left bytes match. A difference in byte 8 or 9 produces message
            ' B.
            If CType(reportClientsDep.PrtMip, Byte())(8) <> RightMargin1 Or CType(reportClientsDep.PrtMip, Byte())(9) <> RightMargin2 Then
                result.Message = AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Only reached when all four bytes match.
            result.Score = 100
            result.Message = AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6507_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading. It restores database and user parameters, closes the working file
    ''' and any other open files, reconciles the four custom margin registry values with the PreInit
    ''' snapshot, closes everything in the working folder, and runs the final tasks. It returns
    ''' early on any ReadyState that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim autestReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Check the common tasks :
            autestReadyState = My.Component.TestComplete.CommonTasks()
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None and not a failure, the files in the working folder
                ' are still closed before returning. A failure from that close takes priority and
                ' is returned instead of None.
                If (autestReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim closeReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return autestReadyState
            End If

            ' Restores the database parameters before the working file is closed.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), _
                                Me.Paths)

            ' Check to close the other files 
            autestReadyState = My.Component.TestComplete.CloseOtherFiles()
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return autestReadyState
            End If
            ' Set User Properties
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' A margin that did not exist before the test but exists now is deleted. The existence
            ' check comes first because RegistryKey.DeleteValue with one argument throws when the
            ' value is missing.
            If userParameters.regCustomLeftMargin_Value = -1 And getCustomMarginValue("CustomLeftMargin") <> -1 Then
                deleteCustomMarginKey("CustomLeftMargin")
            End If
            If userParameters.regCustomRightMargin_Value = -1 And getCustomMarginValue("CustomRightMargin") <> -1 Then
                deleteCustomMarginKey("CustomRightMargin")
            End If
            If userParameters.regCustomTopMargin_Value = -1 And getCustomMarginValue("CustomTopMargin") <> -1 Then
                deleteCustomMarginKey("CustomTopMargin")
            End If
            If userParameters.regCustomBottomMargin_Value = -1 And getCustomMarginValue("CustomBottomMargin") <> -1 Then
                deleteCustomMarginKey("CustomBottomMargin")
            End If
            ' Writes the snapshot back wherever it differs from the registry. For example, a left
            ' margin saved as 1080135 and changed to 720090 in InitComplete is set back to
            ' 1080135. A margin deleted just above now reads -1, matching its snapshot of -1, so
            ' it is not written.
            If userParameters.regCustomLeftMargin_Value <> getCustomMarginValue("CustomLeftMargin") Then
                setCustomMarginValue("CustomLeftMargin", userParameters.regCustomLeftMargin_Value)
            End If
            If userParameters.regCustomRightMargin_Value <> getCustomMarginValue("CustomRightMargin") Then
                setCustomMarginValue("CustomRightMargin", userParameters.regCustomRightMargin_Value)
            End If
            If userParameters.regCustomTopMargin_Value <> getCustomMarginValue("CustomTopMargin") Then
                setCustomMarginValue("CustomTopMargin", userParameters.regCustomTopMargin_Value)
            End If
            If userParameters.regCustomBottomMargin_Value <> getCustomMarginValue("CustomBottomMargin") Then
                setCustomMarginValue("CustomBottomMargin", userParameters.regCustomBottomMargin_Value)
            End If

            ' Close all the files in the directory
            autestReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If autestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return autestReadyState
            End If
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6507_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
    Private Function countSections(ByVal nameReport As String) As Integer
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "countSections")
        Dim reportSources As Report
        Dim SectionCount As Integer
        Try
            ' set the object for the both reports
            reportSources = My.Component.ApplicationManager.Application.Reports(nameReport)
            Dim reportSourceSection As Section
            SectionCount = 0
            Do While SectionCount <= 8
                reportSourceSection = reportSources.Section(SectionCount)
                SectionCount = SectionCount + 1
            Loop
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "countSections")
            Return SectionCount

        Catch ex As Exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "countSections")
            Return SectionCount
        End Try
    End Function
    ''' <summary>
    ''' Reads the named custom margin from the current user's Access Settings key, opened read-only.
    ''' It returns -1 when the key or the value is missing, or when conversion fails. A stored value
    ''' of -1 therefore cannot be told apart from an absent one.
    ''' </summary>
    Function getCustomMarginValue(ByVal nameCustomMargin As String) As Integer
        Dim RegKey As RegistryKey = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "getCustomMarginValue")
        Try

            RegKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Settings", False)
            If (Not RegKey Is Nothing) Then
                If Not (RegKey.GetValue(nameCustomMargin) Is Nothing) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getCustomMarginValue")
                    ' The value is turned into a string and then into an Integer, so any type that
                    ' prints as a whole number is accepted. A non-numeric string throws and falls
                    ' to the catch, which returns -1.
                    Return CType(RegKey.GetValue(nameCustomMargin).ToString, Integer)
                Else
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getCustomMarginValue")
                    Return -1
                End If
            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getCustomMarginValue")
                Return -1
            End If


        Catch ex As Exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getCustomMarginValue")
            Return -1
        Finally
            ' The key is closed on every path, including each early Return and the catch.
            If Not RegKey Is Nothing Then
                RegKey.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Writes the named margin as a DWORD under the writable Settings key. If the key does not
    ''' exist, nothing is written and no error is raised. Exceptions from opening or writing are not
    ''' caught here and reach the calling lifecycle method's handler.
    ''' </summary>
    Sub setCustomMarginValue(ByVal nameCustomMargin As String, ByVal value As Integer)
        Dim RegKey As RegistryKey = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "setCustomMarginValue")
        RegKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Settings", True)
        If (Not RegKey Is Nothing) Then
            RegKey.SetValue(nameCustomMargin, value, RegistryValueKind.DWord)
            RegKey.Close()
        End If
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "setCustomMarginValue")
    End Sub
    ''' <summary>
    ''' Removes the named margin value from the writable Settings key. Callers check that the value
    ''' exists first, because DeleteValue with only a name throws when it is missing. A missing key
    ''' is skipped without error.
    ''' </summary>
    Sub deleteCustomMarginKey(ByVal nameCustomMargin As String)
        Dim RegKey As RegistryKey = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "deleteCustomMarginKey")
        RegKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Settings", True)
        If (Not RegKey Is Nothing) Then
            RegKey.DeleteValue(nameCustomMargin)
            RegKey.Close()
        End If
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "deleteCustomMarginKey")
    End Sub
    ''' <summary>
    ''' The error numbers attached to wrapped exceptions, one for each lifecycle phase, so a logged
    ''' failure identifies the phase where it happened.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6507_PreInit_Error = 44507225
        AU1x6507_Init_Error = 44507226
        AU1x6507_InitComplete_Error = 44507227
        AU1x6507_PreTest_Error = 44507228
        AU1x6507_Test_Error = 44507229
        AU1x6507_TestComplete_Error = 44507230
    End Enum
#End Region


End Class
