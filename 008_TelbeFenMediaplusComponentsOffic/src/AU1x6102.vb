' Runs one Access exercise through the plugin lifecycle phases (pre-init, init, init-complete,
' pre-test, test and test-complete), each overriding the AssignedUnitModel base. Setup copies a
' source database into the working folder, opens the copy and records the field names of a
' configured table. Before grading, it checks that the database, form and table are in place and
' that the table's fields match that recorded list. Test scores 100 only when the configured form
' is open, is the active object and is not in design, pivot table or pivot chart view. Each phase
' returns early with the first non-Ok ready state from its helper tasks, wraps unexpected
' exceptions with a per-phase error number, and otherwise ends with the base implementation.
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU1x6102
    Inherits AssignedUnitModel

    ''' <summary>
    ''' PreInit passes this instance to SaveRegistryValues, SaveParamUser and FinalTasks, and
    ''' TestComplete passes it to RestoreParamDatabase and RestoreParamUser. The same object must
    ''' therefore live on this class across every phase.
    ''' </summary>
    Private userParameters As New UserParameters
    Private commonTools As New Tools.Common
    Private dialogbox As New DialogBox
    ''' <summary>
    ''' Starts as an empty list. InitComplete replaces it with the table's field names, and PreTest
    ''' hands it to FieldTableOK. InitComplete must run before PreTest, or PreTest checks the table
    ''' against the empty list.
    ''' </summary>
    Private initFieldTable As New MyListOfString

