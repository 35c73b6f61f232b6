' Grades one Access exercise by running the plugin lifecycle phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each of which delegates most work to helpers under My.Component.
' The phases share state through fields. userParameters is handed to the save calls in PreInit and
' to the restore calls in TestComplete. Init copies the source database into the working folder
' and opens the copy. InitComplete snapshots the articles table's field names and primary key
' fields, and PreTest checks the table against those snapshots. A non-Ok helper result is returned
' at once without calling the base method, and unexpected exceptions are wrapped with a
' phase-specific error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My

''' <summary>
''' Overrides each lifecycle phase of AssignedUnitModel. Every phase opens a trace with DebutTrace
''' and calls FinTrace before each of its returns and throws, so the trace entries stay paired.
''' </summary>
Friend Class AU1x6208
    Inherits AssignedUnitModel


#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Members"

    ''' <summary>
    ''' The same instance is passed to SaveRegistryValues and SaveParamUser in PreInit and to
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete, so it must not be replaced
    ''' between those phases.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder in PreInit and to read field lists and
    ''' primary key fields in InitComplete.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox

    ''' <summary>
    ''' Stays Nothing until InitComplete assigns the primary key fields of the articles table.
    ''' PreTest passes it to IsValidPrimaryKey, so InitComplete must have reached that assignment
    ''' before PreTest runs.
    ''' </summary>
    Dim ListFieldIndexInit As Tools.MyListOfString
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the field names of the articles
    ''' table. PreTest hands it to FieldTableOK as the reference list.
    ''' </summary>
    Dim InitFieldTable As New Tools.MyListOfString

#End Region

#Region "Para "

#End Region

#Region "Private Property "

    ''' <summary>
    ''' Gives each phase its own error number, set on the WindowsApplicationException that the phase
    ''' builds when it wraps an unexpected exception. Callers can then tell from ErrorNumber which
    ''' phase failed. The values run consecutively from PreInit to TestComplete.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU1x6208_PreInit_Error = 44506987
        AU1x6208_Init_Error = 44506988
        AU1x6208_InitComplete_Error = 44506989
        AU1x6208_PreTest_Error = 44506990
        AU1x6208_Test_Error = 44506991
        AU1x6208_TestComplete_Error = 44506992

    End Enum

    ''' <summary>
    ''' Backed by pioPaths. This class reads WorkingFolder and SourceFilePath from it, and uses its
    ''' default indexer with the resource key "File_DestinationName_1" to get the working database
    ''' path.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' Runs the resource initialisation first and the application check second, and returns the
    ''' first non-Ok result unchanged. In that case the working folder is not emptied and
    ''' MyBase.PreInit is not called.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState


        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' gestion des messages , pas créer
            Dim ControlResult As AssignedUnit.ReadyState

            ControlResult = My.Component.PreInit.initAU(Resources)
            If Not (ControlResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ControlResult
            End If

            ControlResult = My.Component.PreInit.IsValidApplication()
            If Not (ControlResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ControlResult
            End If

            ' Init later copies the database into this folder, so emptying it first keeps files
            ' left by an earlier run out of the session.
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Registry values are saved before CommonTasks runs and user parameters after it.
            ' TestComplete restores them in the order database parameters, then user parameters.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)


        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number. Throw with no argument rethrows it and preserves its stack trace.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any other exception is wrapped with the original as inner exception, tagged with the
            ' PreInit error number, logged through Trace.TraceError, and then thrown.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6208_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        End Try
        ' Reached only when every step succeeded; the base PreInit result becomes the return
        ' value.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' ---------------------------------------
        ' Appel de la méthode héritée
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' After CommonTasks succeeds, copies one file from SourceFilePath into WorkingFolder and opens
    ''' the copy as the current Access database. FinalTasks is called only after the database is
    ''' open.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState


        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim fi As FileInfos
        Dim fic As FolderInfos
        Try
            ' gestion des messages , pas créer

            Dim ControlResult As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not ControlResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return ControlResult
            End If

            ' The source and destination file names come from the resource keys File_SourceName_1
            ' and File_DestinationName_1. The destination key is the same one later used to index
            ' Paths.
            fic = New FolderInfos()
            fic.SourceFolder = Paths.SourceFilePath
            fic.DestinationFolder = Paths.WorkingFolder
            fi = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fic.FileInfosList.Add(fi)
            FileSystem.FileCopy(fic, False)

            ' The path comes from Paths by the same key as the copy's destination name. In the
            ' Access API, False opens the database non-exclusively and the empty string means no
            ' password.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6208_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx

        Finally
            ' The Finally block also runs on the early return after CommonTasks and on both throw
            ' paths, so the locals are cleared on every exit.
            fi = Nothing
            fic = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Snapshots the articles table's field names and primary key fields into the class fields,
    ''' then opens the table in Design view for editing. The snapshot is taken in this phase so that
    ''' PreTest can compare the table with its state at the time it was opened.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' gestion des messages , pas créer
            Dim ControlResult As AssignedUnit.ReadyState

            ControlResult = My.Component.InitComplete.CommonTasks()
            If Not (ControlResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ControlResult
            End If

            ' With True as the last argument, the table is selected in the Access navigation pane,
            ' not in an open window.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), True)
            InitFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)
            ' The primary key fields are read from the DAO TableDef of the current database, while
            ' the field names come from common.getFields.
            Dim t As TableDef = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"))
            ListFieldIndexInit = common.getListOfPrimaryFields(t)
            ' acViewDesign with acEdit opens the table's design, which makes it the object that
            ' the PreTest checks inspect.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            ' A non-Ok FinalTasks result is returned as is, and the base InitComplete is then
            ' skipped.
            ControlResult = My.Component.InitComplete.FinalTasks()
            If Not (ControlResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ControlResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6208_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Checks, in a fixed order, that the working database is the one open, then that the articles
    ''' table exists, is open, is active, and passes the edit-mode and view-mode checks. It then
    ''' checks the table's fields and primary key against the InitComplete snapshots. The first
    ''' non-Ok result is returned, so the later checks, which assume the table exists and is open,
    ''' never run on a missing table.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")


        Try
            ' gestion des messages , pas créer

            Dim bResultAction As AssignedUnit.ReadyState
            bResultAction = My.Component.PreTest.CommonTasks()
            If Not (bResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return bResultAction
            End If

            My.Component.ApplicationManager.Activate()

            ' Compares the open database with the working copy that Init opened, using the same
            ' Paths key.
            bResultAction = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If Not (bResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return bResultAction
            End If

            bResultAction = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If Not bResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return bResultAction
            End If

            bResultAction = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If Not bResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return bResultAction
            End If

            bResultAction = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If Not bResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return bResultAction
            End If

            bResultAction = My.Component.PreTest.IsInEditMode(False)
            If Not bResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return bResultAction
            End If

            bResultAction = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If Not bResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return bResultAction
            End If

            ' Compares the table with the field names captured in InitComplete.
            bResultAction = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), InitFieldTable)
            If Not bResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return bResultAction
            End If

            ' Uses the primary key fields captured in InitComplete; without that phase this
            ' argument is Nothing.
            bResultAction = My.Component.PreTest.IsValidPrimaryKey(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), ListFieldIndexInit)

            If Not bResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return bResultAction
            End If


            bResultAction = My.Component.PreTest.FinalTasks()
            If Not (bResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return bResultAction
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6208_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' ---------------------------------------
        ' Appel de la méthode héritée
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' Resets result to a new Result, so nothing from a previous call survives. It then passes only
    ''' when the articles table has an index whose name equals the configured code family name,
    ''' compared in lower case. For example, an index named "CODEFAMILY" matches a configured
    ''' "CodeFamily". An index on that field under another name does not count.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim indexCodeFamilyExist As Boolean = False
        result = New AssignedUnit.Result()

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            Dim t As TableDef = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"))
            ' Exit For stops at the first matching index, since a single match decides the
            ' outcome.
            For Each indx As Index In t.Indexes
                If indx.Name.ToLower() = My.Component.Resources.AuResources.GetStringValue("var_FieldCodeFamily_Name").ToLower() Then
                    indexCodeFamilyExist = True
                    Exit For
                End If
            Next
            If Not indexCodeFamilyExist Then
                ' A missing index is a failed exercise, not an error. The message is set, Score is
                ' left untouched, and Ok is still returned.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Full marks are given only when the named index was found.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6208_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' MyBase.Test is not called; Test always ends with its own Ok state unless an exception is
        ' thrown.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Restores database and user parameters saved in PreInit, then closes the working file, the
    ''' other files and all files in the working folder, and finally runs finalTasks on that folder.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState


        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' gestion des messages , pas créer

            Dim ResultAction As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If Not ResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None, files in the working folder are still closed. A
                ' failing close result takes precedence over None; otherwise None is returned.
                If ResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If Not CloseResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return CloseResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ResultAction
            End If

            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' Unlike CloseWorkingFile above, this call's result is checked, and a non-Ok result
            ' stops the phase before the user parameters are restored.
            ResultAction = My.Component.TestComplete.CloseOtherFiles
            If Not ResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ResultAction
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Runs after both restores, so the folder is cleaned only once the settings are back
            ' in place.
            ResultAction = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If Not ResultAction.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ResultAction
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6208_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only after every step succeeded; the base TestComplete result becomes the return
        ' value.
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
