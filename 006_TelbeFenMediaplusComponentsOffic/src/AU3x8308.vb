' Runs a Word-based assigned unit through three phases that share state through userParameters.
' PreInit checks the application, empties the local source folder, runs common setup and saves the
' user parameters. Init copies the source file into the working folder, opens and activates it in
' Word, sets the first view and writes the saved parameters into the document. TestComplete
' restores those parameters, closes the working file and any other open files, then cleans up.
' userParameters is assigned only in PreInit, so Init and TestComplete depend on PreInit having
' run first, and each phase ends its trace on every exit path.
Imports System.Runtime.InteropServices
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports WordComponent = TelbeFen.Mediaplus.Components.Office.V2016.Word.Component

Friend Class AU3x8308
    Inherits AssignedUnitModel

#Region " Déclaration des variables "

    ''' <summary>
    ''' Saved in PreInit, written into the document by Init, and restored to both the document and
    ''' the user's settings by TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    Private ReadOnly documentManager As New Tools.DocumentManager

#End Region


    Private InitThemeProperties As Array

    Public Overrides ReadOnly Property Guid() As System.Guid

        Get
            Return Nothing
        End Get

    End Property

    ''' <summary>
    ''' Hides the base Paths so the shared pioPaths storage can be read as Word Paths; the cast
    ''' throws if the stored object is some other type.
    ''' </summary>
    Protected Shadows Property Paths() As WordComponent.Paths

        Get
            Return CType(MyBase.pioPaths, WordComponent.Paths)
        End Get
        Set(ByVal Value As WordComponent.Paths)
            MyBase.pioPaths = Value
        End Set

    End Property


    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim returnState As AssignedUnit.ReadyState
            returnState = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' Any state other than Ok returns at once, so the folder cleanup, common tasks,
            ' parameter save and base PreInit are all skipped.
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return returnState
            End If

            ' Nettoyage des dossiers locaux Syracuse et ICE avant copie des modèles
            PluginComponent.FileSystem.EmptyTheFolder(Me.Paths.SourceFolder(Me.Resources, False))

            ' Supprime le fichier de condigurations et supprime et enregistre  la clé
            ' de registre contenant "le nom de l'application"
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' Sauvegarde les valeurs des paramETres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch WEx As WindowsApplicationException

            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown as it is, keeping its stack trace.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped, with the original as inner exception, and tagged
            ' with the PreInit number, so callers only ever see one exception type.
            Dim WEx As New WindowsApplicationException(
              "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
              Me.GetType().ToString, ex)

            WEx.ErrorNumber = enuExceptionNumber.AU3x8308_PreInit_Error
            Trace.TraceError("Error : " + WEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw WEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit runs only after every local step has succeeded, and its state becomes
        ' the result.
        Return MyBase.PreInit()

    End Function


    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            ' Builds a copy job with one file, from SourceFilePath into the working folder,
            ' renamed from File_SourceName_1 to File_DestinationName_1.
            Dim sourceFolderRoot As PluginComponent.FolderInfos = New PluginComponent.FolderInfos
            sourceFolderRoot.SourceFolder = Me.Paths.SourceFilePath
            sourceFolderRoot.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            Dim infos As New PluginComponent.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"),
                                                  Me.Resources.GetStringValue("File_DestinationName_1"))

            sourceFolderRoot.FileInfosList.Add(infos)
            PluginComponent.FileSystem.FileCopy(sourceFolderRoot)

            ' Opens the working copy rather than the source, found by the same
            ' File_DestinationName_1 resource used for the copy, and keeps it in the document
            ' field.
            Document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, CType(Me.Resources(), V1.ResourceManager).GetStringValue("File_DestinationName_1")))
            Document.Activate()

            My.Component.Init.ManageInitialView(Me.Paths)

            ' Writes the parameters saved in PreInit into the document. If PreInit did not run,
            ' userParameters is still Nothing here.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch WEx As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim WEx As New WindowsApplicationException(
              "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
              Me.GetType().ToString, ex)

            WEx.ErrorNumber = enuExceptionNumber.AU3x8308_Init_Error
            Trace.TraceError("Error : " + WEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw WEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function


    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            'Pas de success message because x8308
            Dim returnState As AssignedUnit.ReadyState
            returnState = My.Component.TestComplete.CommonTasks(Me.Resources, False)

            ' Any state other than Ok ends the phase before anything is restored or closed.
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only for None, files in the working and source folders are closed first. A close
                ' state other than Ok is returned instead; otherwise the original state is
                ' returned. For example, None with a close state of Ok returns None.
                If returnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'ajout du 27/01/2011 : avant CloseOtherFiles
                    Dim closeState As AssignedUnit.ReadyState
                    closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources, False), Me.Resources)
                    'correction pour syraclient 1.7.x : ajout du 05/01/2012 : si abort -> on sort car fichiers ouverts
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnState
            End If

            ' Runs while the working file is still open, just before CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' If closing the other files does not give Ok, the phase stops before the user
            ' parameters are restored.
            returnState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnState
            End If

            'restauration des paramETres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'ajout du 27/01/2011 : avant CloseOtherFiles
            returnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources, False), Me.Resources)
            'correction pour syraclient 1.7.x : ajout du 05/01/2012 : si abort -> on sort car fichiers ouverts
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Files still open in the folders end the phase here, before FinalTasks cleans up.
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnState
            End If

            'Nettoyage
            returnState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' A failed cleanup is returned as it is, without calling the base TestComplete.
                Return returnState
            End If

        Catch WEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' Wrapped the same way as in PreInit and Init, but with the TestComplete number.
            Dim WEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), ex) With
            {
                .ErrorNumber = enuExceptionNumber.AU3x8308_TestComplete_Error
            }
            Trace.TraceError(String.Concat("Error : ", WEx.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw WEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every close, restore and cleanup step has given Ok.
        Return MyBase.TestComplete()
    End Function


    ''' <summary>
    ''' Phase-specific numbers placed on wrapped exceptions so that logged errors show which phase
    ''' of this unit failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8308_PreInit_Error = 74521545
        ' 74521545
        AU3x8308_Init_Error = 74521546
        ' 74521546
        AU3x8308_InitComplete_Error = 74521547
        ' 74521547
        AU3x8308_PreTest_Error = 74521548
        ' 74521548 
        AU3x8308_Test_Error = 74521549
        ' 74521549 
        AU3x8308_TestComplete_Error = 74521550
        '74521550
    End Enum
End Class
