' Runs one graded exercise against an Access database as a fixed sequence of phases: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit empties the working folder and saves
' user parameters into savedUserParameters. Init copies the source database into that folder and
' opens the copy, and InitComplete selects a table in it. PreTest checks that the copy is open and
' usable, and Test inspects the orders table's structure through DAO. TestComplete restores the
' saved parameters and closes files, so the phases expect to run in this order on one instance.
' Each phase stops at the first helper state that is not Ok and returns that state, and it turns
' unexpected exceptions into a WindowsApplicationException carrying a phase-specific error number.
Option Explicit On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Class AU1x8201
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds one error number per phase, with consecutive values. Only the generic Catch of the
    ''' matching phase uses it, as the ErrorNumber of the exception that wraps the failure.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU1x8201_preinit_error = &H4739B82
        AU1x8201_init_error = &H4739B83
        AU1x8201_initcomplete_error = &H4739B84
        AU1x8201_pretest_error = &H4739B85
        AU1x8201_test_error = &H4739B86
        AU1x8201_testcomplete_error = &H4739B87

    End Enum

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser. Being an instance field, it carries the snapshot
    ''' between those phases, so both must run on the same object.
    ''' </summary>
    Private savedUserParameters As New Tools.UserParameters
    Private commonHelper As New Tools.Common
    Private dialogBoxHelper As New Tools.DialogBox

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Getter/Setter"

    ''' <summary>
    ''' Exposes the pioPaths field. Besides WorkingFolder and SourceFilePath, it is indexed by the
    ''' resource key "File_DestinationName_1" to get the full path of the copied database in Init,
    ''' PreTest and TestComplete.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Evènements"
#Region "Predéclaration"

    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns>The ready state</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path, including each early return and each Catch, calls FinTrace so that it
        ' pairs with this DebutTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim preInitState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' initAU and IsValidApplication act as gates. A state that is not Ok is returned
            ' unchanged before the working folder is touched or any parameters are saved.
            preInitState = My.Component.PreInit.initAU(Me.Resources)
            If preInitState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preInitState
            End If

            preInitState = My.Component.PreInit.IsValidApplication()
            If preInitState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preInitState
            End If

            ' Clears the working folder before Init copies the source database into it, so no
            ' files from an earlier run remain there.
            commonHelper.emptyTheFolder(Me.Paths.WorkingFolder)

            ' Runs before CommonTasks, so the registry snapshot holds the values as they stood
            ' before this phase's own tasks.
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(savedUserParameters)

            My.Component.PreInit.FinalTasks(savedUserParameters)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim appEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8201_preinit_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the phase returns the base class result rather than a fixed Ok state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <returns>The ready state</returns>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so that the Finally block can release it on every path.
        Dim NewFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            ' Execute the common init actions. 
            Dim initState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If initState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return initState
            End If

            ' Copy source file to the working folder
            Dim NewFolderInfos As Client.Plugin.Base.Component.FolderInfos
            ' Describes one copy from SourceFilePath to WorkingFolder. The source and destination
            ' file names come from the resource keys File_SourceName_1 and File_DestinationName_1.
            NewFolderInfos =
                New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder}
            NewFileInfos = New Client.Plugin.Base.Component.FileInfos(
                My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            NewFolderInfos.FileInfosList.Add(NewFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(NewFolderInfos, False)

            ' Opens the copy in the working folder, never the source file, by its full path under
            ' the "File_DestinationName_1" key. The arguments request non-exclusive access and
            ' pass an empty password.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim appEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8201_init_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appEx
        Finally
            NewFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns>The ready state</returns>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim initCompleteState = My.Component.InitComplete.CommonTasks()
            If initCompleteState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return initCompleteState
            End If

            ' Selects the table named by the var_TableSelected resource, and the True argument
            ' selects it in the database window.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_TableSelected"), True)

            initCompleteState = My.Component.InitComplete.FinalTasks()
            If initCompleteState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return initCompleteState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim appEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8201_initcomplete_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns>The ready state</returns>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim preTestState = My.Component.PreTest.CommonTasks()
            If preTestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            My.Component.ApplicationManager.Activate()

            ' Checks that the open database is the working copy whose path was used in Init.
            preTestState = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If preTestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            preTestState = My.Component.PreTest.IsInEditMode(False)
            If preTestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            ' The mode check runs only when the orders table exists. If the table is missing,
            ' PreTest can still pass, and Test then reports Html_Response_SRF.
            If Tools.Common.getObjectInCurrentDb(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable) IsNot Nothing Then
                preTestState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
                If preTestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return preTestState
                End If
            End If

            preTestState = My.Component.PreTest.FinalTasks()
            If preTestState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim appEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8201_pretest_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result">The test result</param>
    ''' <returns>The ready state</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Test always returns an Ok state, whether the checks pass or fail. The verdict lives in
        ' result, which is created fresh here so every return carries one. Score is set to 100
        ' only when every structural check passes, and each failure sets just a resource message.
        Dim FieldNames = New List(Of String)
        Dim Indexes As New List(Of Index)
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Dim ordersTable As TableDef
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The checks run in a fixed order and stop at the first failure: table missing (SRF),
            ' field count (B), field names (C), field types (D), primary key (E). For example, a
            ' table with three fields stops at B, and its names and types are never checked.
            If Tools.Common.getObjectInCurrentDb(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable) Is Nothing Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ordersTable = My.Component.ApplicationManager.Application.CurrentDb().TableDefs.Item(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"))

            ' The table must have exactly two fields. A third field fails here even when the two
            ' required fields are present and correctly typed.
            If ordersTable.Fields.Count <> 2 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Names are lowercased here and in the comparison below, so a field whose name differs
            ' from the resource value only in letter case still matches.
            For Each currentField As Field In ordersTable.Fields
                FieldNames.Add(currentField.Name.ToLower)
            Next

            ' Reports C when either required name is missing. Combined with the count check above,
            ' this means the table holds exactly those two fields.
            If Not FieldNames.Contains(My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name").ToLower) Or Not FieldNames.Contains(My.Component.Resources.AuResources.GetStringValue("var_FieldDateCom_Name").ToLower) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim AddFieldNumCom As Field
            Dim AddFieldDateCom As Field
            AddFieldNumCom = ordersTable.Fields.Item(My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name"))
            AddFieldDateCom = ordersTable.Fields.Item(My.Component.Resources.AuResources.GetStringValue("var_FieldDateCom_Name"))

            ' The number field must have one of seven DAO types: Byte, Integer, Long, Single,
            ' Double, GUID or Decimal. The date field must be dbDate. A number field stored as
            ' Text or Currency, or a date stored as Text, therefore reports D.
            If (AddFieldNumCom.Type <> DataTypeEnum.dbByte And
                    AddFieldNumCom.Type <> DataTypeEnum.dbInteger And
                    AddFieldNumCom.Type <> DataTypeEnum.dbLong And
                    AddFieldNumCom.Type <> DataTypeEnum.dbSingle And
                    AddFieldNumCom.Type <> DataTypeEnum.dbDouble And
                    AddFieldNumCom.Type <> DataTypeEnum.dbGUID And
                    AddFieldNumCom.Type <> DataTypeEnum.dbDecimal) Or
                        AddFieldDateCom.Type <> DataTypeEnum.dbDate Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The DAO Indexes collection is copied into a List so that FindAll can filter it with
            ' a predicate.
            For Each currentIndex As Index In ordersTable.Indexes
                Indexes.Add(currentIndex)
            Next

            Dim findIndexes As List(Of Index)

            findIndexes = Indexes.FindAll(AddressOf Me.findPrimaryIndex)
            ' Exactly one index must be marked Primary. A count of zero, meaning no primary key,
            ' reports E.
            If findIndexes.Count <> 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim listIndexFields As IndexFields = findIndexes.Item(0).Fields

            ' The primary index must cover only the number field. A composite key on the number
            ' and date fields has Count 2 and reports E. OrElse ensures Item(0) is read only when
            ' the count is exactly 1.
            If listIndexFields.Count <> 1 OrElse CType(listIndexFields.Item(0), Field).Name.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is the only place the score is set. It is reached only after every check above
            ' has passed.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim appEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8201_test_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Serves as the predicate for FindAll in Test and keeps an index only when DAO marks it as the
    ''' primary key.
    ''' </summary>
    Private Function findPrimaryIndex(ByVal candidateIndex As Index) As Boolean
        Return candidateIndex.Primary
    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns>The ready state</returns>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim testCompleteState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' When CommonTasks returns a state that is not Ok, the rest of the cleanup is skipped.
            ' If that state is None, the files in the working folder are closed first. A failed
            ' close returns the close state, and otherwise the original CommonTasks state is
            ' returned.
            testCompleteState = My.Component.TestComplete.CommonTasks()
            If testCompleteState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If testCompleteState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeFiles As Client.Plugin.Base.AssignedUnit.ReadyState
                    closeFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeFiles.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeFiles
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If

            ' Restores database parameters from the PreInit snapshot before the working file is
            ' closed and before the user parameters are restored.
            My.Component.TestComplete.RestoreParamDatabase(savedUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            ' Close all the opened files
            testCompleteState = My.Component.TestComplete.CloseOtherFiles()
            If testCompleteState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If

            My.Component.TestComplete.RestoreParamUser(savedUserParameters)

            ' The working folder's files are closed a second time here on the normal path, after
            ' the user parameters have been restored.
            testCompleteState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If testCompleteState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If
            ' The result of finalTasks is not checked. The phase then ends with the base class
            ' TestComplete result.
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim appEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8201_testcomplete_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region
#End Region
End Class
