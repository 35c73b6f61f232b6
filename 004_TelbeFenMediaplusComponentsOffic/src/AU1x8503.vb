' Sets up an Access exercise, inspects the user's report and turns its grouping levels into a
' response message and a score. The phases rely on each other's effects. PreInit saves the user's
' settings into userParams, and TestComplete restores them. Init opens a working copy of the
' database that PreTest checks. InitComplete records the client table's fields in initFieldTable,
' and PreTest compares against that list. Each phase hands its shared steps to the matching
' My.Component helper and returns any non-Ok ready state at once; it turns unexpected exceptions
' into a WindowsApplicationException with a phase-specific number and logs a FinTrace on every
' exit.
Option Explicit On

Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
'''Assigned Unit : Mailings d'étiquettes : étiquettes
''' </summary>
Class AU1x8503
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled with the user's settings in PreInit (SaveRegistryValues, SaveParamUser, FinalTasks)
    ''' and handed back in TestComplete (RestoreParamDatabase, RestoreParamUser). The same instance
    ''' must live from PreInit to TestComplete, or the restore cannot put back what was saved.
    ''' </summary>
    Private userParams As New UserParameters
    ''' <summary>
    ''' Helper used to clear the working folder in PreInit and to read the client table's field
    ''' names in InitComplete.
    ''' </summary>
    Private commonTools As New Tools.Common
    Private dialogMessages As New DialogBox ' object containing all the dialog messages
    ''' <summary>
    ''' Snapshot of the client table's field names, taken in InitComplete before the user works on
    ''' the file. PreTest passes it to FieldTableOK, so PreTest depends on InitComplete having run
    ''' on this same instance.
    ''' </summary>
    Private initFieldTable As New MyListOfString

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase. Only the first value is explicit, so
    ''' each later member is one greater: PreInit is 74685582 and TestComplete is 74685587.
    ''' Inserting a member in the middle would shift every number after it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8503_preinit_error = 74685582
        AU1x8503_init_error ' = 74685583
        AU1x8503_initcomplete_error ' = 74685584
        AU1x8503_pretest_error ' = 74685585
        AU1x8503_test_error ' = 74685586
        AU1x8503_testcomplete_error ' = 74685587
    End Enum

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Wraps the inherited pioPaths field. This class reads WorkingFolder and SourceFilePath from
    ''' it, plus the indexed entry keyed File_DestinationName_1, which is the same key that names
    ''' the copied file in Init.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the resource strings and validates the application, then empties the working folder,
    ''' saves the user's settings into userParams and runs the shared customization steps. If either
    ''' of the first two checks is not Ok, that state is returned at once, so the folder is not
    ''' emptied and nothing is saved.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' initialize all the resources strings
            Dim ReadyStateVar As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' initAU prepares the resource strings that later steps read through AuResources; a
            ' failure here ends PreInit before the application check runs.
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ReadyStateVar
            End If

            ReadyStateVar = My.Component.PreInit.IsValidApplication()
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ReadyStateVar
            End If

            'empty WkgFolder (at the very beginning)
            commonTools.emptyTheFolder(Me.Paths.WorkingFolder)

            ' save the registry values
            My.Component.PreInit.SaveRegistryValues(userParams)

            ' do the customization process
            My.Component.PreInit.CommonTasks()

            'save the parameters values in the working folder
            My.Component.PreInit.SaveParamUser(userParams)

            'final task
            My.Component.PreInit.FinalTasks(userParams)

        Catch ex As WindowsApplicationException
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' A WindowsApplicationException already carries its own error number, so the bare
            ' Throw passes it on unchanged with its original stack trace.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit number, logged
            ' through Trace.TraceError, and thrown in its place; the original is passed to the
            ' wrapper as its cause.
            Dim commonCodeException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            commonCodeException.ErrorNumber = enuExceptionNumber.AU1x8503_preinit_error
            ' Display infos  msg
            Trace.TraceError("Error : " & commonCodeException.ToString())
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw commonCodeException
        End Try

        'Log
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' When every step succeeds, the state returned comes from the base class rather than a
        ' fixed Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise database from the source folder into the working folder under its
    ''' destination name, then opens that copy in Access, so the user works on a copy and the source
    ''' file is left alone.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it on every exit path, including
        ' a rethrow.
        Dim fileInfoString As Client.Plugin.Base.Component.FileInfos
        Try
            ' common code off the  init
            Dim ReadyStateVar As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return ReadyStateVar
            End If

            'copy the file
            Dim folderPaths As Client.Plugin.Base.Component.FolderInfos
            folderPaths = New Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from SourceFilePath into WorkingFolder, the folder PreInit emptied, so
            ' the destination name is not already taken by a leftover file from an earlier run.
            With folderPaths
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.WorkingFolder
            End With
            ' Both file names come from the AU resources; this unit copies a single source and
            ' destination pair.
            fileInfoString = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderPaths.FileInfosList.Add(fileInfoString)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderPaths, False)

            ' open the database
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")

            ' perform the final tasks of the init step
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim commonCodeException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
            commonCodeException.ErrorNumber = enuExceptionNumber.AU1x8503_init_error
            ' Display infos  msg
            Trace.TraceError("Error : " & commonCodeException.ToString())
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw commonCodeException
        Finally
            fileInfoString = Nothing
        End Try

        ' END OF METHODS CODE

        ' return : ok
        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' After a successful copy and open, the state returned comes from the base class.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Puts Access into the starting state for the exercise. It selects the report in the
    ''' navigation pane, records the client table's field names for PreTest, and opens the report in
    ''' design view.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' common code at the initcomplete step
            Dim ReadyStateVar As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return ReadyStateVar
            End If

            'select the requested report
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), True)

            'get fields from the table clients
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            'open the report in design mode
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign)
            ' GetPressedMso returns a Boolean, compared here as lowercased text. If the ribbon
            ' control Grouping is pressed, ExecuteMso toggles it, so the exercise starts with that
            ' control unpressed.
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("Grouping").ToString.ToLower = "true" Then
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("Grouping")
            End If
            ' perform the final tasks of the initcomplete step
            ReadyStateVar = My.Component.InitComplete.FinalTasks()
            ' FinalTasks can still stop the phase with a non-Ok state, even after the report has
            ' been opened in design view.
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return ReadyStateVar
            End If

        Catch ex As WindowsApplicationException
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's, so only the InitComplete error number tells the two
            ' phases apart.
            Dim commonCodeException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            commonCodeException.ErrorNumber = enuExceptionNumber.AU1x8503_initcomplete_error
            ' Display infos  msg
            Trace.TraceError("Error : " & commonCodeException.ToString())
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw commonCodeException
        End Try

        ' END OF METHODS CODE

        ' return : ok
        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks the environment in a fixed order: Access window in front, database open, client table
    ''' and report present, report open and active, edit-mode check, both objects in a valid mode,
    ''' table fields compared with the snapshot, report bound to the client table. The first check
    ''' that is not Ok is returned as it is, and the checks after it do not run.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            ' common code at the PreTest step
            Dim ReadyStateVar As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If


            ' set the Access window on the front - this peformed to avoid that
            ' the test is executed when the Access application is set to the back
            My.Component.ApplicationManager.Activate()

            ' is the database open or not
            ReadyStateVar = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            ' The path checked is the same Paths entry that Init opened, so it only passes while
            ' that working copy is the current database.
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If

            'check if the table Clients exist
            ReadyStateVar = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If

            'verify the existence of the report
            ReadyStateVar = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If

            ' is the report window open or not
            ReadyStateVar = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            ' The report must be open, because Test fetches it through Access's Reports
            ' collection, which holds open reports.
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If

            'verify the activation of the report
            ReadyStateVar = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If

            ' is the focus on the ribbon or not 
            ReadyStateVar = My.Component.PreTest.IsInEditMode(False)
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If

            ' check the mode of the table Clients
            ReadyStateVar = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If

            'test the mode of the report
            ReadyStateVar = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If

            'test the field value in the table
            ReadyStateVar = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            ' Compares the table's current fields with the list captured in InitComplete, so a
            ' field the user added, removed or renamed shows up here.
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If

            'test the data source of the report
            ReadyStateVar = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            ' Passes the client table name as the record source the report is expected to have.
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If

            ' do the final tasks
            ReadyStateVar = My.Component.PreTest.FinalTasks()
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyStateVar
            End If

        Catch ex As WindowsApplicationException
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim commonCodeException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            commonCodeException.ErrorNumber = enuExceptionNumber.AU1x8503_pretest_error
            ' Display infos  msg
            Trace.TraceError("Error : " & commonCodeException.ToString())
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw commonCodeException
        End Try

        ' END OF METHODS CODE

        ' Return : ok
        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Inspects the report's grouping levels and writes the outcome into result. Every normal path
    ''' returns an Ok ready state; only result.Message, and Score on full success, tell the outcomes
    ''' apart. The checks run in priority order: no grouping, then any group header or footer, then
    ''' grouping on the expected field.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Set only when a grouping level on the expected field with ascending order is found.
        Dim usercode As Boolean = False
        ' Taken by name from Access's Reports collection, which holds open reports; PreTest has
        ' already checked that this report is open and active.
        Dim reportObject As Microsoft.Office.Interop.Access.Report
        ' Number of grouping levels as counted by countGroupLevels, from 0 to 10.
        Dim nbLevels As Integer

        'Réinitialisation du resultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            '______________________________________________________________________
            'get the report
            '______________________________________________________________________
            reportObject = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"))

            '______________________________________________________________________
            ' .Count the number of groups
            '______________________________________________________________________
            nbLevels = countGroupLevels(reportObject)

            ' no grouping level: end the test with the 
            ' message Html_Response_SRF  
            If nbLevels = 0 Then
                ' With no grouping at all, the message is Html_Response_SRF and Score is left as
                ' set on the freshly created result.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '______________________________________________________________________
            ' run through all the grouping levels to ckech if any is header (or footer)
            '______________________________________________________________________
            For niveau As Integer = 0 To nbLevels - 1
                ' Or evaluates both sides. Any level with a header or a footer ends the test with
                ' Html_Response_C, even when the required grouping is also present; for example,
                ' three levels with a footer only on level 2 still give C.
                If reportObject.GroupLevel(niveau).GroupHeader Or reportObject.GroupLevel(niveau).GroupFooter Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                    'Logs
                    TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            '______________________________________________________________________
            'Run through all the grouping levels to detect the key field
            '______________________________________________________________________
            For level As Integer = 0 To nbLevels - 1

                ' look for the right field... 
                If reportObject.GroupLevel(level).ControlSource.ToLower = My.Component.Resources.AuResources.GetStringValue("var_reportFieldVille_Name").ToLower Then

                    ' Test Data grouped by the field, order of group ascending ?
                    If Not (reportObject.GroupLevel(level).SortOrder) Then
                        ' The match is the resource-named field, compared case-insensitively, with
                        ' SortOrder False, which Access uses for ascending; a descending group on
                        ' that field leaves usercode False. Example: levels [another field, that
                        ' field ascending] with no headers or footers give usercode True and a
                        ' score of 100.
                        usercode = True
                        Exit For
                    End If
                End If
            Next

            '______________________________________________________________________
            ' .If data are not correct, the test ends with the response Html_Response_B
            '______________________________________________________________________
            If usercode = False Then
                ' Reached when grouping exists without headers or footers, but no level groups on
                ' the expected field in ascending order.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Finall Message if everithing is correct
            result.Score = 100
            ' This is the only path that sets Score. HtmlWellDone is read as a property rather
            ' than by a resource key.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            ' A wrapped Test failure carries the test error number. result can still be the fresh
            ' instance created at the start, because each message is set just before its return.
            Dim commonCodeException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            commonCodeException.ErrorNumber = enuExceptionNumber.AU1x8503_test_error
            ' Display infos  msg
            Trace.TraceError("Error : " & commonCodeException.ToString())
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw commonCodeException
        End Try

        ' End of the method code
        ' Return : ok
        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Full success also returns Ok; the caller reads the score from result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the user's settings and closes what the exercise opened. Database settings are
    ''' restored while the working file is still open. Then the working file and the other files are
    ''' closed, the user settings are restored, and files in the working folder are closed a second
    ''' time before the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' common code 
            Dim ReadyStateVar As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks return None, files in the working folder are still closed.
                ' A failure there is returned instead; otherwise the original None state is
                ' returned.
                If ReadyStateVar.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ReadyStateVarClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If ReadyStateVarClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Logs
                        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return ReadyStateVarClose
                    End If
                End If
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                ' Any non-Ok state from the common tasks ends the phase here, so the restore and
                ' close steps below do not run and userParams is not restored.
                Return ReadyStateVar
            End If
            'restore the user's parameters for the database Access 
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            ' close the working file
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            ' close other files: Access and all other files opened for instance
            ReadyStateVar = My.Component.TestComplete.CloseOtherFiles()
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ReadyStateVar
            End If

            'restore the user's parameters for the user  
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' close files again in working folder
            ReadyStateVar = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' This second pass over the working folder runs after the other files are closed and
            ' the user settings are restored; a non-Ok state skips the final tasks.
            If ReadyStateVar.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logs
                TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ReadyStateVar
            End If

            ' ending process
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim commonCodeException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            commonCodeException.ErrorNumber = enuExceptionNumber.AU1x8503_testcomplete_error
            ' Display infos  msg
            Trace.TraceError("Error : " & commonCodeException.ToString())
            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw commonCodeException
        End Try

        ' End of method code

        ' return : ok
        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' After a full cleanup, the state returned comes from the base class.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Counts the report's grouping levels by reading GroupLevel(0), GroupLevel(1) and so on until
    ''' a read throws, then returns how many reads succeeded. With three levels, reads 0 to 2
    ''' succeed and leave i at 3; the read of index 3 throws and the Catch returns 3. With no levels
    ''' the first read fails and 0 is returned.
    ''' </summary>
    Private Function countGroupLevels(ByVal report As Microsoft.Office.Interop.Access.Report) As Integer
        'Logs
        TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "countGroupLevels")

        Dim i As Integer
        Try
            i = 0
            ' Only whether the read succeeds matters; the value read is never used.
            Dim levelObject As Microsoft.Office.Interop.Access.GroupLevel ' a grouping level of the report

            ' The loop stops after index 9, so at most ten levels are counted.
            Do
                levelObject = report.GroupLevel(i)
                i += 1
            Loop While i <= 9

            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "countGroupLevels")

            ' Reached only when all ten reads succeed; i is then 10.
            countGroupLevels = i

        Catch ex As Exception

            'Logs
            TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "countGroupLevels")

            ' i was not incremented for the failing read, so it equals the number of levels read
            ' successfully. Any exception, of whatever kind, is taken as the end of the levels.
            Return i

        End Try

    End Function


End Class
