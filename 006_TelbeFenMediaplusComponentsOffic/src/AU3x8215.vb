' Drives one assigned exercise unit in Word through the base model's lifecycle: PreInit checks the
' application, empties a working folder and saves the user's settings; Init copies the source file
' into the working folder, opens the copy and sets the initial view; PreTest checks that the
' document is open, active, correctly viewed and holds the bookmark e01; TestComplete restores the
' settings and closes the files. The saved userParameters and the opened document are fields
' shared across these calls, so PreInit must run before Init, and Init before PreTest. Each phase
' brackets its work with start and end trace calls and, on success, returns the base class's
' result. Unexpected errors are wrapped with a phase-specific number, while
' WindowsApplicationException passes through unchanged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class AU3x8215
    Inherits AssignedUnitModel


#Region " Members "

    ''' <summary>
    ''' One error number per lifecycle phase, written to ErrorNumber on the wrapped exception so
    ''' that a logged failure can be traced to its phase; the values are consecutive, counting up
    ''' from the PreInit code.
    ''' </summary>
    Private Enum enuExceptionNumber
        '** --------------------------------------------------------------------------
        '** Custom exception types
        '** --------------------------------------------------------------------------
        AU3x8215_PreInit_Error = 74521456
        AU3x8215_Init_Error = 74521457
        AU3x8215_InitComplete_Error = 74521458
        AU3x8215_PreTest_Error = 74521459
        AU3x8215_Test_Error = 74521460
        AU3x8215_TestComplete_Error = 74521461
    End Enum

    ''' <summary>
    ''' Filled only by PreInit from the client's initial state. Init passes it to SaveParamDocument,
    ''' and TestComplete passes it to RestoreParamDocument and RestoreUserParameters, so it is still
    ''' Nothing if PreInit did not reach its last step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    Private documentManager As New Tools.DocumentManager

    ''' <summary>
    ''' Set by Init to the working copy opened in Word and handed to PreTest's checks; it stays
    ''' Nothing until Init reaches the Open call.
    ''' </summary>
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths, which supplies the source path, the working folder and the working-file
    ''' paths used by Init, PreTest and TestComplete.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    '************************************************************************************************************
    'Function     : PreInit
    'Description  : Fonction de préinitialisation, satge 1
    '               Cette fonction validera que certaines informations sont présentes chez l'utilisateur
    '               avant de prendre en main le module.
    '************************************************************************************************************
    Public Overrides Function PreInit() As ReadyState

        ' Every exit from this method, including the early return and both Catch branches, calls
        ' FinTrace, so each DebutTrace stays paired with an end trace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'validation de l'application concernée
            Dim ResultAction As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' An invalid application stops PreInit before the folder is emptied or the settings
            ' are saved, and the caller gets the validator's ReadyState instead of the base
            ' result.
            If ResultAction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ResultAction
            End If

            'vide le répertoire de travail (lib)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            'traces communes a tous les modules
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'récupère l'état initial du poste client
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ExcpWnd As WindowsApplicationException
            ' This branch sits before the general Exception branch so that an error already
            ' wrapped by a lower layer keeps its own number; swapping the two Catch blocks would
            ' wrap it a second time.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch Excp As Exception
            Dim WindowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Excp)
            WindowsAppException.ErrorNumber = enuExceptionNumber.AU3x8215_PreInit_Error
            Trace.TraceError("Error : " + WindowsAppException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WindowsAppException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded; the phase result then comes from the base model.
        Return MyBase.PreInit

    End Function

    '************************************************************************************************************
    'Function     : Init
    'Description  : Fonction d'initialisation, satge 1
    '               Cette fonction permettra de réliser les premièrs traitements avant la manipulation par
    '               l'utilisateur.
    '               • Ouverture des fichiers ou automatismes,
    '               • Positionnement de la vue initiale
    '************************************************************************************************************
    Public Overrides Function Init() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so that the Finally block can clear it on both success and
        ' failure.
        Dim stcFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            Dim stcFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            stcFolderInfos.SourceFolder = Paths.SourceFilePath
            stcFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            ' Copies a single file, and both the source name and the destination name come from
            ' resources, so the copy can carry a different name in the working folder.
            stcFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            stcFolderInfos.FileInfosList.Add(stcFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(stcFolderInfos)

            ' Opens the copy, not the source, by rebuilding its path from the same
            ' File_DestinationName_1 key; PreTest rebuilds the path the same way, so the key must
            ' stay the same in all three places.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            document.Activate()
            My.Component.Init.ManageInitialView(Paths)
            ' Receives the settings saved by PreInit, so Init depends on a PreInit that completed
            ' successfully.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ExcpWnd As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch Excp As Exception
            Dim WindowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Excp)
            WindowsAppException.ErrorNumber = enuExceptionNumber.AU3x8215_Init_Error
            Trace.TraceError("Error : " + WindowsAppException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WindowsAppException

        Finally
            stcFileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    '************************************************************************************************************
    'Function     : InitComplete
    'Description  : Fonction d'initialisation, satge 2
    '               Cette fonction permet de finaliser les préparatifs pour le test
    '               L'utilisateur poura ainsi s'auto-évaluer
    '************************************************************************************************************
    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch ExcpWnd As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch Excp As Exception
            ' The message text matches Init's, so only the InitComplete error number tells the two
            ' phases apart in the log.
            Dim WindowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Excp)
            WindowsAppException.ErrorNumber = enuExceptionNumber.AU3x8215_InitComplete_Error
            Trace.TraceError("Error : " + WindowsAppException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WindowsAppException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' The phase adds no work of its own here, and its result comes from the base model.
        Return MyBase.InitComplete

    End Function

    '************************************************************************************************************
    'Function     : PreTest
    'Description  : Fonction de pré-test avant validation
    '               Permet de vérifier que les conditions sont correctes pour lancer le test
    '               Par exemple : vérifier que tel signet, variable ... existe
    '************************************************************************************************************
    Public Overrides Function PreTest() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' The checks run in a fixed order, and the first ReadyState that is not Ok is returned
            ' at once, so each later check runs only when the earlier ones pass; for example, a
            ' failed document lookup stops PreTest before the view or the bookmark is checked.
            Dim ResultAction As ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If ResultAction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultAction
            End If

            My.Component.ApplicationManager.Activate()

            ' Uses the document field set by Init and the same working-file path that Init opened.
            ResultAction = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ResultAction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultAction
            End If

            ResultAction = My.Component.PreTest.IsDocumentActive(Resources, document)
            If ResultAction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultAction
            End If

            ResultAction = My.Component.PreTest.ViewIncorrect(Resources)
            If ResultAction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultAction
            End If

            ' The exercise requires the bookmark e01 in the working document; the array argument
            ' allows several names to be checked in one call.
            ResultAction = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            If ResultAction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultAction
            End If

        Catch ExcpWnd As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch Excp As Exception
            Dim WindowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Excp)
            WindowsAppException.ErrorNumber = enuExceptionNumber.AU3x8215_PreTest_Error
            Trace.TraceError("Error : " + WindowsAppException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WindowsAppException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    '************************************************************************************************************
    'Function     : TestComplete
    'Description  : Fonction de post test après validation de l'apprenant
    '               Cette fonction sera utilisée pour contrôleur que le résultat attendu à bien eu lieu :
    '               Par exemple : 
    '               • positionnement du curseur à un endroit, 
    '************************************************************************************************************
    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' When CommonTasks returns None, the files in the working folders are closed before
            ' returning, and if that close also fails, its result replaces the one from
            ' CommonTasks. Any other state that is not Ok is returned without closing anything.
            ' For example, None followed by an Ok close returns the None result.
            Dim ResultAction As ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If ResultAction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If ResultAction.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim ResultClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If ResultClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ResultClose
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ResultAction
            End If

            ' Runs while the working file is still open, because CloseWorkingFile comes right
            ' after it; this call and RestoreUserParameters both use the settings that PreInit
            ' saved.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Unlike CloseWorkingFile, this call's result is checked, and a failure stops the
            ' method before the user's parameters are restored.
            ResultAction = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ResultAction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ResultAction
            End If

            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The same folder cleanup used on the None path above, run here after the user's
            ' settings have been restored.
            ResultAction = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If ResultAction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ResultAction
            End If

            ' Reached only after every earlier checked close and restore step has returned Ok.
            ResultAction = My.Component.TestComplete.FinalTasks(Resources)
            If ResultAction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ResultAction
            End If

        Catch ExcpWnd As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch Excp As Exception
            ' Any unexpected error in the cleanup sequence leaves the remaining steps undone and
            ' surfaces under the TestComplete number.
            Dim WindowsAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Excp)
            WindowsAppException.ErrorNumber = enuExceptionNumber.AU3x8215_TestComplete_Error
            Trace.TraceError("Error : " + WindowsAppException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WindowsAppException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

End Class
