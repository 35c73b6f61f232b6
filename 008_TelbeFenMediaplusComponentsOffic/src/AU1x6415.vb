' Runs one graded Access exercise through six overrides: PreInit empties the working folder and
' saves settings, Init copies the exercise database there and opens it, InitComplete opens a
' report in design view and records a table's field list, PreTest checks the user's environment,
' Test grades a header label's formatting, and TestComplete restores settings and closes files.
' Each phase calls helpers on My.Component and stops at the first ReadyState that is not Ok,
' handing that state back. Instance fields carry state between phases: userParameters goes from
' PreInit to TestComplete, and initFieldTable goes from InitComplete to PreTest, so those phases
' must run on one instance in that order.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
''' <summary>
''' Every phase wraps its work in a DebutTrace/FinTrace pair, and each exit path, including early
''' returns and rethrows, closes the trace before leaving.
''' </summary>
Friend Class AU1x6415
    Inherits AssignedUnitModel

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Resolves both folders (WorkingFolder, SourceFilePath) and file paths by resource key, such
    ''' as Paths("File_DestinationName_1"). The key used in Init to open the copied database must
    ''' match the one PreTest and TestComplete look up.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set

    End Property
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit, then handed to
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete. The same instance must survive
    ''' between those phases or the saved values are lost.
    ''' </summary>
    Private userParameters As New UserParameters
    Private commonTools As New Tools.Common
    Private dialogbox As New DialogBox
    ''' <summary>
    ''' Starts empty and is replaced in InitComplete by the table's field list taken before the user
    ''' works. PreTest compares the table's current fields against this snapshot.
    ''' </summary>
    Private initFieldTable As New MyListOfString


    ''' <summary>
    ''' One number per phase, set as ErrorNumber only on exceptions this class wraps itself. A
    ''' WindowsApplicationException coming from a helper is rethrown with its own number unchanged.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6415_PreInit_Error = 44507141
        AU1x6415_Init_Error = 44507142
        AU1x6415_InitComplete_Error = 44507143
        AU1x6415_PreTest_Error = 44507144
        AU1x6415_Test_Error = 44507145
        AU1x6415_TestComplete_Error = 44507146
    End Enum
#End Region

#Region "Class"

#Region "PreInit"
    ''' <summary>
    ''' Checks the resources and the application before touching anything, so an invalid setup
    ''' returns its ReadyState without emptying the folder or saving settings. The base result is
    ''' returned only when every step finishes.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim myReadyState As New ReadyState

            myReadyState = My.Component.PreInit.initAU(Resources)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            ' Runs after initAU because a failed resource load already returned, so the
            ' application check only runs on loaded resources.
            myReadyState = My.Component.PreInit.IsValidApplication()
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            'Vider The working folder
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'le component
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'common
            My.Component.PreInit.CommonTasks()

            ' Settings are saved into userParameters here so that TestComplete can put them back
            ' after the exercise.
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Receives the same userParameters filled by the two save calls above, so it runs
            ' after both of them.
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' Helper exceptions already carry their own error number; they pass through unwrapped
            ' after the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' numbered for this phase and is logged with Trace.TraceError before being thrown.
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x6415_PreInit_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder that PreInit
    ''' emptied, then opens that copy in Access, so the user never edits the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim myFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim myFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            Dim myReadyState As New ReadyState

            'CommonTasks
            myReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return myReadyState
            End If

            ' One FolderInfos describes a single copy: source folder, destination folder, and a
            ' list of file name pairs.
            myFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            myFolderInfos.SourceFolder = Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Paths.WorkingFolder
            ' The source and destination names come from resource keys; the destination key is the
            ' same one Paths resolves on the next line, so the opened path points at the copy.
            myFileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)
            ' The False argument is passed through to FileCopy; what it controls is decided inside
            ' that helper.
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos, False)
            ' OpenCurrentDatabase opens the copy non-exclusively; PreTest later checks that this
            ' same path is the open database.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")
            ' Runs only after the database is open, since any exception before it skips straight
            ' to the catch blocks.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x6415_Init_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myex
        Finally
            ' Runs on success and on failure, so the locals are cleared even when the copy or open
            ' throws.
            myFileInfos = Nothing
            myFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Prepares the exercise state inside the open database and records the reference field list
    ''' that PreTest compares against.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim myReadyState As New ReadyState

            'CommonTasks
            myReadyState = My.Component.InitComplete.CommonTasks()
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If

            ' Selects the report in the database window first, then opens it in design view. The
            ' Test phase reads it from Application.Reports, which only lists open reports.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcView.acViewDesign)

            ' Snapshot taken before the user edits the table; PreTest's FieldTableOK compares
            ' against this list.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)
            ' Its state is checked like the CommonTasks state, so a non-Ok result here is returned
            ' instead of the base InitComplete result.
            myReadyState = My.Component.InitComplete.FinalTasks()

            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x6415_InitComplete_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myex

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first non-Ok state, so later checks can assume
    ''' earlier ones passed. For example, the label text is only checked after the header section
    ''' and the label are known to exist.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim myReadyState As New ReadyState

            'CommonTasks
            myReadyState = My.Component.PreTest.CommonTasks()
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If


            ' Brings Access forward before the checks that inspect its open database and objects.
            My.Component.ApplicationManager.Activate()
            ' Confirms that the open database is the working copy opened in Init.
            myReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
            ' Existence is checked for the table and the report before their open, activated or
            ' mode state, because those later checks need the objects to exist.
            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' The report must still be open and active, as left by InitComplete, for Test to find
            ' it in Application.Reports.
            myReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
            myReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
            ' Checks edit mode with False before the per-object mode checks on the table and the
            ' report.
            myReadyState = My.Component.PreTest.IsInEditMode(False)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
            ' Each object gets its own mode check; the table is checked before the report.
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
            ' Verifies that the report still takes its data from the expected table before its
            ' sections and controls are inspected.
            myReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
            ' The header section is checked before the label inside it, because isControlExist
            ' looks up the label in that section.
            myReadyState = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acHeader)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
            ' The label must exist in the header as a label control; Test reads its font
            ' properties from exactly this control.
            myReadyState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acHeader, My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), AcControlType.acLabel)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
            ' Compares the label's text with the Var_LabelText resource, so a relabelled control
            ' stops the chain here.
            myReadyState = My.Component.PreTest.TextLabelOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), 1, My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), My.Component.Resources.AuResources.GetStringValue("Var_LabelText"))
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If


            ' Uses the field list captured in InitComplete; if that phase did not run,
            ' initFieldTable is still the empty list from the field initializer.
            myReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)

            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' Last step of the chain; only after it returns Ok does PreTest fall through to the
            ' base result.
            myReadyState = My.Component.PreTest.FinalTasks()
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x6415_PreTest_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest


    End Function
#End Region

#Region "Test"

    ''' <summary>
    ''' Grades the header label by checking four properties in a fixed order; the first one that
    ''' matches writes its response and returns Ok without setting a score. Only a label that passes
    ''' all four checks gets Score 100 and the HtmlWellDone message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim myReport As Report = Nothing
        Dim mySection As Section = Nothing
        Dim myLabel As Label = Nothing
        ' Assigned before the try so the caller always gets a Result object, even when an
        ' exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Indexing Reports by name only works while the report is open, which InitComplete and
            ' PreTest arrange.
            myReport = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report"))
            mySection = myReport.Section(AcSection.acHeader)
            myLabel = mySection.Controls(My.Component.Resources.AuResources.GetStringValue("Var_LabelName"))

            ' Lowercasing makes the name match case-insensitive: a label in "Calibri" or "CALIBRI"
            ' both return Html_Response_A.
            If myLabel.FontName.ToLower = "calibri" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Only reached when the font name is not calibri; a size of exactly 11 returns
            ' Html_Response_B.
            If myLabel.FontSize = 11 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Compares ForeColor with the fixed value 8355711; an equal value returns
            ' Html_Response_C.
            If myLabel.ForeColor = 8355711 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A non-italic label returns Html_Response_D. Trace: an Arial, size 12, italic label
            ' whose ForeColor is not 8355711 passes all four checks and reaches the full score.
            If myLabel.FontItalic = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when none of the four checks returned.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x6415_Test_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myex
        Finally
            ' Clears the Access object references on every path so no report, section or control
            ' stays held by this method.
            myReport = Nothing
            mySection = Nothing
            myLabel = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Test returns Ok for a full score and for each partial response alike; the grade is
        ' carried in result, not in the ReadyState.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Undoes the exercise setup: restores the saved settings and closes the working database and
    ''' other files, stopping at the first failing close step.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim myReadyState As New ReadyState


            'CommonTasks
            myReadyState = My.Component.TestComplete.CommonTasks()
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers an attempt to close the files in
                ' the working folder. If that close fails its own state is returned; otherwise the
                ' original None state is returned. Any other non-Ok state is returned directly.
                If myReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim myCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If Not myCloseReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return myCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If
            ' Database settings are restored while the working file is still open, before
            ' CloseWorkingFile.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' Closes the copy opened in Init, looked up through the same Paths key.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            ' Unlike the two calls above, this close reports a state, and a failure stops the
            ' phase before user settings are restored.
            myReadyState = My.Component.TestComplete.CloseOtherFiles()
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If
            ' User settings saved in PreInit are restored only after the other files closed
            ' successfully.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Closes anything still open in the working folder before finalTasks receives that
            ' folder.
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If Not myReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If
            ' Receives the working folder as its last step, after every close in this phase
            ' returned Ok.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x6415_TestComplete_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#End Region
End Class
