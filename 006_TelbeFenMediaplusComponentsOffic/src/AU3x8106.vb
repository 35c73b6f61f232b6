Option Strict On
Option Explicit On

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions


''' <summary>Automatisation du document word afin de le mettre à jour</summary>
''' <returns>Classe AU3x8106</returns>
Partial Friend Class AU3x8106
    Inherits AssignedUnitModel


#Region "Constantes d'erreurs"

    ''' <summary>
    ''' Classe d'énumération des constantes d'erreur
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>Erreur dans la pré-initialisation de la classe</summary>
        AU3x8106_PreInit_Error = 74521260
        ''' <summary>Erreur dans l'initialisation de la classe</summary>
        AU3x8106_Init_Error = 74521261
        ''' <summary> Erreur dans l'initialisation de complete de la classe</summary>
        AU3x8106_InitComplete_Error = 74521262
        ''' <summary>Erreur dans la pré-execution de la classe</summary>
        AU3x8106_PreTest_Error = 74521263
        ''' <summary>Erreur lors de l'execution de la classe</summary>
        AU3x8106_Test_Error = 74521264
        ''' <summary> Erreur dans la post-execution de la classe</summary>
        AU3x8106_TestComplete_Error = 74521265
        ''' <summary> Erreur dans la vérification de la présence de balises QUESTION et FIN</summary>
        AU3x8106_hasTextCorrect_Error = 74521266
    End Enum

#End Region


#Region "Attributs"
    ''' <summary>Classe de gestion des paramètres utilisateurs</summary>
    ''' <requirements>Mise en place du code</requirements>
    Private userParameters As Tools.UserParameters
    ''' <summary>Application Word 'laquelle sera rattachée le document complémentaire'</summary>
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing
    Dim documentManager As Tools.DocumentManager = New Tools.DocumentManager
#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

#Region "Propriétés croisées"

    ''' <summary>
    ''' Propriété qui retourne le composant hôte.
    ''' </summary>
    ''' <history>
    ''' V1.0 - 31-10-2013 - 
    ''' Création
    ''' </history>
    Protected Shadows Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds a Paths object that is not
            ' the Word Paths type. Inside a phase, that exception is caught and wrapped with
            ' that phase's error number.
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            ' The setter writes the base field pioPaths, so this shadowing property and the
            ' base Paths always share one stored value.
            pioPaths = value
        End Set
    End Property

#End Region

#End Region

#Region "Procédures/Méthodes"

#Region "Publiques"

#Region "Initialisation du composant"

