' Runs one graded Access exercise in five phases. PreInit empties the working folder and saves
' registry and user settings. Init copies a source database there and opens it. InitComplete opens
' the exercise table and records its field names and record count. PreTest checks the live state
' against those recorded values, Test grades the column layout, and TestComplete restores the
' saved settings and closes files. The fields savedParameters, initFieldTable and countRecord
' carry state from one phase to later ones, so the phases must run in this order on the same
' instance.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Friend Class AU1x8104
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser and read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser, so both phases must run on this same object.
    ''' </summary>
    Private savedParameters As New Tools.UserParameters
    Private commonTools As New Tools.Common
    Private dialogBoxTool As New Tools.DialogBox
    ''' <summary>
    ''' Holds an empty list until InitComplete replaces it with the table's field names. PreTest
    ''' passes that snapshot to FieldTableOK.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Stays 0 until InitComplete reads the table's record count. PreTest then hands the stored
    ''' count to CountRecord.
    ''' </summary>
    Private countRecord As Integer = 0


    ''' <summary>
    ''' Holds one error number per phase, in consecutive order. Only the matching phase's generic
    ''' catch assigns it, to the exception it wraps.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8104_preinit_error = 74685229
        AU1x8104_init_error = 74685230
        AU1x8104_initcomplete_error = 74685231
        AU1x8104_pretest_error = 74685232
        AU1x8104_test_error = 74685233
        AU1x8104_testcomplete_error = 74685234
    End Enum

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Wraps the base-class field pioPaths. Callers use it both for its folder members and indexed
    ''' by a resource key such as "File_DestinationName_1" to get a file path.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "IPlugInAssignedUnit: Pre-Initialisation"

    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim OpRes As ReadyState
            ' Runs first, so a non-Ok result returns before the working folder is emptied or any
            ' settings are saved.
            OpRes = My.Component.PreInit.initAU(Resources)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return OpRes
            End If
            OpRes = My.Component.PreInit.IsValidApplication()
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return OpRes
            End If

            'Vider le dossier de travail
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            ' Registry values are captured before CommonTasks runs and user parameters after it,
            ' both into savedParameters. TestComplete restores them from that same object.
            My.Component.PreInit.SaveRegistryValues(savedParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(savedParameters)
            My.Component.PreInit.FinalTasks(savedParameters)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Wraps the original exception as the inner exception, so the root cause stays
            ' reachable after the phase error number is attached.
            Dim newEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8104_preinit_error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base implementation decides the final result only after every step above has
        ' finished without an early return or exception.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "IPlugInAssignedUnit: Initialisation "

    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can reach it on every exit path.
        Dim databaseFile As FileInfos = Nothing
        Try
            Dim OpRes As ReadyState
            OpRes = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return OpRes
            End If

            '_____Copy Database File______//
            Dim databaseFolder As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder}

            ' The destination name key "File_DestinationName_1" is the same key later used to
            ' index Paths when opening, checking and closing the copy. The resource and those
            ' lookups must stay in step.
            databaseFile = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                                      My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            ' The folder descriptor pairs SourceFilePath with WorkingFolder. Adding this file
            ' entry is what makes FileCopy move the database into the folder PreInit just emptied.
            databaseFolder.FileInfosList.Add(databaseFile)
            ' The copy must finish before the next step opens the destination file by path.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(databaseFolder, False)

            'Opening files
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' Unlike CommonTasks, its ReadyState is not inspected, so only an exception from it
            ' stops the phase.
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8104_init_error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Runs on success, early return and exception alike, dropping the file descriptor in
            ' each case.
            databaseFile = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


#End Region

