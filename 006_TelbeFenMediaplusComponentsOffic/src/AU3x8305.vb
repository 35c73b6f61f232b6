' Prepares one Word document and returns it to its prior state across the phases PreInit, Init,
' PreTest and TestComplete. PreInit checks the application, empties the working folders and saves
' the user's settings into userParameters. Init copies a source file into the working folder,
' opens the copy and keeps it in document. PreTest runs a chain of checks and stops at the first
' state that is not Ok. TestComplete restores the saved settings and closes files. Every phase
' traces its start and end, rethrows WindowsApplicationException unchanged, wraps any other
' exception with a phase-specific number, and on success defers to the base class.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports System.Runtime.InteropServices
Imports Microsoft.Office
Imports System.Security.Permissions
Imports System.Reflection.Emit
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Core

Class AU3x8305
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each overridden phase sets one of these values as ErrorNumber on the exception it wraps, so
    ''' the number alone shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Erreur durant la phase de pré - initialisation de la classe
        ''' </summary>
        AU3x8305_PreInit_Error = 74521527
        ''' <summary>
        ''' Erreur durant la phase d'intialisation de la classe
        ''' </summary>
        AU3x8305_Init_Error = 74521528
        ''' <summary>
        ''' Erreur durant la phase de postintialisation de la classe
        ''' </summary>
        AU3x8305_InitComplete_Error = 74521529
        ''' <summary>
        ''' Erreur durant la phase de pré-test de la classe
        ''' </summary>
        AU3x8305_PreTest_Error = 74521530
        ''' <summary>
        ''' Erreur durant la phase de test de la classe
        ''' </summary>
        AU3x8305_Test_Error = 74521531
        ''' <summary>
        ''' Erreur durant la phase de test complet de la classe
        ''' </summary>
        AU3x8305_TestComplete_Error = 74521532
    End Enum

#Region "Declarations"

    ''' <summary>
    ''' Assigned only in PreInit by SaveUserParameters. Init passes it to SaveParamDocument, and
    ''' TestComplete passes it to RestoreParamDocument and RestoreUserParameters. If PreInit returns
    ''' early or throws, it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Assigned only in Init by opening the working copy, and handed to the document checks in
    ''' PreTest. It is Nothing until Init reaches the Open call.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    Private documentManager As New Tools.DocumentManager()

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Each phase reads its folder and file locations through this property, so it must hold a
    ''' value before PreInit runs.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "PreInit"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Dim resultat As AssignedUnit.ReadyState

        Try

            ' Verification de l'etat de l'application (En court de fermeture ou non)
            resultat = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok goes back to the caller unchanged. The folders are then not
            ' emptied and userParameters is not saved.
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return resultat

            End If

            ' Vidage des répertoires de travail
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            ' Taches communes lors du PreInit
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' sauvegarde les parametres (niveaux d'affichage, ...)
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch excep As WindowsApplicationException
            ' An exception that already carries a number is rethrown as is, so it is never wrapped
            ' twice. The trace is closed first so each DebutTrace still has its FinTrace.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch excep As Exception
            ' Any other failure is wrapped with the class name and the original exception as
            ' inner, and logged before it is thrown.
            Dim appExcep As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString), excep)
            appExcep.ErrorNumber = enuExceptionNumber.AU3x8305_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", appExcep.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw appExcep
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base class gives the final state only after every step above has succeeded.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so the Finally block can reach it.
        Dim cpnFiles As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            ' The source folder comes from Paths.SourceFilePath and the destination is the working
            ' folder. The file names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1.
            Dim cpnFolders As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            cpnFolders.SourceFolder = Me.Paths.SourceFilePath
            cpnFolders.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            cpnFiles = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            cpnFolders.FileInfosList.Add(cpnFiles)

            ' The copy must finish before Open, because the next line opens the destination copy
            ' and not the source file.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(cpnFolders)

            document = My.Component.ApplicationManager.Application.Documents.Open(FileName:=Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Makes the copy the active document, which PreTest later checks through
            ' IsDocumentActive.
            document.Activate()

            ' These steps need the document already open. SaveParamDocument gets the settings that
            ' PreInit saved.
            My.Component.Init.ManageInitialView(Me.Paths)
            My.Component.Init.SaveParamDocument(Me.userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch excep As Exception
            Dim appExcep As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString), excep)
            appExcep.ErrorNumber = enuExceptionNumber.AU3x8305_Init_Error
            Trace.TraceError(String.Concat("Error : ", appExcep.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw appExcep
        Finally
            ' Runs on success and on failure alike.
            cpnFiles = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Each check runs only if the one before it returned Ok, and the first other state is returned
    ''' at once without calling the base class.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim resultat As AssignedUnit.ReadyState

        Try
            ' Verifie la présence de l'application
            resultat = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If

            ' The application is brought forward only after CommonTasks has confirmed it, so the
            ' document checks that follow act on it.
            My.Component.ApplicationManager.Activate()

            ' Verifie la présence du bon document
            resultat = My.Component.PreTest.GetDocument(Me.Resources, document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If

            ' Verifie la présence de la window active (pour la selection de texte, ...)
            resultat = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If

            ' Vérifie que la vue document est la normale
            resultat = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If

            ' Verifie la présence des bookmarks dans le document
            resultat = My.Component.PreTest.BookmarkExists(Me.Resources, document, New String() {"e01", "s01", "t01"})
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If

        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch excep As Exception
            Dim appExcep As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString), excep)
            appExcep.ErrorNumber = enuExceptionNumber.AU3x8305_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", appExcep.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw appExcep
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Restores settings and closes files in a fixed order, and returns the first state that is not
    ''' Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Dim resultat As AssignedUnit.ReadyState

        Try
            resultat = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers closing the files in the Jalralor folders. If that
                ' close fails, its result replaces the original. Otherwise the original None is
                ' returned. Any other state that is not Ok is returned straight away.
                If resultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim resFermeture As AssignedUnit.ReadyState
                    resFermeture = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If resFermeture.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return resFermeture
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return resultat
            End If

            ' Relit les paramètres sauvardés 
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            ' Ferme le Fichier Courant
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Ferme tous les fichiers autres que ceux d'JALRALOR
            resultat = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return resultat
            End If

            ' Restaure les paramètres Utilisateurs
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Ferme tous les fichiers des répertoires JALRALOR
            resultat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return resultat
            End If

            ' Effectue des tâches complémentaires
            resultat = My.Component.TestComplete.FinalTasks(Me.Resources)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return resultat
            End If

        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch excep As Exception
            Dim appExcep As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString), excep)
            appExcep.ErrorNumber = enuExceptionNumber.AU3x8305_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", appExcep.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw appExcep
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when every closing step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
