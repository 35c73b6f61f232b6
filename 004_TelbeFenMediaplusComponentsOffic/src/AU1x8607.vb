' Scores a Microsoft Access query against a working copy of a database, in the phase order
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. The early phases prepare the copy,
' open it and open the query in design view. PreTest checks that the expected table and query are
' still in place, Test grades how the query is sorted and filtered, and TestComplete restores
' settings and closes files. The phases share state through fields: userParameters is filled in
' PreInit and read back in TestComplete, and initFieldTable is captured in InitComplete and
' compared in PreTest, so one instance must run the phases in that order. Each phase stops at the
' first non-Ok ReadyState from a helper and wraps unexpected exceptions with its own error number.
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao


''' <summary>
''' Most of the work is delegated to helpers under My.Component, which all act on the Access
''' Application held by My.Component.ApplicationManager. The overridden phases replace the base
''' behaviour only where the helpers need to run first; on success they return the base result,
''' except Test, which returns its own Ok state.
''' </summary>
Class AU1x8607
    Inherits AssignedUnitModel

#Region "Attributes"
    ''' <summary>
    ''' Enumération du numéro de l'exception applicative
    ''' utilisé par les traces.
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's Catch block stores one of these values as ErrorNumber on the exception it
        ''' wraps, so a trace entry can be traced back to the phase that failed.
        ''' </summary>
        AU1x8607_preinit_error = 74685654
        AU1x8607_init_error = 74685655
        AU1x8607_initcomplete_error = 74685656
        AU1x8607_pretest_error = 74685657
        AU1x8607_test_error = 74685658
        AU1x8607_testcomplete_error = 74685659
    End Enum

    ''' <summary>
    ''' Les paramètres utilisateurs de la DB pour bug dans Access 2013 (22/08/2014)
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Provides emptyTheFolder, used in PreInit, and getFields, used in InitComplete to capture the
    ''' table's field names.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New DialogBox
    ''' <summary>
    ''' Snapshot of the client table's field names taken in InitComplete before the query is opened.
    ''' PreTest's FieldTableOK compares the live table against it, so until InitComplete has run it
    ''' is the empty list created here.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' Reads sort and criteria information from a DAO QueryDef for the grading in Test.
    ''' </summary>
    Private myQuery As New MyQuery
#End Region

#Region "Proprietes"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' The value is kept in the base field pioPaths. CType throws InvalidCastException if that
    ''' field holds an object that is not a Paths, and the indexer form
    ''' Paths("File_DestinationName_1") used in later phases resolves a resource key to a file path.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return CType(Me.pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methodes"

    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            ' The two gate checks run before anything on disk changes, so a failed check returns
            ' without emptying the working folder.
            Dim rdstate As ReadyState = My.Component.PreInit.initAU(Resources)

            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rdstate
            End If

            rdstate = My.Component.PreInit.IsValidApplication
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rdstate
            End If

            ' Clears the working folder before Init copies the fresh database into it, so files
            ' left over from an earlier run cannot be picked up.
            common.emptyTheFolder(Paths.WorkingFolder)

            ' userParameters is filled here and in SaveParamUser below. TestComplete hands the
            ' same object to RestoreParamDatabase and RestoreParamUser, which is why it is a field
            ' and not a local.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                & Me.GetType().ToString, ex)
            exWin.ErrorNumber = CUInt(AU1x8607.enuExceptionNumber.AU1x8607_preinit_error)
            Trace.TraceError("Error : " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw exWin
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim fileInfos As Base.Component.FileInfos

        Try

            Dim rdstate As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return rdstate
            End If

            ' Builds a one-file copy request: the source name and destination name are resource
            ' values, and the copy goes from SourceFilePath into WorkingFolder.
            Dim folderInfos As New Base.Component.FolderInfos()
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.WorkingFolder
            fileInfos = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            Base.Component.FileSystem.FileCopy(folderInfos, False)

            ' The database opened is the copy in the working folder, found through the Paths
            ' indexer with the same resource key used as the copy's destination name, so the
            ' source file is never opened.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType().ToString, ex)
            exWin.ErrorNumber = CUInt(AU1x8607.enuExceptionNumber.AU1x8607_init_error)
            Trace.TraceError("Error : " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw exWin
        Finally
            ' Runs on every exit, including a rethrow, and only drops the local reference.
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            Dim rdstate As ReadyState = My.Component.InitComplete.CommonTasks

            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return rdstate
            End If

            ' Selects the client query in the Access window before its design view is opened
            ' below.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), True)

            ' The field names are read before the query is opened in design view, so the snapshot
            ' reflects the table as it stands at the end of initialisation.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            rdstate = My.Component.InitComplete.FinalTasks()

            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return rdstate
            End If

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType().ToString, ex)
            exWin.ErrorNumber = CUInt(AU1x8607.enuExceptionNumber.AU1x8607_initcomplete_error)
            Trace.TraceError("Error : " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw exWin
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            Dim rdstate As ReadyState = My.Component.PreTest.CommonTasks()

            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            ' Brings Access to the foreground before the state checks, since several of them look
            ' at which object is open and active.
            My.Component.ApplicationManager.Activate()

            ' The checks that follow run in a fixed order and the first non-Ok result is returned
            ' at once. A missing table or query is therefore reported before any check that
            ' inspects its mode, type, source or fields.
            rdstate = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            rdstate = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            rdstate = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            rdstate = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            rdstate = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            ' The helper is called with False; its result must be Ok for the remaining mode and
            ' structure checks to run.
            rdstate = My.Component.PreTest.IsInEditMode(False)
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            rdstate = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            rdstate = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery)
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            ' Requires the query to still be a DAO select query, because Test reads sort and
            ' criteria information from it.
            rdstate = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), QueryDefTypeEnum.dbQSelect)
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            rdstate = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            rdstate = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name"))
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            ' Compares the table's current fields with the names captured in InitComplete, so a
            ' table whose fields were added, removed or renamed fails here, before grading.
            rdstate = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

            rdstate = My.Component.PreTest.FinalTasks()
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdstate
            End If

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " _
                & Me.GetType().ToString, ex)
            exWin.ErrorNumber = CUInt(AU1x8607.enuExceptionNumber.AU1x8607_pretest_error)
            Trace.TraceError("Error : " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw exWin
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState

        ' result is replaced at entry, so the caller always receives a fresh Result even when an
        ' exception follows. Every early return below sets only Message, and Score is set to 100
        ' only on the full-success path.
        result = New Result()
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            ' _______________________________________________
            ' vérifie s'il y a un tri sur la date de contact
            ' _______________________________________________

            Dim myqdf As QueryDef = My.Component.ApplicationManager.Application.CurrentDb().QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"))

            ' With no sort at all the query gets the same response as a query with no sort on the
            ' date field.
            If Not myQuery.hasSort(myqdf) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' Each entry is a string array in which item(0) names the sorted field and item(1)
                ' the direction. Find returns the first entry matched by findDateContactSort, or
                ' Nothing.
                Dim allsorts As List(Of String()) = myQuery.getSorts(myqdf)

                Dim sort As String() = allsorts.Find(AddressOf findDateContactSort)
                If sort Is Nothing Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                ElseIf sort(1).ToLower() = "asc" Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                ElseIf allsorts.Count > 1 Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If
            ' _______________________________________________
            ' vérifie s'il y a un critère sur cette requète
            ' _______________________________________________
            If myQuery.hasCondition(myqdf) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " _
                & Me.GetType().ToString, ex)
            exWin.ErrorNumber = CUInt(AU1x8607.enuExceptionNumber.AU1x8607_test_error)
            Trace.TraceError("Error : " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw exWin
        End Try

        ' The success path returns a new Ok state, not the base class's Test result.
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            Dim rdstate As ReadyState = My.Component.TestComplete.CommonTasks
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still closes the files in the working folders. The
                ' original rdstate is then returned unless that close itself fails, in which case
                ' its state is returned instead.
                If rdstate.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim rdstateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If rdstateClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return rdstateClose
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rdstate
            End If

            ' The database parameters saved in PreInit are restored while the working copy is
            ' still open, since CloseWorkingFile runs next.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            rdstate = My.Component.TestComplete.CloseOtherFiles()
            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rdstate
            End If

            ' User parameters are restored only after the working file and the other files have
            ' been closed, and only if CloseOtherFiles succeeded.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' ________________________________________________________________________________
            ' Ferme les fichiers 'access' de la AU et PF pour ne pas bloqué la phase de reset
            rdstate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)

            If rdstate.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rdstate

            End If

            ' Runs only after every close step returned Ok. Any earlier non-Ok state skips it.
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                & Me.GetType().ToString, ex)
            exWin.ErrorNumber = CUInt(AU1x8607.enuExceptionNumber.AU1x8607_testcomplete_error)
            Trace.TraceError("Error : " & exWin.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw exWin
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function
#End Region

#Region "Tools"

    ''' <summary>
    ''' cherche la nom de contact date dans la requete Clients
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function findDateContactSort(ByVal item As String()) As Boolean

        ' String.Contains is case-sensitive, so an entry matches only if item(0) contains the
        ' lowercased date field name. An item with a mixed-case field name will not match unless
        ' getSorts lowercases it.
        If item(0).Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name").ToLower()) Then
            Return True
        End If

        Return False

    End Function
#End Region

End Class
