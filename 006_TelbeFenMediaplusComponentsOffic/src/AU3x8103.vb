' Runs a Word-based assigned unit through its lifecycle. PreInit validates the application and
' saves the user settings. Init copies a source file into the working folder, then opens,
' activates and positions the copy. TestComplete restores settings and closes files before
' deferring to the base class. The userParameters captured in PreInit are used again by Init and
' TestComplete, so the phases must run in that order. In every phase an unexpected exception is
' wrapped in a WindowsApplicationException carrying a phase-specific number, and any non-Ok
' ReadyState ends the phase early and is returned.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports System.Windows.Forms

Friend Class AU3x8103
    Inherits AssignedUnitModel


    ''' <summary>Gets the GUID of the assigned unit.</summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get

    End Property


    ''' <summary>
    ''' Collection des parametres utilisateurs à sauvegarder et restaurer
    ''' </summary>
    Private userParameters As UserParameters

    ''' <summary>
    ''' Stays Nothing until Init opens the working copy, and from then on points to that opened
    ''' document.
    ''' </summary>
    Private document As Document = Nothing
    Private documentManager As New DocumentManager

#Region "Properties"

    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Enum"

    ''' <summary>
    ''' Each value is assigned to ErrorNumber only when a generic exception is wrapped, so the
    ''' caller can tell which step failed from the number alone.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8103_PreInit_Error = 74521239
        AU3x8103_Init_Error = 74521240
        AU3x8103_InitComplete_Error = 74521241
        AU3x8103_PreTest_Error = 74521242
        AU3x8103_Test_Error = 74521243
        AU3x8103_TestComplete_Error = 74521244
        AU3x8103_BookmarkEndPosition_Error = 74521245
    End Enum

#End Region

#Region "PreInit"

    ''' <summary>Executes pre-initialization tasks.</summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' The application check runs before anything else; a non-Ok state is returned at once,
            ' so the common tasks and the saving of userParameters are skipped in that case.
            Dim ReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If


            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'Sauvegarde des parametres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception already of the application type is rethrown as it is, so it keeps its
            ' own error number; only other exception types are wrapped with the PreInit number.
            Throw
        Catch ex As Exception
            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.AU3x8103_PreInit_Error
            Trace.TraceError("Error : " & Exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' On success the caller receives the base class's ReadyState, not the one from the
        ' validity check.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"

    ''' <summary>Executes initialization tasks.</summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fichier As FileInfos

        Try

            ' Describes a single copy job: the source and destination folders plus one pair of
            ' file names read from the resource keys File_SourceName_1 and File_DestinationName_1.
            Dim FromTo As New FolderInfos

            FromTo.SourceFolder = Paths.SourceFilePath
            FromTo.DestinationFolder = Paths.WorkingFolder(Resources)

            fichier = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            FromTo.FileInfosList.Add(fichier)
            FileSystem.FileCopy(FromTo)

            ' The path opened is built from the same destination name used for the copy, so this
            ' line depends on FileCopy having placed the file in the working folder.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            'Permet de s'assurer que le document de travail est bien actif. En effet, a chaque ouverture de fichier, le fichier ouvert devient actif. Or, le plugin peut aussi etre amene à charger des documents necessaires à la production, mais qui ne sont pas le document de travail.
            document.Activate()

            'Gere la position de travail dans le fichier
            My.Component.Init.ManageInitialView(Paths)

            'Gere la sauvegarde des paramètres du document
            My.Component.Init.SaveParamDocument(userParameters)

            'Taches finales
            My.Component.Init.FinalTasks(Resources, Paths)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.AU3x8103_Init_Error
            Trace.TraceError("Error : " & Exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Exc
        Finally
            ' Runs on both success and failure, so the local is cleared whichever way the block
            ' exits.
            fichier = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Each step below can replace this state, and the first one that is not Ok is
            ' returned.
            Dim ReadyState As ReadyState

            'Test si on peut continuer ou si l'initialisation du plugin doit être reinitialisee par l'utilisateur
            ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)

            ' Any non-Ok state ends the phase here. A None state also triggers a close of all
            ' files in the working and source folders first, and if that cleanup is itself not Ok,
            ' its state is returned in place of the original one.
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Lors de l'initialisation du composant, la fermeture des instances devait être ignoree.
                    'Comme le test de completion s'arrete à la premiere erreur, l'instance de Word n'a donc peut-etre pas ete fermee.
                    'Il faut donc la fermer maintenant.
                    Dim closeReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                    If closeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Restaure les parametres du document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des fichiers autres que celui de travail
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' If closing the other files fails, the method returns before the user parameters are
            ' restored and before the folder-wide close runs.
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Restaure les parametres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture du process en cas de pb
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)

            ' This folder-wide close runs after the user parameters are restored and catches any
            ' instance still holding files in the working or source folders.
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Taches finales
            ReadyState = My.Component.TestComplete.FinalTasks(Resources)

            ' Only when every step has returned Ok does control fall through to the base
            ' TestComplete.
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.AU3x8103_TestComplete_Error
            Trace.TraceError("Error : " & Exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Common Method"

    ''' <summary>
    ''' Compares the bookmark's End character position with the expected position. For example, End
    ''' 120 against positionBookmark 118 returns ShowDialogAndStartAgain with a warning box built
    ''' from the General_Message_D and MessageBox_Title_Warning strings, while End 118 returns Ok.
    ''' It reads strings from the resources argument, not from the Resources property.
    ''' </summary>
    Private Function BookmarkEndPosition(ByVal resources As V1.ResourceManager, ByVal bookmark As Bookmark, ByVal positionBookmark As Integer) As ReadyState

        Dim messageBoxData As New MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString, "BookmarkEndPosition")
        Try
            If bookmark.End <> positionBookmark Then
                messageBoxData.Message = resources.GetStringValue("General_Message_D")
                messageBoxData.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxData.Buttons = MessageBoxButtons.OK
                messageBoxData.Icon = MessageBoxIcon.Warning
                ' The outcome name is passed to the trace so that the log shows which branch was
                ' taken.
                TraceHelp.FinTrace(Me.GetType.ToString, "BookmarkEndPosition", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxData)
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "BookmarkEndPosition", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "BookmarkEndPosition")
            Throw
        Catch ex As System.Exception
            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant l'appel de BookmarkEndPosition de la classe : " & Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.AU3x8103_BookmarkEndPosition_Error
            Trace.TraceError("Error : " & Exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "BookmarkEndPosition")
            Throw Exc
        End Try

    End Function

#End Region

End Class
