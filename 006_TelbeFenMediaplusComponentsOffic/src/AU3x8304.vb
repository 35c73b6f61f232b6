' Runs a Word-based assigned unit through the lifecycle phases of its base model. PreInit checks
' the required applications, empties the client-code folders and saves the user parameters. Init
' copies the configured source file into the working folder, opens it in Word and sets up its
' view, InitComplete records the document's paragraph count, and TestComplete restores settings,
' closes files and runs final tasks. The phases share the saved user parameters and the opened
' document, so PreInit must run before Init and Init before InitComplete. Each phase rethrows
' WindowsApplicationException unchanged, wraps any other exception with its own error number, and
' returns early with any ReadyState other than Ok.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x8304
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Set by SaveUserParameters in PreInit, then passed to SaveParamDocument in Init and to
    ''' RestoreParamDocument and RestoreUserParameters in TestComplete. It stays Nothing if PreInit
    ''' has not run.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Assigned only in Init. If InitComplete runs before a successful Init, dereferencing it
    ''' raises a NullReferenceException, which is then wrapped as an InitComplete error.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Only its ParagraphsCount is written in this class, during InitComplete.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager()

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base field pioPaths typed as Component.Paths. DirectCast throws
    ''' InvalidCastException if pioPaths holds an object of another type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Set(value As Component.Paths)
            pioPaths = value
        End Set
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
    End Property

    ''' <summary>
    ''' Tâches à effectuer au PreInit
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            '2. Vérifier la liste des applications nécessaires à la bonne exécution du composant Office
            '--------------------------------------------------------------------------------------------
            Dim Rs As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Returning here comes before the folders are emptied, so nothing is deleted when a
            ' required application is not ready. The exit trace is written here because the final
            ' FinTrace is skipped.
            If Rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Rs
            End If

            'Vider l'intégralité des dossiers du client-code avant d'effectuer tout traitement
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            '3. Appel au traitement communs
            '-------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Nothing)

            '4. Enregistrer les paramètres utilisateur
            '--------------------------------------------
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Other exceptions are wrapped so callers only receive WindowsApplicationException,
            ' with the original kept as the inner exception and the phase identified by
            ' ErrorNumber.
            Dim myError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myError.ErrorNumber = enuExceptionNumber.AU3x8304_PreInit_Error
            Trace.TraceError("Error : " & myError.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myError
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded, so the base class result then decides the
        ' readiness state.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Tâches à effectuer au Init. Si necéssaire appeler d'abord la méthode générique MyBase.Init
    ''' N'initialiser aucune variable autre que "pieOrderedTests" et "pioPaths"
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it on both the success and the
        ' failure path.
        Dim FileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try

            '1.Copier le fichier de travail source dans le répertoire de travail du plugin
            '-----------------------------------------------------------------------------

            Dim FolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            ' Both file names come from resources. The same File_DestinationName_1 key is read
            ' again when opening, so the opened path matches the copied file.
            FileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            ' The copy must finish before Documents.Open, which opens the file in the working
            ' folder rather than the source.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            '2.Opening the working file
            '-------------------------
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activation brings the opened copy to the front before the view and parameter steps
            ' that follow, none of which receive the document object.
            document.Activate()

            '3. Manage the intial view of the document
            '============================

            My.Component.Init.ManageInitialView(Paths)

            '4. Enregistrer les paramètres utilisateur
            '--------------------------------------------
            My.Component.Init.SaveParamDocument(userParameters)

            ' FinalTasks runs last, after the view is set and the document parameters are saved.
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myError.ErrorNumber = enuExceptionNumber.AU3x8304_Init_Error
            Trace.TraceError("Error : " & myError.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myError
        Finally
            FileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


    ''' <summary>
    ''' to do on InitComplete.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Captures the paragraph count of the working document as it stands once Init has
            ' opened it.
            documentManager.ParagraphsCount = document.Paragraphs.Count()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myError.ErrorNumber = enuExceptionNumber.AU3x8304_InitComplete_Error
            Trace.TraceError("Error : " & myError.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myError
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' to do on tetsComplete.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            '1. Appel aux traitements communs
            Dim rs As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            ' A non-Ok result from the common tasks ends the phase before any restore or close
            ' step runs. Only the None state triggers an extra cleanup of files in the working and
            ' source folders.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If that cleanup fails, its own state is returned. Otherwise the original
                    ' state is returned: for example, CommonTasks returning None with a cleanup
                    ' returning Ok gives the caller None.
                    Dim rs1 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                    If rs1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rs1
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            '2. Restaurer les paramètres du document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            '3. Fermer le fichier
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '4. Fermer les fichiers autres que celui créer par l'unité d'oeuvre
            'Eviter de fermer le classleur Office dans le cas ou les fichiers ouverts sont exernes aux dossiers JALRALOR
            rs = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Document parameters are restored while the working file is still open, and that file
            ' is closed before the other files. A failure from CloseOtherFiles returns before the
            ' user parameters are restored.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            '5. Restaurer les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            '6. Fermer tous les fichiers dans les dossiers JALRALOR ainsi que le classeur Office . De cette façon cela nous permettra d'avoir un environnement sain.
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
            ' Closing everything in the working and source folders comes after the user parameters
            ' are restored, so a failure here still leaves those parameters restored.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            ' Final tasks run only after every earlier close step returned Ok.
            rs = My.Component.TestComplete.FinalTasks(Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myError As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myError.ErrorNumber = enuExceptionNumber.AU3x8304_TestComplete_Error
            Trace.TraceError("Error : " & myError.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myError
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only when every helper above returned Ok.
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Error numbers assigned to the wrapped exceptions, one per phase, with consecutive values so
    ''' the failing phase can be told from the number alone.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8304_PreInit_Error = 74521521
        AU3x8304_Init_Error = 74521522
        AU3x8304_InitComplete_Error = 74521523
        AU3x8304_PreTest_Error = 74521524
        AU3x8304_Test_Error = 74521525
        AU3x8304_TestComplete_Error = 74521526
    End Enum

End Class
