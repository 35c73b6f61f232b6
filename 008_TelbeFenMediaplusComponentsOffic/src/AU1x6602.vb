' Grades an Access exercise in which the user edits a select query, through lifecycle steps that
' run in the order PreInit, Init, InitComplete, PreTest, Test and TestComplete. Each step hands
' shared work to My.Component helpers and stops early on the first non-Ok ReadyState. PreInit
' empties the working folder and gives userParameters to the save helpers; Init copies the source
' database into the working folder and opens it; InitComplete records the field names of the table
' named by var_tableClients_Name in initFieldTable and opens the query in design view. PreTest
' checks the database, table and query state against that snapshot, Test scores the query's field
' list, and TestComplete passes the same userParameters to the restore helpers and closes the
' working files. Every step brackets its work with DebutTrace and FinTrace and wraps unexpected
' exceptions in a WindowsApplicationException carrying a step-specific number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop.Access

''' <summary>
''' Overrides each lifecycle step of AssignedUnitModel. A step returns a helper's ReadyState only
''' when it is not Ok; otherwise it finishes with the base class's result for that step, except
''' Test, which builds its own Ok state.
''' </summary>
Friend Class AU1x6602
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled through the save helpers during PreInit and passed to RestoreParamDatabase and
    ''' RestoreParamUser in TestComplete, so the same instance must live across every step of one
    ''' run.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder in PreInit and to read the table's field
    ''' names in InitComplete.
    ''' </summary>
    Private common As New Tools.Common()
    Private dialogbox As New DialogBox()
    ''' <summary>
    ''' Starts as an empty list and only holds the table's field names once InitComplete has run, so
    ''' InitComplete must come before PreTest for FieldTableOK to compare against real data.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' Used only by Test, to search the query's fields for the address field.
    ''' </summary>
    Private myQuery As New MyQuery

#Region " --- Properties --- "
    Public Overloads Overrides ReadOnly Property [Guid]() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Wraps the inherited pioPaths storage; the steps read WorkingFolder, SourceFilePath and
    ''' key-indexed file paths through it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " --- Step : PreInit --- "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de procéder à toutes les initialisations critiques nécessaires à la 
    ''' continuité du test avant même d'avoir généré les fichiers de travail.
    ''' </summary>
    ''' <returns>Un indicateur de status</returns>
    ''' -----------------------------------------------------------------------------
    Public Overloads Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each DebutTrace is paired with a FinTrace on every exit path below, including early
        ' returns and both Catch blocks, so the trace stays balanced.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' initAU runs first with the unit's own Resources; a non-Ok state stops PreInit before
            ' the working folder is touched.
            Dim tempReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' In a single-line If, both statements joined by the colon belong to the Then part, so
            ' the trace is closed only when the state is returned.
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return tempReadyState

            tempReadyState = My.Component.PreInit.IsValidApplication()
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return tempReadyState
            End If


            ' The working folder is emptied only after both validations have passed, so a failed
            ' check leaves its contents in place.
            common.emptyTheFolder(Paths.WorkingFolder)

            ' No result from these four calls is checked; only an exception can interrupt them,
            ' and they all work on the same userParameters instance.
            My.Component.PreInit.SaveRegistryValues(UserParameters:=userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(UserParameters:=userParameters)
            My.Component.PreInit.FinalTasks((userParameters))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Wrapping keeps the original exception as the inner exception and tags it with the
            ' PreInit number, so the logged error names the failing step.
            Dim waException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            waException.ErrorNumber = enuExceptionNumber.AU1x6602_PreInit_Error
            Trace.TraceError("Error : " & waException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw waException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every helper above succeeded; the final state then comes from the base
        ' class.
        Return MyBase.PreInit
    End Function
#End Region

#Region " --- Step : Init --- "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de procéder à toutes les initialisations critiques nécessaires à la 
    ''' continuité du test après avoir généré les fichiers de travail mais avant 
    ''' le lancement de l'aide par exemple.
    ''' </summary>
    ''' <returns>Un indicateur de status</returns>
    ''' -----------------------------------------------------------------------------
    Public Overloads Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim workFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim workFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            Dim tempReadyState As AssignedUnit.ReadyState

            ' CommonTasks receives the component-level AuResources here, not the unit's Resources
            ' passed to initAU in PreInit.
            tempReadyState = My.Component.Init.CommonTasks(Resources:=(My.Component.Resources.AuResources))
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return tempReadyState
            End If

            'Files
            workFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' A single copy job: the file keyed File_SourceName_1 goes from SourceFilePath into
            ' the working folder under the name keyed File_DestinationName_1, and only that copy
            ' is opened afterwards.
            workFolderInfos.SourceFolder = Paths.SourceFilePath
            workFolderInfos.DestinationFolder = Paths.WorkingFolder

            workFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos((My.Component.Resources.AuResources.GetStringValue("File_SourceName_1")), (My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1")))
            workFolderInfos.FileInfosList.Add(workFileInfos)

            ' The copy must finish before OpenCurrentDatabase opens the destination file, looked
            ' up by the same key; False as the second argument opens it non-exclusively.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(workFolderInfos, False)
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")


            ' The result of FinalTasks is not checked here, unlike CommonTasks above.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim waException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            waException.ErrorNumber = enuExceptionNumber.AU1x6602_Init_Error
            Trace.TraceError("Error : " & waException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw waException
        Finally
            ' Finally runs after success, an early return or an exception, and drops the
            ' references to the copy descriptors in each case.
            workFileInfos = Nothing
            workFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function
#End Region

#Region " --- Step : InitComplete --- "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de procéder à toutes les initialisations critiques nécessaires à la 
    ''' continuité du test après que l'aide ait été lancée.
    ''' </summary>
    ''' <returns>Un indicateur de status</returns>
    ''' -----------------------------------------------------------------------------
    Public Overloads Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' These helpers act on the Access session, so Init must already have opened the
            ' working database.
            Dim tempReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tempReadyState
            End If

            'Ouverture du Query
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, (My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name")), True)
            ' Snapshot of the table's field names, taken before the user can change anything;
            ' PreTest later passes it to FieldTableOK together with the same table name.
            initFieldTable = Me.common.getFields((My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name")), Tools.Common.paramField.name, True)
            ' Opening in design view with edit mode leaves the query ready for the user to change
            ' its fields, which Test inspects later.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery((My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name")), AcView.acViewDesign, AcOpenDataMode.acEdit)

            ' Unlike in Init, a non-Ok result from FinalTasks ends this step.
            tempReadyState = My.Component.InitComplete.FinalTasks()
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tempReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim waException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            waException.ErrorNumber = enuExceptionNumber.AU1x6602_InitComplete_Error
            Trace.TraceError("Error : " & waException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw waException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function
#End Region

#Region " --- Step : Pretest --- "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Vérifie l'état de la base de données et de ses objets avant la correction 
    ''' de l'exercice.
    ''' </summary>
    ''' <returns>Un indicateur de status</returns>
    ''' -----------------------------------------------------------------------------
    Public Overloads Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim tempReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            ' Brings Access forward before the checks inspect its open objects.
            My.Component.ApplicationManager.Activate()

            ' Checks run from broad to narrow: database open, then table and query exist, then
            ' query opened and activated, IsInEditMode(False), valid modes, query type, source and
            ' table fields. The first non-Ok result is returned and the remaining checks are
            ' skipped.
            tempReadyState = My.Component.PreTest.IsDatabaseOpened((Paths("File_DestinationName_1")), Paths)
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            ' Both existence checks come before isObjectOpened, so a missing object is reported
            ' before any open-state check runs.
            tempReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            tempReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            tempReadyState = My.Component.PreTest.isObjectOpened((My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name")), AcObjectType.acQuery)
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            tempReadyState = My.Component.PreTest.isObjectActivated((My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name")), AcObjectType.acQuery)
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            tempReadyState = My.Component.PreTest.IsInEditMode(False)
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            tempReadyState = My.Component.PreTest.IsValidMode((My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name")), AcObjectType.acTable)
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            tempReadyState = My.Component.PreTest.IsValidMode((My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name")), AcObjectType.acQuery)
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            ' dbQSelect is the DAO select-query type, passed as the type the query must still
            ' have.
            tempReadyState = My.Component.PreTest.TypeQueryOK((My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name")), QueryDefTypeEnum.dbQSelect)
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            ' The query is checked against the table name as its expected source.
            tempReadyState = My.Component.PreTest.SourceQueryOK((My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name")), (My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name")))
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            ' Compares the live table with initFieldTable from InitComplete; without that earlier
            ' step the list passed here is still empty.
            tempReadyState = My.Component.PreTest.FieldTableOK((My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name")), initFieldTable)
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

            tempReadyState = My.Component.PreTest.FinalTasks()
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tempReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim waException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            waException.ErrorNumber = enuExceptionNumber.AU1x6602_PreTest_Error
            Trace.TraceError("Error : " & waException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw waException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function
#End Region

#Region " --- Step : Test --- "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de corriger l'exercice et le noter en fonction des réponses de 
    ''' l'utilisateur.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' A fresh Result is assigned to the ByRef parameter before the Try, so the caller gets a
        ' result object even if an exception escapes; Score is assigned only on the full-success
        ' path.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' DAO QueryDefs lookup by the query's name. If the lookup raises an exception, the
            ' generic Catch wraps it with AU1x6602_Test_Error.
            Dim dll As QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs((My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name")))
            Dim countField As Integer = dll.Fields.Count
            ' Exactly five fields are required. For example, a query left with 6 fields gets
            ' Html_Response_B with #1 replaced by "6", and the step still returns Ok because the
            ' grading itself completed.
            If countField <> 5 Then
                result.Message = (My.Component.Resources.AuResources.GetStringValue("Html_Response_B")).Replace("#1", countField.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A five-field query is still rejected when the field named by var_fieldAddress_Name
            ' is among its fields; that case gets Html_Response_A and no score.
            If myQuery.findField(dll, (My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name"))) Then
                result.Message = (My.Component.Resources.AuResources.GetStringValue("Html_Response_A"))
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only a query with exactly five fields and without that field reaches this point and
            ' scores 100.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim waException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            waException.ErrorNumber = enuExceptionNumber.AU1x6602_Test_Error
            Trace.TraceError("Error : " & waException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw waException
        End Try

        ' Only the full-success path traces with "Ok"; the two early returns pass a response label
        ' instead.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " --- Step : TestComplete --- "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Restaure les paramètres de l'utilisateur et ferme les fichiers de travail.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overloads Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim tempReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still closes every file in the working folder
                ' before returning, and a failed close is returned in its place. Any other non-Ok
                ' state returns at once without closing anything.
                If tempReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tempReadyState
            End If

            ' Database parameters are restored while the working file is still open; the file is
            ' closed only afterwards.
            My.Component.TestComplete.RestoreParamDatabase(UserParameters:=(userParameters))

            ' The result of CloseWorkingFile is not checked, while a non-Ok result from
            ' CloseOtherFiles ends the step.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            tempReadyState = My.Component.TestComplete.CloseOtherFiles
            ' VB identifiers are case-insensitive, so OK here is the same enum member as Ok
            ' elsewhere.
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tempReadyState
            End If

            ' User parameters are restored before the final sweep of the working folder, and
            ' finalTasks then receives that same folder.
            My.Component.TestComplete.RestoreParamUser((userParameters))
            tempReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If tempReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tempReadyState
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim waException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            waException.ErrorNumber = enuExceptionNumber.AU1x6602_TestComplete_Error
            Trace.TraceError("Error : " & waException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw waException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After cleanup has finished, the base class supplies the returned state.
        Return MyBase.TestComplete
    End Function
#End Region

#Region "enuExceptionNumber"
    ''' <summary>
    ''' One distinct number per step, in consecutive order, set on the wrapping exception so a
    ''' logged error identifies the step that failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6602_PreInit_Error = 44507243
        AU1x6602_Init_Error = 44507244
        AU1x6602_InitComplete_Error = 44507245
        AU1x6602_PreTest_Error = 44507246
        AU1x6602_Test_Error = 44507247
        AU1x6602_TestComplete_Error = 44507248
    End Enum
#End Region

End Class
