' Drives one Word-based assigned unit through its PreInit, Init and TestComplete stages, handing
' each step to shared Word component helpers. PreInit checks the application, empties the working
' folder and captures user parameters into a field. Init copies the source file into that folder
' under a destination name, opens and activates the copy, and records document settings against
' those parameters. TestComplete restores document and user settings, closes the working file and
' other Word files, and runs final checks. Because the stages share the userParameters field,
' PreInit must run first.
#Region " Imports "

Imports Tools = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Client.Plugin

#End Region

''' <summary>
''' Each override returns the base result for its stage only when no local check returned early and
''' no exception was raised.
''' </summary>
Friend Class AU3x8110
    Inherits V2016.Word.AssignedUnits.AssignedUnitModel

#Region " Private members "

    ''' <summary>
    ''' Set by PreInit from SaveUserParameters, then read by Init and TestComplete. If PreInit
    ''' returns early or throws, the field keeps its previous value, which is Nothing on a fresh
    ''' instance.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the working copy opened in Init. It is Nothing until Init reaches the Open call.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Created with the instance. IsTextBookmarkOK reads its BookmarkText entry "s01" as the
    ''' expected bookmark text.
    ''' </summary>
    Private documentManager As Tools.DocumentManager = New Tools.DocumentManager

#End Region

