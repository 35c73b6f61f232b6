' Runs one Word exercise through the phases PreInit, Init, InitComplete, PreTest and TestComplete,
' and each phase ends by returning the base class result. PreInit stores the user parameters, Init
' copies and opens the working document, and InitComplete records that document's theme
' properties. PreTest then checks the document and reads all three fields, and TestComplete
' restores the parameters and closes files. The fields are only filled by earlier phases, so the
' phases must run in that order. Every phase and the private check pass on a
' WindowsApplicationException unchanged, and they wrap any other exception in one that carries
' that method's own error number.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Word


Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component

''' <summary>
''' Assigned unit whose pass condition combines shared checks from My.Component with one local rule:
''' the document must hold exactly one shape.
''' </summary>
Class AU3x8604
    Inherits AssignedUnitModel


#Region "Déclaration des enumerations"
    ' Regroupe les numéros d'erreur utilisés dans cette classe
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each value is assigned to ErrorNumber by exactly one method's catch block, so a logged
        ''' error names the method that failed.
        ''' </summary>
        AU3x8604_PreInit_Error = 74521830
        AU3x8604_Init_Error = 74521831
        AU3x8604_InitComplete_Error = 74521832
        AU3x8604_PreTest_Error = 74521833
        AU3x8604_Test_Error = 74521834
        AU3x8604_TestComplete_Error = 74521835
        AU3x8604_isPreTest604Ok_Error = 74521837

    End Enum
#End Region

