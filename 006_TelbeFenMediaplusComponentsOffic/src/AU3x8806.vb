' Runs one Word-based assigned unit through the lifecycle phases inherited from AssignedUnitModel.
' PreInit validates the environment, empties the source folder and stores userParameters. Init
' copies a resource-named file into the working folder and opens that copy as the document field.
' PreTest and TestComplete then work on that document and those parameters, so the phases must run
' in the order PreInit, Init, PreTest, TestComplete. Each phase returns the first non-Ok
' ReadyState it receives, otherwise returns the base result, and wraps unexpected exceptions in a
' WindowsApplicationException carrying a phase-specific error number.
Imports Microsoft.Office.Interop.Word

Imports Exceptions = TelbeFen.Common.Exceptions
Imports PluginBase = TelbeFen.Mediaplus.Client.Plugin.Base
Imports WordComponent = TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports MM = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports Tools = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports IT = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.Init
Imports TC = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete

Friend Class AU3x8806
    Inherits AssignedUnitModel

#Region "Enumérations"
    ''' <summary>
    ''' Each phase's generic exception handler stamps its wrapper with one of these numbers. For
    ''' example, an IOException during the file copy in Init surfaces as a
    ''' WindowsApplicationException with ErrorNumber 74522048. The values are consecutive from
    ''' 74522047, so a new entry should not reuse one.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8806_PreInit_Error = 74522047
        AU3x8806_Init_Error = 74522048
        AU3x8806_InitComplete_Error = 74522049
        AU3x8806_PreTest_Error = 74522050
        AU3x8806_Test_Error = 74522051
        AU3x8806_TestComplete_Error = 74522052
    End Enum
#End Region

#Region " Variables propres "
    ' Paramètre récupéré de l’environnement
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Assigned by Init to the opened working copy and passed to the PreTest checks; it stays
    ''' Nothing if PreTest runs without a successful Init.
    ''' </summary>
    Private document As Document = Nothing

    ' Le gestionnaire de document
    Private documentManager As Tools.DocumentManager

#End Region

#Region "Constructor"
    Public Sub New()
        Me.documentManager = New Tools.DocumentManager
    End Sub
#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths field typed as WordComponent.Paths. DirectCast throws
    ''' InvalidCastException if pioPaths holds any other type. Because the property is Shadows
    ''' rather than Overrides, base-class code reading Paths still sees the base declaration.
    ''' </summary>
    Protected Shadows Property Paths() As WordComponent.Paths
        Get
            Return DirectCast(pioPaths, WordComponent.Paths)
        End Get
        Set(ByVal value As WordComponent.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes surchargées"

#Region "PreInit"

    ''' <summary>
    ''' Stops at the first failing check. Only after the application is validated does it empty the
    ''' source folder, run the common tasks and capture userParameters, which Init and TestComplete
    ''' later depend on.
    ''' </summary>
    Public Overrides Function PreInit() As PluginBase.AssignedUnit.ReadyState
        'Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), NameOf(PreInit))
        Try
            Dim oReadyState As PluginBase.AssignedUnit.ReadyState

            ' --------   Vérifier l’environnement de l’application -------
            ' Vérification du type d’application (ajout, modification ...)
            oReadyState = MM.PreInit.IsValidApplication(Resources)

            ' Any state other than Ok, including one that needs validation, is handed back
            ' unchanged. The folder is then not emptied, and userParameters keeps whatever value
            ' it had.
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreInit))
                PreInit = oReadyState
                Exit Function
            End If

            '-------------------------------------------------------------
            ' Vider le dossier source Jalralor
            PluginBase.Component.FileSystem.EmptyTheFolder(Me.Paths.SourceFolder(Resources))

            '   Effectue les tâches communes à tous les preinit de Word
            MM.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarder les paramètres lies à Word
            userParameters = MM.PreInit.SaveUserParameters(Resources)

        Catch wae As Exceptions.WindowsApplicationException
            'Trace de fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreInit))
            'Relance de l'erreur
            Throw
        Catch ex As Exception
            ' Exceptions other than WindowsApplicationException are wrapped so callers receive one
            ' exception type. The original exception is kept as the inner exception, the wrapper
            ' is logged through Trace.TraceError, and the end trace is written before the throw,
            ' so every exit path closes the trace opened at the start.
            Dim aueEx As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " &
             Me.GetType().ToString(), ex)
            aueEx.ErrorNumber = enuExceptionNumber.AU3x8806_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", aueEx.ToString))
            'Trace de fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreInit))
            'Relance de l’exception 
            Throw aueEx
        End Try

        'Trace de fin
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreInit))

        ' Reached only when every step succeeded, so the final state comes from the base
        ' implementation.
        Return MyBase.PreInit

    End Function
#End Region

#Region "Init"

    ''' <summary>
    ''' Works on a copy rather than the source. The file named by the resource File_SourceName_1 is
    ''' copied from SourceFilePath into the working folder under File_DestinationName_1, and that
    ''' copy is opened and activated in Word before the view and document settings are applied.
    ''' </summary>
    Public Overrides Function Init() As PluginBase.AssignedUnit.ReadyState
        ' Trace de début
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), NameOf(Init))

        Dim sFileInfosDestination As PluginBase.Component.FileInfos

        Try
            Dim folderInfos As New PluginBase.Component.FolderInfos With {
                .SourceFolder = Me.Paths.SourceFilePath,
                .DestinationFolder = Me.Paths.WorkingFolder(Resources)}

            ' The destination name read here is read again to build the working file path when
            ' opening and in PreTest, so both uses depend on the same resource key.
            sFileInfosDestination = New PluginBase.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(sFileInfosDestination)
            PluginBase.Component.FileSystem.FileCopy(folderInfos)

            ' The path is built from WorkingFolder and the destination name, matching the target
            ' of the copy just made. If the copy failed, the exception has already left the Try
            ' block before this line runs.
            document = MM.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            document.Activate()

            '   Mettre la présentation en mode page
            IT.ManageInitialView(Paths)

            '   Sauvegarder les paramètres lies au document
            IT.SaveParamDocument(userParameters)

            IT.FinalTasks(Resources, Paths)

        Catch oBusinessException As Exceptions.WindowsApplicationException
            'Trace de fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(Init))
            'Relance de l’exception 
            Throw
        Catch oException As Exception
            Dim oAUException As New Exceptions.WindowsApplicationException(
            "Une erreur est survenue durant la phase d'initialisation de la classe : " &
             Me.GetType().ToString(), oException)
            oAUException.ErrorNumber = enuExceptionNumber.AU3x8806_Init_Error
            Trace.TraceError(String.Concat("Error : ", oAUException.ToString))
            'Trace de fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(Init))
            'Relance de l’exception 
            Throw oAUException
        Finally
            ' Runs on success and on both exception paths, after the catch blocks have already
            ' written their end trace.
            sFileInfosDestination = Nothing
        End Try

        'Trace de fin
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(Init))
        ' Only reached when no exception occurred; Init has no early non-Ok return of its own.
        Return MyBase.Init()

    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs a fixed sequence of checks that each yield a ReadyState and returns the first one that
    ''' is not Ok. Later checks therefore assume the earlier ones passed; for example, the bookmark
    ''' check runs only once the document has been retrieved and found active.
    ''' </summary>
    Public Overrides Function PreTest() As PluginBase.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), NameOf(PreTest))

        Try
            Dim oReadyState As PluginBase.AssignedUnit.ReadyState

            '   --- Exécuter le Pretest commun à tous les types d’assemblage ---------
            oReadyState = MM.PreTest.CommonTasks(Resources, False)
            ' Si l’état du Pretest commun est erreur ou nécessitant une validation
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                PreTest = oReadyState
                Exit Function
            End If
            ' Placed after the common checks, so the application is activated only when those
            ' checks returned Ok.
            MM.ApplicationManager.Activate()

            ' --------- Récupérer le document suivant -------
            oReadyState = MM.PreTest.GetDocument(Resources, document, Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' The same working file path as in Init is rebuilt here from File_DestinationName_1,
            ' together with the document field set by Init.
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                PreTest = oReadyState
                Exit Function
            End If

            ' --------- Vérifier que le document est actif -------
            oReadyState = MM.PreTest.IsDocumentActive(Resources, document)
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                PreTest = oReadyState
                Exit Function
            End If

            ' --------- Vérification de la vue du document -------
            oReadyState = MM.PreTest.ViewIncorrect(Resources)
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                PreTest = oReadyState
                Exit Function
            End If

            ' All three bookmark names are passed in one call, and its single ReadyState decides
            ' whether PreTest continues.
            oReadyState = MM.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01", "t01"})
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                PreTest = oReadyState
                Exit Function
            End If


        Catch oBusinessException As Exceptions.WindowsApplicationException
            'Trace de fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
            Throw
        Catch oException As Exception
            Dim oAUException As New Exceptions.WindowsApplicationException(
            "Une erreur est survenue durant la phase de pré-test de la classe : " &
             Me.GetType().ToString(), oException)
            oAUException.ErrorNumber = enuExceptionNumber.AU3x8806_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oAUException.ToString))
            'Trace de fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
            'Relance de l’exception 
            Throw oAUException
        End Try

        'Trace de fin
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
        Return MyBase.PreTest

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Undoes what the earlier phases set up. It restores the document parameters, closes the
    ''' working file and the other files, restores the userParameters saved in PreInit, closes all
    ''' files in the working and source folders, then runs the final tasks. A non-Ok state from any
    ''' checked step stops the sequence and is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As PluginBase.AssignedUnit.ReadyState
        ' Tracer le début
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), NameOf(TestComplete))

        Try
            Dim readyState As PluginBase.AssignedUnit.ReadyState

            '=============================================================
            '   effectuer le Testcomplete commun à tous les types d’AU Word
            readyState = TC.CommonTasks(Resources, False)
            If readyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks gets extra cleanup. Files in the working and
                ' source folders are still closed, and a failure there replaces None as the
                ' returned state; otherwise None itself is returned.
                If readyState.ReadyState = PluginBase.AssignedUnit.ReadyState.EnuReadyState.None Then
                    '   Fermer tous les fichiers d'Jalralor
                    Dim reaystate1 = TC.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.SourceFolder(Resources), Me.Resources)
                    ' Returning this state hides the None from the common tasks, so the caller
                    ' sees the closing failure instead.
                    If reaystate1.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
                        Return reaystate1
                    End If
                End If
                'Trace de fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
                ' Any non-Ok state, including None once its cleanup succeeded, skips parameter
                ' restoration and the remaining closing steps.
                Return readyState
            End If
            '
            '   Restaurer les paramètres du document
            TC.RestoreParamDocument(userParameters)

            '   Fermer le fichier de travail
            TC.CloseWorkingFile(Resources, 1)

            '   fermer tous les fichiers autres que le fichier d’exercice
            readyState = TC.CloseOtherFiles(Resources)
            ' The user parameters are restored only after the other files closed successfully. A
            ' failure here returns before RestoreUserParameters runs.
            If readyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
                Return readyState
            End If

            '   Restaurer les paramètres de l’utilisateur
            TC.RestoreUserParameters(userParameters)

            '   Fermer tous les fichiers d’Jalralor
            readyState = TC.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.SourceFolder(Resources), Me.Resources)
            ' The closing call also runs in the None branch above, but on this path it comes after
            ' the user parameters are restored.
            If readyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
                Return readyState
            End If

            'Exécuter les tâches finales propres a chaque type d’UnitCommands
            readyState = TC.FinalTasks(Resources)
            ' Final tasks run last, so their failure state is returned after all files have
            ' already been closed.
            If readyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
                Return readyState
            End If
        Catch ex1 As Exceptions.WindowsApplicationException
            'Tracer la fin en cas d'erreur
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
            ' Application exceptions pass through unchanged, keeping whatever ErrorNumber they
            ' already carry, and only the end trace is added.
            Throw
        Catch ex2 As Exception
            ' lever l'exception 
            Dim AuEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex2)
            AuEx.ErrorNumber = enuExceptionNumber.AU3x8806_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", AuEx.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
            Throw AuEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
        ' Reached only when every checked step returned Ok; the result of the base implementation
        ' becomes the phase result.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
