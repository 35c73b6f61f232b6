' Grades one Access exercise about a clients report in staged calls that each return a ReadyState,
' where anything other than Ok stops the stage early. PreInit empties the working folder and saves
' user settings into userParameters. Init copies the source database into that folder and opens
' the copy. InitComplete records the clients table's field names in initFieldTable, and PreTest
' and Test compare against that list. Test grades the report the user has open, and TestComplete
' restores the saved settings and closes files. Each stage passes a WindowsApplicationException on
' unchanged and wraps any other error with that stage's number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

''' <summary>
''' Each stage override runs its own checks first and then hands off to the matching
''' AssignedUnitModel method only when every check returned Ok.
''' </summary>
Friend Class AU1x6501
    Inherits AssignedUnitModel
#Region "Constructor"

    ''' <summary>
    ''' Constructor
    ''' Add needed component
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Exception Enumeration"

    ''' <summary>
    ''' Each stage has one error number, set on the wrapping WindowsApplicationException when that
    ''' stage fails with any other exception type.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6501_PreInit_Error = 44507189
        AU1x6501_Init_Error = 44507190
        AU1x6501_InitComplete_Error = 44507191
        AU1x6501_PreTest_Error = 44507192
        AU1x6501_Test_Error = 44507193
        AU1x6501_TestComplete_Error = 44507194
    End Enum

#End Region

