' Checks an Access database copied into a working folder and records a verdict on one of its
' reports, which must be bound to a given table. The report must have four text boxes built from
' concatenated field expressions and must group or sort by one field. The lifecycle overrides
' share state and must run in order. userParameters is saved in PreInit and restored in
' TestComplete, initFieldTable is filled in InitComplete and read in PreTest, and the database
' opened in Init is checked in PreTest and Test. Each phase returns early with the first non-Ok
' ReadyState from its helpers. Test always returns Ok and puts its verdict in result.Message and
' result.Score.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

Class AU1x6508
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit through SaveRegistryValues and SaveParamUser, and given back in
    ''' TestComplete through RestoreParamDatabase and RestoreParamUser, so one instance must live
    ''' through the whole lifecycle.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Helper used to empty the working folder in PreInit and to read the table's field names in
    ''' InitComplete.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox

    ''' <summary>
    ''' Field names of the table named by var_tableClients_Name, captured in InitComplete and passed
    ''' to FieldTableOK in PreTest. It stays an empty list if InitComplete has not run or returned
    ''' early.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString

#Region " Declarations "
    ''' <summary>
    ''' Each value is put in WindowsApplicationException.ErrorNumber when an unexpected exception is
    ''' wrapped in the matching phase. This tells which phase failed even though the messages are
    ''' similar.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6508_PreInit_Error = 44507231
        AU1x6508_Init_Error = 44507232
        AU1x6508_InitComplete_Error = 44507233
        AU1x6508_PreTest_Error = 44507234
        AU1x6508_Test_Error = 44507235
        AU1x6508_TestComplete_Error = 44507236
    End Enum

    Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property
#End Region

#Region " Properties "

    ''' <summary>
    ''' Replaces the base Paths with the Access component's Paths type, backed by the pioPaths
    ''' field. WorkingFolder, SourceFilePath and Item("File_DestinationName_1") are read from it in
    ''' every phase.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Methods "

#Region " PreInit "
    ''' <summary>
    ''' First phase: prepares resources, checks the application, clears the working folder and saves
    ''' user settings before handing off to the base PreInit. A non-Ok state from initAU or
    ''' IsValidApplication stops the phase before anything on disk or in settings is touched.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim testReady As ReadyState
            ' Resources must be initialised first, because the later helpers and phases read their
            ' strings through My.Component.Resources.
            testReady = My.Component.PreInit.initAU(MyBase.Resources)
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return testReady
            End If

            ' Runs only after initAU returns Ok, so the check never runs on uninitialised
            ' resources.
            testReady = My.Component.PreInit.IsValidApplication()
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return testReady
            End If

            ' Empties the folder before Init copies the exercise file into it, so no file from an
            ' earlier run is left behind.
            common.emptyTheFolder(Paths.WorkingFolder)

            ' These four calls run unconditionally in this order once both checks pass. Saving
            ' into userParameters here is what lets TestComplete restore the same values later.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any exception other than a WindowsApplicationException is wrapped with the class
            ' name and the PreInit error number, then logged and rethrown.
            ' WindowsApplicationExceptions from the helpers are rethrown above unchanged, so their
            ' own error numbers survive.
            Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = System.Convert.ToInt32(AU1x6508.enuExceptionNumber.AU1x6508_PreInit_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        ' Reached only when every step succeeded; the base implementation then produces the final
        ' ReadyState.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region
    '------------------------------------------------------------------------------------------------
#Region " Init "
    ''' <summary>
    ''' Copies the source file into the working folder and opens the copy as Access's current
    ''' database, so later phases work on the copy and never on the source.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim folInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim filInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            Dim testReady As Client.Plugin.Base.AssignedUnit.ReadyState
            testReady = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return testReady
            End If
            ' One FolderInfos describes a single copy from SourceFilePath to WorkingFolder. The
            ' file names come from the File_SourceName_1 and File_DestinationName_1 resources.
            folInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folInfos.SourceFolder = Paths.SourceFilePath
            folInfos.DestinationFolder = Paths.WorkingFolder

            filInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))


            folInfos.FileInfosList.Add(filInfos)
            ' The second argument is False; whether existing files are overwritten is decided by
            ' FileCopy and is not shown here.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folInfos, False)

            ' Opens the copied file, whose path is resolved through the same
            ' File_DestinationName_1 key. The second argument of OpenCurrentDatabase is Exclusive,
            ' so the database is opened in shared mode.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False)

            My.Component.Init.FinalTasks()
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = System.Convert.ToInt32(AU1x6508.enuExceptionNumber.AU1x6508_Init_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Clearing both locals in Finally happens on every exit path, including the early
            ' return and both rethrows.
            filInfos = Nothing
            folInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region
    '------------------------------------------------------------------------------------------------
#Region "Init Complete"

    ''' <summary>
    ''' Selects the configured table and records the clients table's field names before testing
    ''' starts. PreTest then compares the structure against this list.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            Dim testReady As Client.Plugin.Base.AssignedUnit.ReadyState
            testReady = My.Component.InitComplete.CommonTasks()
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return testReady
            End If

            ' SelectObject with InDatabaseWindow True selects the table in the navigation pane
            ' without opening it. The table name is read with GetBaseStringValue, unlike the other
            ' resource keys in this class, which use GetStringValue.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetBaseStringValue("var_TableSelected"), True)

            ' Takes the field names (paramField.name) of the table before the user works on the
            ' file. This list is the reference that FieldTableOK compares against in PreTest.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)


            ' Unlike the other phases, the state from FinalTasks is checked here as well, so a
            ' non-Ok result skips the base InitComplete.
            testReady = My.Component.InitComplete.FinalTasks()
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return testReady
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = System.Convert.ToInt32(AU1x6508.enuExceptionNumber.AU1x6508_InitComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

    '------------------------------------------------------------------------------------------------
#Region " PreTest "
    ''' <summary>
    ''' Runs a chain of preconditions before grading, and each one returns its own non-Ok state at
    ''' the first failure. The order matters: Access is activated before the open-database check,
    ''' and the table must exist before its mode and fields are checked.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim testReady As Client.Plugin.Base.AssignedUnit.ReadyState
            testReady = My.Component.PreTest.CommonTasks()
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return testReady
            End If

            ' Brings the Access application forward before its state is checked.
            My.Component.ApplicationManager.Activate()

            ' Confirms that the working copy opened in Init is still the open database. If the
            ' user closed or switched it, every later check and the test would read the wrong
            ' file.
            testReady = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return testReady
            End If

            testReady = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return testReady
            End If

            testReady = My.Component.PreTest.IsInEditMode(False)
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return testReady
            End If

            testReady = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return testReady
            End If

            ' Compares the table's current fields with the snapshot taken in InitComplete, so the
            ' test only runs on an unchanged table structure.
            testReady = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return testReady
            End If

            ' Receives both accepted report names from var_reportLabel1_Name and
            ' var_reportLabel2_Name; Test grades whichever of them is found first.
            testReady = My.Component.PreTest.isLabelReportOK(My.Component.Resources.AuResources.GetStringValue("var_reportLabel1_Name"), My.Component.Resources.AuResources.GetStringValue("var_reportLabel2_Name"))
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return testReady
            End If

            testReady = My.Component.PreTest.FinalTasks()
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return testReady
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = System.Convert.ToInt32(AU1x6508.enuExceptionNumber.AU1x6508_PreTest_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region
    '------------------------------------------------------------------------------------------------
#Region " Test "
    ''' <summary>
    ''' Grades the report and writes the outcome to result. Every verdict, failing or passing,
    ''' returns ReadyState Ok. Failures set only result.Message from a Html_Response_* key and leave
    ''' Score at its default. Only the full pass sets Score to 100 and the HtmlWellDone message. The
    ''' checks run in a fixed order and the first failing one decides the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim strReportName As String = String.Empty
        Dim strControlName As String = String.Empty
        Dim myReportIsNotOpen As Boolean = False
        Dim myReportExist As Boolean = False
        ' result is replaced on entry, so nothing the caller passed in survives, even when an
        ' exception is thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            Dim existReport As Microsoft.Office.Interop.Access.Report
            ' Searches the saved report documents of the current database, not only the open
            ' reports. Names are compared case-insensitively with both accepted names, and the
            ' first match wins. The lowercased name is kept in strReportName.
            For Each ab As Microsoft.Office.Interop.Access.Dao.Document In My.Component.ApplicationManager.Application.CurrentDb.Containers("Reports").Documents
                If ab.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_reportLabel1_Name").ToLower Or ab.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_reportLabel2_Name").ToLower Then
                    myReportExist = True
                    strReportName = ab.Name.ToLower
                    Exit For
                End If
            Next
            ' With no matching report, strReportName stays empty. The Finally block then closes
            ' nothing.
            If myReportExist = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                ' Despite its name, myReportIsNotOpen becomes True when the report is already in
                ' the open Reports collection. The Finally block relies on this: it closes only
                ' reports this method opened itself.
                For Each ab As Microsoft.Office.Interop.Access.Report In My.Component.ApplicationManager.Application.Reports
                    If ab.Name.ToLower = strReportName.ToLower Then
                        myReportIsNotOpen = True
                        existReport = ab
                        Exit For
                    End If
                Next
                ' A report that is not open is opened in design view, so the properties of its
                ' sections, controls and group levels can be read.
                If myReportIsNotOpen = False Then
                    My.Component.ApplicationManager.Application.DoCmd.OpenReport(strReportName, Microsoft.Office.Interop.Access.AcView.acViewDesign)
                End If
                ' The report is fetched by name from the open Reports collection in both cases, so
                ' existReport is set whether or not the loop found it.
                existReport = My.Component.ApplicationManager.Application.Reports.Item(strReportName)

                ' RecordSource must equal the table name from var_tableClients_Name, ignoring
                ' case. A query or SQL string as the source gets Html_Response_B.
                If existReport.RecordSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' The detail section must hold exactly four controls. For example, with three
                ' controls the "#1" placeholder in Html_Response_D becomes "3".
                If existReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Count <> 4 Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D").Replace("#1", existReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Count.ToString)
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")

                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

                ' The report-wide Controls collection spans all sections. With four controls
                ' already in the detail section, any control in a header or footer pushes this
                ' total above four and gives Html_Response_C.
                If existReport.Controls.Count <> 4 Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                Dim controlsOk As Boolean = True
                ' Each detail control must be a TextBox whose name starts with the
                ' var_startControlText prefix, ignoring case. The first control that fails stops
                ' the loop with controlsOk False.
                For Each ab As Object In existReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls
                    If Not TypeOf (ab) Is Microsoft.Office.Interop.Access.TextBox Then
                        controlsOk = False
                        Exit For
                    End If
                    strControlName = CType(ab, Microsoft.Office.Interop.Access.TextBox).Name
                    If Not strControlName.ToLower.StartsWith(My.Component.Resources.AuResources.GetStringValue("var_startControlText").ToLower) Then
                        controlsOk = False
                        Exit For
                    End If
                    ' Removing the prefix must leave exactly "2", "3", "4" or "5". For example,
                    ' with prefix "txt" the name "Txt3" becomes "txt3" and then "3", which passes.
                    ' Replace removes every occurrence of the prefix, not just the leading one.
                    ' Access requires control names to be unique within a report, so four passing
                    ' controls use each suffix once.
                    If strControlName.ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_startControlText").ToLower, "") = "2" Or strControlName.ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_startControlText").ToLower, "") = "3" Or strControlName.ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_startControlText").ToLower, "") = "4" Or strControlName.ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_startControlText").ToLower, "") = "5" Then
                    Else
                        controlsOk = False
                        Exit For
                    End If
                Next
                ' Html_Response_F covers three cases: a control that is not a TextBox, a wrong
                ' prefix, or a wrong suffix.
                If controlsOk = False Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Item(2) selects by position, the third control of the detail section counting
                ' from zero, not by name.
                Dim obj As Object = existReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Item(2)
                'Traitement des 4 champs
                If CType(obj, Microsoft.Office.Interop.Access.TextBox).ControlSource <> "= "" """ Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    Dim fieldName, fieldCity, fieldTown, fieldCP As String

                    ' Controls 2, 3 and 5 are looked up by prefix plus suffix, with all spaces
                    ' removed, so spacing inside expressions does not matter here. Spaces inside
                    ' quotes are removed too: " " becomes "".
                    fieldName = CType(existReport.Controls.Item(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "2"), Microsoft.Office.Interop.Access.TextBox).ControlSource.Replace(" ", "")
                    fieldCity = CType(existReport.Controls.Item(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "3"), Microsoft.Office.Interop.Access.TextBox).ControlSource.Replace(" ", "")
                    ' The control with suffix 4 keeps its spaces, because its expected forms below
                    ' differ only by spacing.
                    fieldTown = CType(existReport.Controls.Item(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "4"), Microsoft.Office.Interop.Access.TextBox).ControlSource
                    fieldCP = CType(existReport.Controls.Item(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "5"), Microsoft.Office.Interop.Access.TextBox).ControlSource.Replace(" ", "")

                    ' Vérification des fields
                    If fieldName.ToLower <> ("=trim(" & My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower & "&""" & """&" & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower & ")") And fieldName.ToLower <> ("=trim(" & My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower & "&" & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower & ")") And fieldName.ToLower <> ("=" & """" & """" & "&" & My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower & "&" & """" & """" & "&" & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower) Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_J")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf fieldCity.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower And fieldCity.ToLower <> ("=" & """" & """" & "&[" & My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower & "]") Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_J")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf fieldTown.ToLower <> "="" """ And fieldTown.ToLower <> "= "" """ Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_J")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    ElseIf Not CBool(My.Component.Resources.AuResources.GetStringValue("var_bOrder_CpTown")) Then
                        If fieldCP.ToLower <> ("=trim(" & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "&" & """" & """" & "&" & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & ")") And fieldCP.ToLower <> ("=trim(" & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "&" & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & ")") And fieldCP.ToLower <> ("=" & """" & """" & "&" & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & "&" & """" & """" & "&" & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower) Then

                            result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_J")
                            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                        End If
                    ElseIf CBool(My.Component.Resources.AuResources.GetStringValue("var_bOrder_CpTown")) Then
                        If fieldCP.ToLower <> ("=trim(" & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & "&" & """" & """" & "&" & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & ")") And fieldCP.ToLower <> ("=trim(" & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & "&" & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & ")") And fieldCP.ToLower <> ("=" & """" & """" & "&" & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & "&" & """" & """" & "&" & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower) Then
                            result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_J")
                            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                        End If

                    End If

                    ' A second, stricter check rebuilds the canonical expressions with single
                    ' spaces around each & and a quoted space between the two fields. fullName and
                    ' fullCity hold complete Trim formulas, and fullTownCp and fullCpTown hold
                    ' only the trailing part of a concatenation.
                    Dim fullName, fullCity, fullCpTown, fullTownCp As String
                    fullName = "=trim(" & My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower & " & " & """" & " " & """ & " & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower & ")"
                    If Not CBool(My.Component.Resources.AuResources.GetStringValue("var_bOrder_CpTown")) Then
                        fullCity = "=trim(" & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & " & " & """" & " " & """ & " & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & ")"
                    Else
                        fullCity = "=trim(" & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & " & " & """" & " " & """ & " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & ")"
                    End If
                    ' fullTownCp is built from the title and name fields and is compared with the
                    ' end of control 2, while fullCpTown is compared with the end of control 5.
                    ' With N = the name field, fullTownCp ends in & " " & N, so any source ending
                    ' that way passes the suffix test.
                    fullTownCp = " & " & My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower & " & " & """" & " " & """ & " & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower
                    If Not CBool(My.Component.Resources.AuResources.GetStringValue("var_bOrder_CpTown")) Then
                        fullCpTown = " & " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & " & " & """" & " " & """ & " & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower

                    Else
                        fullCpTown = " & " & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & " & " & """" & " " & """ & " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower
                    End If

                    ' Re-reads control 2 with its spacing kept, lowercased, with a space before
                    ' the title field dropped and "= " turned into "=". For example, = trim( T & "
                    ' " & N) becomes =trim(T & " " & N), which equals fullName.
                    fieldName = (CType(existReport.Controls.Item(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "2"), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.Replace(" " & My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower, My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower).Replace("= ", "="))

                    If CBool(My.Component.Resources.AuResources.GetStringValue("var_bOrder_CpTown")) = False Then
                        fieldCP = (CType(existReport.Controls.Item(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "5"), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.Replace(" " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower, My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower).Replace("= ", "="))
                    Else
                        fieldCP = (CType(existReport.Controls.Item(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "5"), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.Replace(" " & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower, My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower).Replace("= ", "="))
                    End If

                    ' VB's And binds tighter than Or, so each control fails only when it matches
                    ' neither its full formula nor its expected ending. Html_Response_I is set if
                    ' control 2 or control 5 fails in this way.
                    If fieldName.ToLower <> fullName.ToLower And Right(CType(existReport.Controls.Item(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "2"), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower, fullTownCp.Length) <> fullTownCp.ToLower _
                            Or fieldCP.ToLower <> fullCity.ToLower And Right(CType(existReport.Controls.Item(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "5"), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.ToLower, fullCpTown.Length) <> fullCpTown.ToLower Then

                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_I")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If

                ' Exactly one group level is expected. None gives Html_Response_G, and more than
                ' one gives Html_Response_H.
                Dim countLevels As Integer = countGroupLevels(existReport)
                If countLevels = 0 Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ElseIf countLevels > 1 Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ElseIf existReport.OrderBy.Contains(",") And existReport.OrderByOn = True Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ElseIf Not hasControlSource(existReport.GroupLevel(0)) Then
                    If existReport.OrderBy.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "") Or existReport.OrderByOn = False Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                ElseIf CType(existReport.GroupLevel(0), Microsoft.Office.Interop.Access.GroupLevel).ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "") And existReport.OrderBy.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "") Or CType(existReport.GroupLevel(0), Microsoft.Office.Interop.Access.GroupLevel).ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "") And existReport.OrderBy.ToLower <= My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "") And existReport.OrderByOn = False Then

                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Reached only when every check above passed. This is the only path that sets a
                ' score.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone

            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = System.Convert.ToInt32(AU1x6508.enuExceptionNumber.AU1x6508_Test_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            ' Finally also runs on each early Return above. It closes and saves the report only
            ' when this method opened it in design view: a report name was found and the report
            ' was not already open. A report the user had open stays open.
            If strReportName <> "" And myReportIsNotOpen = False Then
                My.Component.ApplicationManager.Application.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, strReportName, Microsoft.Office.Interop.Access.AcCloseSave.acSaveYes)
            End If
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region
    '------------------------------------------------------------------------------------------------
