' Grades an Access report exercise through a fixed lifecycle of phases, each returning a
' ReadyState, where any non-Ok state from a step is returned at once and skips the rest of that
' phase. PreInit validates the environment, empties the working folder and captures user and
' registry settings into userParams. Init copies the source database into the working folder and
' opens the copy, and InitComplete opens the report in design view and records the table's field
' names in initFieldTable. PreTest checks the database, table and report against that state, Test
' scores the report's page footer, and TestComplete restores userParams and closes files. Each
' phase rethrows a WindowsApplicationException unchanged and wraps any other exception with a
' phase-specific error number.
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU1x6406
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and handed back to
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete, so the same instance must survive
    ''' across phases for the captured settings to be restored.
    ''' </summary>
    Dim userParams As New UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder, read the table's field names and look up
    ''' report controls by name.
    ''' </summary>
    Dim commonTools As New Tools.Common
    Dim dialogBoxTool As New DialogBox
    ''' <summary>
    ''' Replaced in InitComplete with the field names of the Var_Table table and passed to
    ''' FieldTableOK in PreTest, so InitComplete must run before PreTest or the comparison uses the
    ''' list created here.
    ''' </summary>
    Dim initFieldTable As New MyListOfString

#Region " Declarations "

    ''' <summary>
    ''' Error numbers stamped on wrapped exceptions, one per phase, so a logged error identifies the
    ''' phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6406_PreInit_Error = 44507092
        AU1x6406_Init_Error = 44507093
        AU1x6406_InitComplete_Error = 44507094
        AU1x6406_PreTest_Error = 44507095
        AU1x6406_Test_Error = 44507096
        AU1x6406_TestComplete_Error = 44507097
    End Enum

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#Region "Properties"

    ''' <summary>
    ''' Shadows the base member to expose the base field pioPaths as Component.Paths, giving access
    ''' to WorkingFolder, SourceFilePath and lookup by resource key, as in
    ''' Paths("File_DestinationName_1"); the setter writes the same base field, so both views stay
    ''' in step.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if the base field holds an object not convertible
            ' to Component.Paths; every use sits inside a Try, so such a failure surfaces as that
            ' phase's wrapped error.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Zones de code generees"

#Region " PreInit "
    ''' <summary>
    ''' Prepares the environment: resource and application checks first, then working-folder cleanup
    ''' and settings capture, then the base implementation supplies the final state.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim pcltReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            ' Runs before anything on disk or in settings is touched, so a non-Ok state here
            ' leaves the machine unchanged.
            pcltReadyState = My.Component.PreInit.initAU(MyBase.Resources)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return pcltReadyState
            End If

            pcltReadyState = My.Component.PreInit.IsValidApplication
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return pcltReadyState
            End If

            ' Clears the working folder before Init copies the database into it, so nothing from
            ' an earlier run remains beside the fresh copy.
            commonTools.emptyTheFolder(Me.Paths.WorkingFolder)
            ' The values captured into userParams here are the ones TestComplete passes to
            ' RestoreParamDatabase and RestoreParamUser.
            My.Component.PreInit.SaveRegistryValues(userParams)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParams)
            My.Component.PreInit.FinalTasks(userParams)

        Catch ex As WindowsApplicationException ' nous avons déjà intercepté les erreurs, on les laisses remonter
            ' The end trace is written here because Throw leaves the method before the trace at
            ' the end of the phase.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the inner exception kept and tagged with the
            ' PreInit number, so callers only ever see WindowsApplicationException from this
            ' phase.
            Dim pobjException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            pobjException.ErrorNumber = enuExceptionNumber.AU1x6406_PreInit_Error
            Trace.TraceError("Error : " & pobjException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw pobjException
        End Try

        ' Reached only when every step succeeded; the base implementation decides the returned
        ' state.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' Copies the exercise database into the working folder and opens the copy in Access, so the
    ''' file under SourceFilePath is never opened here.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim pcltReadyState As AssignedUnit.ReadyState

        Dim objFileInfos As FileInfos
        Dim objFolderInfos As FolderInfos

        Try
            pcltReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return pcltReadyState
            End If

            ' Describes one copy job: the file named by resource File_SourceName_1 in
            ' SourceFilePath becomes the file named by File_DestinationName_1 in WorkingFolder.
            objFolderInfos = New FolderInfos

            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths.WorkingFolder

            objFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            objFolderInfos.FileInfosList.Add(objFileInfos)

            FileSystem.FileCopy(objFolderInfos, False)

            ' Opens the copy through the same File_DestinationName_1 key that named the
            ' destination above; the False is Access's Exclusive argument, so the database is not
            ' opened exclusively.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException ' nous avons déjà intercepté les erreurs, on les laisses remonter
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim pobjException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            pobjException.ErrorNumber = enuExceptionNumber.AU1x6406_Init_Error
            Trace.TraceError("Error : " & pobjException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw pobjException
        Finally
            ' Runs on every exit, including the early return and both throws, releasing the two
            ' local references.
            objFileInfos = Nothing
            objFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Puts the report in design view and records the table's fields before PreTest runs its
    ''' checks.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Dim pcltReadyState As AssignedUnit.ReadyState

        Try
            'Common Tasks
            pcltReadyState = My.Component.InitComplete.CommonTasks()
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return pcltReadyState
            End If

            ' to initiailaze  new report
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            ' Opening the report is what places it in Application.Reports, which Test reads by
            ' name; PreTest also checks that it is opened and in a valid mode.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign)

            ' to get fields of the table
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)


            ' Final Tasks
            pcltReadyState = My.Component.InitComplete.FinalTasks
            ' Unlike CommonTasks, FinalTasks runs after the report has been opened, so a non-Ok
            ' state here returns with the report left open.
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return pcltReadyState
            End If

        Catch ex As WindowsApplicationException ' nous avons déjà intercepté les erreurs, on les laisses remonter
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim pobjException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            pobjException.ErrorNumber = enuExceptionNumber.AU1x6406_InitComplete_Error
            Trace.TraceError("Error : " & pobjException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw pobjException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Runs the checks in order and returns the first non-Ok state, so the grading in Test only
    ''' runs against a database, table and report in the expected state.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim pcltReadyState As AssignedUnit.ReadyState
        Try

            'common tasks
            pcltReadyState = My.Component.PreTest.CommonTasks
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            ' Activates the application before any check so the later object and mode checks see
            ' the Access instance opened in Init.
            My.Component.ApplicationManager.Activate()

            ' Uses the same File_DestinationName_1 path opened in Init, so only the working copy
            ' counts as the expected database.
            pcltReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Paths)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            'To verify that If the Table exist
            pcltReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            'To verify that If the report exist
            pcltReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            'To verify that If the report is open
            pcltReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            'To verify that If the report is selected
            pcltReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            'To verify that the database not in EditMode
            pcltReadyState = My.Component.PreTest.IsInEditMode(False)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            'To verify that La Table is in design mode
            pcltReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            'To verify that Report is in design mode
            pcltReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            'To verify that ObjectName is Source is ok
            pcltReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            'Get the number of sections in the report
            pcltReadyState = My.Component.PreTest.countSectionsReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), 7)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            'to verify that a section exist in a report 
            pcltReadyState = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acFooter)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            'to verify that Field Table is OK?
            pcltReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the table's current fields with initFieldTable, the list recorded in
            ' InitComplete.
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

            ' Final tasks
            pcltReadyState = My.Component.PreTest.FinalTasks
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pcltReadyState
            End If

        Catch ex As WindowsApplicationException ' nous avons déjà intercepté les erreurs, on les laisses remonter
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim pobjException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            pobjException.ErrorNumber = enuExceptionNumber.AU1x6406_PreTest_Error
            Trace.TraceError("Error : " & pobjException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw pobjException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#End Region

#Region "Zones de code modifiables"

#Region " Test "
    ''' <summary>
    ''' Grades the page footer: each failing check sets a message and returns Ok, so the outcome
    ''' travels in result while the ReadyState only means the test ran; Score stays at its default
    ''' unless every check passes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim pobjReport As Microsoft.Office.Interop.Access.Report = Nothing
        Dim pobjSection As Microsoft.Office.Interop.Access.Section = Nothing


        ' A new Result is assigned to the ByRef argument before anything else, so the caller never
        ' sees a Result from an earlier call.
        result = New AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' Reports only holds open reports, so this lookup depends on InitComplete having
            ' opened Var_Report.
            pobjReport = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report"))
            pobjSection = pobjReport.Section(Microsoft.Office.Interop.Access.AcSection.acPageFooter)
            ' An empty page footer cannot hold the expected control and gets response A.
            If (pobjSection.Controls.Count() = 0) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The FindControlName arguments do not depend on index, so when the control named
            ' Var_ControlName is missing, response A is returned on the first pass.
            For index As Integer = 0 To pobjSection.Controls.Count - 1
                If Not (commonTools.FindControlName(pobjSection, My.Component.Resources.AuResources.GetStringValue("Var_ControlName"))) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next
            ' The control exists but is some other control type, such as a label, which gives
            ' response B.
            If Not (TypeOf pobjSection.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")) Is Microsoft.Office.Interop.Access.TextBox) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ControlSource is lowercased and must equal one of two exact strings: "=Date()"
            ' becomes "=date()" and passes, while "=Now()" or "= Date()" with a space matches
            ' neither and gives response C.
            If (CType(pobjSection.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower <> "=date()") And _
            (CType(pobjSection.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower <> "=date$()") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all three checks passed, so 100 is the only non-default score this
            ' method sets.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException ' nous avons déjà intercepté les erreurs, on les laisses remonter
            ' The end trace is written here because Throw leaves the method before the Ok trace at
            ' the end of the phase.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim pobjException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            pobjException.ErrorNumber = enuExceptionNumber.AU1x6406_Test_Error
            Trace.TraceError("Error : " & pobjException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw pobjException
        Finally
            ' Clears the report and section references on every exit path, including the early
            ' returns that carry responses A to C.
            pobjReport = Nothing
            pobjSection = Nothing
        End Try

        ' Reached only after a full pass, so the "Ok" tag in the trace marks a score of 100.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " TestComplete "
    ''' <summary>
    ''' Restores saved settings and closes files; the steps run in order, and a non-Ok state skips
    ''' every later step.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Dim pcltReadyState As AssignedUnit.ReadyState
        Try
            ' Common tasks
            pcltReadyState = My.Component.TestComplete.CommonTasks
            ' Even when CommonTasks fails, a None state still triggers closing the files under the
            ' working folder; if that close also fails, its state is returned instead of None.
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If pcltReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim cltReadyState As AssignedUnit.ReadyState
                    cltReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If cltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return cltReadyState
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return pcltReadyState
            End If

            ' Database parameters are restored while the working database is still open, and only
            ' then is the working file closed.
            My.Component.TestComplete.RestoreParamDatabase(userParams)
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            ' A non-Ok state here returns before RestoreParamUser, so the user settings captured
            ' in PreInit are not restored on this path.
            pcltReadyState = My.Component.TestComplete.CloseOtherFiles()
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return pcltReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParams)

            ' The same folder cleanup the None branch above performs, run here once the settings
            ' are restored.
            pcltReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If pcltReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return pcltReadyState
            End If

            ' Receives the working folder that PreInit emptied and Init filled.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException ' nous avons déjà intercepté les erreurs, on les laisses remonter
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim pobjException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            pobjException.ErrorNumber = enuExceptionNumber.AU1x6406_TestComplete_Error
            Trace.TraceError("Error : " & pobjException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw pobjException
        End Try

        ' Reached only after every cleanup step succeeded; the base implementation supplies the
        ' final state.
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

#End Region

End Class
