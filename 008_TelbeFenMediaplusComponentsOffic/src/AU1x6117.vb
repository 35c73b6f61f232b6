' Checks whether the Access database the candidate worked on is protected by a password, and
' returns a score and an HTML message for the result. The host drives it through the base class's
' lifecycle in order: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit
' prepares the environment and saves registry and user settings into userParameters. Init copies
' the source file into the working folder and opens that copy in Access, and PreTest checks that
' the copy is open. Test probes the password through hasCurrentDbPassWord. TestComplete restores
' the saved settings from the same userParameters instance and closes the files. In each phase a
' non-Ok state stops the phase early, and an unexpected exception is wrapped with that phase's
' error number.
Option Explicit On
Option Strict On

Imports Tools = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Contrôle de la présence d'un mot de passe sur la base de données
''' </summary>
Friend Class AU1x6117
    Inherits AssignedUnitModel

#Region " Code Région "
    'Déclaration des codes Erreur
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' The numbers are consecutive, one per lifecycle phase. Each is set on the
        ''' WindowsApplicationException built in that phase's generic catch, so a logged number
        ''' shows which phase failed.
        ''' </summary>
        AU1x6117_PreInit_Error = 44506918
        AU1x6117_Init_Error = 44506919
        AU1x6117_InitComplete_Error = 44506920
        AU1x6117_PreTest_Error = 44506921
        AU1x6117_Test_Error = 44506922
        AU1x6117_TestComplete_Error = 44506923
    End Enum
#End Region

