''' <summary>
''' Prepares the Word exercise. PreInit checks the application, empties the Jalralor folder,
''' ends the application process and saves the user's settings. Init copies and opens the
''' exercise document. PreTest checks the document before each test. TestComplete closes the
''' files and restores the settings.
''' </summary>
Friend Class AU3x8306
    Inherits AssignedUnitModel

#Region "Enumeration - AU3x8306 - ExceptionNumber"

    ' Enumération contenant les numéros des exceptions levées par la classe
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' Values after the first are implicit and count up by one, so Init_Error is 74521534
        ''' and TestComplete_Error is 74521538, as the XML comments state. Inserting or
        ''' reordering a member shifts every later number.
        ''' </summary>
        AU3x8306_PreInit_Error = 74521533
        AU3x8306_Init_Error
        AU3x8306_InitComplete_Error
        AU3x8306_PreTest_Error
        AU3x8306_Test_Error
        AU3x8306_TestComplete_Error

    End Enum

#End Region

#Region "Declaration of domain - UserParameters - DocumentManager - Document"
    ''' <summary>
    ''' Filled only when PreInit reaches SaveUserParameters. If PreInit returns early it stays
    ''' Nothing, and Init and TestComplete still pass it on as it stands.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    Private documentManager As New Tools.DocumentManager

#End Region

#Region "Declaration - DialogBox"
    ''' <summary>
    ''' Set on each PreTest and TestComplete call. It records whether Find/Replace was open so
    ''' PreTest can reopen it after the common tasks.
    ''' </summary>
    Private isFindReplaceDBoxOpened As Boolean
    Private dialogBox As Tools.DialogBox
#End Region

