' Runs one graded Access exercise through six lifecycle overrides called in turn: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit empties the working folder and saves user
' and registry settings. Init copies the source database there and opens it, and InitComplete
' opens the report in design view and records the table's field names. PreTest checks that the
' database, table, report, section and labels are in the expected state, then Test grades which
' controls the user selected in the report's group header. TestComplete restores the saved
' settings and closes the files. Two fields carry state between phases: savedUserParameters
' (PreInit to TestComplete) and initFieldTable (InitComplete to PreTest).
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access


''' <summary>
''' Each phase override returns the first non-Ok ReadyState it meets, passes
''' WindowsApplicationException through unchanged, and wraps any other exception with that phase's
''' number. Only when every step succeeds does it return the base class's result for that phase.
''' </summary>
Friend Class AU1x8420
    Inherits AssignedUnitModel

#Region "Enumérations"

    ''' <summary>
    ''' One error number per phase, set on the wrapping exception so that a logged error shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8420_preinit_error = 74685546
        AU1x8420_init_error = 74685547
        AU1x8420_initcomplete_error = 74685548
        AU1x8420_pretest_error = 74685549
        AU1x8420_test_error = 74685550
        AU1x8420_testcomplete_error = 74685551
    End Enum

#End Region

#Region "Attributs"

    ''' <summary>
    ''' PreInit fills this one instance through SaveRegistryValues and SaveParamUser, and
    ''' TestComplete reads it back through RestoreParamDatabase and RestoreParamUser. It must
    ''' therefore live for the whole lifecycle and must not be recreated between phases.
    ''' </summary>
    Private savedUserParameters As New AssignedUnits.Tools.UserParameters()
    ''' <summary>
    ''' Used by PreInit to empty the working folder and by InitComplete to read the table's field
    ''' list.
    ''' </summary>
    Private commonTools As New AssignedUnits.Tools.Common
    Private dialogBoxTools As New AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the table's field names. PreTest
    ''' compares the live table against it, so if PreTest runs without InitComplete it compares
    ''' against the empty list.
    ''' </summary>
    Private initFieldTable As New MyListOfString

#End Region

#Region "Accessors"

    Public Overloads Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' A typed view of the base field pioPaths; the getter and setter both use that field, so they
    ''' share one value. It supplies the working folder, the source path and the keyed entry
    ''' "File_DestinationName_1" used by Init, PreTest and TestComplete.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Override"

#Region "Pre-Init"

#Region "Pre-Init Methods"

    ''' <summary>
    ''' Both validity checks come before anything on disk or in settings is touched, so a non-Ok
    ''' result leaves the working folder and parameters as they were.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim tmpReadyState As AssignedUnit.ReadyState

            ' Initialises the unit from its resources. Any state other than Ok stops PreInit here
            ' and is handed back to the caller as is.
            tmpReadyState = My.Component.PreInit.initAU(Me.Resources)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReadyState
            End If

            ' Second gate: a non-Ok state from this check is returned before the folder is
            ' emptied.
            tmpReadyState = My.Component.PreInit.IsValidApplication
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReadyState
            End If

            ' Emptying the folder here means the copy made in Init lands in a folder that has no
            ' files left from an earlier run.
            commonTools.emptyTheFolder(Paths.WorkingFolder)
            ' Registry values are captured before CommonTasks runs, so what is saved is the state
            ' before those tasks. SaveParamUser then adds to the same object after them.
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(savedUserParameters)
            My.Component.PreInit.FinalTasks(savedUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As System.Exception
            ' The original exception is kept as the inner exception, so its stack and message
            ' survive in the trace log.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation " &
                                                      "de la classe : " & Me.GetType.ToString(), e)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8420_preinit_error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only after every step above succeeded. The base class's state is returned, not a
        ' fixed Ok.
        Return MyBase.PreInit()
    End Function

#End Region

#End Region

#Region "Init"

