' Runs one Word exercise through the plugin lifecycle. PreInit checks the Word application,
' empties a folder, closes running Word processes and saves the user parameters. Init copies the
' source file into the working folder, opens the copy and applies the shared view,
' document-parameter and gallery setup. InitComplete records the paragraph count, PreTest runs a
' chain of checks, and TestComplete restores settings, closes files and quits Word. The
' userParameters, document and documentManager fields carry state from one phase to the next, so
' each phase relies on the earlier ones having run. Each phase wraps unexpected errors in a
' WindowsApplicationException tagged with its own number, passes WindowsApplicationException
' through unchanged, and closes its trace before leaving.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU3x8211
    Inherits AssignedUnitModel

#Region "Declaration des variables"
    ''' <summary>
    ''' Filled at the end of PreInit and read in Init and TestComplete. It stays Nothing if PreInit
    ''' returned early or failed.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Holds the paragraph count taken in InitComplete. PreTest later passes it to
    ''' IsNumberparagraphOK.
    ''' </summary>
    Private documentManager As DocumentManager = New DocumentManager
    ''' <summary>
    ''' Set when Init opens the working copy. PreTest passes it to GetDocument, IsDocumentActive,
    ''' BookmarkExists and IsNumberparagraphOK.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

    ''' <summary>
    ''' Contient les erreurs spécifiques à cette classe
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value becomes the ErrorNumber of the exception that wraps an unexpected failure in
        ''' the matching method, so a logged number identifies the phase that failed.
        ''' </summary>
        AU3x8211_PreInit_Error = 74521430
        AU3x8211_Init_Error = 74521431
        AU3x8211_InitComplete_Error = 74521432
        AU3x8211_PreTest_Error = 74521433
        AU3x8211_Test_Error = 74521434
        AU3x8211_TestComplete_Error = 74521435
        AU3x8211_HasBravoManip_Error = 74521436
    End Enum
    ''' <summary>
    ''' Guid de la méthode
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Récupération des chemins d'accès
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            ' Reads and writes pioPaths directly. Init, PreTest and TestComplete build all their
            ' folder and file paths from this value.
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#Region "Fonctions"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            '------------------------
            '---* COMMON TASKS *---
            '------------------------
            'Vérifie la version de Word
            Dim InitResult As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok is returned as is. The folder is then not emptied, Word
            ' processes are not closed, user parameters are not saved and MyBase.PreInit is not
            ' called.
            If InitResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return InitResult
            End If

            'On vide le répertoire jalralor
            PluginComponent.FileSystem.EmptyTheFolder(Paths(Resources, False))
            'On ferme les processes winword qui sont ouverts
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'On sauvegarde les paramètres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch wae As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number and is rethrown after the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the PreInit number, logged
            ' through Trace.TraceError, and rethrown once the trace is closed.
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8211_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded. The base class then supplies the final ready
        ' state.
        Return MyBase.PreInit()
    End Function
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear it whether the copy
        ' succeeds or fails.
        Dim FileInfos As PluginComponent.FileInfos
        Try
            'On copie le fichier d'origine dans le répertoire courant
            Dim FolderInfos As New PluginComponent.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            ' The source and destination names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1. The destination key is read again to open the copy here and
            ' to locate it in PreTest, so all three uses must stay in step.
            FileInfos = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            PluginComponent.FileSystem.FileCopy(FolderInfos)

            'On ouvre le fichier et on l'active
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The common tasks that follow receive no document reference, and they run after this
            ' activation.
            document.Activate()

            '------------------------
            '---* COMMON TASKS *---
            '------------------------
            'On affecte les vues
            My.Component.Init.ManageInitialView(Paths)

            'On sauvegarde les paramètres du document
            My.Component.Init.SaveParamDocument(userParameters)

            'On sauvegarde la galerie existante
            My.Component.Init.CreateBackupGalleries(Resources, Paths)

            'On fait les dernières manipulation obligatoires sur la galerie
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8211_Init_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            FileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Expects Init to have set document. If it is Nothing, reading Paragraphs raises an error,
        ' which is wrapped with the InitComplete number.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'On récupère le nombre de paragraphes du document a l'origine
            documentManager.ParagraphsCount = document.Paragraphs.Count
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8211_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '------------------------
            '---* COMMON TASKS *---
            '------------------------
            ' Effectue des vérifications
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            ' The checks run in a fixed order, and the first non-Ok result is returned at once.
            ' Later checks are skipped, and so is MyBase.PreTest.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'On active winword
            My.Component.ApplicationManager.Activate()
            'Ouvre le fichier s'il est déjà ouvert
            ReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetDocument receives the document field together with the working-file path built
            ' from the same resource key that Init used.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Vérifie que le document est actif
            ReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' ViewIncorrect receives only Resources, so it does not depend on which document was
            ' found above.
            ReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Contrôle de la présence des signets
            Dim aBookmarks() As String = New String() {"e01", "s01"}
            ' The two bookmark names e01 and s01 are passed together as one array in a single
            ' call.
            ReadyState = My.Component.PreTest.BookmarkExists(Resources, document, aBookmarks)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Relies on the count stored by InitComplete, so InitComplete must have run on this
            ' document before PreTest.
            ReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8211_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            '------------------------
            '---* COMMON TASKS *---
            '------------------------
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            ' A None state from the common tasks triggers a silent close of every file in the
            ' working folders. None is then returned, unless that close fails, in which case the
            ' close state is returned. Any other non-Ok state is returned right away with no
            ' cleanup.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Ferme tous les fichiers du dossier de travail (sans message et sans sauvegarde)
                    Dim CloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If CloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Restaure les paramètres des documents utilisateur
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            ' Sauvegarde et ferme le document en cours
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' Document parameters are restored before the working file is closed. The result of
            ' CloseWorkingFile is not examined; only the state from CloseOtherFiles can stop the
            ' sequence here.
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
            ' Restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            ' Ferme tous les fichiers du dossier de travail (sans message et sans sauvegarde)
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            ' A failed close returns before Word is quit, so the application and the gallery are
            ' left as they are.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Word is quit only after every close step has reported Ok, and the gallery is
            ' restored after Word has quit.
            My.Component.ApplicationManager.QuitApplication()
            My.Component.TestComplete.RestoreGallery(Resources, Paths)
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8211_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#Region "Méthode métier"
    ''' <summary>
    ''' Returns True only when three things match: the paragraph's list type, the number format of
    ''' its current list level, and that level's number style compared as a string. A Nothing
    ''' paragraph gives False. The checks run in order, so a level whose format matches but whose
    ''' style differs returns False at the last check.
    ''' </summary>
    Private Function HasBravoManip(ByVal paragraph As Microsoft.Office.Interop.Word.Paragraph, ByVal bravoListType As Microsoft.Office.Interop.Word.WdListType, ByVal bravoNumberFormat As String, ByVal bravoNumberStyle As String) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasBravoManip")
        Try
            If paragraph Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False : Paragraphe inexistant")
                Return False
            End If
            Dim range As Microsoft.Office.Interop.Word.Range = paragraph.Range
            If range.ListFormat.ListType <> bravoListType Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                Return False
            End If

            ' ListLevelNumber selects the level within the paragraph's own list template, so the
            ' same paragraph can match at one level and fail at another.
            If range.ListFormat.ListTemplate.ListLevels(range.ListFormat.ListLevelNumber).NumberFormat <> bravoNumberFormat Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                Return False
            End If

            ' CStr on the enum yields its numeric value as text, so a style of 0 compares as "0".
            ' bravoNumberStyle must therefore be given as a number string, not a member name.
            If CStr(range.ListFormat.ListTemplate.ListLevels(range.ListFormat.ListLevelNumber).NumberStyle) <> bravoNumberStyle Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "True")
            Return True
        Catch wae As WindowsApplicationException
            ' Errors already of the plugin's type pass through unchanged. Other errors are wrapped
            ' with the HasBravoManip number.
            TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue dans la fonction HasBravoManip", ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8211_HasBravoManip_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip")
            Throw wae
        End Try

    End Function

#End Region
#End Region

End Class
