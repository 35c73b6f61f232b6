Imports Microsoft.Office
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools.TraceHelp

Partial Class AU3x6705 : Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase, attached only to exceptions wrapped in that phase, so a
    ''' number in a log names the phase that failed. The values must stay distinct.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x6705_PreInit_Error = 22372325
        AU3x6705_Init_Error = 22372326
        AU3x6705_InitComplete_Error = 22372327
        AU3x6705_PreTest_Error = 22372328
        AU3x6705_Test_Error = 22372329
        AU3x6705_TestComplete_Error = 22372330
    End Enum

    ''' <summary>
    ''' This is captured in PreInit and handed back in TestComplete. If PreInit returns early it
    ''' is never set, and TestComplete passes Nothing to the restore calls.
    ''' </summary>
    Private userParameters As Tools.UserParameters

#Region "Redefinition de propriétés"

    ' Guid de l'unité affectée 
    ' Cette propriété est obligatoirement redéfinie et la valeur mise au GUID de votre unité affectée
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ' Références aux chemins utilisés par le composant
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member, so code that reaches Paths through a base-class
            ' reference gets the base property, not this backing field.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Order matters here. The application check runs first and ends the phase on any non-Ok
    ''' state, before the exchange folder is emptied or any settings are saved.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As ReadyState
        '    - Cette méthode est obligatoirement redéfinie
        '    - C'est ici que seront faites, par exemple :
        '        -> toutes les manipulations destinées à  corriger une mauvaise sortie du logiciel lors du dernier test 
        '        ainsi que l'effacement éventuel de fichiers utilisés pendant le test.
        '        -> la desinscription du modele automatique
        '        -> la copie de fichiers vers le dossier de travail des utilisateurs, 
        '           par exemple de fichiers qui devraient être pré-initialisés, 
        '           ou d'autres fichiers qui seront nécessaires pendant le test."

        DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim returnedState As ReadyState

            returnedState = My.Component.PreInit.IsValidApplication(Resources)
            If returnedState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return returnedState
            End If

            'Apagage du dossier d'echange
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            ' User settings are captured after the common tasks and before Init and
            ' InitComplete change the document and label defaults. That way TestComplete can
            ' put the learner's own values back.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'Sauvegarde du parametrage du traitement de texte de l'utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch exWindowsException As WindowsApplicationException
            ' Exceptions already of the plugin type are rethrown as they are, so they keep
            ' their own error number and are not wrapped twice.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit number and logged before leaving.
            Dim wrappedException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU3x6705_PreInit_Error
            Trace.TraceError("Error : " & wrappedException.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw wrappedException

        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        ' The final state comes from the base class, not from a fixed Ok.
        Return MyBase.PreInit
    End Function

    Public Overloads Overrides Function Init() As ReadyState
        '    - Cette méthode est obligatoirement redéﬁne
        '    - C'est ici que sont faites, par exemple, 
        '       -> la copie des fichiers dans le dossier de travail des utilisateurs
        '       -> l'inscription automatique des documents sources
        '       -> l'ouverture automatique d'assistants ou de documents." 

        DebutTrace(Me.GetType.ToString, "Init")

        ' These are declared outside the inner Try so the Finally can clear them on every
        ' exit, including a rethrow.
        Dim infosFolder As Client.Plugin.Base.Component.FolderInfos
        Dim info As Client.Plugin.Base.Component.FileInfos

        Try

            Try

                'Creation de l'objet contenant la demarche de preparation des fichiers
                infosFolder = New Client.Plugin.Base.Component.FolderInfos
                'Indication du dossier source 
                infosFolder.SourceFolder = Paths.SourceFilePath
                'Indication du dossier destination
                infosFolder.DestinationFolder = Paths.WorkingFolder(Resources)
                'Preparation de la copie du fichier source
                info = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                ' Only one file is copied. Its destination name is the same key used to open
                ' it below and to find it again in PreTest, so those three uses must stay in
                ' step.
                infosFolder.FileInfosList.Add(info)

                'Preparation des fichiers
                Client.Plugin.Base.Component.FileSystem.FileCopy(infosFolder)

                'Ouverture du fichier de l'utilisateur
                document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
                'Activation du document de l'utilisateur
                document.Activate()

                ' Activation comes before the view setup. InitComplete writes through
                ' ActiveDocument, so it acts on this document only while it is still the
                ' active one.
                My.Component.Init.ManageInitialView(Paths)
                ' This uses the settings captured in PreInit, so PreInit must have run to
                ' completion first.
                My.Component.Init.SaveParamDocument(userParameters)
                My.Component.Init.FinalTasks(Resources, Paths)

            Catch exWindowsException As WindowsApplicationException
                FinTrace(Me.GetType.ToString, "Init")
                Throw

            Catch ex As Exception
                Dim wrappedException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                wrappedException.ErrorNumber = enuExceptionNumber.AU3x6705_Init_Error
                Trace.TraceError("Error : " & wrappedException.ToString)
                FinTrace(Me.GetType.ToString, "Init")
                Throw wrappedException

            End Try

        Finally
            infosFolder = Nothing
            info = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overloads Overrides Function InitComplete() As ReadyState
        '    - Cette méthode est facultative et peut donc ne pas être redéﬁnie
        '    - C'est ici que sont faites des finitions, par exemple, 
        '     la suppression de paramétrages qui ne pouvaient pas être fait pendant la phase init"

        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no document open, the presets are skipped without raising an error.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' The preset comes from Var_DefaultEnvelopeSize, while Test expects
                ' Var_EnvelopeSize. The size check can only tell a learner's change apart when
                ' the two values differ.
                My.Component.ApplicationManager.Application.ActiveDocument.Envelope.DefaultSize = Resources.GetStringValue("Var_DefaultEnvelopeSize")
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Interop.Word.WdMailMergeMainDocType.wdMailingLabels
                ' This setting sits on the Application, not on the document.
                My.Component.ApplicationManager.Application.MailingLabel.DefaultLabelName = Resources.GetStringValue("Var_DefaultLabelName")
                ' Saving writes the presets into the working file on disk.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch exWindowsException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            ' The message text matches Init's wording, so only the error number tells the two
            ' phases apart in a log.
            Dim wrappedException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                                Me.GetType.ToString, ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU3x6705_InitComplete_Error
            Trace.TraceError("Error : " & wrappedException.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wrappedException

        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overloads Overrides Function PreTest() As ReadyState
        '    - Cette méthode est obligatoirement redéﬁnie
        '    - C'est ici que seront fait les tâches préparatoires au test, par exemple, 
        '       -> la creation des signets invisibles par les utlisateurs
        '       -> la verification de l'existence d'ActiveX
        '       -> la verification de la bonne disposition des boutons de commandes si cela ne peut pas etre fait
        '          en redimensionnant la fenetre avec le centre d'affichage des obejts "

        DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim returnedState As ReadyState

            ' Each check below returns the first non-Ok state at once, so a later check runs
            ' only when all earlier ones passed.
            returnedState = My.Component.PreTest.CommonTasks(Resources, False)
            If returnedState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return returnedState
            End If

            ' The application is brought forward before the working file is fetched and
            ' checked for being active. The file is found by the same destination name used in
            ' Init.
            My.Component.ApplicationManager.Activate()

            'Obtention du document de l'utilisateur
            returnedState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If returnedState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return returnedState
            End If

            returnedState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If returnedState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return returnedState
            End If

            returnedState = My.Component.PreTest.ViewIncorrect(Resources)
            If returnedState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return returnedState
            End If

            ' Si les lignes suivantes ne devaient pas êtres creées il faut commenter ce paragraphe
            returnedState = My.Component.PreTest.BookmarkExists(Resources, document, "e01")
            ' The document must contain a bookmark named e01. Without it, the phase stops here
            ' with the returned state.
            If returnedState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return returnedState
            End If

        Catch exWindowsException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim wrappedException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU3x6705_PreTest_Error
            Trace.TraceError("Error : " & wrappedException.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw wrappedException

        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

End Class
