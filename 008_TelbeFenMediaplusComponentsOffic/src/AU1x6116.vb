' Checks that the user has open an Access database with the expected name and version, running as
' one unit in a phased sequence: PreInit, Init, InitComplete, PreTest, Test and TestComplete. Each
' phase delegates most work to My.Component helpers and stops at the first helper that returns a
' non-Ok ReadyState, handing that state back unchanged. Init copies a resource-named file into the
' working folder and opens it in Access. PreTest uses GetDatabase116 to confirm that copy is still
' loaded, and Test compares the current database against Var_FileName and version "12.0". The
' userParameters instance is filled in PreInit and given back in TestComplete, so both phases must
' run on the same object.
#Region " Imports "

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit


#End Region

Friend Class AU1x6116
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers set on the wrapping exception, one per phase plus one for GetDatabase116, so a
    ''' caller can tell from ErrorNumber which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6116_PreInit_Error = 44506911
        AU1x6116_Init_Error = 44506912
        AU1x6116_InitComplete_Error = 44506913
        AU1x6116_PreTest_Error = 44506914
        AU1x6116_Test_Error = 44506915
        AU1x6116_TestComplete_Error = 44506916
        AU1x6116_GetDatabase116 = 44506917
    End Enum

#End Region

#Region " Attributes "

    ''' <summary>
    ''' State carried across phases: SaveRegistryValues and SaveParamUser fill it in PreInit, and
    ''' RestoreParamDatabase and RestoreParamUser read it back in TestComplete.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Used only in PreInit to empty the working folder before Init copies into it.
    ''' </summary>
    Private common As New Tools.Common

    Private dialogbox As New DialogBox

#End Region

#Region " Guid "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

#End Region

#Region " Properties "

    ''' <summary>
    ''' Shadows the base Paths to expose the Access-specific type, storing into the inherited
    ''' pioPaths field; the getter's CType throws InvalidCastException if pioPaths holds an object
    ''' of an incompatible type.
    ''' </summary>
    Protected Shadows Property Paths As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = Value
        End Set
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
    End Property

#End Region

#Region " Functions "