#Region "Member Variables"

    ''' <summary>
    ''' PreInit fills this instance through SaveRegistryValues, SaveParamUser and FinalTasks, and
    ''' TestComplete reads it back through RestoreParamDatabase and RestoreParamUser. The same
    ''' object must therefore live from PreInit to TestComplete; replacing it in between would
    ''' restore empty settings.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters()
    ''' <summary>
    ''' Used only in PreInit, to empty the working folder before Init copies the file into it.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox

#End Region

#Region " Properties "

    ''' <summary>
    ''' Renvoie un Guid vide
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base Paths with a view typed for this component over the same pioPaths
    ''' field. Every path lookup in this class (WorkingFolder, SourceFilePath, Item) goes through
    ''' it.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds a Paths object of another type;
            ' if pioPaths is Nothing, Nothing is returned and the later member accesses fail.
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            ' Writing the inherited field keeps base-class code that reads pioPaths and this typed
            ' property pointing at the same object.
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region " Public Member Functions "

    ''' <summary>
    ''' Réaliser toutes les opérations avant l'initialisation de l'assigned unit.
    ''' </summary>
    ''' <returns>Retourne un <see cref="ReadyState" /> qui indique si la méthode s'est exécutée avec succès.</returns>
    Public Overrides Function PreInit() As ReadyState

        ' Every exit path, including early returns and both catch blocks, calls FinTrace, so each
        ' DebutTrace in the trace log is closed by a matching end entry.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'OPEN DONNEES
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim state As ReadyState = My.Component.PreInit.initAU(Resources)

            ' If the component resources cannot be initialised, PreInit stops here and returns
            ' that state: the application check, folder cleanup and settings save are skipped, and
            ' MyBase.PreInit is not called.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Contrôle de la validité de l'application
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            state = My.Component.PreInit.IsValidApplication()

            ' The working folder is emptied only after the application is confirmed valid, and
            ' before the registry and user settings are saved. Init later copies the working file
            ' into this folder.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Vidage du répertoire de travail: CleanWorkingFolder
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            common.emptyTheFolder(Paths.WorkingFolder)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Sauvegarde de la base de registre
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.PreInit.SaveRegistryValues(userParameters)
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Tâches diverses
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.PreInit.CommonTasks()

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Sauvegarde des paramètres utilisateur
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.PreInit.SaveParamUser(userParameters)
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Tâches diverses
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException is rethrown unchanged, so
            ' it keeps its own error number and is not wrapped a second time.
            Throw

        Catch e As Exception
            ' Any other exception becomes a WindowsApplicationException that names this class,
            ' keeps the original as inner exception, carries the PreInit error number, and is
            ' logged with Trace.TraceError before it is thrown.
            Dim windowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, e)
            windowsException.ErrorNumber = enuExceptionNumber.AU1x6117_PreInit_Error
            Trace.TraceError("Error : " & windowsException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw windowsException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' This line is reached only when every step succeeded; the phase result is then whatever
        ' the base class's PreInit returns.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Réaliser toutes les opérations pour lancer le test.
    ''' </summary>
    ''' <returns>Retourne un <see cref="ReadyState" /> qui indique si la méthode s'est exécutée avec succès.</returns>
    Public Overrides Function Init() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' These locals are declared outside the Try so that the Finally block can clear them on
        ' every path.
        Dim FileInfos As FileInfos

        Dim folderInfos As FolderInfos

        Try

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Tâches diverses
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim state As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            ' If the shared Init tasks report non-Ok, the file copy and database opening are
            ' skipped, and the base Init is not called.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return state
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Copie des fichiers de travail
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            folderInfos = New FolderInfos()

            ' The copy goes from the component's source location into the working folder that
            ' PreInit emptied, so the test never opens or changes the source file.
            folderInfos.SourceFolder = CStr(Me.Paths.SourceFilePath)
            folderInfos.DestinationFolder = CStr(Me.Paths.WorkingFolder)

            ' One pair of names is read from the resources. The key "File_DestinationName_1" is
            ' used again with Paths.Item to open, check and close the working copy, so the name
            ' given here must match the name used in those lookups.
            FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(FileInfos)

            ' After the copy, the working copy is opened in Access through OpenCurrentDatabase
            ' with exclusive set to False and an empty password string. Test then inspects this
            ' open database.
            FileSystem.FileCopy(folderInfos, False)
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Openning database
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item(Resources.GetStringValue("File_DestinationName_1")), False, "")

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Tâches diverses
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.Init.FinalTasks()


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch e As Exception
            Dim windowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, e)
            windowsException.ErrorNumber = enuExceptionNumber.AU1x6117_Init_Error
            Trace.TraceError("Error : " & windowsException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw windowsException
        Finally
            ' Runs on success, early return and exception alike; clearing the locals has no effect
            ' on the copied file or the open database.
            FileInfos = Nothing
            folderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' Reached only after a successful copy and open; the base Init supplies the return value.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Réaliser toutes les opérations avant l'ouverture de la application.
    ''' </summary>
    ''' <returns>Retourne un <see cref="ReadyState" /> qui indique si la méthode s'est exécutée avec succès.</returns>
    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Tâches diverses
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim state As ReadyState = My.Component.InitComplete.CommonTasks()

            ' A non-Ok state from the shared tasks ends InitComplete before FinalTasks runs.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return state
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Tâches diverses
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            state = My.Component.InitComplete.FinalTasks()

            ' FinalTasks can also stop the phase; its non-Ok state is returned as is rather than
            ' the base result.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return state
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch e As Exception

            Dim windowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, e)
            windowsException.ErrorNumber = enuExceptionNumber.AU1x6117_InitComplete_Error
            Trace.TraceError("Error : " & windowsException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw windowsException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        ' Both task calls returned Ok, so the base class's InitComplete decides the final state.
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Réaliser toutes les opérations juste avant le test.
    ''' </summary>
    ''' <returns>Retourne un <see cref="ReadyState" /> qui indique si la méthode s'est exécutée avec succès.</returns>
    Public Overrides Function PreTest() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Tâches diverses
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim state As ReadyState = My.Component.PreTest.CommonTasks()

            ' If the shared PreTest tasks fail, Access is not activated and none of the database
            ' checks run.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Activation de l'application
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.ApplicationManager.Activate()

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Contrôle que la base de données est ouverte
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            state = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item(Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            ' The path is looked up with the same resource key Init used to open the file, so this
            ' checks the working copy. If the copy is not open, the phase stops before Test can
            ' run against it.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Contrôle du mode édition
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            state = My.Component.PreTest.IsInEditMode(False)

            ' A non-Ok state from the edit-mode check stops PreTest before FinalTasks.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Tâches diverses
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            state = My.Component.PreTest.FinalTasks()

            ' Only after all three checks pass does PreTest defer to the base class.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch e As Exception

            Dim windowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, e)
            windowsException.ErrorNumber = enuExceptionNumber.AU1x6117_PreTest_Error
            Trace.TraceError("Error : " & windowsException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw windowsException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' Every check returned Ok at this point; the base PreTest supplies the final state.
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Réaliser tous les contrôles de l'assigned unit.
    ''' </summary>
    ''' <param name="result">Paramètre qui reçoit le résultat du test.</param>
    ''' <returns>Retourne un <see cref="ReadyState" /> qui indique si la méthode s'est exécutée avec succès.</returns>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        ' The caller's reference is replaced with a new Result before anything else runs, so any
        ' earlier Result is discarded even if the test then throws.
        result = New Result()
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' With no password, the message is set to the resource "Html_Response_A" and Score is
            ' not assigned, so it keeps the value a new Result starts with. The returned Ok only
            ' means the test ran; pass or fail is carried by result.
            If (Not hasCurrentDbPassWord()) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' With a password present, the candidate gets the full score of 100 and the standard
            ' success message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch e As Exception

            Dim windowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, e)
            windowsException.ErrorNumber = enuExceptionNumber.AU1x6117_Test_Error
            Trace.TraceError("Error : " & windowsException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw windowsException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Test builds its own Ok state instead of calling MyBase.Test, unlike the other phases.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Réaliser toutes les opérations juste après le test.
    ''' </summary>
    ''' <returns>Retourne un <see cref="ReadyState" /> qui indique si la méthode s'est exécutée avec succès.</returns>
    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Tâches diverses
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim state As ReadyState = My.Component.TestComplete.CommonTasks()

            ' If the shared TestComplete tasks do not return Ok, settings are not restored. Only a
            ' None state still triggers a sweep closing files in the working folder; if that sweep
            ' fails, its state is returned instead of None. Any other state returns straight away.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                If (state.ReadyState = ReadyState.EnuReadyState.None) Then

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'Fermeture des fichiers
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    Dim closeResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)

                    If (closeResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeResult
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Reset Database Parameters
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Fermeture des fichiers
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item(Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'FILE MANAGEMENT
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            state = My.Component.TestComplete.CloseOtherFiles()

            ' If closing other files fails, the user settings are not restored and the final
            ' folder sweep does not run, although the database settings are already restored and
            ' the working file is closed.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Reset User Parameters
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.TestComplete.RestoreParamUser(userParameters)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Fermeture des fichiers
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)

            ' This sweep over the working folder runs after the user settings are restored; a
            ' failure here skips finalTasks.
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Tâches diverses
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch e As Exception

            Dim windowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, e)
            windowsException.ErrorNumber = enuExceptionNumber.AU1x6117_TestComplete_Error
            Trace.TraceError("Error : " & windowsException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw windowsException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when every cleanup step succeeded; the base TestComplete supplies the final
        ' state.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Methodes privees"

    ''' <summary>
    ''' Changes the current database's password from an empty string to an empty string. If the call
    ''' succeeds, the database is taken as having no password and False is returned. A COMException
    ''' whose message matches "Var_MessageCodage" gives True, and any other COMException gives
    ''' False. Exceptions of any other type reach Test's catch and are wrapped with the Test error
    ''' number.
    ''' </summary>
    Private Function hasCurrentDbPassWord() As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "hasCurrentDbPassWord")

        Try

            My.Component.ApplicationManager.Application.CurrentDb().NewPassword("", "")

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasCurrentDbPassWord")

            Return (False)

        Catch ex As Runtime.InteropServices.COMException
            ' Both texts are lowercased, so only the letter case is ignored; any other difference
            ' in wording from the resource string, including a differently worded error message,
            ' makes the method report no password.
            If (ex.Message.ToLower() = My.Component.Resources.AuResources.GetStringValue("Var_MessageCodage").ToLower()) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasCurrentDbPassWord")
                Return (True)
            End If

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasCurrentDbPassWord")
            Return (False)

        End Try

    End Function

#End Region

End Class