#Region "IPlugInAssignedUnit: Initialisation Complete"

    '______________Initialisation Complete__________________//
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim OpRes As ReadyState

            OpRes = My.Component.InitComplete.CommonTasks()
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return OpRes
            End If

            '______Opening table______//
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            ' Opens the table in normal datasheet view with edit access. PreTest later requires
            ' the table to be opened, activated and in datasheet view.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            ' Takes the field-name snapshot after the table is open. The result replaces the empty
            ' list created with the field.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)
            ' Reads RecordCount from the table definition in CurrentDb, giving the baseline
            ' PreTest compares with.
            countRecord = My.Component.ApplicationManager.Application.CurrentDb().TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount
            OpRes = My.Component.InitComplete.FinalTasks()
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return OpRes
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8104_initcomplete_error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "IPlugInAssignedUnit: Pre-Test"

    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim OpRes As ReadyState
            OpRes = My.Component.PreTest.CommonTasks()
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OpRes
            End If

            ' Brings Access forward before the state checks, which inspect the open database and
            ' active objects.
            My.Component.ApplicationManager.Activate()

            ' Each check below must return Ok, or its result is returned at once and the later
            ' checks are skipped. The order runs from database open, through table exists, opened,
            ' activated, not in edit mode, valid mode and datasheet view, to fields and count.
            OpRes = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OpRes
            End If

            'controls table
            OpRes = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OpRes
            End If

            OpRes = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OpRes
            End If

            OpRes = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OpRes
            End If

            OpRes = My.Component.PreTest.IsInEditMode(False)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OpRes
            End If

            OpRes = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OpRes
            End If

            OpRes = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OpRes
            End If

            ' Passes the field snapshot from InitComplete. If InitComplete never ran, the list is
            ' still empty.
            OpRes = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OpRes
            End If
            ' Passes the record count stored at InitComplete, or 0 if that phase did not run.
            OpRes = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OpRes
            End If
            OpRes = My.Component.PreTest.FinalTasks()
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OpRes
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8104_pretest_error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "IPlugInAssignedUnit: Test"

    ''' <summary>
    ''' Grading always ends with an Ok ReadyState unless an exception occurs. The outcome is carried
    ''' in result, not in the return value.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim firstColumnOrder As Integer = 0
        Dim simpleFieldOrder As Integer = 0

        ' The caller's result is replaced with a fresh object. Score is set only on the success
        ' path, so every other outcome leaves it at the new object's default.
        result = New Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Walks the active datasheet's controls by index and casts each one to TextBox. The
            ' first hidden column ends grading with the "B" response. A control that is not a
            ' TextBox makes the cast throw, which the generic catch wraps.
            For i As Integer = 0 To My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Count - 1
                If CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls(i), Microsoft.Office.Interop.Access.TextBox).ColumnHidden Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next
            ' Uses display order, not field order. For example, with the date column at 3 and the
            ' address column at 4, both branches are skipped and the test passes.
            firstColumnOrder = CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls(My.Component.Resources.AuResources.GetStringValue("Var_FieldDate")), Microsoft.Office.Interop.Access.TextBox).ColumnOrder
            simpleFieldOrder = CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls(My.Component.Resources.AuResources.GetStringValue("Var_FieldAdress")), Microsoft.Office.Interop.Access.TextBox).ColumnOrder
            ' A date column at 5 with the address column at 2 takes this branch, giving the "SRF"
            ' response.
            If firstColumnOrder > simpleFieldOrder Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf firstColumnOrder <> simpleFieldOrder - 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' The only place Score is set. Reached only when no column is hidden and the date
            ' column sits exactly one position before the address column.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8104_test_error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try
        '__________________Success_____________________//
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "IPlugInAssignedUnit: Test-Complete"

    ''' <summary>
    ''' Undoes the exercise setup. Saved settings are restored and the working copy is closed before
    ''' the working folder's files are closed and final tasks run.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim OpRes As ReadyState

            OpRes = My.Component.TestComplete.CommonTasks()
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None result from CommonTasks still triggers closing the files under the
                ' working folder. If that close fails, its result is returned instead of
                ' CommonTasks' result.
                If OpRes.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeRes As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeRes
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return OpRes
            End If

            ' Database parameters are restored while the working file is still open. The next call
            ' then closes it by the same resource path used when it was opened.
            My.Component.TestComplete.RestoreParamDatabase(savedParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)


            ' Only this call's result and the folder close below are checked. The restore and
            ' close calls around them report problems only by throwing.
            OpRes = My.Component.TestComplete.CloseOtherFiles()
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return OpRes
            End If

            ' User parameters are restored after the other files are closed, from the object
            ' PreInit filled.
            My.Component.TestComplete.RestoreParamUser(savedParameters)


            ' Closes anything left open under the working folder before finalTasks receives that
            ' same folder.
            OpRes = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If OpRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return OpRes
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8104_testcomplete_error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