#Region " GUID "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Shadows the base Paths so callers get the Access component's Paths type. Both accessors work
    ''' on the inherited pioPaths field. The getter's DirectCast throws InvalidCastException if
    ''' pioPaths holds some other Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return DirectCast(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' The steps run in a fixed order: set the unit up from its resources, validate the
    ''' application, empty the working folder, then save registry values and user parameters so
    ''' TestComplete can restore them. A non-Ok state from either of the first two steps is returned
    ''' before any folder or setting is touched.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Initialiser la classe AU
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsValidApplication()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Runs before Init copies the exercise file into this folder, so the copy lands in an
            ' emptied folder.
            commonTools.emptyTheFolder(Me.Paths.WorkingFolder)
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)


        Catch oAssignedUnitEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Ex As Exception
            Dim oAssignedUnitCriticEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU1x6102_PreInit_Error}
            Trace.TraceError("Error : " + oAssignedUnitCriticEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oAssignedUnitCriticEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step passed without an early return or exception, so the base
        ' class decides the final state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies one file from Paths.SourceFilePath into Paths.WorkingFolder. The source and
    ''' destination names come from the resource keys File_SourceName_1 and File_DestinationName_1.
    ''' It then opens the copy, not the source, so the original file is never edited.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return oReadyState
            End If

            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.WorkingFolder
            oFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)
            ' Paths.Item("File_DestinationName_1") must resolve to the copied file's full path.
            ' OpenCurrentDatabase opens it non-exclusively (Exclusive False) with an empty
            ' password argument.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch oAssignedUnitEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Ex As Exception
            Dim oAssignedUnitCriticEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU1x6102_Init_Error}
            Trace.TraceError("Error : " + oAssignedUnitCriticEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oAssignedUnitCriticEx
        Finally
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Captures the configured table's field list once the database is open, so PreTest can later
    ''' check that the table's structure still matches it.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If
            ' The resource key Var_ObjectName names both a table and a form; PreTest checks that
            ' both exist. The table is selected in the database window before its fields are read.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(ObjectType:=AcObjectType.acTable, ObjectName:=My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), InDatabaseWindow:=True)
            ' The returned list becomes the baseline held in initFieldTable for PreTest's
            ' FieldTableOK check.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), Tools.Common.paramField.name, True)

            oReadyState = My.Component.InitComplete.FinalTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If
        Catch oAssignedUnitEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Ex As Exception
            Dim oAssignedUnitCriticEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU1x6102_InitComplete_Error}
            Trace.TraceError("Error : " + oAssignedUnitCriticEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oAssignedUnitCriticEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Runs a chain of gate checks and returns the first non-Ok state. The checks are: common
    ''' tasks, the database at the working-copy path is open, a form and a table named by
    ''' Var_ObjectName exist, IsInEditMode(False), the table is in a valid mode, its fields match
    ''' initFieldTable, and final tasks. The base PreTest runs only when every gate passes.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Runs before the database and object checks that follow, which all query the same
            ' application instance.
            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), AcObjectType.acForm)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), AcObjectType.acTable)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsInEditMode(False)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), AcObjectType.acTable)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Uses the list captured in InitComplete. If InitComplete did not run, the list passed
            ' here is the empty one set up by the field initializer.
            oReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), initFieldTable)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.FinalTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch oAssignedUnitEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As Exception
            Dim oAssignedUnitCriticEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU1x6102_PreTest_Error}
            Trace.TraceError("Error : " + oAssignedUnitCriticEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oAssignedUnitCriticEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Replaces result at entry, so the caller gets a fresh Result object even if an exception
    ''' follows. The grading checks run in order, and the first one that fails sets Score 0 and a
    ''' resource message. Every graded outcome returns an Ok ready state, so a wrong answer is a
    ''' score and not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' SysCmd with acSysCmdGetObjectState returns a set of flags: open is 1, dirty is 2 and
            ' new is 4. A value of 0 means the form is not open, which gives response A. An open
            ' form with unsaved changes returns 3 and passes this check.
            If CInt(My.Component.ApplicationManager.Application.SysCmd(AcSysCmdAction.acSysCmdGetObjectState, AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"))) = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when the form is open. If the active object is something else, for
            ' example the table of the same name, response B is given.
            If My.Component.ApplicationManager.Application.CurrentObjectType <> AcObjectType.acForm Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Forms(name) indexes only open forms; the first check has already shown that this
            ' form is open. Design, pivot table and pivot chart views give response C. Other
            ' views, such as form view or datasheet view, pass. Because Or is used, the
            ' CurrentView property is read three times.
            If My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName")).CurrentView = AcCurrentView.acCurViewDesign Or My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName")).CurrentView = AcCurrentView.acCurViewPivotTable Or My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName")).CurrentView = AcCurrentView.acCurViewPivotChart Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the form is open, is the active object and is in an accepted view.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch oAssignedUnitEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Ex As Exception
            Dim oAssignedUnitCriticEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU1x6102_Test_Error}
            Trace.TraceError("Error : " + oAssignedUnitCriticEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oAssignedUnitCriticEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores settings and closes files after grading. On the Ok path the order is: restore
    ''' database parameters, close the working file, close other files, restore user parameters,
    ''' close every file in the working folder, then run the final tasks on that folder.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            oReadyState = My.Component.TestComplete.CommonTasks()
            ' On KO the state is returned at once and no files are closed. On any other non-Ok
            ' state the working folder is closed first. If that close succeeds, the state from
            ' CommonTasks is returned, and the restore steps and MyBase.TestComplete are
            ' skipped.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)
            ' A non-Ok state here returns before RestoreParamUser, so user parameters are not
            ' restored on this path.
            oReadyState = My.Component.TestComplete.CloseOtherFiles()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Runs after both restore steps. A non-Ok state returns before finalTasks and the base
            ' TestComplete.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch oAssignedUnitEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Ex As Exception
            Dim oAssignedUnitCriticEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU1x6102_TestComplete_Error}
            Trace.TraceError("Error : " + oAssignedUnitCriticEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oAssignedUnitCriticEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#Region " Définition des codes d'erreur de cette classe"
    ''' <summary>
    ''' One consecutive number per phase (44506822 to 44506827). It is set on the wrapping exception
    ''' so that logs show which phase raised an unexpected exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6102_PreInit_Error = 44506822
        AU1x6102_Init_Error = 44506823
        AU1x6102_InitComplete_Error = 44506824
        AU1x6102_PreTest_Error = 44506825
        AU1x6102_Test_Error = 44506826
        AU1x6102_TestComplete_Error = 44506827
    End Enum
#End Region

End Class
