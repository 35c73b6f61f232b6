' Runs one graded Access exercise through six lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. The phases depend on running in that order, because later ones
' read state that earlier ones set. Setup empties the working folder, copies a source database
' into it, opens the copy and opens one table, then records that table's field names. PreTest
' confirms the user still has that table open, active and unchanged in structure; Test then grades
' the row count and one row found by primary key. User settings saved in PreInit stay in a field
' until TestComplete restores them and closes the working files.
Option Strict On
Option Explicit On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

Imports System.Reflection
Imports AccessInterop = Microsoft.Office.Interop.Access
Imports BaseDao = Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Every resource key used below is read through My.Component.Resources.AuResources: the table
''' name, the expected values, the date parts, the Html_Response messages and the file names. The
''' data that decides the grade therefore lives in the resource set, not in this class.
''' </summary>
Friend Class AU1x6105
    Inherits AssignedUnitModel

#Region "Variables"

    ''' <summary>
    ''' Each lifecycle phase has one error number. A number is assigned only when some other
    ''' exception is wrapped; exceptions that are already WindowsApplicationException keep their own
    ''' number.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6105_PreInit_Error = 44506840
        AU1x6105_Init_Error = 44506841
        AU1x6105_InitComplete_Error = 44506842
        AU1x6105_PreTest_Error = 44506843
        AU1x6105_Test_Error = 44506844
        AU1x6105_TestComplete_Error = 44506845
    End Enum

    ''' <summary>
    ''' SaveRegistryValues and SaveParamUser fill this object in PreInit. RestoreParamDatabase and
    ''' RestoreParamUser read it back in TestComplete, so the same instance must survive across
    ''' phases.
    ''' </summary>
    Dim savedUserParameters As New UserParameters
    Dim commonTools As New Tools.Common
    Dim dialogBoxTool As New DialogBox
    ''' <summary>
    ''' Holds the exercise table's field names, captured in InitComplete. PreTest compares the live
    ''' table with this list and Test reads fields by position in it, so both depend on InitComplete
    ''' having run first.
    ''' </summary>
    Dim initFieldTable As New MyListOfString
#End Region

#Region "GUID"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Shadows the base member to expose the base pioPaths as Component.Paths. DirectCast throws
    ''' InvalidCastException if the base holds another type. The default indexer is keyed by
    ''' resource names such as "File_DestinationName_1".
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#Region "PreInit"
    ''' <summary>
    ''' Initialisation avant le lancement de l'affectation 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState

        ' Every exit from this method calls FinTrace first, whether it is an early return, a
        ' rethrow or the normal end, so each trace start has a matching end. The other phases
        ' follow the same pattern.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' Each check returns early on the first ReadyState that is not Ok. Later steps, and the
        ' base PreInit, run only when every earlier check passed.
        Try

            Dim returnValue As ReadyState

            returnValue = My.Component.PreInit.initAU(Resources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return returnValue
            End If
            returnValue = My.Component.PreInit.IsValidApplication()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return returnValue
            End If
            ' Clears the working folder before Init copies the exercise database into it.
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'trace de l'user
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)
            ' Registry values and user parameters are saved into savedUserParameters around
            ' CommonTasks and then handed to FinalTasks. TestComplete restores from this same
            ' object.
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(savedUserParameters)
            My.Component.PreInit.FinalTasks(savedUserParameters)
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch exc As Exception
            ' Any other exception is wrapped with the PreInit error number, logged through
            ' System.Diagnostics.Trace and rethrown. Callers therefore receive a
            ' WindowsApplicationException from this catch.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exc)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x6105_PreInit_Error)
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' On success, the final ready state comes from the base PreInit rather than from the local
        ' checks.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' Tâches d'initialisation avant le lancement de l'exercice
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear them on whichever path exits.
        Dim sourceFile As FileInfos = Nothing
        Dim sourceFolder As FolderInfos = Nothing

        Try
            Dim returnValue As ReadyState

            returnValue = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return returnValue
            End If

            ' Builds a copy job for one file, from the source path into the working folder. The
            ' source and destination names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1.
            sourceFolder = New FolderInfos

            sourceFolder.SourceFolder = Paths.SourceFilePath
            sourceFolder.DestinationFolder = Paths.WorkingFolder
            sourceFile = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            sourceFolder.FileInfosList.Add(sourceFile)
            FileSystem.FileCopy(sourceFolder, False)
            ' Opens the copy in the working folder, found through the Paths indexer with the same
            ' destination key. The user therefore works on the copy, not on the source file.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

            My.Component.Init.FinalTasks()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch exc As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x6105_Init_Error)
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wae
        Finally
            sourceFile = Nothing
            sourceFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Tâches d'initialisation une fois l'exercice affiché
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            Dim returnValue As ReadyState

            returnValue = My.Component.InitComplete.CommonTasks()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return returnValue
            End If

            ' Selects the exercise table and then opens it in normal view for editing. PreTest
            ' later requires this state: the table open, active and in datasheet view.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)

            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcView.acViewNormal, AccessInterop.AcOpenDataMode.acEdit)

            'lista campi
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' initFieldTable is filled from the table just after opening it, before FinalTasks
            ' runs. That list is the reference for the structure check in PreTest and for the
            ' positional reads in Test.
            returnValue = My.Component.InitComplete.FinalTasks()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return returnValue
            End If
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch exc As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x6105_InitComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function
#End Region

#Region "Pre test"
    ''' <summary>
    ''' Tâches de pré test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            Dim returnValue As ReadyState

            returnValue = My.Component.PreTest.CommonTasks()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            ' Brings the Access application to the front before the checks query its state.
            My.Component.ApplicationManager.Activate()

            ' The checks run in a fixed order: the database is still open, the table exists, it is
            ' open, it is the active object, the edit-mode check, the valid-mode check, datasheet
            ' view, and finally that its fields match initFieldTable. The first failure is
            ' returned as it is, so the user sees the message for the earliest problem.
            returnValue = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            'verifico che la tabella esista
            returnValue = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If
            'verifico che la tabella sia aperta
            returnValue = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If
            'verifico che la tabella sia attivata
            returnValue = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If
            'verifico che il mode selezionato sia "normal"
            returnValue = My.Component.PreTest.IsInEditMode(False)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If
            'Verifico che la tabella sia attiva per la modifica
            returnValue = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If
            'Verifico che la tabella sia in vista tabellare
            returnValue = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcCurrentView.acCurViewDatasheet)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If
            'verifico i campi della tabella
            returnValue = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If
            returnValue = My.Component.PreTest.FinalTasks
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch exc As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exc)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x6105_PreTest_Error)
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' As in the other phases, a passing pre-test returns whatever the base PreTest returns.
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ' Both are cleared in Finally. The recordset is closed there only if the 52-row branch
        ' opened it.
        Dim tableDef As BaseDao.TableDef = Nothing
        Dim recordset As BaseDao.Recordset = Nothing
        ' Starts True and is set to False by any failed check. This lets a whole group of checks
        ' run before one decision is made on them.
        Dim boolOk As Boolean = True

        ' result is replaced before the Try. Even when an exception follows, the caller's variable
        ' already holds a fresh Result with no score set by this method.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            tableDef = My.Component.ApplicationManager.Application.CurrentDb().TableDefs.Item(My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            ' Grading starts with the row count. 51 rows gives Html_Response_A, any count other
            ' than 52 gives Html_Response_B, and only exactly 52 goes on to check the row
            ' contents. Every grading outcome returns Ok: failure shows only in result.Message,
            ' with no score set.
            If tableDef.RecordCount = 51 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf tableDef.RecordCount <> 52 Then
                ' "#1" in the message template is replaced by the actual count. For example, a
                ' table of 49 rows yields the Html_Response_B text with 49 in place of "#1".
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B").Replace("#1", CStr(tableDef.RecordCount))
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                'Verifico i dati inseriti
                'apro la tabella
                recordset = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), BaseDao.RecordsetTypeEnum.dbOpenTable)
                'setto l'indice
                recordset.Index = "PrimaryKey"
                'cerco la riga che mi interessa
                recordset.Seek("=", My.Component.Resources.AuResources.GetStringValue("Var_Data1"))
                ' The table-type recordset is searched on its PrimaryKey index for the key in
                ' Var_Data1. NoMatch means no such row exists, and Html_Response_C is returned.
                If recordset.NoMatch Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    ' Every field except the last in initFieldTable must hold a value. With nine
                    ' names, the loop checks positions 0 to 7, and position 8 is checked
                    ' separately below.
                    For loopField As Integer = 0 To initFieldTable.Count - 2 '-2 perchè l'ultimo non serve
                        If IsDBNull(recordset.Fields(initFieldTable.Item(loopField)).Value) Then
                            boolOk = False
                        End If
                    Next
                    ' The field at the fixed position 8 must be empty. A value there also sets
                    ' boolOk to False, which leads to Html_Response_D.
                    If Not IsDBNull(recordset.Fields(initFieldTable.Item(8)).Value) Then
                        boolOk = False
                    End If
                    ' The null checks and the value checks below lead to the same Html_Response_D
                    ' message, so the user is not told which field was wrong.
                    If Not boolOk Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    Else
                        'controllo i valori inseriti
                        If recordset.Fields(initFieldTable.Item(1)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Data2").ToLower Or _
                        recordset.Fields(initFieldTable.Item(2)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Data3").ToLower Or _
                        recordset.Fields(initFieldTable.Item(3)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Data4").ToLower Or _
                        recordset.Fields(initFieldTable.Item(4)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Data5").ToLower Or _
                        recordset.Fields(initFieldTable.Item(5)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Data6").ToLower Or _
                        recordset.Fields(initFieldTable.Item(6)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Data7").ToLower Then
                            ' Fields 1 to 6 are compared, as lower-cased strings, with Var_Data2
                            ' to Var_Data7, so differences in case are accepted. Or evaluates all
                            ' six comparisons instead of stopping at the first mismatch.
                            boolOk = False
                        End If
                        ' DirectCast requires the stored value to be a Date. Only day, month and
                        ' year are compared with integers parsed from the resources, so a time
                        ' part is ignored: a value stored with 14:30 still passes if its date
                        ' parts match. A resource that is not numeric makes CInt throw, and the
                        ' error is wrapped with the Test error number.
                        Dim tmpDate As Date = DirectCast(recordset.Fields(initFieldTable.Item(7)).Value, Date)
                        If tmpDate.Day <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_DateDay")) Or _
                        tmpDate.Month <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_DateMonth")) Or _
                        tmpDate.Year <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_DateYear")) Then
                            boolOk = False
                        End If
                        If Not boolOk Then
                            result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                            TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                            Return New ReadyState(ReadyState.EnuReadyState.Ok)
                        End If
                    End If
                End If
            End If
            ' Reached only when the count is 52, the row is found and every check passes. This is
            ' the only place a score is set.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch exc As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exc)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x6105_Test_Error)
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wae
        Finally
            ' This runs on every exit, including the early Returns inside the Try, because Finally
            ' runs before a Return leaves the method.
            tableDef = Nothing
            If recordset IsNot Nothing Then
                recordset.Close()
            End If
            recordset = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Unlike the other phases, Test returns Ok directly and does not call the base Test.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "Test complete"
    ''' <summary>
    ''' Fermeture des fichiers et suppression des objets
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim returnValue As ReadyState

            ' A CommonTasks result that is not Ok ends the phase. When that result is None, the
            ' working folder's files are closed first, and a failed close is returned in place of
            ' the CommonTasks state.
            returnValue = My.Component.TestComplete.CommonTasks()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If returnValue.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeValue As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeValue
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValue
            End If

            ' Database parameters are restored before the working file is closed, and user
            ' parameters after the other files are closed. Both restores use the object filled in
            ' PreInit.
            My.Component.TestComplete.RestoreParamDatabase(savedUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            returnValue = My.Component.TestComplete.CloseOtherFiles()
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValue
            End If

            ' Restore User Parameters environment 
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)
            ' Closes whatever is still open in the working folder before finalTasks runs on that
            ' same folder.
            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValue
            End If
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch exc As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exc)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x6105_TestComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' After cleanup succeeds, the returned state comes from the base TestComplete.
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
