' Grades an Access database exercise through a fixed sequence of lifecycle phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Most phases call shared component helpers in order
' and return early with the first ready state that is not Ok. The userParameters instance is
' shared across phases: it is saved during PreInit and restored during TestComplete. PreInit
' empties the working folder, Init copies the source files into it, Test opens the copied database
' to score it, and TestComplete closes files and restores settings. In every phase a
' WindowsApplicationException is rethrown unchanged, and any other exception is wrapped with that
' phase's error number.
Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Each phase override calls the matching base implementation only after all of its own steps have
''' succeeded, and returns that result.
''' </summary>
Friend Class AU1x8115
    Inherits AssignedUnitModel

#Region "Declaration"
    ''' <summary>
    ''' Holds one error number per lifecycle phase. Each number is set only when a phase wraps an
    ''' exception that is not already a WindowsApplicationException.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8115_preinit_error = &H4739B70
        AU1x8115_init_error = &H4739B71
        AU1x8115_initcomplete_error = &H4739B72
        AU1x8115_pretest_error = &H4739B73
        AU1x8115_test_error = &H4739B74
        AU1x8115_testcomplete_error = &H4739B75
    End Enum

    ''' <summary>
    ''' Shared by PreInit, which saves and finalises it, and TestComplete, which restores from it.
    ''' Both phases must see the same instance, so it must remain a field of this object.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used only to empty the working folder in PreInit.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the base field pioPaths directly, so this class and the base share one
    ''' Paths object. Its indexer with the key "File_DestinationName_1" gives the path of the
    ''' database file being graded.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The order matters: library setup, then the validity check, then clearing the working folder.
    ''' Registry values are saved before CommonTasks, and user parameters after it.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            ' Initialise la librairie de l'UO
            Dim oReadyState As AssignedUnit.ReadyState

            ' If the library is not ready, the phase stops here and that state goes back to the
            ' caller, so no other step runs.
            oReadyState = My.Component.PreInit.initAU(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            ' Effectuer les controles et vérifications nécessaires avant son initialisation
            ' *****************************************************************
            ' Vérifie si l'application est périmée. Si oui lance le lien du téléchargement
            ' *****************************************************************'
            oReadyState = My.Component.PreInit.IsValidApplication()
            ' A failed validity check also stops PreInit before the working folder is emptied.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            '*****************************************
            '* Vider le répertoire de travail
            '*****************************************

            common.emptyTheFolder(Paths.WorkingFolder)

            '**********************************************************
            '* Les tâches
            '**********************************************************

            ' Sauvegarder les valeurs de registre modifiés par le module
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Configurer les paramètres des outils nécessaires
            My.Component.PreInit.CommonTasks()

            ' Enregistrer les paramètres utilisateur

            My.Component.PreInit.SaveParamUser(userParameters)

            '*****************************
            '*      Les tâches finales   *
            '*****************************
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException raised by a helper already carries its own number, so
            ' it is rethrown as is after closing the trace.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and traced as an error
            ' before it is thrown.
            Dim oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8115_preinit_error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw oWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Reached only when every helper returned Ok and nothing threw.
        Return MyBase.PreInit() 'OK
    End Function

    ''' <summary>
    ''' Runs after PreInit has emptied the working folder, and fills that folder again from the
    ''' source path.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            ' The component's AU resources are passed so the common init tasks can use them. A
            ' state that is not Ok returns before any file is copied.
            Dim oReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return oReadyState
            End If

            '*****************************************************************
            '* Copier toutes les ressources de la source vers l'hébergement  *
            '*****************************************************************
            FileSystem.FileCopy(New FolderInfos With {.SourceFolder = Paths.SourceFilePath, _
                                                              .DestinationFolder = Paths.WorkingFolder}, False)

            '*****************************
            '*   Finaliser les tâches    *
            '*****************************
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8115_init_error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw oWindowsApplicationException
        Finally
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        ' Only runs when CommonTasks returned Ok and both the copy and FinalTasks finished without
        ' throwing.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Two helper calls run in sequence, and each can end the phase early with its own state.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            ' Open the working file of the AU
            Dim oReadyState = My.Component.InitComplete.CommonTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return oReadyState
            End If

            ' Initialiser les paramètres d'initialisation de l'UO
            oReadyState = My.Component.InitComplete.FinalTasks()
            ' Reached only if CommonTasks returned Ok.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8115_initcomplete_error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw oWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Brings the application window to the front between the common and final tasks, and requests
    ''' edit mode with the argument False.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim oReadyState = My.Component.PreTest.CommonTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            '*****************************************
            '* Activation de la fenêtre d'Access
            '******************************************
            My.Component.ApplicationManager.Activate()

            '********************************************************
            '* Mettre la page de l'utilisateur en mode isInEditMode  *
            '********************************************************
            oReadyState = My.Component.PreTest.IsInEditMode(False)

            ' A state that is not Ok from the edit-mode request skips FinalTasks.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.FinalTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8115_pretest_error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw oWindowsApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Always returns an Ok ready state unless an exception is thrown. The grade travels in result:
    ''' Score is set to 100 only on success, and Message is always set to one of three resource
    ''' messages.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        ''*** Variables pour gérer le fermeture des bases

        Dim bIsClosed As Boolean = True
        ' Both flags start as True. A flag set to False tells the Finally block which database
        ' state it has to undo.
        Dim bIsClosed2 As Boolean = True
        ' Stays empty unless another database was open and had to be closed. The Finally block
        ' then reopens this lowercased path.
        Dim sBaseUserPath As String = String.Empty
        ' A fresh Result replaces whatever the caller passed in, so early returns carry only the
        ' message set here.
        result = New Result
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            ' If the copied database file is missing, the "Html_Response_SRF" message is returned.
            ' Both flags are still True at this point, so the Finally block changes nothing.
            If Not File.Exists(Paths("File_DestinationName_1")) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Gestion de fermeture de la base de l'UO
            If My.Component.ApplicationManager.Application.DBEngine.Workspaces(0).Databases.Count = 0 Then
                'fermeture de la base de l'utilisateur
                bIsClosed = False
            Else
                'Récupérer le chemin local de l'utilisateur
                If Not Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.CurrentDb.Name, "")).ToLower = Paths("File_DestinationName_1").ToLower Then
                    'Récupération du chemin local de l'utilisateur
                    sBaseUserPath = Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.CurrentDb.Name, "")).ToLower
                    ''*** Forcer la sauvegarde de la base de l'utilisateur
                    My.Component.ApplicationManager.Application.DoCmd.Save()
                    ' The user's database is saved and UserControl is cleared before the close.
                    ' The later reopen of the expected file then happens in a clean application
                    ' session.
                    My.Component.ApplicationManager.Application.UserControl() = False
                    'Fermer la base utilisateur si la base ouverte ne correspond pas à la base de l'UO
                    My.Component.ApplicationManager.Application.DoCmd.CloseDatabase()
                    ' Marks that the user's database must be reopened afterwards. For example, if
                    ' another database is open, it is closed now and sBaseUserPath is reopened in
                    ' Finally.
                    bIsClosed2 = False
                End If
            End If

            'Ouverture de la base si nécessaire
            If (Not bIsClosed) Or (Not bIsClosed2) Then My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

            ' The exercise fails if any non-system table was changed after it was created, or any
            ' query exists, or the relation count is not exactly two. For example, three relations
            ' and no queries still gives "Html_Response_B".
            If hasTables() Or _
                (My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Count <> 0) Or _
                (My.Component.ApplicationManager.Application.CurrentDb.Relations.Count <> 2) Then
                'Table trouvée
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Résultat achievé --> BRAVO !!
            result.Score = 100
            ' Score is only ever set here, so every other path leaves the Score of the fresh
            ' Result.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x8115_test_error
            Trace.TraceError("Error : " & wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wex
        Finally
            ' The Finally block also runs on the early returns, so a database opened only for
            ' grading is closed even when the exercise fails.
            If Not bIsClosed Then
                My.Component.ApplicationManager.Application.UserControl() = False
                My.Component.ApplicationManager.Application.DoCmd.CloseDatabase()
            End If

            ' A user database closed earlier is reopened only after the graded database is closed.
            If Not bIsClosed2 Then
                My.Component.ApplicationManager.Application.DoCmd.CloseDatabase()
                My.Component.ApplicationManager.Application.OpenCurrentDatabase(sBaseUserPath)
            End If
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Looks for a table the user has modified. The check compares each non-system table's creation
    ''' and last-update dates.
    ''' </summary>
    Private Function hasTables() As Boolean
        For Each tabDef As Microsoft.Office.Interop.Access.Dao.TableDef In My.Component.ApplicationManager.Application.CurrentDb.TableDefs
            ' Tables whose names begin with "msys", in any case, are ignored.
            If Not tabDef.Name.ToLower.StartsWith("msys") Then
                Dim dDateCreated As Date
                Dim dDateLastUpdated As Date

                ' If either date is not a Date value, the whole scan stops with False, and no
                ' later tables are examined.
                If TypeOf tabDef.DateCreated Is Date Then
                    dDateCreated = tabDef.DateCreated
                Else
                    Return False
                End If

                If TypeOf tabDef.LastUpdated Is Date Then
                    dDateLastUpdated = tabDef.LastUpdated
                Else
                    Return False
                End If

                ' Returns True at the first table whose two dates differ, even by a second.
                If Not dDateCreated = dDateLastUpdated Then Return True
            End If
        Next
        ' Reached when every non-system table has equal dates, or when there are no non-system
        ' tables at all.
        Return False
    End Function

    ''' <summary>
    ''' Closes the exercise files and restores the saved registry and user settings. Each step that
    ''' returns a state can end the phase early.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            'Initialiser les paramètres commun de l'UO
            Dim oReadyState = My.Component.TestComplete.CommonTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The None state is handled separately: the Jalralor folders are still closed. A
                ' failure there returns the close state, and otherwise the original None state is
                ' returned.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            'restauration des paramètres de la base de registre
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' The working database is closed before the other files, so CloseOtherFiles runs after
            ' it.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            '**************************************************************************
            '*              Fermeture de tous les fichiers ouverts sauf le fichier    *
            '*              de travail                                                *
            '*************************************************************************
            oReadyState = My.Component.TestComplete.CloseOtherFiles()
            ' A failure here skips the restore of user parameters and every step after it.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            'restauration des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ''' fermeture des fichiers d'Jalralor
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' Files in the Jalralor folders are closed after the user parameters are restored and
            ' before the final tasks on the working folder.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            'tâche finales
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x8115_testcomplete_error
            Trace.TraceError("Error : " & wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

End Class