#Region " TestComplete "
    ''' <summary>
    ''' Cleans up in a fixed order: database settings are restored, the working file and other files
    ''' are closed, user settings are restored, and the working folder is closed out before
    ''' finalTasks. Any non-Ok close stops the sequence and is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim testReady As Client.Plugin.Base.AssignedUnit.ReadyState
            testReady = My.Component.TestComplete.CommonTasks()
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks is handled separately. Files in the working folder
                ' are closed first, and the CommonTasks state is returned only if that close
                ' succeeds.
                If testReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testReady
            End If

            ' Gives back the database values saved into userParameters during PreInit, before the
            ' working file is closed.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            testReady = My.Component.TestComplete.CloseOtherFiles()
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testReady
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Runs after the user parameters are restored, so finalTasks sees a working folder
            ' with no open files.
            testReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If testReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testReady
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = System.Convert.ToInt32(AU1x6508.enuExceptionNumber.AU1x6508_TestComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Counts the report's group levels by reading indexes 0 to 9 until one throws. For example, a
    ''' report with two levels reads 0 and 1, throws on 2, and returns 2.
    ''' </summary>
    Private Function countGroupLevels(ByVal report As Microsoft.Office.Interop.Access.Report) As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString, "countGroupLevels")
        Dim groupLevelCount As Integer
        Try
            ' Assigning the level is only a probe: its value is unused, and a missing index raises
            ' the exception that ends the count.
            For groupLevelCount = 0 To 9
                Dim groupLevel As Microsoft.Office.Interop.Access.GroupLevel = report.GroupLevel(groupLevelCount)
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "countGroupLevels")
            ' Reached only when all ten reads succeed. The loop variable is then 10, so the count
            ' is capped at 10.
            Return groupLevelCount
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "countGroupLevels")
            ' groupLevelCount holds the first index that failed, which equals the number of levels
            ' that exist.
            Return groupLevelCount
        End Try

    End Function

    ''' <summary>
    ''' Returns True when reading the level's ControlSource succeeds and False when it throws. Test
    ''' uses this to pick which sorting rule applies.
    ''' </summary>
    Private Function hasControlSource(ByVal group As Microsoft.Office.Interop.Access.GroupLevel) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "hasControlSource")
        Try
            ' The value read is unused. Only whether the read throws decides the result.
            Dim strControlSource As String = group.ControlSource
            TraceHelp.FinTrace(Me.GetType.ToString, "hasControlSource", "True")
            Return True
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "hasControlSource", "False")
            Return False
        End Try

    End Function

End Class