#Region "Pré-Initialisation du composant"

    '''<summary>Tâches de pré-initialisation du composant</summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>également méthode ovverride de la méthode preinit</remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path calls FinTrace: each early return, both catch blocks and the normal
        ' end. This keeps start and end traces paired, and any new return must do the same.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            'vérification que le nom de l'application est bien le bon
            Dim rdsWordCheck As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Returning here skips both emptying the working folder and saving the user
            ' parameters, so nothing on disk or in settings has changed yet.
            If (rdsWordCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rdsWordCheck
            End If

            ' Lancement d'actions communes
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            Dim strProcessName As String = Resources.ApplicationProcessName
            Dim auReference As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strProcessName, Me.Resources, auReference)

            ' sauvegarde des parametres utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch appWinException As WindowsApplicationException
            ' WindowsApplicationException is rethrown unchanged, which keeps its own error
            ' number. This catch must stay before the general one, or such errors would be
            ' rewrapped with the PreInit number.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim appWinEx As WindowsApplicationException =
                New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            appWinEx.ErrorNumber = enuExceptionNumber.AU3x8106_PreInit_Error
            Trace.TraceError("Error : " & appWinEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw appWinEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' The base PreInit is reached only when the application check was Ready and no
        ' exception occurred.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "initialisation du composant"
    ''' <summary>
    ''' Initialisation du composant pour le test
    ''' </summary>
    ''' <returns></returns>
    ''' <history>
    ''' V1.4 - 08-06-2015 - Création
    ''' </history>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        ' fleinf is declared outside the Try block so the Finally block can clear it on every
        ' exit, including a throw.
        Dim fleinf As FileInfos
        Try
            ' Création du dossier de travail
            Dim fldinf As New FolderInfos
            fldinf.SourceFolder = Me.Paths.SourceFilePath
            fldinf.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            ' Définition du nom du fichier

            fleinf = New FileInfos(Resources.GetStringValue("File_SourceName_1"),
                    Resources.GetStringValue("File_DestinationName_1"))
            ' The key File_DestinationName_1 names the copy here, the file opened below and
            ' the file PreTest looks for. All three uses must stay the same key.
            fldinf.FileInfosList.Add(fleinf)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fldinf)

            ' The copied file in the working folder is opened, not the source, so grading
            ' never alters the exercise's source file.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            CType(Me.document, Microsoft.Office.Interop.Word._Document).Activate()

            My.Component.Init.ManageInitialView(Me.Paths)
            ' userParameters is only filled by PreInit. If PreInit returned early or did not
            ' run, Nothing is passed here and later to the restore steps in TestComplete.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch appWindsowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim appWinEx As WindowsApplicationException =
                New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            appWinEx.ErrorNumber = enuExceptionNumber.AU3x8106_Init_Error
            Trace.TraceError("Error : " & appWinEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw appWinEx
        Finally
            fleinf = Nothing
        End Try

        ' Tâches communes
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        ' The base Init runs only after the copy, open and initial view steps all succeeded.
        Return MyBase.Init()

    End Function

#End Region

#Region "Pré-execution du composant"

    '''<summary>Tâches de pré-appel de la méthode d'execution du composant,utilisées pour initialiser le composant</summary>
    '''<returns>ReadyState</returns>
    '''<remarks>également méthode ovverride de la méthode pretest</remarks>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' Lancement d’actions communes en cliquant OK pour le viewincorrect
            Dim rdsPreTest As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If rdsPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdsPreTest
            End If
            ' The application is brought to the front before the document is looked up and its
            ' activity checked.
            My.Component.ApplicationManager.Activate()

            'Récupération et activation du document
            rdsPreTest =
            My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If rdsPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdsPreTest
            End If

            ' Vérification afin de savoir si le document est actif
            rdsPreTest = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If rdsPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdsPreTest
            End If

            'vérification du viweincorrect
            rdsPreTest = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If rdsPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdsPreTest
            End If

            ' Vérification de l’existence des signets
            rdsPreTest = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01", "s01", "s02", "s03", "s04"})
            If rdsPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdsPreTest
            End If

            'Vérification de l’existence des éléments QUESTION et FIN dans le document
            rdsPreTest = Me.hasTextCorrect(Me.Resources, Me.document)
            If rdsPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rdsPreTest
            End If

            ' On ne sauvegarde pas le document à cet endroit dans le pré-test car on a constaté par ailleurs   
            ' qu'il ne le faisait pas à d'autres endroits.
            ' Pour bien faire, ça serait même à sauvegarder dans le test.

        Catch appWinException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim appWinEx As WindowsApplicationException =
            New WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            appWinEx.ErrorNumber = enuExceptionNumber.AU3x8106_PreTest_Error
            Trace.TraceError("Error " & appWinEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw appWinEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' The base PreTest runs only when every check above returned Ready.
        Return MyBase.PreTest()


    End Function

#End Region


#Region "Post-execution du composant"

    ''' <summary>
    ''' Tâches de post-exécution du composant à executer avant le vidage des dossiers de travail
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <history>
    ''' V2.1 - 08-08-2015 - 
    ''' Création
    ''' </history>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' Lancement d'actions communes avant la gestion de la sauvegarde des fichiers
            Dim rsFiles As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(
                Me.Resources, False)
            If (rsFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Only an IncorrectFromBusinessRules result closes the files in the working
                ' folders before returning. Any other non-Ready result returns at once and
                ' leaves them open. If that closing fails, its state is returned in place of
                ' rsFiles.
                If (rsFiles.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    ' rekuperation de fichier sources non enregistrés
                    Dim rsCloseFiles As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(
                        Me.Paths.WorkingFolder(Me.Resources),
                        Me.Paths(Me.Resources, False),
                        Me.Resources)
                    If (rsCloseFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return rsCloseFiles
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsFiles
            End If

            ' Restauration des paramètres du document
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            ' Fermeture des documents cibles
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture de tous les fichiers des autres applications
            rsFiles = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (rsFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsFiles
            End If

            ' Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)
            ' After the user parameters are restored, any file still open in either working
            ' folder is closed.
            rsFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources),
                Me.Paths(Me.Resources, False), Me.Resources)
            If (rsFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rsFiles
            End If

            ' Appel des tâches communes
            rsFiles = My.Component.TestComplete.FinalTasks(Resources)
            If (rsFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsFiles
            End If

        Catch appWinException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim appWinEx As WindowsApplicationException =
                New WindowsApplicationException(
                    "Une erreur est survenue durant la phase du testcomplete de la classe : " &
                    Me.GetType.ToString(), ex)
            appWinEx.ErrorNumber = enuExceptionNumber.AU3x8106_TestComplete_Error
            Trace.TraceError("Error : " & appWinEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw appWinEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' The base TestComplete runs only when every closing and restoring step returned
        ' Ready.
        Return MyBase.TestComplete()
    End Function


#End Region

#End Region

#End Region

#End Region

#Region "Members"
#End Region


    ''' <summary>
    ''' Vérifie que les éléments QUESTION et FIN du fichier d'exercice sont toujours dans le
    ''' document ; sinon l'unité doit être recommencée.
    ''' </summary>
    Private Function hasTextCorrect(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document) As ReadyState
        Dim messageBoxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType().ToString, "hasTextCorrect")
        Try
            Dim text As String = document.Content.Text
            If Not text.Contains("QUESTION") OrElse Not text.Contains("FIN") Then
                messageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
                messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning
                TraceHelp.FinTrace(Me.GetType().ToString, "hasTextCorrect", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
            End If
            TraceHelp.FinTrace(Me.GetType().ToString, "hasTextCorrect", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "hasTextCorrect")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la vérification des balises QUESTION et FIN de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8106_hasTextCorrect_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "hasTextCorrect")
            Throw err
        End Try
    End Function

End Class