#Region " PreInit "

    ''' <summary>
    ''' Prepares the environment: initialises resources, checks the application, clears the working
    ''' folder, then saves settings into userParameters before finishing the common preparation.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            Dim vteCurReadyState As ReadyState

            vteCurReadyState = My.Component.PreInit.initAU(Resources)

            ' Each early return calls FinTrace first so every DebutTrace has a matching FinTrace.
            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return vteCurReadyState
            End If

            vteCurReadyState = My.Component.PreInit.IsValidApplication

            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return vteCurReadyState
            End If

            ' Clearing happens after both checks pass, so a refused start leaves the folder
            ' untouched.
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Registry values are saved before CommonTasks runs, and user parameters after it;
            ' TestComplete restores from the same userParameters object.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Renvoi de l'exception à plus au niveau
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Exceptions already of the application type are rethrown as they are, so they are not
            ' wrapped a second time and keep their own ErrorNumber.
            Throw
        Catch ex As System.Exception
            ' Any other exception is wrapped with a French message, the phase's error number and a
            ' TraceError entry before being thrown.
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)

            newEx.ErrorNumber = enuExceptionNumber.AU1x6116_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the exercise file from the source path to the working folder and opens the copy as
    ''' Access's current database.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim vioFoldersInfos As FolderInfos
        Dim vioFileInfos As FileInfos

        Try
            Dim vteCurReadyState As ReadyState

            vteCurReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Mandatory sentinel to before returning, decrement call stack 
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return vteCurReadyState
            End If

            ' One copy job: a single file pair read from the File_SourceName_1 and
            ' File_DestinationName_1 resources, from Paths.SourceFilePath into
            ' Paths.WorkingFolder.
            vioFoldersInfos = New FolderInfos

            vioFoldersInfos.SourceFolder = Paths.SourceFilePath
            vioFoldersInfos.DestinationFolder = Paths.WorkingFolder

            vioFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            vioFoldersInfos.FileInfosList.Add(vioFileInfos)

            FileSystem.FileCopy(vioFoldersInfos, False)

            ' Opens the copied file, looked up by the same resource key in Paths, non-exclusively,
            ' so GetDatabase116 can later find it among DAO's databases.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)

            newEx.ErrorNumber = enuExceptionNumber.AU1x6116_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx

        Finally
            ' Runs on every exit, including thrown exceptions, releasing the copy descriptors.
            vioFileInfos = Nothing
            vioFoldersInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init
    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Runs the two standard completion helpers in order; a non-Ok state from either stops the
    ''' phase and is returned as is.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try


            Dim vteCurReadyState As ReadyState

            'Méthode "CommonTasks" standard  ( Vérifie si l'utilisateur a cliqué sur annuler lorsqu'il y été invité par le client )
            vteCurReadyState = My.Component.InitComplete.CommonTasks()
            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Mandatory sentinel to before returning, decrement call stack 
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return vteCurReadyState

            End If
            vteCurReadyState = My.Component.InitComplete.FinalTasks()
            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Mandatory sentinel to before returning, decrement call stack 
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return vteCurReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)

            newEx.ErrorNumber = enuExceptionNumber.AU1x6116_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Order matters: standard checks, bring Access to the front, confirm the copied database is
    ''' loaded, check edit mode, then the final helper.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim vteCurReadyState As ReadyState


            vteCurReadyState = My.Component.PreTest.CommonTasks
            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Mandatory sentinel to before returning, decrement call stack 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return vteCurReadyState
            End If

            ' Access is activated before GetDatabase116 reads its DBEngine workspaces.
            My.Component.ApplicationManager.Activate()

            '---Code spécifique 

            vteCurReadyState = GetDatabase116()
            ' A missing database yields ShowDialogAndStartAgain from GetDatabase116, and it is
            ' returned unchanged so the caller can show the warning.
            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return vteCurReadyState
            End If

            vteCurReadyState = My.Component.PreTest.IsInEditMode(False)
            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Mandatory sentinel to before returning, decrement call stack 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return vteCurReadyState
            End If

            vteCurReadyState = My.Component.PreTest.FinalTasks
            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Mandatory sentinel to before returning, decrement call stack 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return vteCurReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)

            newEx.ErrorNumber = enuExceptionNumber.AU1x6116_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Scores the user's work: result is replaced first, so the caller never sees a previous
    ''' outcome; a failed check still returns Ok, because failing is a test result rather than an
    ''' error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        result = New Result

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        ' Pass requires both conditions: the current database name, after formatLocalSkyDrivePath
        ' and encodePath, equals Var_FileName ignoring case, and CurrentDb.Version is exactly
        ' "12.0". Because the condition uses Or, both sides are evaluated and either mismatch
        ' fails; for example, the right name with another version string still fails.
        Try

            'une base de données française à l'extension .accdb doit exister.
            If Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.CurrentDb.Name, "")).ToLower.ToLower <> Paths.Item("Var_FileName").ToLower Or My.Component.ApplicationManager.Application.CurrentDb.Version.ToString <> "12.0" Then
                ' On failure the score keeps whatever default Result gives it, and only the
                ' Html_Response_A message is set.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                ' Mandatory sentinel to before returning, decrement call stack 
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when both conditions held: full score and the standard success message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)

            newEx.ErrorNumber = enuExceptionNumber.AU1x6116_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Cleans up after the test: restores saved settings, closes the working files and other open
    ''' files, then empties the working folder through finalTasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            Dim vteCurReadyState As ReadyState

            vteCurReadyState = My.Component.TestComplete.CommonTasks()
            ' A non-Ok state from CommonTasks skips all restoration. When that state is None,
            ' files in the working folder are still closed first, and a failed close is returned
            ' in place of the original state.
            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If vteCurReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim vteCloseReadyState As ReadyState
                    vteCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If vteCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        ' Mandatory sentinel to before returning, decrement call stack 
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return vteCloseReadyState
                    End If
                End If
                ' Mandatory sentinel to before returning, decrement call stack 
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return vteCurReadyState
            End If

            ' Database parameters are restored before the copied file and the Var_FileName file
            ' are closed.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("Var_FileName"), Paths)

            ' A failure here returns before RestoreParamUser, so user parameters stay unrestored
            ' on that path.
            vteCurReadyState = My.Component.TestComplete.CloseOtherFiles()
            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Mandatory sentinel to before returning, decrement call stack 
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return vteCurReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Working-folder files are closed only after user parameters are restored; finalTasks
            ' then runs on the same folder.
            vteCurReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If vteCurReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Mandatory sentinel to before returning, decrement call stack 
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return vteCurReadyState
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)

            newEx.ErrorNumber = enuExceptionNumber.AU1x6116_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")


        Return MyBase.TestComplete
    End Function

#End Region

#Region " Fonctions autres "

    ''' <summary>
    ''' Shared helper that looks for the copied database among the databases open in DAO workspace
    ''' 0. It matches on the part of File_DestinationName_1 before its first dot,
    ''' case-insensitively, anywhere in the database's full name. For example, with "report.accdb"
    ''' the stem is "report", which matches "C:\work\Report.accdb" and also
    ''' "C:\work\report_old.mdb".
    ''' </summary>
    Friend Shared Function GetDatabase116() As ReadyState

        Dim vioMessage As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Dim vioDatabase As Microsoft.Office.Interop.Access.Dao.Database
        Dim vlngPosition As Integer = 0
        Dim vblnFileExist As Boolean = False

        ' Shared members have no Me, so the class name is written out for tracing.
        TraceHelp.DebutTrace("AU1x6116", "GetDatabase116")

        Try

            For Each vioDatabase In My.Component.ApplicationManager.Application.DBEngine.Workspaces(0).Databases
                ' If the resource name has no dot, IndexOf returns -1 and Substring throws; the
                ' catch below wraps that with the GetDatabase116 error number.
                vlngPosition = My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").IndexOf(".")
                ' The first database whose name contains the stem ends the loop; later databases
                ' are not examined.
                If vioDatabase.Name.ToLower.IndexOf(My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").ToLower.Substring(0, vlngPosition)) <> -1 Then
                    vblnFileExist = True
                    Exit For
                End If
            Next

            ' Nothing matched, or the workspace had no databases: the warning replaces "#1" in
            ' General_Message_C with the resource file name minus its last four characters.
            If vblnFileExist = False Then
                With vioMessage
                    .Message = My.Component.Resources.AuResources.GetStringValue("General_Message_C").Replace("#1", My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").Substring(0, My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").Length - 4))
                    .Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace("AU1x6116", "GetDatabase116", "ShowDialogAndStartAgain")
                ' The message content travels inside the ReadyState, so this method shows no
                ' dialog itself.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, vioMessage)
            End If

            TraceHelp.FinTrace("AU1x6116", "GetDatabase116", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("AU1x6116", "GetDatabase116")
            Throw
        Catch ex As System.Exception
            ' Wrapped like the phase methods, but with this helper's own error number.
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction getDatabase116 du point 116", ex)

            newEx.ErrorNumber = enuExceptionNumber.AU1x6116_GetDatabase116
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace("AU1x6116", "GetDatabase116")
            Throw newEx
        End Try

    End Function

#End Region

#End Region

End Class