#Region "Overridden members "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region " Protected Properties "

    ''' <summary>
    ''' Return object Paths Typecasted to V2016.Word.Component.Paths
    ''' </summary>
    Protected Overloads Property Paths() As V2016.Word.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an object that cannot convert to
            ' Component.Paths, so every Paths read in this class depends on the base holding that
            ' type.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As V2016.Word.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region "Override Methods "

    ''' <summary>
    '''Preinit
    ''' </summary>
    ''' <returns>ReadyState Object</returns>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Const PROC_NAME As String = "PreInit"
        ' Every Return and Throw below is preceded by a matching FinTrace call, so begin and end
        ' trace entries stay paired on each exit path.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), PROC_NAME)
        Try
            Dim returnReadyState As Base.AssignedUnit.ReadyState

            '[1er contrôle] Si le composant (processus WORD) n’est pas installé sur le poste client, alors exit.
            returnReadyState = V2016.Word.AssignedUnits.My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any non-Ok state is returned unchanged. The working folder is then left untouched
            ' and userParameters is not captured.
            If Not returnReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
                Return returnReadyState
            End If

            ' [2ème action] Destruction de tous les documents contenus dans le dossier de travail Paths[this].

            Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            ' [3ème contrôle] Vérification du processus de la bonne version d’AA.
            returnReadyState = V2016.Word.AssignedUnits.My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' This check runs only after the working folder has been emptied. A failure here
            ' therefore returns with an empty folder and no saved user parameters.
            If Not returnReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
                Return returnReadyState
            End If

            ' [4ème action] Sauvegarde des paramètres utilisateurs (Style approprié, définition des styles, …)
            userParameters = V2016.Word.AssignedUnits.My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch Ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
            Throw
        Catch ex As Exception
            ' Exceptions already of the application type were rethrown unchanged above. Anything
            ' else is wrapped here with the class name and the PreInit error number.
            Dim Err As New Common.Exceptions.WindowsApplicationException( _
              "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
              Me.GetType.ToString, ex)
            Err.ErrorNumber = enuExceptionNumber.AU3x8110_PreInit_Error
            Trace.TraceError("Error : " & Err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
            Throw Err
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
        ' Reached only after all four steps succeed, so the base result becomes this stage's
        ' result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <returns>ReadyState Object</returns>
    ''' <remarks>TreatmentCallEed</remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Const PROC_NAME As String = "Init"

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), PROC_NAME)
        Dim fileInfos As Base.Component.FileInfos
        Try

            ' [Action] Copie le fichier de destination >>> Resources.HelperData.File_SourceName_1 dans le dossier Paths[this].

            Dim folderInfos As New Base.Component.FolderInfos
            ' The copy goes from the source path into the folder PreInit emptied. The document
            ' opened below is that copy, not the file at the source path.
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            ' Both names are resource strings. The destination name is reused below to build the
            ' path that Word opens, so the two uses must stay in step.
            fileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                     Resources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(fileInfos)

            Base.Component.FileSystem.FileCopy(folderInfos)

            ' [Action] Ouverture du document de destination >>> Resources.HelperData.File_SourceName_1
            Me.document = V2016.Word.AssignedUnits.My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activation happens before the view, parameter and final helpers run, and none of
            ' those helpers receive the document itself.
            Me.document.Activate()

            V2016.Word.AssignedUnits.My.Component.Init.ManageInitialView(Paths)

            ' [Action] Sauvegarde des paramètres propres du document (style_appropriés)
            V2016.Word.AssignedUnits.My.Component.Init.SaveParamDocument(userParameters)


            ' Runs last, after the document settings have been recorded against userParameters.
            V2016.Word.AssignedUnits.My.Component.Init.FinalTasks(Resources, Paths)
        Catch Ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
            Throw
        Catch ex As Exception
            Dim Err As New Common.Exceptions.WindowsApplicationException( _
              "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
              Me.GetType.ToString, ex)
            Err.ErrorNumber = enuExceptionNumber.AU3x8110_Init_Error
            Trace.TraceError("Error : " & Err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
            Throw Err

        Finally
            ' The Finally block clears only the local reference, on both success and failure. The
            ' copied file and the open document are not touched.
            fileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns>ReadyState Object</returns>
    ''' <remarks>TreatmentCallEed</remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Const PROC_NAME As String = "TestComplete"

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), PROC_NAME)
        Try
            Dim returnReadyState As Base.AssignedUnit.ReadyState

            ' CommonTasks decides how cleanup proceeds. Ok continues with the full restore
            ' sequence. None closes every file in the working and source folders and then returns.
            ' Any other state is returned directly without closing anything.
            returnReadyState = V2016.Word.AssignedUnits.My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not returnReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If returnReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Fermer tout les fichiers dans les dossier de working et winword
                    Dim returnedReadyState As Base.AssignedUnit.ReadyState = V2016.Word.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources), Me.Resources)
                    ' If closing fails, its own state replaces None so the caller sees why cleanup
                    ' stopped. When closing succeeds, None is still returned.
                    If returnedReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
                        Return returnedReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
                Return returnReadyState
            End If

            ' [Action] Restauration des paramètres du document (S’il existe un document de paramètres restauration de tous les paramètres du document d’origine - document, styles, paragraphes, …)
            V2016.Word.AssignedUnits.My.Component.TestComplete.RestoreParamDocument(userParameters)

            '[Action]  Fermeture du document de destination >>> Resources.HelperData.File_DestinationName_1
            '[Action]  Suppression du document de destination >>> Resources.HelperData.File_DestinationName_1
            V2016.Word.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Me.Resources)

            '[Action]  Fermeture des autres instances de WinWord lancées par AA
            returnReadyState = V2016.Word.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Document settings are restored and CloseWorkingFile has run before this check. A
            ' failure here therefore returns before user parameters are restored.
            If returnReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
                Return returnReadyState
            End If

            ' [Action] Restauration des paramètres de l’utilisateur (sauvegardés lors du 2 - PreInitComplete)
            V2016.Word.AssignedUnits.My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' [3ème action] Fermer tout les fichiers dans les dossier de working et winword
            returnReadyState = V2016.Word.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources), Me.Resources)
            ' The folder sweep runs after user parameters are restored. A failure here still
            ' leaves the user settings put back.
            If returnReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
                Return returnReadyState
            End If

            returnReadyState = V2016.Word.AssignedUnits.My.Component.TestComplete.FinalTasks(Resources)
            ' FinalTasks is the last gate. Only an Ok result lets base TestComplete run.
            If returnReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
                Return returnReadyState
            End If

        Catch Ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
            Throw

        Catch ex As Exception
            Dim Err As New Common.Exceptions.WindowsApplicationException( _
              "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
              Me.GetType.ToString, ex)
            Err.ErrorNumber = enuExceptionNumber.AU3x8110_TestComplete_Error
            Trace.TraceError("Error : " & Err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
            Throw Err
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), PROC_NAME)
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Private methods "

    ''' <summary>
    ''' Compares the bookmark text with the expected "s01" text after lowercasing both and replacing
    ''' the character with code 224 by the character with code 97 on each side. Texts that differ
    ''' only in case or in that one character therefore match; for example, "ABC" equals "abc". A
    ''' mismatch returns Ko with a warning message box content (OK button, "General_Message_D"
    ''' text). A match returns Ok.
    ''' </summary>
    Private Function IsTextBookmarkOK(ByVal resources As Base.V1.ResourceManager, ByVal bookmark As Microsoft.Office.Interop.Word.Bookmark) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mbContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "IsTextBookmarkOK")

        Try

            ' The whole Range text is compared. Any extra character inside the bookmark range,
            ' including a trailing one, produces a mismatch.
            If Not bookmark.Range.Text.ToLower.Replace(Convert.ToChar(224), Convert.ToChar(97)) = Me.documentManager.BookmarkText.Item("s01").ToLower.Replace(Convert.ToChar(224), _
                                                                                               Convert.ToChar(97)) Then
                mbContent.Message = resources.GetStringValue("General_Message_D")
                mbContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                mbContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                mbContent.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                ' The third trace argument records which outcome was taken; this one tags the Ko
                ' path.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsTextBookmarkOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ko, mbContent)
            End If
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsTextBookmarkOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch Ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsTextBookmarkOK")
            Throw
        Catch ex As Exception
            ' Unlike the stage methods, this wrapper sets no error number.
            Dim err As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du texte du signet s01", ex)
            Trace.TraceError("Error : " & err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsTextBookmarkOK")
            Throw err
        End Try
    End Function

#End Region

#Region " Nested types "

    ''' <summary>
    ''' Only the first member has an explicit value, and each later member adds one. Init_Error is
    ''' therefore 74521288, InitComplete_Error is 74521289, and TestComplete_Error is 74521292.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8110_PreInit_Error = 74521287
        AU3x8110_Init_Error
        AU3x8110_InitComplete_Error
        AU3x8110_PreTest_Error
        AU3x8110_Test_Error
        AU3x8110_TestComplete_Error
    End Enum

#End Region

End Class
