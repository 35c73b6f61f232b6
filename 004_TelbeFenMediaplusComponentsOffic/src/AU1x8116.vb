' Runs one assigned unit through its phases in order: PreInit, Init, InitComplete, PreTest, Test,
' TestComplete. Each phase calls shared helpers under My.Component and returns a ReadyState. Each
' phase opens a trace, runs its steps in order and returns the first ReadyState that is not Ok.
' Any other exception is wrapped in a WindowsApplicationException carrying that phase's number
' from enuExceptionNumber. Init copies the source database into the working folder and opens the
' copy in Access, PreTest uses GetDatabase116 to check that the copy is still open, and Test
' scores the result by the current database's name and version. The userParameters field is filled
' in PreInit and read back in TestComplete, so the restores there depend on PreInit having run
' first.
Imports Microsoft.Office.Interop
Imports TelbeFen
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports enuState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState

'*************************************************************************
'**
' * Classe AU1x8116
'**
'************************************************************************/
Friend Class AU1x8116
    Inherits AssignedUnitModel

#Region " Les variables membres "

    'Variables membres de la classe
    Private userParameters As New UserParameters()
    ''' <summary>
    ''' Used in PreInit to empty the working folder before anything is copied into it.
    ''' </summary>
    Private common As New Tools.Common()
    Private dialogbox As New DialogBox()
#End Region

#Region " Les properties "
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so code holding a base-typed reference
    ''' reaches the base property and not this one. Both accessors go through pioPaths, the same
    ''' storage read by every Paths(...) lookup and Paths.WorkingFolder call in this class.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            Return pioPaths 'Property getter
        End Get

        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)

            pioPaths = value 'Property setter

        End Set
    End Property
#End Region

#Region " Les Méthodes publiques "

    ''' <summary>
    ''' The two checks come first so that a unit loaded for the wrong resources or application
    ''' returns before the working folder is emptied or any registry or user settings are saved.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            Dim ReadyState As ReadyState
            ' Loads this unit's resources. A non-Ok state is returned as is, and the trace is
            ' closed here because the final FinTrace below is skipped on early returns.
            ReadyState = My.Component.PreInit.initAU(Resources)
            If Not ReadyState.ReadyState = enuState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ReadyState
            End If

            'vérifier que c'est la bonne application de votre module
            ReadyState = My.Component.PreInit.IsValidApplication()
            If Not ReadyState.ReadyState = enuState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ReadyState
            End If

            'Tâche commune à tous les modules qui consiste à vider le dossier winterop si il existe 
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            'cette methode permet de sauvegarder les clés de  registre qui sont écrases par l'AU 
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Tâches communes à tous les modules 
            My.Component.PreInit.CommonTasks()

            'Tâches communes à tous les modules 
            My.Component.PreInit.SaveParamUser(userParameters)

            'Tâches communes à tous les modules 
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' A bare Throw rethrows with the original stack. An exception that already has its own
            ' ErrorNumber passes up unchanged and is not re-wrapped under the PreInit number.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name, the PreInit error number and the
            ' inner exception, and logged before it is rethrown.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8116_preinit_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base result is returned only when every step above completed without an early return
        ' or an exception.
        Return MyBase.PreInit
    End Function


    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        ' Declared outside the Try so that the Finally block can clear it on every exit path,
        ' including exceptions.
        Dim filesInfos As Client.Plugin.Base.Component.FileInfos

        Try

            '----------------------------------------------------------------------------------
            'PARTIE COMMUNE A TOUTES LES INTERFACES
            '--------------------------------------------------------------------
            Dim readystate As ReadyState
            ' Common Init work gets the unit's resource set explicitly. Its failure stops Init
            ' before any file is copied.
            readystate = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not readystate.ReadyState = enuState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return readystate
            End If


            '-------------------------------------------------------------------------------
            'PARTIE SPECIFIQUE A L'INTERFACE
            '--------------------------------------------------------------------

            ': Récupérer le chemin du fichier source
            Dim folders As New Client.Plugin.Base.Component.FolderInfos

            ' The source file location and the working folder define the copy. The same working
            ' folder is emptied in PreInit and cleaned again in TestComplete.
            folders.SourceFolder = Me.Paths.SourceFilePath
            folders.DestinationFolder = Me.Paths.WorkingFolder

            ' Both file names are read from resource keys. File_DestinationName_1 is also the key
            ' used to open the copy, to close it in TestComplete and to look for it in
            ' GetDatabase116.
            filesInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(filesInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(folders, False)

            '-------------------------------------------------------------------------------
            'ouverture du fichier 
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"))

            ' Runs only after the copy is open in Access, so the common final steps see the opened
            ' database.
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8116_init_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw newEx
        Finally
            ' Runs after both success and failure.
            filesInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init

    End Function


    ''' <summary>
    ''' Only two gates, common tasks and then final tasks. A non-Ok state from the first stops the
    ''' second from running.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            Dim readystate As ReadyState
            readystate = My.Component.InitComplete.CommonTasks()
            If Not readystate.ReadyState = enuState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return readystate
            End If

            readystate = My.Component.InitComplete.FinalTasks()
            If Not readystate.ReadyState = enuState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return readystate
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8116_initcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function


    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            Dim readystate As ReadyState
            readystate = My.Component.PreTest.CommonTasks()
            If Not readystate.ReadyState = enuState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readystate
            End If

            'activer la fenetre
            My.Component.ApplicationManager.Activate()

            ' CONTROLE : La base est-elle ouverte ?
            readystate = GetDatabase116()
            ' Until the copied database is open in Access, GetDatabase116 returns its warning
            ' state here and the edit-mode and final checks are not reached.
            If Not readystate.ReadyState = enuState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readystate
            End If

            ' Passing False sets which edit-mode state counts as Ok. Any other state is returned
            ' to the caller as is.
            readystate = My.Component.PreTest.IsInEditMode(False)
            If Not readystate.ReadyState = enuState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readystate
            End If

            readystate = My.Component.PreTest.FinalTasks
            If Not readystate.ReadyState = enuState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readystate
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8116_pretest_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ' The result object is created before anything else, so the caller's ByRef variable always
        ' holds a fresh Result even if the test throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try

            ' The current database name is reformatted by formatLocalSkyDrivePath and then
            ' encodePath, and compared without regard to case against Paths("Var_FileName"). The
            ' check fails if the name differs or the version string is not "12.0". Because Or does
            ' not short-circuit, the Version is read even when the name already differs. Example:
            ' the name matches but the version reads "4.0", so the SRF message is set.
            If Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.CurrentDb.Name)).ToLower.ToLower <> Paths("Var_FileName").ToLower Or My.Component.ApplicationManager.Application.CurrentDb.Version.ToString <> "12.0" Then
                ' A failed check is still reported as Ok to the caller. The message carries the
                ' outcome and Score is left unassigned, whereas the success branch sets it to 100.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(enuState.Ok)
            Else
                ' Full score only when both the name and the version check pass.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8116_test_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(enuState.Ok)

    End Function


    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            Dim result As ReadyState
            result = My.Component.TestComplete.CommonTasks()

            ' When common tasks return None, the working folder is still cleaned before leaving. A
            ' failed cleanup replaces the original state. Otherwise the original non-Ok state,
            ' such as None, is returned.
            If result.ReadyState <> enuState.Ok Then

                If result.ReadyState = enuState.None Then
                    Dim _result As ReadyState
                    _result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If _result.ReadyState <> enuState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return _result
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            'Restoration des paramètres de la database 
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'Fermeture des fichiers de travail s'ils sont ouverts 
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            ' Both the copied file and the file named by Var_FileName, the name Test expects, are
            ' closed before the later call that processes the working folder.
            My.Component.TestComplete.CloseWorkingFile(Paths("Var_FileName"), Paths)

            'fermer les autres fichiers ouverts dans l'explorateur windows donc toujours avec la lib activex 
            result = My.Component.TestComplete.CloseOtherFiles()
            ' A failure to close other files stops TestComplete before the user parameters are
            ' restored and the working folder is cleaned.
            If result.ReadyState <> enuState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            'restauration des paramètres utilisateur 
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'supprimer les fichiers de travail 
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If result.ReadyState <> enuState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            'procedure commune à toute les interfaces 
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8116_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only after the restores, the cleanup and the final tasks have all finished.
        Return MyBase.TestComplete

    End Function

#End Region

    ''' <summary>
    ''' Shared, so it reads only Access state and resources and no instance fields. It looks for the
    ''' destination copy among the databases open in the first DAO workspace. An empty list leads to
    ''' the warning state.
    ''' </summary>
    Friend Shared Function GetDatabase116() As ReadyState
        Dim objMessage As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim length As Integer = 0
        ' True if the database is in the list of open databases in MS Access.
        Dim bDbExists As Boolean = False
        TraceHelp.DebutTrace("AU1x8116", "GetDatabase116")
        Try

            ' The loop stops at the first database whose lowercased name contains the destination
            ' file name up to its first dot. Example: "report.mdb" gives the prefix "report",
            ' which matches "…\report.mdb" and also "…\report2.mdb".
            For Each db In My.Component.ApplicationManager.Application.DBEngine.Workspaces(0).Databases
                ' Recomputed on each pass with the same result. A destination name with no dot
                ' gives -1, and Substring(0, -1) then throws an exception, which is wrapped below.
                length = My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").IndexOf(".")
                If db.Name.ToLower.IndexOf(My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").ToLower.Substring(0, length)) <> -1 Then
                    bDbExists = True
                    Exit For
                End If
            Next

            If Not bDbExists Then
                ' "#1" in the warning text is replaced by the destination name minus its last four
                ' characters. Example: "report.mdb" becomes "report". Names shorter than four
                ' characters make Substring throw.
                objMessage.Message = My.Component.Resources.AuResources.GetStringValue("General_Message_C").Replace("#1", My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").Substring(0, My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").Length - 4))
                objMessage.Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                objMessage.Buttons = Windows.Forms.MessageBoxButtons.OK
                objMessage.Icon = Windows.Forms.MessageBoxIcon.Exclamation
                TraceHelp.FinTrace("AU1x8116", "GetDatabase116", "ShowDialogAndStartAgain")
                ' Returns a non-Ok state that carries the message box content. PreTest passes it
                ' back to its caller unchanged.
                Return New ReadyState(enuState.ShowDialogAndStartAgain, objMessage)
            End If

            TraceHelp.FinTrace("AU1x8116", "GetDatabase116", "Ok")
            Return New ReadyState(enuState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("AU1x8116", "GetDatabase116")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la fonction getDatabase116 du point 116", ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8116_GetDatabase116
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace("AU1x8116", "GetDatabase116")
            Throw newEx
        End Try

    End Function

    ''' <summary>
    ''' Values are assigned to WindowsApplicationException.ErrorNumber: one per lifecycle phase,
    ''' plus one for GetDatabase116.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8116_preinit_error = 74685302
        AU1x8116_init_error = 74685303
        AU1x8116_initcomplete_error = 74685304
        AU1x8116_pretest_error = 74685305
        AU1x8116_test_error = 74685306
        AU1x8116_testcomplete_error = 74685307
        AU1x8116_GetDatabase116 = 44506917
    End Enum

End Class
