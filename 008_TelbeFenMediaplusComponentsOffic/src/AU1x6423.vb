' Drives one Access exercise through the assigned-unit lifecycle. PreInit prepares the environment
' and saves user and registry settings, and Init copies the exercise database into the working
' folder and opens it. InitComplete opens a named form in design view, PreTest checks the database
' is still open, Test scores the database theme, and TestComplete restores the saved settings and
' closes files. Each phase runs its common tasks first and, when their ReadyState is not Ok,
' returns that state and skips the rest of the phase. The userParameters field carries settings
' from PreInit to TestComplete, so the phases must run in that order on the same instance.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.COM.MsAccess.Interfaces
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Core

Class AU1x6423
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser during PreInit and read back by
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete; it lives on the instance, so one
    ''' object must run both phases.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
#Region "Enumerations"
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that wraps an unexpected exception in
    ''' the matching phase; exceptions that are already WindowsApplicationException are rethrown
    ''' with their own number.
    ''' </summary>
    Private Enum enuExceptionNumber
        Au1x6423_PreInit_Error = 44507183
        Au1x6423_Init_Error = 44507184
        Au1x6423_InitComplete_Error = 44507185
        Au1x6423_PreTest_Error = 44507186
        Au1x6423_Test_Error = 44507187
        Au1x6423_TestComplete_Error = 44507188
    End Enum
#End Region
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gives typed access to the inherited pioPaths field by casting it to Component.Paths; the
    ''' setter writes that same field, so the base class and this class share one value, and a
    ''' pioPaths of an incompatible type makes the getter throw.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Used here only to empty the working folder in PreInit.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Returns at the first of initAU or IsValidApplication that is not Ok, before the working
    ''' folder is emptied or any settings are saved; when every step succeeds the base PreInit
    ''' result is returned.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim rdyState As AssignedUnit.ReadyState

            'Initialisation de la classe Resources    
            rdyState = My.Component.PreInit.initAU(Resources)
            If Not rdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rdyState
            End If

            'Vérification de l'application hôte
            rdyState = My.Component.PreInit.IsValidApplication()
            If Not rdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rdyState
            End If


            ' Empties the working folder before Init copies the exercise file into it, so the
            ' folder holds only what this run puts there.
            common.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarde de la base de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Tâches communes AU
            My.Component.PreInit.CommonTasks()

            ' Stores the user settings into the same userParameters object that RestoreParamUser
            ' reads back in TestComplete.
            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch e As Exception
            ' Any other exception is wrapped with the PreInit error number, logged and thrown,
            ' with the original kept as the inner exception.
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.Au1x6423_PreInit_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when no step returned early or threw.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise database from the source path into the working folder under its
    ''' destination name and opens that copy in Access, so the user works on the copy rather than
    ''' the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim SourceFile As FileInfos = Nothing
        Dim FoldersInfos As FolderInfos = Nothing
        Try

            Dim rdyState As AssignedUnit.ReadyState
            'Tâches communes AU
            rdyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not rdyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return rdyState
            End If

            ' The source is the exercise's source path, and the destination is the working folder
            ' that PreInit emptied.
            FoldersInfos = New FolderInfos
            FoldersInfos.SourceFolder = Paths.SourceFilePath
            FoldersInfos.DestinationFolder = Paths.WorkingFolder


            ' Resource File_SourceName_1 names the file to copy and File_DestinationName_1 the
            ' name it takes in the working folder; the same key is later given to Paths.Item to
            ' find the copy.
            SourceFile = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            FoldersInfos.FileInfosList.Add(SourceFile)

            FileSystem.FileCopy(FoldersInfos, False)
            ' Opens the copied file through the path Paths resolves for the destination key;
            ' PreTest and TestComplete look the database up by this same key.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            My.Component.Init.FinalTasks()

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.Au1x6423_Init_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ex
        Finally
            ' Clears the local references on every exit, including after an exception.
            SourceFile = Nothing
            FoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Brings up the form named by resource Var_Form in design view once the working database is
    ''' open.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim State As AssignedUnit.ReadyState

            'Tâches communes AU
            State = My.Component.InitComplete.CommonTasks()
            If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return State
            End If

            ' Selects the form in the navigation pane, as the third argument is True, before
            ' opening it.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcFormView.acDesign)

            ' Unlike PreInit and Init, this phase also checks the FinalTasks state and returns it
            ' instead of the base result when it is not Ok.
            State = My.Component.InitComplete.FinalTasks()
            If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return State
            End If

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.Au1x6423_InitComplete_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function
    ''' <summary>
    ''' Brings Access to the front and confirms the working database is still open before the test
    ''' runs.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim commonRdy As AssignedUnit.ReadyState
            commonRdy = My.Component.PreTest.CommonTasks()
            If Not commonRdy.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return commonRdy
            End If

            'Activation de l'application hote :
            My.Component.ApplicationManager.Activate()

            ' Returns the check's state when the database under the destination key is not open.
            commonRdy = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If Not commonRdy.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return commonRdy
            End If

            'Tâches communes AU
            commonRdy = My.Component.PreTest.FinalTasks()
            If Not commonRdy.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return commonRdy
            End If
        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.Au1x6423_PreTest_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Scores the exercise by the current database's "Theme Resource Name" property. The outcome
    ''' goes into result, while the returned ReadyState is Ok for both pass and fail, and the base
    ''' Test is not called.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' The caller's result is replaced before anything else, so its earlier value is discarded
        ' even when an exception follows.
        result = New AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' Case-insensitive check that passes if the property equals Var_ThemeName or contains
            ' an underscore followed by it. With Var_ThemeName "Facet", "facet" and "Office_Facet"
            ' pass, while "FacetBlue" fails. Because And is used rather than AndAlso, both sides
            ' are evaluated and the property is read twice.
            If (Not My.Component.ApplicationManager.Application.CurrentDb().Properties("Theme Resource Name").Value.ToString().ToLower() = My.Component.Resources.AuResources.GetStringValue("Var_ThemeName").ToLower() And Not My.Component.ApplicationManager.Application.CurrentDb().Properties("Theme Resource Name").Value.ToString().ToLower().Contains("_" & My.Component.Resources.AuResources.GetStringValue("Var_ThemeName").ToLower())) Then
                ' Fail case: score 0 with the Html_Response_A message, still returning an Ok
                ' state.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Pass case: full score with the shared well-done message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.Au1x6423_Test_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores saved settings and closes files in a fixed order. Database settings are restored
    ''' while the working file is still open. Then that file and the other files are closed, the
    ''' user settings are restored, and the remaining working-folder files are closed before
    ''' finalTasks runs.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            Dim commonRdy As AssignedUnit.ReadyState
            commonRdy = My.Component.TestComplete.CommonTasks()
            If Not commonRdy.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Under Ko the working folder files are still forced closed. The
                ' forced state is returned unless that closing fails, in which case the
                ' closing state is returned instead.
                If commonRdy.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim Rdy As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If Not Rdy.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return Rdy
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return commonRdy

            End If

            ' Uses the userParameters saved in PreInit; it runs before CloseWorkingFile, so the
            ' working database is still open at this point.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            commonRdy = My.Component.TestComplete.CloseOtherFiles()
            If Not commonRdy.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return commonRdy
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Second sweep of the working folder after the named files are closed; a non-Ok state
            ' here skips finalTasks and the base call.
            commonRdy = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If Not commonRdy.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return commonRdy
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.Au1x6423_TestComplete_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base TestComplete runs only after finalTasks completes without throwing.
        Return MyBase.TestComplete()
    End Function

End Class