#Region "Accessors - AU3x8306 - GUID - Paths"

    'Cet accessor permet de stocker un GUID spécifique à la classe.
    Public Overloads Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property


    'Cet accesor permet de stocker un chemin spécifique à la classe, Paths contient déjà un certain nombre de chemin d'accès 
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Casts the base pioPaths to Component.Paths. If the base holds any other type,
            ' CType throws.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Overridable Methods - PreInit - Init - PreTest - Test - TestComplete"

    ''' <summary>
    ''' Méthode exécutée avant le lancement de toute l'application PREINIT
    ''' </summary>
    ''' <returns>L'état de la non préparation à l'activation de la classe</returns>
    ''' <exception cref="TelbeFen.Common.Exceptions.WindowsApplicationException">
    ''' 74521533 : Une erreur applicative est survenue durant la phase de pré - initialisation de la classe
    ''' </exception>
    Public Overrides Function PreInit() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' A non-ready application returns here before anything is changed: the folder is
            ' not emptied, the process is left running, and no settings are saved.
            Dim oReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            'Vide le répertoire Jalralor
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            'Tue process Application
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)
            'Sauvegarde User Parameters
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch eAppEx As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A WindowsApplicationException is rethrown as it is, so its own ErrorNumber and
            ' stack trace are kept. Any other exception is wrapped with this class's number.
            Throw

        Catch ex As Exception

            Dim eAppEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU3x8306_PreInit_Error
            Trace.TraceError("Error : " & eAppEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw eAppEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The trace is closed on every path before the base phase runs, so each DebutTrace is
        ' matched by exactly one FinTrace.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Cette méthode est exécutée avant les méthodes 'PreTest() et 'Test() afin de vérifier que tout est fin prêt pour le test.
    ''' </summary>
    ''' <returns>L'état de la non préparation du test</returns>
    ''' <exception cref="TelbeFen.Common.Exceptions.WindowsApplicationException">
    ''' 74521534 : Une erreur applicative est survenue durant la phase d'initialisation. 
    ''' </exception>
    Public Overrides Function Init() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            'On copie dans le répertoire de travail le fichier contenant l'Unité Affectée.
            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            With oFolderInfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.WorkingFolder(Resources)
            End With
            ' The destination name from "File_DestinationName_1" is read again to open the
            ' copy here and to locate it in PreTest. All three uses must point to the same
            ' file.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))


            oFolderInfos.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Récupérer Document
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The document is activated before the view is set up, because ManageInitialView
            ' is given only Paths and not the document.
            document.Activate()

            'Gérer la vue initiale
            My.Component.Init.ManageInitialView(Paths)
            'Sauvegarder le fichier de paramétrage office
            My.Component.Init.SaveParamDocument(userParameters)

            'Mise en page e sécurisation
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch eAppEx As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim eAppEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU3x8306_Init_Error
            Trace.TraceError("Error : " & eAppEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw eAppEx

        Finally
            ' Runs on every exit path, including rethrows.
            oFileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            'Vérification et fermeture eventuelle de la boite de dialogue de recherche/ remplacement de MS Word 
            dialogBox = New Tools.DialogBox
            ' The Find/Replace box is closed before the common tasks. It is reopened only once
            ' the application window is active again. If CommonTasks returns a non-ready
            ' state, the box stays closed.
            isFindReplaceDBoxOpened = dialogBox.isFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            If isFindReplaceDBoxOpened Then
                dialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If

            'Tâches communes
            Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Rendre active la fenetre du logiciel
            My.Component.ApplicationManager.Activate()

            'Réaffiche la boite Replace si elle a été fermée
            If isFindReplaceDBoxOpened Then
                ' This is Word's built-in command for the Replace dialog. It runs after
                ' ApplicationManager.Activate so that the dialog opens over the application
                ' window.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ReplaceDialog")
            End If

            'Vérifier Document
            oReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Activer Document
            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If


            'Vérifier Vue
            oReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Verifier présence du tabulation avant le numéro de paragraphe
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Verifier l'existence des signets 
            oReadyState = My.Component.PreTest.BookmarkExists(Resources, document, {"e01", "s01"})
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If


        Catch eAppEx As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim eAppEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU3x8306_PreTest_Error
            Trace.TraceError("Error : " & eAppEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw eAppEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")


        Return MyBase.PreTest()


    End Function

    ''' <summary>
    ''' Cette méthode est automatiquement exécutée après le déroulement du test. Elle doit permettre de remettre le système dans l'état exacte où il était
    ''' avant le lancement de la classe. C'est ici que l'on restitue les paramètres de l'utilisateur, ses préférences, la suppression des fichiers temporaires...)
    ''' </summary>
    ''' <exception cref="TelbeFen.Common.Exceptions.WindowsApplicationException">
    ''' 74521538 : Une erreur applicative est survenue durant la phase du post traitement.
    ''' </exception>
    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try


            'Vérification et fermeture eventuelle de la boite de dialogue de recherche/ remplacement de MS Word 
            dialogBox = New Tools.DialogBox
            isFindReplaceDBoxOpened = dialogBox.isFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            If isFindReplaceDBoxOpened Then
                dialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If

            'Tâches communes
            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                ' Only a FatalError closes the files in the working and Jalralor folders
                ' before returning. If that close fails, its state is returned instead of the
                ' original one. Any other non-ready state returns at once, with nothing closed
                ' and no settings restored.
                If oReadyState.ReadyState = ReadyState.enuReadyState.None Then
                    ' The working folder and the Jalralor folder are both passed, so files
                    ' left open in either are closed.
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If oCloseReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oCloseReadyState
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If


            'Restituer Paramétrage document
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            'Fermer fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'Restituer User Parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If


            oReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If



        Catch eAppEx As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            Dim eAppEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU3x8306_TestComplete_Error
            Trace.TraceError("Error : " & eAppEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw eAppEx

        Finally
            ' The dialog helper is cleared only here. PreTest keeps its instance until the
            ' next call replaces it.
            dialogBox = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")


        Return MyBase.TestComplete()


    End Function

#End Region


End Class
