' Runs the lifecycle of one Word exercise built on AssignedUnitModel: PreInit checks the
' application, empties the working folder and saves the user's settings; Init copies the source
' file into the working folder, opens it and prepares the view, document settings and gallery
' backups; PreTest checks the open document step by step; TestComplete restores settings, closes
' files, cleans the folders and quits Word. The phases share the userParameters and document
' fields, so PreInit must run before Init and TestComplete, and Init before PreTest. Each phase
' traces its entry and exit. Each phase rethrows a WindowsApplicationException unchanged and wraps
' any other exception in one that carries the phase's error number.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Word
Imports eCommon = TelbeFen.Common
Imports eBase = TelbeFen.Mediaplus.Client.Plugin.Base
Imports eInit = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.Init
Imports eComp = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports eApplication = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.ApplicationManager
Imports eTestComplete = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete
Imports System.Runtime.InteropServices
Imports eParameters = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.ParametersManager

''' <summary>
''' <para>Résumé rapide : A partir d'un document existant Word, qui contient un ou des paragraphes à puce,
''' ajouter pour chaque paragraphe un signet en fin de paragraphe et changer l'indentation et tabulation du
''' paragraphe.</para>
''' </summary>
Friend Class AU3x8212
    Inherits AssignedUnitModel

#Region "Constructors / destructors"
    ''' <summary>
    ''' Nouvelle instance de la class AU3x8212
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

#Region "Declarations"

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base class field pioPaths as Word.Component.Paths, so the getter and setter
    ''' share that one field with the base class.
    ''' </summary>
    Protected Property Paths() As Word.Component.Paths
        Get
            ' CType raises InvalidCastException if pioPaths holds an object of another type, while
            ' Nothing comes back as Nothing.
            Return CType(pioPaths, Word.Component.Paths)
        End Get
        Set(ByVal value As Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by PreInit, then read by Init (SaveParamDocument) and TestComplete
    ''' (RestoreParamDocument, RestoreUserParameters); it stays Nothing if PreInit returned early on
    ''' a non-Ok state.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and used only by the bulleted-paragraph check in PreTest.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Set by Init when the working copy is opened; PreTest passes it to GetDocument,
    ''' IsDocumentActive, BookmarkExists and IsNumberparagraphOK, so it is Nothing until Init has
    ''' run.
    ''' </summary>
    Private document As Document = Nothing
    'Signet en début de paragraphe avant le changement d'indentation
    Dim signet1LeftIndent As Single = 0.0#

#End Region

#Region "Enums"
    ''' <summary>
    ''' One error number per method, placed in ErrorNumber of wrapped exceptions so a caller can
    ''' tell which phase failed; the values run consecutively from PreInit to HasBravoManip.
    ''' </summary>
    Private Enum enuExceptionNumber
        'Exception pendant le traitement des routines des Assigned Units
        AU3x8212_PreInit_Error = 74521437
        AU3x8212_Init_Error = 74521438
        AU3x8212_InitComplete_Error = 74521439
        AU3x8212_PreTest_Error = 74521440
        AU3x8212_Test_Error = 74521441
        AU3x8212_TestComplete_Error = 74521442
        AU3x8212_HasBravoManip_Error = 74521443
    End Enum

#End Region