#Region "Init Methods"

    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so that the Finally block can clear it on every exit path.
        Dim FileInfo As Base.Component.FileInfos

        Try
            Dim tmpReadyState As AssignedUnit.ReadyState

            ' Unlike the later phases, Init passes the unit's resource set to CommonTasks. A
            ' non-Ok state returns before any file is copied.
            tmpReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return tmpReadyState
            End If

            ' Copies go from the source path into the working folder emptied in PreInit.
            Dim pathfolder As New Base.Component.FolderInfos With {
            .SourceFolder = Paths.SourceFilePath,
            .DestinationFolder = Paths.WorkingFolder
            }

            ' Task 1. Copy &lt;File_SourceName_1&gt; as <Var_BaseNameOnly>-Réponse.<File_SourceExtension_1/>
            FileInfo = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            ' The single entry pairs the resource names File_SourceName_1 and
            ' File_DestinationName_1, so exactly one file is copied.
            pathfolder.FileInfosList.Add(FileInfo)

            ' The database opened next is looked up through Paths by the same key,
            ' File_DestinationName_1, so the user works on the file named by that entry, not on
            ' the source.
            Base.Component.FileSystem.FileCopy(pathfolder, False)

            ' Task 2. Ouvrir  <Var_BaseNameOnly>-Réponse.accdb

            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            ' Runs only once the database is open.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), e)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8420_init_error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs on every exit, including the early return and both rethrows.
            FileInfo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#End Region

#Region "InitComplete"

#Region "InitComplete Methods"

    ''' <summary>
    ''' Prepares the report for the user and snapshots the table's fields before any user action.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim tmpReadyState As AssignedUnit.ReadyState

            tmpReadyState = My.Component.InitComplete.CommonTasks()

            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpReadyState
            End If

            ' Selects the report in the database window (the True argument), then opens it in
            ' design view. Test later reads the controls' selection state from this open design
            ' view.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcView.acViewDesign)

            ' Takes a snapshot of Var_Table's field names at this point; PreTest's FieldTableOK
            ' compares the current table against it.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.Name, True)

            ' A non-Ok state from these final tasks is returned before the base InitComplete runs.
            tmpReadyState = My.Component.InitComplete.FinalTasks()

            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " &
                                                      Me.GetType.ToString(), e)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8420_initcomplete_error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#End Region

#Region "PreTest"

#Region "PreTest Methods"

    ''' <summary>
    ''' The checks form an ordered chain and stop at the first failure. Each check relies on the
    ''' ones before it: the database must be open before the table is looked for, and the report
    ''' must exist before its being open or active is checked.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim tmpReadyState As AssignedUnit.ReadyState

            tmpReadyState = My.Component.PreTest.CommonTasks()
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Brings the Access application forward before the open database and its objects are
            ' inspected.
            My.Component.ApplicationManager.Activate()

            ' Checks against the same keyed path that Init opened, i.e. the working copy.
            tmpReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' The table must exist; the later mode, source and field checks all name it.
            tmpReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Test reads the report through the Reports collection, which in Access lists only
            ' open reports, so the report must still be open.
            tmpReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' The False argument is passed to IsInEditMode; any state other than Ok ends the
            ' pre-test here.
            tmpReadyState = My.Component.PreTest.IsInEditMode(False)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' The table and the report are each checked for a valid mode in turn, table first.
            tmpReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Checks the report against the table; it runs only after both objects are known to
            ' exist and be in a valid mode.
            tmpReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))  'SourceOK
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Test reads the group level 1 header section directly, so its existence is confirmed
            ' here first.
            tmpReadyState = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acGroupLevel1Header)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' These four checks require the same four label names, in the same section, that Test
            ' later looks for among the selected controls.
            tmpReadyState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_Label1Name"), AcControlType.acLabel)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_Label2Name"), AcControlType.acLabel)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_Label3Name"), AcControlType.acLabel)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_Label4Name"), AcControlType.acLabel)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' Compares the table's current fields with the snapshot taken in InitComplete.
            tmpReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            ' The last link in the chain; reaching the base PreTest requires every check above,
            ' this one included, to return Ok.
            tmpReadyState = My.Component.PreTest.FinalTasks()
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " &
                                                      Me.GetType.ToString(), e)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8420_pretest_error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#End Region

#Region "Test"

