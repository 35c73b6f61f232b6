' Grades an Access report exercise through six overridden phases. PreInit records user and
' registry settings and empties the working folder; Init copies the source database there and
' opens the copy. InitComplete snapshots the client table's fields and opens the report in design
' view; PreTest checks that the database, table and report are still in the expected state. Test
' counts the report's group levels and picks a result message from them, with score 100 for only
' one layout, and TestComplete restores the recorded settings and closes the files. The phases
' must run in that order, because userParameters, initFieldTable and the copied file pass from
' earlier phases to later ones.
#Region "Imports"
Imports System.Globalization.CultureInfo
Imports System.Globalization.CompareInfo
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base
#End Region
''' <summary>
''' Class AU1x8504
''' </summary>
''' <remarks></remarks>
Friend Class AU1x8504
    Inherits AssignedUnitModel

#Region "Declaration"
#Region "Enumeration"
    ''' <summary>
    ''' Enum Exception Number
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Only the first member has an explicit value, and each later member is one higher by
        ''' Visual Basic enum numbering. So init_error is 74685589, initcomplete_error is 74685590,
        ''' pretest_error is 74685591, test_error is 74685592 and testcomplete_error is 74685593.
        ''' Each phase's Catch block stores its own member in ErrorNumber. Inserting a member in the
        ''' middle would shift the numbers of all members after it.
        ''' </summary>
        AU1x8504_preinit_error = 74685588
        AU1x8504_init_error
        AU1x8504_initcomplete_error
        AU1x8504_pretest_error
        AU1x8504_test_error
        AU1x8504_testcomplete_error
    End Enum
#End Region

#Region "Variable"
    ''' <summary>
    ''' Shared across phases. PreInit fills it through SaveRegistryValues and SaveParamUser, and
    ''' TestComplete hands the same instance to RestoreParamDatabase and RestoreParamUser. Replacing
    ''' it between those phases would restore settings that were never recorded.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ' 20130524 >
    Private common As New Tools.Common
    ' 20130524 <
    Private dialogbox As New Tools.DialogBox

    ''' <summary>
    ''' InitComplete replaces this with the client table's field names, taken before the user edits
    ''' anything. PreTest gives it to FieldTableOK as the reference list. If InitComplete has not
    ''' run, PreTest compares against the instance created here.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString
#End Region
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Dim myGuid As System.Guid
            Return myGuid
        End Get
    End Property

    ''' <summary>
    ''' A typed view over the inherited pioPaths. The CType cast throws if pioPaths holds any other
    ''' type. Indexing it with a resource key such as "File_DestinationName_1" gives the path of the
    ''' working copy that Init, PreTest and TestComplete use.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            ' The getter casts on every read and keeps no copy, so a later assignment to pioPaths
            ' takes effect at once.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Implemented Method"
    ''' <summary>
    ''' pre-initialisation 
    ''' </summary>
    ''' <returns>a ReadyState</returns>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        ' Each validation helper returns a ReadyState. The first one that is not Ok is returned at
        ' once, after closing the trace, and the remaining steps are skipped, including emptying
        ' the working folder and saving settings.
        Try
            'Init the Resource Manager
            Dim myReadyState As Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return (myReadyState)
            End If
            ' This runs only after the resource manager has initialised successfully, so a failed
            ' resource setup is reported before any application check.
            myReadyState = My.Component.PreInit.IsValidApplication()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return (myReadyState)
            End If


            ' 20130524 >
            common.emptyTheFolder(Me.Paths.WorkingFolder)
            ' 20130524 <
            'Specific Methods
            ' Save Registry Values
            My.Component.PreInit.SaveRegistryValues(Me.userParameters)

            'commons tasks common to all the AssignedUnits
            My.Component.PreInit.CommonTasks()

            'start of the specific part of the PreInit method

            'Saving the user parameters.
            My.Component.PreInit.SaveParamUser(Me.userParameters)

            'Kill Office Applications
            My.Component.PreInit.FinalTasks(Me.userParameters)

        Catch already As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged, so
            ' the error number set where it arose is kept and it is not wrapped twice.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped together with the phase's error number and logged
            ' through Trace.TraceError. The trace is closed before throwing, and the original
            ' exception stays reachable as the inner exception.
            Dim Already_as_WindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            Already_as_WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8504_preinit_error
            Trace.TraceError("Error : " & Already_as_WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw Already_as_WindowsApplicationException
        End Try
        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Once every step here has succeeded, the base class decides the ReadyState that PreInit
        ' finally returns.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' This method is the first to be executed. It allows Init the all environment.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so the Finally block can clear it. Finally runs on the early
        ' return, on an exception and on success alike.
        Dim fileInfosObject As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            'Commons Tasks
            Dim myReadyState As Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return (myReadyState)
            End If
            ' >>> AU1.3.10.8 - DT.707 - 24012014
            'Copy the files
            Dim folderInfosObject As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The file named by resource File_SourceName_1 in SourceFilePath is copied into
            ' WorkingFolder under the name File_DestinationName_1. The user then works on the copy
            ' and the source stays unchanged. PreInit has already emptied this folder.
            folderInfosObject.SourceFolder = Me.Paths.SourceFilePath
            folderInfosObject.DestinationFolder = Me.Paths.WorkingFolder

            fileInfosObject = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfosObject.FileInfosList.Add(fileInfosObject)

            ' The copy must finish before OpenCurrentDatabase, which opens the copied file at
            ' Paths("File_DestinationName_1"). The Exclusive argument is False, so the file is not
            ' opened for exclusive use.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfosObject, False)
            ' <<< AU1.3.10.8 - DT.707 - 24012014
            'Open database
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False)
            ' >>> AU1.3.10.8 - DT.707 - 24012014

            'Final Tasks
            My.Component.Init.FinalTasks()
            ' <<< AU1.3.10.8 - DT.707 - 24012014
        Catch already As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim Already_as_WindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Already_as_WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8504_init_error
            Trace.TraceError("Error : " & Already_as_WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw Already_as_WindowsApplicationException
        Finally
            ' This only drops the local reference. The entry added to FileInfosList stays there.
            fileInfosObject = Nothing
        End Try
        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' The returned state comes from the base class unless CommonTasks failed earlier.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' A non-Ok state from CommonTasks stops the phase before the report is selected or
            ' opened.
            Dim myReadyState As Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return (myReadyState)
            End If


            '// Open the appropriate object
            '--------------------
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), True)
            '-------------------------------------
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.Common.paramField.name, True)
            ' The field snapshot is taken first, while the table is still untouched. The report is
            ' then opened in design view, which puts it in Application.Reports by name for Test
            ' and lets the user edit its grouping.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcView.acViewDesign)


            'If once opened the report is in group mode, we disable it.
            If (My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("Grouping").ToString().ToLower() = "true") Then
                ' GetPressedMso gives a Boolean, and its text is lowercased before comparing with
                ' "true". ExecuteMso toggles the Grouping control, so it is run only when the
                ' control is pressed, which leaves it unpressed. Running it every time would
                ' switch grouping on when it was off.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("Grouping")
            End If

            'Tasks
            myReadyState = My.Component.InitComplete.FinalTasks()
            ' Only this final helper can still return a non-Ok state after the report has been
            ' opened.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return (myReadyState)
            End If
        Catch already As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim Already_as_WindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Already_as_WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8504_initcomplete_error
            Trace.TraceError("Error : " & Already_as_WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw Already_as_WindowsApplicationException
        End Try

        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' Each check from here on returns its own non-Ok state at once. The order matters: the
            ' table and report are first checked to exist, then the report to be open and active,
            ' then the modes, then the table's fields and the report's source.
            Dim myReadyState As Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If

            'We are about to switch between application
            My.Component.ApplicationManager.Activate()
            ' Checks that the working copy opened in Init is the open database. The application
            ' was brought to the front just before this.
            myReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If


            ' 28/04/2014 - AU1.4.8.1 - [Scoring mode] >>>
            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            ' If the table is missing, the later field comparison against the snapshot is never
            ' reached.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If

            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If

            ' The report must be open, because Test reads it from Application.Reports, which lists
            ' only open reports.
            myReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If

            ' Checked after existence and opening, so each failure gets the state from the first
            ' unmet condition.
            myReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If
            ' 28/04/2014 - AU1.4.8.1 - [Scoring mode] <<<

            myReadyState = My.Component.PreTest.IsInEditMode(False)
            ' The argument passed is False. Its meaning belongs to IsInEditMode.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If

            ' Both the table and the report are checked for a valid mode, the table first.
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If

            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If

            ' Compares the table's current fields with the names captured in InitComplete, so an
            ' added, removed or renamed field is caught here.
            myReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If

            ' Checked with both names, the report's and the table's.
            myReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If

            ' Reached only when every check above has returned Ok.
            myReadyState = My.Component.PreTest.FinalTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (myReadyState)
            End If
        Catch already As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim Already_as_WindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            Already_as_WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8504_pretest_error
            Trace.TraceError("Error : " & Already_as_WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw Already_as_WindowsApplicationException
        End Try

        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Where the test will take place : "Ole" behaviour
    ''' </summary>
    ''' <returns>An object ReadyState</returns>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        ' result is ByRef and is replaced before tracing starts, so the caller always gets a new
        ' object. Every grading outcome returns Ok and carries its verdict only in Message. Score
        ' is set only on the single success path, and errors are thrown rather than returned.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        'Trace Debut
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' Item looks the report up by name among the open reports. InitComplete opened it and
            ' PreTest checked that it is open and active.
            Dim report As Report = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"))

            ' Gives the number of consecutive group levels that could be read from index 0, at
            ' most 10.
            Dim result_countGroupLevels As Integer = Me.countGroupLevels(report)
            ' A report with no grouping gets response G.
            If (result_countGroupLevels = 0) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                'Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' More than two levels gets response F. This includes the cap of 10 that
            ' countGroupLevels returns when all ten levels exist.
            If (result_countGroupLevels > 2) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                'Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With one level every path returns, so a single level never scores. A field other
            ' than the city field gives G, no header and no footer gives SRF, and otherwise B.
            If (result_countGroupLevels = 1) Then
                'If the first level of grouping is not the city.
                If (report.GroupLevel(0).ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_reportFieldVille_Name").ToLower()) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                    'Fin Trace
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Names are compared case-insensitively on both sides.
                If (report.GroupLevel(0).GroupFooter = False And report.GroupLevel(0).GroupHeader = False) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    'Fin Trace
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' This condition is the exact opposite of the one before it, so it is always true
                ' when reached and this branch always returns.
                If (report.GroupLevel(0).GroupFooter = True Or report.GroupLevel(0).GroupHeader = True) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    'Fin Trace
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Only the first two levels are inspected, and both are read once.
            If (result_countGroupLevels = 2) Then
                Dim firstGroupLevel As GroupLevel = report.GroupLevel(0)
                Dim secondGroupLevel As GroupLevel = report.GroupLevel(1)

                ' All four sections turned off gives SRF whatever the grouping fields are.
                If (firstGroupLevel.GroupFooter = False And firstGroupLevel.GroupHeader = False And secondGroupLevel.GroupFooter = False And secondGroupLevel.GroupHeader = False) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    'Fin Trace
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' First level on the city field: every path in this branch returns a response
                ' other than success. For example, city then department with only a footer on the
                ' second level gives C.
                If (firstGroupLevel.ControlSource.ToLower = My.Component.Resources.AuResources.GetStringValue("var_reportFieldVille_Name").ToLower()) Then
                    If (secondGroupLevel.ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_reportFieldDept_Name").ToLower()) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                    If (secondGroupLevel.GroupFooter = False And secondGroupLevel.GroupHeader = False) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                    ' Footer and header are tested as an exact pair, so footer-only gives C and
                    ' header-only gives D.
                    If (secondGroupLevel.GroupFooter = True And secondGroupLevel.GroupHeader = False) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                    If (secondGroupLevel.GroupFooter = False And secondGroupLevel.GroupHeader = True) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                    ' Reached only when the second level has both header and footer. The first
                    ' level showing any section gives E; otherwise H.
                    If (firstGroupLevel.GroupFooter = True Or firstGroupLevel.GroupHeader = True) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                    'Fin Trace
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_H")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' First level on the department field: its sections are judged first. None gives
                ' B, footer only gives C, header only gives D, and only having both lets the
                ' checks continue.
                If (firstGroupLevel.ControlSource.ToLower = My.Component.Resources.AuResources.GetStringValue("var_reportFieldDept_Name").ToLower()) Then
                    If (firstGroupLevel.GroupFooter = False And firstGroupLevel.GroupHeader = False) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                    If (firstGroupLevel.GroupFooter = True And firstGroupLevel.GroupHeader = False) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                    If (firstGroupLevel.GroupFooter = False And firstGroupLevel.GroupHeader = True) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                    ' With the department level complete, the second level must be on the city
                    ' field, otherwise G.
                    If (secondGroupLevel.ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_reportFieldVille_Name").ToLower()) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                    ' Any section on the city level gives E. Having neither falls through to the
                    ' success path below.
                    If (secondGroupLevel.GroupFooter = True Or secondGroupLevel.GroupHeader = True) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    'Wrong grouping field
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    'Fin Trace
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Reached only with two levels, the first grouped on the department field with both
            ' header and footer, and the second on the city field with neither. For example,
            ' department (header and footer on) then city (both off) passes the 376 check because
            ' two sections are on, skips the city-first branch, passes 426 to 454, and lands here.
            result.Score = 100
            ' The success message comes from the resource object's HtmlWellDone member, not from a
            ' keyed string.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch already As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim Already_as_WindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            Already_as_WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8504_test_error
            Trace.TraceError("Error : " & Already_as_WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw Already_as_WindowsApplicationException
        End Try

        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Reached only from the success path, because every other grading outcome returned
        ' earlier.
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores what PreInit recorded and closes everything opened during the run. A non-Ok state
    ''' from a helper stops the sequence where it occurs.
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'Commons Tasks
            Dim myReadyState As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'If this method return a Failed state
                If myReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' When CommonTasks reports None specifically, the files in the working folder
                    ' are closed anyway. A failure there is returned in place of the original
                    ' state; otherwise the original non-Ok state is returned.
                    Dim myReadyState2 As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If myReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return (myReadyState2)
                    End If

                End If
                'Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (myReadyState)
            End If

            'Restore database
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'close open thing in the database
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            'Close other opened things
            myReadyState = My.Component.TestComplete.CloseOtherFiles()
            ' The database settings are restored and the working file is closed before the other
            ' files, and the user settings are restored only after CloseOtherFiles succeeds.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (myReadyState)
            End If
            'Restore user parameters
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' The last check before finalTasks. It uses the same working folder that PreInit
            ' emptied and Init copied into.
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (myReadyState)
            End If
            'Final tasks
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)
        Catch already As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim Already_as_WindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            Already_as_WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8504_testcomplete_error
            Trace.TraceError("Error : " & Already_as_WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw Already_as_WindowsApplicationException
        End Try
        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' After cleanup succeeds, the base class supplies the returned state.
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "My Methods"
    ''' <summary>
    ''' Counts group levels by probing indices from 0 upward until reading one throws. Any
    ''' exception, such as reading an index that does not exist, ends the count and returns the
    ''' number of indices read successfully.
    ''' </summary>
    Private Function countGroupLevels(ByVal report As Report) As Integer

        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "countGroupLevels")

        Dim index As Integer
        Try
            index = 0 'default is 0 according to Microsoft
            ' At most ten probes, for indices 0 to 9.
            While index <= 9 'max number of group-level unless Microsoft changes its implem.
                ' The variable is never used. The access itself is the test, and a failing read
                ' jumps straight to Catch.
                Dim groupLvl As GroupLevel = report.GroupLevel(index)
                ' Incremented only after a successful read, so index always equals the number of
                ' levels found so far.
                index = index + 1
            End While

            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "countGroupLevels")
            ' Reached only when all ten reads succeed, which returns 10.
            Return index

        Catch ex As Exception
            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "countGroupLevels")
            ' For example, a report with two levels reads indices 0 and 1, index becomes 2, the
            ' read of index 2 throws, and 2 is returned.
            Return index
        End Try

    End Function
#End Region

End Class