#Region "AU Events"


    ''' <summary>
    ''' Checks the application first and stops there on any non-Ok state; only after that does it
    ''' empty the working folder, run the common tasks and save the user parameters.
    ''' </summary>
    Public Overrides Function PreInit() As eBase.AssignedUnit.ReadyState
        Const cMethodName As String = "PreInit"
        TraceHelp.DebutTrace(Me.GetType.ToString, cMethodName)

        Try
            'Test de la pré-Requis
            Dim PreInitReady As eBase.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' On this early return nothing has been deleted and userParameters is still unset, so
            ' a later RestoreUserParameters gets Nothing.
            If PreInitReady.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                Return PreInitReady
            End If


            'Suppression de tous les fichiers dans le répertoire de travail
            eBase.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            'INIT/PRETEST/TESTCOMPLETE : initialisations communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'Savegarde des parametres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch ex As eCommon.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException already carries its
            ' number, so it is rethrown with Throw, which keeps its stack trace, and only the
            ' trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' with the PreInit number, and it is logged through Trace.TraceError before being
            ' thrown.
            Dim e As eCommon.Exceptions.WindowsApplicationException
            e = New eCommon.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8212_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
            Throw e
        End Try
        ' On success the outcome is the base class's PreInit result, not a fixed Ok.
        TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source file into the working folder, opens and activates the copy, then applies
    ''' the default view, saves document settings, backs up the galleries and runs the final common
    ''' tasks, in that order.
    ''' </summary>
    Public Overrides Function Init() As eBase.AssignedUnit.ReadyState
        Const cMethodName As String = "Init"
        TraceHelp.DebutTrace(Me.GetType.ToString, cMethodName)
        ' Declared outside Try so that the Finally block can clear it on both the success path and
        ' the error path.
        Dim fileInfos As eBase.Component.FileInfos
        Try
            'COPIE DES FICHIERS
            Dim folderInfos As New eBase.Component.FolderInfos
            With folderInfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.WorkingFolder(Resources)
            End With
            ' The file names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1; the destination name also builds the working file path here
            ' and in PreTest, so all of these must refer to the same file.
            fileInfos = New eBase.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            ' Copies every entry in FileInfosList from SourceFilePath into the working folder
            ' before the working file is opened.
            eBase.Component.FileSystem.FileCopy(folderInfos)

            'Ouverture du fichier de manipulation
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            'Activation du document en cours
            document.Activate()

            'INIT/TESTCOMPLETE : Affichage par defaut
            eInit.ManageInitialView(Paths)

            'INIT : Changement des parametres  Word & du document
            eInit.SaveParamDocument(userParameters)

            'INIT : Sauvegarde des galleries Word dans un sous-répertoire de travail ( backup )
            eInit.CreateBackupGalleries(Resources, Paths)

            'INIT : Taches communes
            eInit.FinalTasks(Resources, Paths)
        Catch ex As eCommon.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
            Throw
        Catch ex As Exception
            Dim e As eCommon.Exceptions.WindowsApplicationException
            e = New eCommon.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8212_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
            Throw e
        Finally
            ' Only the local reference is cleared; if a later step fails, the copied file and the
            ' open document stay in place.
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Lance un test avant le test de validation de l'assigned unit
    ''' </summary>
    ''' <remarks>
    ''' Cette fonction est exécutée par le module de visualisation des résultats
    ''' lorsque l'utilisateur clique sur le bouton PreTest
    ''' </remarks>
    Public Overrides Function PreTest() As eBase.AssignedUnit.ReadyState
        ' Runs the checks in a fixed order and returns the first non-Ok state, so a later check
        ' runs only when every earlier one returned Ok.
        Const cMethodName As String = "PreTest"
        TraceHelp.DebutTrace(Me.GetType.ToString, cMethodName)

        Try
            'Test de la pré-Requis
            Dim PreTestReady As eBase.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If PreTestReady.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                Return PreTestReady
            End If

            'Activate the correct application
            eApplication.Activate()

            'Recupération du document de manipulation
            PreTestReady = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If PreTestReady.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                Return PreTestReady
            End If

            'Vérifier que le document créé lors du traitement est bien le document actif
            PreTestReady = My.Component.PreTest.IsDocumentActive(Resources, document)
            If PreTestReady.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                Return PreTestReady
            End If

            'Verifier que l'affichage par defaut n'est pas modifié
            PreTestReady = My.Component.PreTest.ViewIncorrect(Resources)
            If PreTestReady.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                Return PreTestReady
            End If

            'Vérifier l'existence des signets
            'Paramètre 3 de BookmarkExists : tableau de chaînes contenant la liste des signets à tester
            'Liste des signets à tester de la manip à compléter
            PreTestReady = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01"})
            If PreTestReady.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                Return PreTestReady
            End If

            'Verifier que des paragraphes avec puce listes existent dans le document
            PreTestReady = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            If PreTestReady.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                Return PreTestReady
            End If

        Catch ex As eCommon.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
            Throw
        Catch ex As Exception
            Dim e As eCommon.Exceptions.WindowsApplicationException
            e = New eCommon.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8212_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
        ' When every check returns Ok, the result is the base class's PreTest result.
        Return MyBase.PreTest
    End Function


    ''' <summary>
    ''' Restores document and user settings, closes the working file and any other documents, cleans
    ''' the working and source folders, quits the application, restores the galleries and runs the
    ''' final tasks; a non-Ok result from a checked step stops the sequence there.
    ''' </summary>
    Public Overrides Function TestComplete() As eBase.AssignedUnit.ReadyState
        Const cMethodName As String = "TestComplete"
        TraceHelp.DebutTrace(Me.GetType.ToString, cMethodName)
        Try
            'TESTCOMPLETE : initialisations communes
            Dim resultReady As eBase.AssignedUnit.ReadyState = eTestComplete.CommonTasks(Resources, False)
            If resultReady.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers folder cleanup. Three cases: None with cleanup Ok
                ' returns None; None with failed cleanup returns the cleanup's state; any other
                ' non-Ok state is returned without cleanup.
                If resultReady.ReadyState = eBase.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim result As eBase.AssignedUnit.ReadyState = eTestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), _
                                              Paths.SourceFolder(Resources, False), Resources)
                    If result.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                        Return result
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                Return resultReady
            End If

            'TESTCOMPLETE : Mise en place des anciens parametres Word
            eTestComplete.RestoreParamDocument(userParameters)

            'TESTCOMPLETE : Fermeture du document
            eTestComplete.CloseWorkingFile(Resources, 1)

            'TESTCOMPLETE : Fermeture de tous autres documents ouverts
            resultReady = eTestComplete.CloseOtherFiles(Resources)
            ' If other files cannot be closed, the user parameters are not restored and the
            ' folders are left as they are.
            If resultReady.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                Return resultReady
            End If

            'TESTCOMPLETE : Mise en place des anciens parametres utilisateur
            eTestComplete.RestoreUserParameters(userParameters)

            'TESTCOMPLETE : Suppression de tous documents word dans le dossier Working
            resultReady = eTestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), _
                                          Paths.SourceFolder(Resources, False), Resources)
            ' This cleanup runs after the user parameters are restored and before the application
            ' is quit.
            If resultReady.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                Return resultReady
            End If

            'TESTCOMPLETE : Quitter l'application découverte par CreateBkp
            eApplication.QuitApplication()

            'TESTCOMPLETE : Restauration du dossier des galleries
            eTestComplete.RestoreGallery(Resources, Paths)

            'TESTCOMPLETE : Taches communes de fin
            resultReady = eTestComplete.FinalTasks(Resources)
            ' The final tasks run last, after the galleries are restored; their state is returned
            ' if it is not Ok.
            If resultReady.ReadyState <> eBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
                Return resultReady
            End If

        Catch ex As eCommon.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
            Throw
        Catch ex As Exception
            Dim e As eCommon.Exceptions.WindowsApplicationException
            e = New eCommon.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8212_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, cMethodName)
        Return MyBase.TestComplete
    End Function
#End Region


    ''' <summary>
    ''' Compares a paragraph's list formatting with a reference range and list level: list type,
    ''' number format and number position of level 1, then left indent. The first mismatch returns
    ''' False, and a Nothing paragraph returns False. For example, a bulleted paragraph with the
    ''' same bullet format and position but a different left indent passes the first three tests and
    ''' fails only at the indent.
    ''' </summary>
    Private Function HasBravoManip(ByVal paragraph As Paragraph, ByVal bravoRange As Range, ByVal bravoListLevel As ListLevel) As Boolean
        Const methodName As String = "HasBravoManip"
        TraceHelp.DebutTrace(Me.GetType.ToString, methodName)
        Try

            If paragraph Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, methodName, "False : Paragraphe inexistant")
                Return False
            End If
            ' The paragraph's range is read once and reused for every comparison below.
            Dim paraRange As Range = paragraph.Range

            'test sur numerotation automatique
            If paraRange.ListFormat.ListType <> bravoRange.ListFormat.ListType Then
                TraceHelp.FinTrace(Me.GetType.ToString, methodName, "False")
                Return False
            End If

            'test sur templatelevel 1=template level  niveau 1
            If Not paraRange.ListFormat.ListTemplate.ListLevels(1).NumberFormat = bravoListLevel.NumberFormat Then
                TraceHelp.FinTrace(Me.GetType.ToString, methodName, "False")
                Return False
            End If

            If Not paraRange.ListFormat.ListTemplate.ListLevels(1).NumberPosition = bravoListLevel.NumberPosition Then
                TraceHelp.FinTrace(Me.GetType.ToString, methodName, "False")
                Return False
            End If

            ' The indent is taken from the Paragraphs collection of each range and compared for
            ' exact equality.
            If Not paraRange.Paragraphs.LeftIndent = bravoRange.Paragraphs.LeftIndent Then
                TraceHelp.FinTrace(Me.GetType.ToString, methodName, "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, methodName, "True")
            Return True

        Catch ex As eCommon.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw
        Catch ex As Exception
            Dim e As eCommon.Exceptions.WindowsApplicationException
            ' The message uses the method name instead of the class name; as in the phases, the
            ' exception is wrapped with its own error number and logged before being thrown.
            e = New eCommon.Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction " & methodName, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8212_HasBravoManip_Error
            System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw e
        End Try
    End Function
End Class