#Region "Test Methods"

    ''' <summary>
    ''' The result is always replaced at entry, and Score is set only on full success. A wrong
    ''' answer is reported through result.Message while the method still returns Ok; only exceptions
    ''' signal a failure of the run itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim Section As Section = Nothing
        ' Counts every selected control in the section, whatever its type.
        Dim I As Integer = 0
        Dim bLbl1 As Boolean = False
        Dim bLbl2 As Boolean = False
        Dim bLbl3 As Boolean = False
        Dim bLbl4 As Boolean = False


        result = New AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Reads the design-time section through the open report, which InitComplete opened in
            ' design view.
            Section = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report")).Section(AcSection.acGroupLevel1Header)

            ' If the section has no controls the loop does not run, every flag stays False, and
            ' the first failure message below is returned.
            For L = 0 To Section.Controls.Count - 1

                ' A control whose selection state cannot be read counts as not selected: it
                ' neither adds to the count nor sets a flag.
                If isControlSelected(Section.Controls(L)) Then

                    ' Only labels are matched by name, but any selected control, label or not, is
                    ' counted below.
                    If TypeOf Section.Controls(L) Is Microsoft.Office.Interop.Access.Label Then
                        ' S'il est sélectionné, on vérifie qu'il s'agit du bon
                        If CType(Section.Controls(L), Microsoft.Office.Interop.Access.Label).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Label1Name").ToLower Then
                            bLbl1 = True
                        End If
                        ' Names are compared case-insensitively against each configured name in
                        ' turn, so a selected label that matches none of the four names sets no
                        ' flag.
                        If CType(Section.Controls(L), Microsoft.Office.Interop.Access.Label).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Label2Name").ToLower Then
                            bLbl2 = True
                        End If
                        If CType(Section.Controls(L), Microsoft.Office.Interop.Access.Label).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Label3Name").ToLower Then
                            bLbl3 = True
                        End If
                        If CType(Section.Controls(L), Microsoft.Office.Interop.Access.Label).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Label4Name").ToLower Then
                            bLbl4 = True
                        End If
                    End If

                    ' Incremented for every selected control, whether or not its name matched.
                    I = I + 1
                End If

            Next L


            ' A missing label is checked before the count. For example, selecting labels 1 to 3
            ' and a text box leaves bLbl4 False, giving "Html_Response_SRF" even though I = 4.
            If Not bLbl1 Or Not bLbl2 Or Not bLbl3 Or Not bLbl4 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Runs only when all four labels are selected. For example, the four labels plus one
            ' more control give I = 5, hence "Html_Response_B"; exactly the four labels give I = 4
            ' and full marks.
            If I <> 4 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The only place a score is given, and it is all or nothing.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " &
                                                       Me.GetType.ToString(), e)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8420_test_error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            ' Releases the reference to the Access section on every exit path.
            Section = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Reads the COM control's InSelection property by late-bound reflection, since the parameter
    ''' is typed Object. The value is turned into text and then converted to Boolean. Any exception,
    ''' whether the property is missing, COM fails or the conversion fails, yields False.
    ''' </summary>
    Private Function isControlSelected(Control As Object) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "isControlSelected")
        Try

            TraceHelp.FinTrace(Me.GetType().ToString(), "isControlSelected", "True")
            Return CType(Control.GetType.InvokeMember("InSelection", Reflection.BindingFlags.GetProperty, Nothing, Control, New Object() {}).ToString(), Boolean)

        Catch ex As System.Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "isControlSelected", "False")
            Return False
        End Try
    End Function

#End Region

#End Region

#Region "TestComplete"

#Region "TestComplete Methods"

    ''' <summary>
    ''' Cleans up in a fixed order: restore the database parameters, close the working copy and the
    ''' other files, restore the user parameters, close the files in the working folder, then run
    ''' the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim tmpReadyState As AssignedUnit.ReadyState

            tmpReadyState = My.Component.TestComplete.CommonTasks()
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only for the None state are the working folder's files still closed before
                ' returning; if that close fails, its state is returned instead. Other non-Ok
                ' states return without any cleanup.
                If tmpReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            ' Database parameters are restored from the PreInit snapshot before the working copy
            ' is closed.
            My.Component.TestComplete.RestoreParamDatabase(savedUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' Any state other than Ok returns here, so the user parameters below are not restored.
            tmpReadyState = My.Component.TestComplete.CloseOtherFiles()
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            ' Uses the same saved object that PreInit filled.
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)

            ' Second use of this close routine on the working folder; on the normal path it runs
            ' after the user parameters are restored.
            tmpReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            ' Reached only after every close step above returned Ok.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " &
                                                      Me.GetType.ToString(), e)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8420_testcomplete_error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#End Region

End Class