#Region "Private variable"

    ''' <summary>
    ''' Stays empty until InitComplete fills it with the clients table's field names. PreTest and
    ''' Test both depend on it, so InitComplete must run before them on the same instance.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' PreInit fills this instance and TestComplete reads it back to restore the user's settings,
    ''' so it must be the same object across the whole run.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Helper used to empty the working folder in PreInit and to read the table's field list in
    ''' InitComplete.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New DialogBox

#End Region

#Region "Properties"

    ''' <summary>
    ''' Unique identifier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shortcut for pioPaths of Component.Paths
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member and reads and writes pioPaths directly. Callers also
            ' index it by a resource key, as in Paths("File_DestinationName_1"), through
            ' Component.Paths.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Pre-initialization
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path below, early return or throw, calls FinTrace first, so the start and end
        ' trace entries always stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
'******************************'
'*** My.Component.PreInit   ***'
'******************************'
'*** Attention,           ***'
'*** Ne pas modifier cette ***'
'*** section              ***'
'******************************'

            'Initialisation
            Dim readyState As AssignedUnit.ReadyState
            ' When this resource-based setup reports anything other than Ok, its state is returned
            ' unchanged and none of the later steps run.
            readyState = My.Component.PreInit.initAU(Me.Resources)

            'Exit if initAU returns a state not Ready
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            'Check that the application is valid.
            readyState = My.Component.PreInit.IsValidApplication()

            'Exit if IsValidApplication returns a state not Ready
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' An invalid application ends PreInit here, before the working folder is emptied
                ' or any user setting is saved.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            'Empty the Working folder before initialization
            common.emptyTheFolder(Paths.WorkingFolder)

            ' The working folder was emptied just above so that Init's copy lands in a clean
            ' folder. From here on, registry values and user parameters are collected into the
            ' shared userParameters, which TestComplete later restores.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)


'******************************'
'******************************'

        Catch ex As WindowsApplicationException
            ' This exception type passes through without wrapping, so its own ErrorNumber reaches
            ' the caller.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number and kept as the inner
            ' exception, then logged through Trace before it is thrown.
            Dim enuException As enuExceptionNumber
            enuException = enuExceptionNumber.AU1x6501_PreInit_Error

            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuException
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded, so the final state comes from the base
        ' implementation rather than a fixed Ok.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialization
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear them on every exit path.
        Dim fileInfos As FileInfos
        Dim folderInfos As FolderInfos
        Try

'******************************'
'*** My.Component.Init      ***'
'******************************'
'*** Attention,           ***'
'*** Ne pas modifier cette ***'
'*** section              ***'
'******************************'
            Dim readyState As AssignedUnit.ReadyState
            'Exit if there is an error during the initialisation process
            readyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' Unlike the other stages, Init's common tasks receive the component resources. A
            ' non-Ok result stops the stage before any file is copied.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If
'******************************'
'******************************'


'***********************************************'
'*** Copy of Source File                     ***'
'***********************************************'
'*** Copy source file to destination file    ***'
'*** Then activate the instance.             ***'
'***********************************************'
            folderInfos = New FolderInfos
            ' The source is the component's source file path. The destination is the working
            ' folder that PreInit emptied.
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.WorkingFolder

            ' A single source and destination file-name pair comes from the resources, so exactly
            ' one file is copied.
            fileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            ' The copy must finish before the next line opens it, because the database that is
            ' opened is the copy in the working folder.
            FileSystem.FileCopy(folderInfos, False)

            ' Opens the working copy, not the source, so the user's changes never touch the
            ' original file. The same key is used later by PreTest and TestComplete to find this
            ' file.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)

'***********************************************'
'***********************************************'

'******************************'
'*** My.Component.Init      ***'
'******************************'
'*** Attention,           ***'
'*** Ne pas modifier cette ***'
'*** section              ***'
'******************************'

            'All is done
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6501_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae

        Finally
            ' Runs on success, early return and exception alike, dropping the references to the
            ' copy descriptors.
            fileInfos = Nothing
            folderInfos = Nothing
        End Try
'******************************'
'******************************'
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init runs only after the file has been copied and opened and the final tasks
        ' are done.
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Initialization complete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' InitComplete runs after Init, when the working database is open, which the field read
        ' below needs.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

'******************************'
'*** My.Component.InitComp  ***'
'******************************'
'*** Attention,           ***'
'*** Ne pas modifier cette ***'
'*** section              ***'
'******************************'
            Dim readyState As AssignedUnit.ReadyState
            'Exit if an error occured during the initialisation complate
            readyState = My.Component.InitComplete.CommonTasks()
            ' A failed common step returns before the table is selected or the field list is
            ' taken.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If
'******************************'
'******************************'

            'Select the table
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetBaseStringValue("var_TableSelected"), True)
            ' The clients table's field names are captured here as the reference list for
            ' PreTest's structure check and for both report checks in Test. Because it is read
            ' right after opening, it reflects the table before any user edit.
            initFieldTable = Me.common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)


'******************************'
'*** My.Component.InitComp  ***'
'******************************'
'*** Attention,           ***'
'*** Ne pas modifier cette ***'
'*** section              ***'
'******************************'

            readyState = My.Component.InitComplete.FinalTasks()
            ' The final-tasks state is checked as well, so a failure there skips the base
            ' InitComplete.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If
'******************************'
'******************************'
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6501_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Only a fully successful InitComplete reaches the base call.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pre-Test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' PreTest runs a chain of environment checks and returns the first non-Ok state it meets.
        ' Later checks do not run once one fails.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

'******************************'
'*** My.Component.PreTest   ***'
'******************************'
'*** Attention,           ***'
'*** Ne pas modifier cette ***'
'*** section              ***'
'******************************'
            Dim readyState As AssignedUnit.ReadyState
            'Exit if an error occured during the pre test process
            readyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

'******************************'
'******************************'

            My.Component.ApplicationManager.Activate()


            ' Confirms that the database open in the application is still the working copy opened
            ' in Init.
            readyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Me.Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' The clients table must still exist before its mode and fields are checked.
            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsInEditMode(False)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' This check and the next both use the clients-table name, once as a table and once as
            ' a form object type.
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Compares the table's current fields with the snapshot taken in InitComplete, so the
            ' test starts only from an unchanged table structure.
            readyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

'******************************'
'*** My.Component.PreTest   ***'
'******************************'
'*** Attention,           ***'
'*** Ne pas modifier cette ***'
'*** section              ***'
'******************************'

            'All test are passed
            readyState = My.Component.PreTest.FinalTasks()
            ' Only after every check has passed does PreTest hand off to the base method.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

'******************************'
'******************************'

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6501_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all checks and the final tasks returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' fieldsValues collects detail-section text box names and controlsValues collects
        ' page-header label captions. Both are compared with initFieldTable.
        Dim fieldsValues As New MyListOfString
        Dim controlsValues As New MyListOfString
        ' A fresh Result replaces whatever the caller passed in, so earlier content is never kept.
        ' Score is set only on full success further down.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Verify that a report is open.
            If My.Component.ApplicationManager.Application.Reports.Count = 0 Then
                ' A wrong answer is reported through the message while the ready state stays Ok.
                ' Grading outcome and ready state are separate.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verify if the current object is a report.
            If My.Component.ApplicationManager.Application.CurrentObjectType <> Microsoft.Office.Interop.Access.AcObjectType.acReport Then
                ' The message is the same as when no report is open, so the user sees one response
                ' for both cases.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verify if the modified report is clients.
            If Not My.Component.ApplicationManager.Application.CurrentObjectName.ToLower = My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower _
            And Not My.Component.ApplicationManager.Application.CurrentObjectName.ToLower = My.Component.Resources.AuResources.GetStringValue("var_defaultReport_Name").ToLower Then
                ' The active object's name must match either the clients table name or the default
                ' report name, ignoring case. For example, an object named "CLIENTS" passes when
                ' the resource is "clients", but any other name gives response E.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim rReport As Microsoft.Office.Interop.Access.Report
            ' Looks up the open report by the active object's name, which the checks above have
            ' limited to one of the two accepted names.
            rReport = My.Component.ApplicationManager.Application.Reports.Item(My.Component.ApplicationManager.Application.CurrentObjectName)

            'Verify if the datasource has been changed.
            If Not rReport.RecordSource.ToLower = My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower Then
                ' The report's record source must be the clients table, compared ignoring case.
                ' Any other source gives response A, before any control is examined.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Retrieve values from fields on the report.
            Dim i As Integer
            ' Walks the detail section by index. Text boxes whose names start with the default
            ' text box prefix, ignoring case, are skipped, as are controls that are not text
            ' boxes.
            For i = 0 To rReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Count - 1
                If TypeOf rReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Item(i) Is Microsoft.Office.Interop.Access.TextBox _
                AndAlso Not CType(rReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Item(i), Microsoft.Office.Interop.Access.TextBox).Name.ToLower.StartsWith(My.Component.Resources.AuResources.GetStringValue("var_defaultTextBox_Name").ToLower) Then
                    ' Only names are collected here, in section order, for comparison with the
                    ' table's field list.
                    fieldsValues.Add((CType(rReport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Item(i), Microsoft.Office.Interop.Access.TextBox)).Name)
                End If
            Next i

            'Verify if the fields have been removed.
            If Not initFieldTable.Equals(fieldsValues) Then
                ' When MyListOfString.Equals finds that the detail text box names do not match the
                ' table fields, the result is response B and the labels are never checked.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'Retrieve values from labels on the report.
            For i = 0 To rReport.Section(Microsoft.Office.Interop.Access.AcSection.acPageHeader).Controls.Count - 1
                ' Only labels in the page header count, and their captions rather than their names
                ' are collected. So each header must read as one of the table's field names.
                If TypeOf rReport.Section(Microsoft.Office.Interop.Access.AcSection.acPageHeader).Controls.Item(i) Is Microsoft.Office.Interop.Access.Label Then
                    controlsValues.Add((CType(rReport.Section(Microsoft.Office.Interop.Access.AcSection.acPageHeader).Controls.Item(i), Microsoft.Office.Interop.Access.Label)).Caption)
                End If
            Next i

            'Verify if the labels have been removed.
            If Not initFieldTable.Equals(controlsValues) Then
                ' A label mismatch gives response C. Passing this check is the last condition
                ' before a full score.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

'******************************'

            'All tests have been chacked, the user deserve 100%
            result.Score = 100
            ' Reached only when every check above passed. This is the only path that sets a score,
            ' here 100.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' The stage's trace is closed before the exception is passed on unwrapped.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6501_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae

        End Try

        ' The trace ends with "Ok" only on the full-score path, because every partial response
        ' returned earlier with its own label.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' The ready state is Ok whatever the score, matching the early-return paths.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Test complete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' TestComplete undoes the run: it restores the saved settings, closes the working database
        ' and any other files, and then cleans the working folder.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

'******************************'
'*** My.Component.TestComp  ***'
'******************************'
'*** Attention,           ***'
'*** Ne pas modifier cette ***'
'*** section              ***'
'******************************'
            Dim readyState As AssignedUnit.ReadyState
            'Exit if an error occured during the test complete process
            readyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None state from the common tasks still triggers closing the files in the
                ' working folder before returning. Other non-Ok states return at once without that
                ' cleanup.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState
                    ' If the close also fails, its state is returned instead of the original None.
                    closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)

                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If
'******************************'
'******************************'

            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' Database parameters were restored just above from userParameters. The working copy
            ' opened in Init is then closed by the same resource key and paths.
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            ' Closing other files is the only step between here and the user-parameter restore
            ' whose state can stop the stage.
            readyState = My.Component.TestComplete.CloseOtherFiles()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' User parameters saved in PreInit are restored only after the database files have
            ' been closed.
            My.Component.TestComplete.RestoreParamUser(userParameters)

'******************************'
'*** My.Component.TestComp  ***'
'******************************'
'*** Attention,           ***'
'*** Ne pas modifier cette ***'
'*** section              ***'
'******************************'
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' Files left open in the working folder are closed before the final tasks, which also
            ' receive the working folder.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' The last cleanup step, and the final one before the base TestComplete runs.
            My.Component.TestComplete.FinalTasks(Me.Paths.WorkingFolder)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6501_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
'******************************'
'******************************'
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Only a fully successful TestComplete reaches the base call.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