#Region "Declaration des variables"
    ''' <summary>
    ''' Set by PreInit and read by Init (SaveParamDocument) and TestComplete (RestoreParamDocument,
    ''' RestoreUserParameters); it stays Nothing if PreInit returned early or failed.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init; InitComplete and PreTest dereference it, so calling them before a successful
    ''' Init raises an error that gets wrapped.
    ''' </summary>
    Private document As Document = Nothing
    ''' <summary>
    ''' Theme snapshot taken in InitComplete from the freshly opened document and handed to
    ''' isCorrectTheme in PreTest as the reference to compare against.
    ''' </summary>
    Private initThemeProperties As Array
#End Region

#Region "Declaration des proprietes"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the inherited pioPaths field, cast with CType to this component's Paths
    ''' type so its WorkingFolder, WorkingFile and SourceFilePath members are reachable.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Declaration des methodes"
    ''' <summary>
    ''' Checks the application, then empties the working folder, runs the common tasks and saves the
    ''' user parameters; the base PreInit is only reached when all of these succeed.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim myReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(resources)
            ' Any non-Ok state from the application check is returned as is, before the folder is
            ' emptied or parameters are saved, so userParameters keeps its previous value.
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReadyState
            End If


            'On vide les dossiers clients 
            Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(resources, False))

            'Réalise toutes les actions de sauvegarde 
            ' - conserve tous les processus ouverts
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources, Nothing)


            'Récupération des paramètres de l'utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(resources)

        Catch ex As WindowsApplicationException   'Exception deja catchée
            ' A bare Throw keeps the stack trace and the ErrorNumber already set by the code that
            ' raised it.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception 'Nouvelle exception
            ' Any other failure is wrapped once here with this phase's number; later catch blocks
            ' then treat it as already handled.
            Dim baseExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            baseExc.ErrorNumber = enuExceptionNumber.AU3x8604_PreInit_Error
            Trace.TraceError("Error : " & baseExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw baseExc

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result, not a fixed Ok, is returned so the base class keeps the final say on
        ' readiness.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Copies the exercise file into the working folder, opens and activates it in Word, then
    ''' applies the initial view and saves the document parameters.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside Try so the Finally block can clear it on both the success and the
        ' failure path.
        Dim fileInfos As Base.Component.FileInfos
        Try

            'Copie du fichier du dossier "source du fichier" vers "dossier_travail*" 
            Dim foldersInfo As New Base.Component.FolderInfos
            With foldersInfo
                .SourceFolder = Paths.SourceFilePath
                ' WorkingFolder is called here without the False argument that PreInit passes, and
                ' TestComplete later closes files in both of these folder variants.
                .DestinationFolder = Paths.WorkingFolder(resources)
            End With

            ' The destination name from File_DestinationName_1 is also used in PreTest to rebuild
            ' the working file path, so the two must stay in step.
            fileInfos = New Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            foldersInfo.FileInfosList.Add(fileInfos)

            Base.Component.FileSystem.FileCopy(foldersInfo)

            'Ouverture du fichier 
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")))
            ' The document is activated right after opening, before the initial view and parameter
            ' steps below run.
            document.Activate()

            'Réalise les actions d'initialisation 
            ' - mise en page du document et positionnement du curseur
            ' - sauvegarde les paramètres du document
            My.Component.Init.ManageInitialView(Paths)
            ' Uses the userParameters captured in PreInit; those steps must not be reordered.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(resources, Paths)


        Catch ex As WindowsApplicationException   'Exception deja catchée
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception 'Nouvelle exception
            Dim baseExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            baseExc.ErrorNumber = enuExceptionNumber.AU3x8604_Init_Error
            Trace.TraceError("Error : " & baseExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw baseExc

        Finally
            ' Clears only the local reference; the copied file and the opened document stay in
            ' place for later phases.
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Records the theme of the document opened in Init so PreTest can compare against it once the
    ''' exercise is done.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        ' Created before Try, so a failure in its constructor escapes without the trace end and
        ' without being wrapped.
        Dim officeThemeProcess As New OfficeTheme()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        ' The result is kept in initThemeProperties; if this call fails, PreTest receives Nothing
        ' as its reference theme.
        Try

            'Le theme et les proprietes du theme issues du fichier resultat sont
            'enregistrees. Cela permet de  valider le theme a la fin de l'exercice
            initThemeProperties = officeThemeProcess.getPropertiesTheme(document.DocumentTheme)

        Catch ex As WindowsApplicationException   'Exception deja catchée
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception 'Nouvelle exception
            Dim baseExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            baseExc.ErrorNumber = enuExceptionNumber.AU3x8604_InitComplete_Error
            Trace.TraceError("Error : " & baseExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw baseExc

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks; the first one that is not Ok is returned at once and the later
    ''' checks are skipped, and only a fully Ok chain reaches the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Vérifie que :
            '- seuls les processus applicatifs sont ouverts 
            '- il faut absolument que le chemin soit correct 
            Dim myReadyState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(resources, False)
            ' A non-Ok result from the common process and path checks stops the chain before Word
            ' is reactivated.
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            'On réactive l'application
            My.Component.ApplicationManager.Activate()

            'Récupère l'objet représentant le fichier 
            myReadyState = My.Component.PreTest.GetDocument(resources, document, Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")), Paths)
            ' Locates the working file again by the same path Init opened; a failure here stops
            ' the later checks, which all read document.
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            'Vérifie que le document  est actif 
            myReadyState = My.Component.PreTest.IsDocumentActive(resources, document)
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            'Vérifie qu'il n'a pas modifié la vue 
            myReadyState = My.Component.PreTest.ViewIncorrect(resources)
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            'Vérifie que chaque signet est existe 
            myReadyState = My.Component.PreTest.BookmarkExists(resources, document, New String() {"e01", "s01"})
            ' The chain returns here when either bookmark named in the array (e01 or s01) is
            ' reported missing.
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return myReadyState
            End If

            'Verifie que les shapes sont les shapes du fichier insere ou d'un document externe non supprimes
            myReadyState = My.Component.PreTest.hasShapesOk(resources, document)
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return myReadyState
            End If

            'Vérifie que le vignette a été correctement supprimée
            myReadyState = isPreTest604Ok(document)
            ' The local rule for this unit: exactly one shape must remain; see isPreTest604Ok.
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return myReadyState
            End If

            'On verifie que le theme du document a ete correctement supprimee
            myReadyState = My.Component.PreTest.isCorrectTheme(resources, initThemeProperties, document.DocumentTheme)
            ' The theme check runs last and compares the current theme against the snapshot from
            ' InitComplete.
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return myReadyState
            End If


        Catch ex As WindowsApplicationException   'Exception deja catchée
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception 'Nouvelle exception
            Dim baseExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            baseExc.ErrorNumber = enuExceptionNumber.AU3x8604_PreTest_Error
            Trace.TraceError("Error : " & baseExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw baseExc

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Checks that files and dialogs are closed, then restores parameters and closes documents;
    ''' each ReadyState that is not Ok returns at once, and the final tasks only run when every
    ''' earlier step succeeded.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            'Vérifie que 
            '- le fichier source a été fermé
            '- aucune boîte de dialogue n'est affichée
            Dim myReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(resources, False)
            ' Only the None state triggers cleanup of the working folders; other non-Ok states are
            ' returned without closing anything.
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Si le fichier source n'est pas fermé, le supprimer pour éviter qu'il ne puisse 
                ' être ouvert applicativement au redémarrage de l'application. Il est en effet 
                ' inscrit dans le fichier idfproom.dat
                If myReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Closes files in both working folder variants so the unclosed source file
                    ' cannot reopen on restart; a failed close is returned in place of the
                    ' original state.
                    Dim closeState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(resources), Paths.WorkingFolder(resources, False), resources)
                    If closeState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                ' When the cleanup succeeds, the caller still gets the original non-Ok state from
                ' CommonTasks.
                Return myReadyState

            End If


            'Restauration des options d'affichage
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Fermeture du document traité
            My.Component.TestComplete.CloseWorkingFile(resources, 1)

            'Fermeture de tout autre document
            myReadyState = My.Component.TestComplete.CloseOtherFiles(resources)
            ' Reached after the working file (index 1) is closed, so only a failure to close other
            ' documents stops the flow here.
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return myReadyState
            End If

            'Restauration des paramètres de l'utilisateur 
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Fermeture des fichiers dans les dossiers JALRALOR
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(resources), Paths.WorkingFolder(resources, False), resources)
            ' The same folder cleanup as the None branch above, run here on the normal path after
            ' the user parameters are restored.
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return myReadyState
            End If

            ' Les tâches suivantes doivent impérativement être exécutées en dernier
            '
            ' a) Fermeture des documents supplémentaires et réinitialisation des paramètres
            myReadyState = My.Component.TestComplete.FinalTasks(resources)
            ' FinalTasks must stay the last step; its state is returned only if it is not Ok,
            ' otherwise the base TestComplete decides.
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return myReadyState
            End If


        Catch ex As WindowsApplicationException   'Exception deja catchée
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception 'Nouvelle exception
            Dim baseExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            baseExc.ErrorNumber = enuExceptionNumber.AU3x8604_TestComplete_Error
            Trace.TraceError("Error : " & baseExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw baseExc

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function


#Region "Tache Private"

#Region "Pre-Test"
    ''' <summary>
    ''' Passes only when document.Shapes.Count is exactly 1; any other count returns
    ''' ShowDialogAndStartAgain with a warning message read from resources.
    ''' </summary>
    Private Function isPreTest604Ok(document As Document) As Base.AssignedUnit.ReadyState

        Dim message As New MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString(), "isPreTest604Ok")

        Try


            ' For example, a count of 0 or 2 both fail this test and give the same warning; only 1
            ' gives Ok.
            If document.Shapes.Count <> 1 Then

                message.Message = resources.GetStringValue("General_Message_D")
                message.Title = resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = MessageBoxButtons.OK
                message.Icon = MessageBoxIcon.Warning
                TraceHelp.FinTrace(Me.GetType.ToString(), "isPreTest604Ok", "ShowDialogAndStartAgain")
                ' The message box content travels inside the ReadyState, and this method shows no
                ' dialog itself.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            Else
                TraceHelp.FinTrace(Me.GetType.ToString(), "isPreTest604Ok", "Ok")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "isPreTest604Ok")
            Throw
        Catch ex As Exception
            ' Errors raised while reading Shapes are wrapped with this method's own number,
            ' separate from PreTest's.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de shape", ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8604_isPreTest604Ok_Error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "isPreTest604Ok")
            Throw exc

        End Try

    End Function
#End Region

#End Region
#End Region

End Class
