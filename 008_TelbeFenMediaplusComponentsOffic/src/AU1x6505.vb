' Runs one graded exercise on an Access report through the plugin lifecycle phases PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, and the host must call them in that order. PreInit
' saves the user and registry settings into savedUserParameters, and TestComplete restores them
' from it. InitComplete records the client table's field names into initFieldTable, and PreTest
' later checks the table against that list. Each phase returns early with any non-Ok ReadyState
' from a helper step. A WindowsApplicationException is rethrown unchanged, and any other exception
' is wrapped with that phase's error number, logged and thrown.
Option Strict On
Option Explicit On
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access
Imports Aut = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component

''' <summary>
''' Grades the structure of one report in a working copy of a database. The copy is prepared,
''' checked and cleaned up in its own phases around the Test call.
''' </summary>
Friend Class AU1x6505
	Inherits AssignedUnitModel

#Region "Exceptions"
	''' <summary>
	''' Holds one error number for each lifecycle phase. It is set on the
	''' WindowsApplicationException that wraps an unexpected exception, so callers can tell which
	''' phase failed.
	''' </summary>
	Private Enum enuExceptionNumber As Integer
		AU1x6505_PreInit_Error = 44507213
		AU1x6505_Init_Error = 44507214
		AU1x6505_InitComplete_Error = 44507215
		AU1x6505_PreTest_Error = 44507216
		AU1x6505_Test_Error = 44507217
		AU1x6505_TestComplete_Error = 44507218
	End Enum
#End Region

#Region "Paths"
    ''' <summary>
    ''' Gives a typed view of the paths stored in pioPaths. The cast fails at run time if pioPaths
    ''' holds an object that is not a Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' The indexed form Paths(key), used later with "File_DestinationName_1", looks up the
            ' full path of the working copy. Paths.WorkingFolder is the folder that PreInit
            ' empties and TestComplete closes files in.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser. The same instance must survive between those two
    ''' phases.
    ''' </summary>
    Private savedUserParameters As New UserParameters
    Private commonTools As New Tools.Common
    Private dialogBoxHelper As New DialogBox
    ''' <summary>
    ''' Field names of the client table, captured in InitComplete. PreTest passes them to
    ''' FieldTableOK, so PreTest depends on InitComplete having run first on this instance.
    ''' </summary>
    Private initFieldTable As New MyListOfString


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
          Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' Prepares the machine before any file is opened: it validates the resources and the
    ''' application, empties the working folder, then saves registry and user settings so
    ''' TestComplete can restore them.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim rs As ReadyState

            ' The resource check runs first, so a non-Ok state stops the phase before the working
            ' folder or any settings are touched.
            rs = My.Component.PreInit.initAU(Resources)
            If (rs.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If

            rs = My.Component.PreInit.IsValidApplication()
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If

            'empty the folder
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'Save the registry values
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)

            ' The working folder is emptied before Init copies the exercise file into it. This
            ' keeps stale files from earlier runs out of the working copy's location.
            My.Component.PreInit.CommonTasks()

            ' save parameters user
            My.Component.PreInit.SaveParamUser(savedUserParameters)

            ' Tasks that should be executed each time before pre-Init
            My.Component.PreInit.FinalTasks(savedUserParameters)

        Catch ex As WindowsApplicationException
            ' exception has already been catched in Component classes
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace of exceptions that the component helpers
            ' have already wrapped and logged.
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6505_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Any other failure is wrapped once with the PreInit number, so callers see a single
            ' exception type for every phase.
            Throw (newEx)
        End Try
        ' Finally :
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The end trace is written before the base call, so only the success path reaches the base
        ' class's own PreInit result.
        PreInit = MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Copies the exercise database from the source folder into the working folder and opens that
    ''' copy in Access. The user edits and Test grades the copy, never the source file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos
        Try
            ' Get the common results
            Dim rs As ReadyState = My.Component.Init.CommonTasks(Aut.Resources.AuResources)
            If (rs.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return rs
            End If

            folderInfo = New FolderInfos()
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.WorkingFolder

            ' The source and destination file names both come from the unit's resources. The
            ' destination name is the same key later passed to Paths() to find the opened working
            ' copy.
            fileInfo = New FileInfos(Aut.Resources.AuResources.GetStringValue("File_SourceName_1"), Aut.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)

            FileSystem.FileCopy(folderInfo, False)

            ' open the database
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))
            ' Tasks that should be executed each time 
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            ' exception has already been catched in Component classes
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6505_Init_Error

            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw (newEx)
        Finally
            ' Runs on success and on failure alike. Clearing these locals has no effect on the
            ' returned state.
            fileInfo = Nothing
            folderInfo = Nothing
        End Try
        ' Finally :
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Init = MyBase.Init

    End Function

    ''' <summary>
    ''' Sets the starting view for the user: it selects the report in the database window, snapshots
    ''' the client table's field names, then opens the report in Design view.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim rs As ReadyState

        Try
            rs = My.Component.InitComplete.CommonTasks()
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rs
            End If
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(objecttype:=AcObjectType.acReport, objectname:=Aut.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), InDatabaseWindow:=True)

            ' The field list is taken now, before the user can change anything. PreTest compares
            ' the current table against this snapshot to notice fields that were renamed, added or
            ' removed.
            initFieldTable = commonTools.getFields(Aut.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            ' Opening in acViewDesign puts the report into the editable state that the PreTest
            ' checks on opened, activated and edit mode expect.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(reportname:=Aut.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), View:=AcView.acViewDesign, WindowMode:=AcWindowMode.acWindowNormal)

            rs = My.Component.InitComplete.FinalTasks()
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rs
            End If
        Catch ex As WindowsApplicationException
            ' exception has already been catched in Component classes
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6505_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw (newEx)
        End Try
        ' Finally :
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return (MyBase.InitComplete)
    End Function

    ''' <summary>
    ''' Checks, step by step, that the working database and report are still in a state that can be
    ''' graded. It stops at the first check that returns a non-Ok state, and the order of checks
    ''' decides which problem is reported.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim rs As ReadyState
            rs = My.Component.PreTest.CommonTasks()
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            ' Activate the Access application
            My.Component.ApplicationManager.Activate()

            ' Confirms that the open database is the working copy from Init and not some other
            ' file.
            rs = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' Is the requested table Name exist
            rs = My.Component.PreTest.isObjectExist(Aut.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' Is the requested report Name exist
            rs = My.Component.PreTest.isObjectExist(Aut.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' Is the requested report opened
            rs = My.Component.PreTest.isObjectOpened(Aut.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' Is the requested report activated
            rs = My.Component.PreTest.isObjectActivated(Aut.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' Is the requested report in Edit mode
            rs = My.Component.PreTest.IsInEditMode(False)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' Is Table in valid mode
            rs = My.Component.PreTest.IsValidMode(Aut.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' Is Report in valid mode
            rs = My.Component.PreTest.IsValidMode(Aut.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.SourceReportOK(Aut.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Aut.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' Compares the client table against the snapshot taken in InitComplete. If
            ' InitComplete did not run, initFieldTable is still the empty list created with the
            ' field.
            rs = My.Component.PreTest.FieldTableOK(Aut.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' Is the Report with valid number of sections
            rs = My.Component.PreTest.countSectionsReportOK(CInt(countSections(Aut.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"))))
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.FinalTasks()
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            ' exception has already been catched in Component classes
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6505_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw (newEx)
        End Try
        ' Finally :
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
    ''' <summary>
    ''' Grades the report layout by stopping at the first failing rule and putting that rule's
    ''' response message in result. Every graded outcome, pass or fail, returns an Ok ReadyState,
    ''' and only a full pass sets Score to 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim Ok As Boolean = True
        Dim nbSection As Integer
        ' The ByRef result is replaced at the start, so the caller never sees a message or score
        ' left over from an earlier run.
        result = New Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            With My.Component.ApplicationManager.Application.Reports(Aut.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"))

                nbSection = countSections(Aut.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"))
                ' More than seven existing sections fails with response F. For example, detail,
                ' report header and footer, page header and footer, and a level 1 group header and
                ' footer make 7 and pass; adding a level 2 group header makes 8 and fails.
                If nbSection > 7 Then
                    result.Message = Aut.Resources.AuResources.GetStringValue("Html_Response_F")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' Check  if control 'var_controlEnTeteGrp_Name' don't exist in EnTeteGroup 
                Dim txtObject As Section
                ' Reads the level 1 group header. If the report has no grouping, the read throws
                ' and the Catch below wraps it as a Test error, not a graded answer.
                txtObject = .Section(AcSection.acGroupLevel1Header)
                ' The header must hold exactly one control, and it must be a TextBox whose name
                ' matches var_controlEnTeteGrp_Name, ignoring case. The empty branch is the
                ' passing case, and every other shape returns response A.
                If txtObject.Controls.Count = 1 Then
                    If TypeOf txtObject.Controls(0) Is TextBox Then
                        If CType(txtObject.Controls(0), TextBox).Name.ToLower = Aut.Resources.AuResources.GetStringValue("var_controlEnTeteGrp_Name").ToLower Then

                        Else
                            result.Message = Aut.Resources.AuResources.GetStringValue("Html_Response_A")
                            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                            Return New ReadyState(ReadyState.EnuReadyState.Ok)
                        End If
                    Else
                        result.Message = Aut.Resources.AuResources.GetStringValue("Html_Response_A")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    result.Message = Aut.Resources.AuResources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If

                ' Check  if 3 TextBox  and  3 Labels controls & their names exist in PiedGroup 
                Dim txtObject1 As Section = CType(.Section(AcSection.acGroupLevel1Footer), Section)
                ' The level 1 group footer must hold exactly three controls, or the answer fails
                ' with response B before the per-control loop runs.
                If txtObject1.Controls.Count <> 3 Then
                    result.Message = Aut.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' Each of the three controls must be a Label named like var_control3PiedGrp_Name,
                ' or a TextBox named like var_control1PiedGrp_Name or var_control2PiedGrp_Name,
                ' ignoring case. Their order in the collection is not checked.
                For i As Integer = 0 To 2
                    ' This uses And, not AndAlso, so both type tests are evaluated. The line
                    ' rejects any control that is neither a TextBox nor a Label.
                    If Not TypeOf txtObject1.Controls(i) Is TextBox And Not TypeOf txtObject1.Controls(i) Is Label Then
                        Ok = False
                        Exit For
                    ElseIf TypeOf txtObject1.Controls(i) Is Label AndAlso CType(txtObject1.Controls(i), Label).Name.ToLower <> Aut.Resources.AuResources.GetStringValue("var_control3PiedGrp_Name").ToLower Then
                        Ok = False
                        Exit For
                    ElseIf TypeOf txtObject1.Controls(i) Is TextBox AndAlso (CType(txtObject1.Controls(i), TextBox).Name.ToLower <> Aut.Resources.AuResources.GetStringValue("var_control2PiedGrp_Name").ToLower And CType(txtObject1.Controls(i), TextBox).Name.ToLower <> Aut.Resources.AuResources.GetStringValue("var_control1PiedGrp_Name").ToLower) Then
                        Ok = False
                        Exit For
                    End If
                Next

                If Not Ok Then
                    result.Message = Aut.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' Check  if no sections has  'Force New page' in entire report  
                If txtObject.ForceNewPage = 0 And txtObject1.ForceNewPage = 0 Then
                    result.Message = Aut.Resources.AuResources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                ElseIf txtObject.ForceNewPage = 2 Or txtObject.ForceNewPage = 3 Then
                    result.Message = Aut.Resources.AuResources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                ElseIf txtObject1.ForceNewPage = 1 Or txtObject1.ForceNewPage = 3 Then
                    result.Message = Aut.Resources.AuResources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' Reached only when every rule above has passed.
                result.Score = 100
                result.Message = Aut.Resources.AuResources.HtmlWellDone

            End With
        Catch ex As WindowsApplicationException
            ' This catch writes no error log and only closes the trace before rethrowing the
            ' already wrapped exception.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6505_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw (newEx)
        End Try
        ' The trace is tagged "Ok" only on this full-pass path. The early returns tag it with the
        ' letter of the failing response.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading. It restores database settings, closes the working copy and other
    ''' files, restores user settings, then closes anything still open in the working folder before
    ''' the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim rs As ReadyState = My.Component.TestComplete.CommonTasks()
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' folder. If that close fails, its state is returned instead of None. Any other
                ' non-Ok state returns with no cleanup.
                If rs.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            ' Database settings are restored while the working copy is still open, so this must
            ' stay before CloseWorkingFile.
            My.Component.TestComplete.RestoreParamDatabase(savedUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            rs = My.Component.TestComplete.CloseOtherFiles()
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            ' Restore the user parameters
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)

            ' Runs after the named files are closed, to release anything left open in the working
            ' folder before the final tasks get that folder.
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            ' Tasks that should be executed each time
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            ' exception has already been catched in Component classes
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6505_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw (newEx)
        End Try
        ' Finally :
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function


    ''' <summary>
    ''' Counts how many of the nine section kinds (AcSection 0 to 8, detail through level 2 group
    ''' footer) exist on the report. Each kind is probed with isSectionExist, so a report with only
    ''' detail, page header and page footer returns 3.
    ''' </summary>
    Private Function countSections(ByVal nameReport As String) As Integer
        Dim compter As Integer = 0
        TraceHelp.DebutTrace(Me.GetType.ToString, "countSections")

        With My.Component.ApplicationManager.Application.Reports(nameReport)
            ' The upper bound 8 limits the probe to sections up to group level 2. Sections of
            ' deeper group levels are never counted.
            For i As Integer = 0 To 8
                If isSectionExist(nameReport, CType(i, AcSection)) Then
                    compter += 1
                End If
            Next
        End With
        TraceHelp.FinTrace(Me.GetType.ToString, "countSections")
        Return compter
    End Function

    ''' <summary>
    ''' Treats a section as present when reading it does not throw. Any exception, including one
    ''' caused by a wrong report name or by the report not being open, counts as a missing section.
    ''' </summary>
    Private Function isSectionExist(ByVal nameReport As String, ByVal typeSection As AcSection) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "isSectionExist")
        Try
            Dim mySection1 As Section

            mySection1 = My.Component.ApplicationManager.Application.Reports(nameReport).Section(typeSection)
            TraceHelp.FinTrace(Me.GetType.ToString, "isSectionExist", "True")
            Return True
        Catch ex As Exception

            ' The section could not be read, so it does not exist
            TraceHelp.FinTrace(Me.GetType.ToString, "isSectionExist", "False")
            ' Returning False here instead of rethrowing is what lets countSections probe every
            ' section kind without stopping at the first one that is missing.
            Return False
        End Try
    End Function

End Class
