' Runs one graded Access exercise through the phase methods inherited from AssignedUnitModel, and
' the code expects them in order. PreInit saves settings and empties the working folder, and Init
' copies the exercise database there and opens it. InitComplete records the client table's field
' names and opens the report in design view, and PreTest confirms the database, table and report
' are still in the expected state. Test grades the report's group sections, and TestComplete
' restores the saved settings and closes the files. oUserParameters links PreInit to TestComplete
' and initFieldTable links InitComplete to PreTest; every phase rethrows a
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports System.Reflection
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Friend Class AU1x8505
    Inherits AssignedUnitModel

#Region " Declarations "
    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser, so the same instance must live across all phases.
    ''' </summary>
    Dim oUserParameters As New UserParameters
    Dim oCommon As New Tools.Common
    Dim oDialogBox As New DialogBox
    ''' <summary>
    ''' Reference list of the client table's field names. It stays empty until InitComplete fills
    ''' it, and PreTest passes it to FieldTableOK.
    ''' </summary>
    Dim initFieldTable As New MyListOfString
    ''' <summary>
    ''' Only the first member has an explicit value and each later one adds one, so init_error is
    ''' 74685595 and testcomplete_error is 74685599. Each phase's catch block puts its own member
    ''' into ErrorNumber.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8505_preinit_error = 74685594
        AU1x8505_init_error
        AU1x8505_initcomplete_error
        AU1x8505_pretest_error
        AU1x8505_test_error
        AU1x8505_testcomplete_error
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Wraps the base field pioPaths as the Paths type. The indexer form
    ''' Paths("File_DestinationName_1") used below goes through this getter, so pioPaths must hold a
    ''' Paths instance before any phase runs.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property
#Region " Code généré par le Concepteur de composants "
    ''' <summary>
    ''' Stops at the first non-Ok state from initAU or IsValidApplication and returns it without
    ''' touching the working folder or the saved settings.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            res = My.Component.PreInit.initAU(Resources)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If
            res = My.Component.PreInit.IsValidApplication()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If

            ' Runs only after both checks pass, so the copy made in Init lands in an empty folder
            ' with no files left from an earlier run.
            oCommon.emptyTheFolder(Paths.WorkingFolder)
            ' Registry values are saved before CommonTasks and user parameters after it.
            ' TestComplete restores them in the matching order, database parameters first and user
            ' parameters later.
            My.Component.PreInit.SaveRegistryValues(oUserParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(oUserParameters)
            My.Component.PreInit.FinalTasks(oUserParameters)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8505_preinit_error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' After a successful run the base class decides the final ready state.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise database into the working folder and opens that copy in Access. The
    ''' source file is never opened.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Try
            Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            res = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return res
            End If
            ' Copy file in DestinationFolder
            Dim oFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Builds a one-file copy job. The file names come from the resource keys
            ' File_SourceName_1 and File_DestinationName_1, and the folders come from Paths.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.WorkingFolder
            oFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)
            'open file
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8505_init_error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs on every exit path, including the early return and both rethrows, so the
            ' reference to the copy descriptor never outlives the call.
            oFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Captures the table's field list, then opens the report in design view so the user can edit
    ''' it.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            res = My.Component.InitComplete.CommonTasks()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If

            ' ouvrir le rapport en mode création
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), True)
            ' The field names are read before the report opens. PreTest later compares the table
            ' against this snapshot.
            initFieldTable = oCommon.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)
            ' acViewDesign opens the report's layout, not a preview. Missing.Value fills the
            ' optional COM arguments for filter, where-condition and open arguments.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Missing.Value, Missing.Value, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal, Missing.Value)
            ' FinalTasks is checked like CommonTasks, and a non-Ok state returns before the base
            ' InitComplete runs.
            res = My.Component.InitComplete.FinalTasks()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8505_initcomplete_error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a chain of checks and returns the first state that is not Ok, so later checks can rely
    ''' on the earlier ones. The database must be open before any object is looked up, and the
    ''' report must exist and be open before its mode or sections are read.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            res = My.Component.PreTest.CommonTasks()
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            ' Brings the Access application forward before the checks inspect open and active
            ' objects.
            My.Component.ApplicationManager.Activate()
            res = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            res = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            res = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            res = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            res = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            ' Passes False to IsInEditMode before the mode checks on the table and the report.
            res = My.Component.PreTest.IsInEditMode(False)
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            res = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Written as Not (=), which has the same effect as the <> test used elsewhere.
            If Not (res.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            res = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            res = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            ' Compares the current table fields against the list recorded in InitComplete. If
            ' InitComplete never ran, the reference list is empty.
            res = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            ' countSections reads the open report through the Reports collection, so the earlier
            ' open and active checks must already have passed.
            res = My.Component.PreTest.countSectionsReportOK(countSections(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name")))
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            res = My.Component.PreTest.FinalTasks()
            If (res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8505_pretest_error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the report and always returns Ok; the grade is carried in result. Each failed rule
    ''' sets one response message and returns at once, and only a report that passes every rule
    ''' reaches Score = 100. Rules run in this order: F, A, B, SRF, D, E.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim reportTest As Microsoft.Office.Interop.Access.Report
        Dim LabelHeaderSection As Microsoft.Office.Interop.Access.Section
        Dim LabelFootSection As Microsoft.Office.Interop.Access.Section
        Dim isValid As Boolean = True

        ' result is created before the Try block, so the caller's reference is replaced even when
        ' grading throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            reportTest = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"))
            ' AcSection values 0 to 8 run from the detail section to the group level 2 footer. A
            ' report with all seven sections up to the group level 1 footer counts 7 and passes.
            ' Adding a group level 2 header raises the count to 8 and gives response F.
            If (countSections(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name")) > 7) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reading a section that does not exist throws. A report with no group level 1 header
            ' therefore ends in the generic catch and comes back as a wrapped test_error, not as a
            ' graded message.
            LabelHeaderSection = CType(reportTest.Section(Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header), Microsoft.Office.Interop.Access.Section)

            ' The header must hold exactly one control, a TextBox whose name matches
            ' var_controlEnTeteGrp_Name ignoring case. OrElse stops at the count test, so
            ' Controls(0) is never read on an empty section.
            If (LabelHeaderSection.Controls.Count <> 1) OrElse Not TypeOf LabelHeaderSection.Controls(0) Is Microsoft.Office.Interop.Access.TextBox OrElse Not CType(LabelHeaderSection.Controls(0), Microsoft.Office.Interop.Access.TextBox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_controlEnTeteGrp_Name").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            LabelFootSection = CType(reportTest.Section(Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Footer), Microsoft.Office.Interop.Access.Section)

            ' The footer must hold exactly three controls before their types and names are
            ' checked.
            If (LabelFootSection.Controls.Count <> 3) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Each footer control must be a TextBox or a Label. A Label must be named
            ' var_control3PiedGrp_Name, and a TextBox must be named var_control1PiedGrp_Name or
            ' var_control2PiedGrp_Name, all compared in lower case. The first control that breaks
            ' a rule clears isValid and ends the loop.
            For i As Integer = 0 To 2
                ' And here does not short-circuit, so both TypeOf tests always run. That is
                ' harmless because neither has side effects.
                If (Not TypeOf LabelFootSection.Controls(i) Is Microsoft.Office.Interop.Access.TextBox And Not TypeOf LabelFootSection.Controls(i) Is Microsoft.Office.Interop.Access.Label) Then
                    isValid = False
                    Exit For
                End If
                If TypeOf LabelFootSection.Controls(i) Is Microsoft.Office.Interop.Access.Label Then
                    If Not CType(LabelFootSection.Controls(i), Microsoft.Office.Interop.Access.Label).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_control3PiedGrp_Name").ToLower Then
                        isValid = False
                        Exit For
                    End If
                End If
                If TypeOf LabelFootSection.Controls(i) Is Microsoft.Office.Interop.Access.TextBox Then
                    If Not CType(LabelFootSection.Controls(i), Microsoft.Office.Interop.Access.TextBox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_control2PiedGrp_Name").ToLower And Not CType(LabelFootSection.Controls(i), Microsoft.Office.Interop.Access.TextBox).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_control1PiedGrp_Name").ToLower Then
                        isValid = False
                        Exit For
                    End If
                End If
            Next
            ' A bad footer control gives the same response B as a wrong control count.
            If isValid = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' ForceNewPage uses Access's values: 0 none, 1 before the section, 2 after it, 3
            ' before and after. When neither group section forces a page break, the response is
            ' SRF.
            If LabelHeaderSection.ForceNewPage = 0 And LabelFootSection.ForceNewPage = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A break after the group header, values 2 or 3, gives response D.
            If LabelHeaderSection.ForceNewPage = 2 Or LabelHeaderSection.ForceNewPage = 3 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A break before the group footer, values 1 or 3, gives response E. For example,
            ' header 1 with footer 0, or header 0 with footer 2, passes all three page-break rules
            ' and reaches the full score.
            If (LabelFootSection.ForceNewPage = 1) Or (LabelFootSection.ForceNewPage = 3) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Score is set only on this path. Every earlier return leaves it at whatever the new
            ' Result held.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8505_test_error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the setup: it restores settings, closes the working copy and other files, and clears
    ''' the working folder. Each step that returns a state stops the method on a non-Ok result.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            res = My.Component.TestComplete.CommonTasks()

            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers an attempt to close the files in
                ' the working folder. If that attempt fails, its own state is returned instead of
                ' the original one.
                If res.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim resClose As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If resClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return resClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            ' Database parameters are restored before the working file closes, and user parameters
            ' after the other files are closed.
            My.Component.TestComplete.RestoreParamDatabase(oUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            res = My.Component.TestComplete.CloseOtherFiles()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'IMPORTANT : A la fin il reste toujours un DB ouvert (application on ferme pas)'
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            My.Component.TestComplete.RestoreParamUser(oUserParameters)
            ' Must succeed before finalTasks runs on the working folder. Otherwise the method
            ' returns early with files still in that folder.
            res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'IMPORTANT : A la fin il doit y avoir aucun fichier dans le WorkingFolder'
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8505_testcomplete_error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region " Fonctions Privates "

    ''' <summary>
    ''' Counts a report's sections by probing each AcSection value from 0 to 8, so the result ranges
    ''' from 0 to 9. A report that is not open counts 0, because every probe fails.
    ''' </summary>
    Private Function countSections(ByVal nameReport As String) As Integer
        Dim nbSections As Integer = 0
        TraceHelp.DebutTrace(Me.GetType.ToString, "countSections")
        Dim currReport As Microsoft.Office.Interop.Access.Report = My.Component.ApplicationManager.Application.Reports.Item(nameReport)
        ' The upper bound 8 is acGroupLevel2Footer, so sections of deeper group levels are never
        ' counted.
        For i As Integer = 0 To 8
            If (isSectionExist(nameReport, CType(i, Microsoft.Office.Interop.Access.AcSection))) Then
                nbSections += 1
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "countSections")
        Return nbSections
    End Function

    ''' <summary>
    ''' A section counts as present when reading it does not throw. Any exception, including a
    ''' missing or closed report, is taken to mean the section is absent.
    ''' </summary>
    Private Function isSectionExist(ByVal nameReport As String, ByVal typeSection As Microsoft.Office.Interop.Access.AcSection) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "isSectionExist")
        Try
            ' The Reports collection holds only open reports, so this lookup also throws when the
            ' report is closed.
            Dim section As Microsoft.Office.Interop.Access.Section = CType(My.Component.ApplicationManager.Application.Reports.Item(nameReport).Section(typeSection), Microsoft.Office.Interop.Access.Section)
            TraceHelp.FinTrace(Me.GetType.ToString, "isSectionExist", "True")
            Return True
        Catch e As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "isSectionExist", "False")
            Return False
        End Try
    End Function

#End Region

End Class
