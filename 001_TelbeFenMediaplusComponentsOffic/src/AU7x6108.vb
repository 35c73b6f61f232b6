' Implements the assigned-unit lifecycle for an Outlook exercise by overriding the base model's
' phases, which the host is expected to call in order: PreInit, Init, InitComplete, PreTest, Test,
' TestComplete. PreInit validates the environment and saves user and registry settings into the
' shared userParameters field. Init copies a resource file into the working folder and builds the
' JALRALOR exercise folder and its items under the inbox. Test scores only whether a file of the
' expected name exists in the working folder. TestComplete restores the saved settings and removes
' the folder view.
Option Explicit On

Imports sys = System
Imports trace = System.Diagnostics.Trace
Imports file = System.IO.File
Imports directory = System.IO.Directory
Imports path = System.IO.Path

Imports outlook = Microsoft.Office.Interop.Outlook
Imports word = Microsoft.Office.Interop.Word
Imports templateWord = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.TemplateWord


Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports soft = TelbeFen.Mediaplus.Components.Office.V2013.Outlook


''' <summary>
''' Class principale contenant le code spécifique au PlugIn AU7x6108
''' </summary>
''' <remarks></remarks>
Friend Class AU7x6108
    Inherits AssignedUnitModel


#Region "Constantes"

    ''' <summary>
    ''' Gives each phase its own error number. The catch blocks attach these to the
    ''' WindowsApplicationException they build, so a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6108_PreInit_Error = 42506500
        AU7x6108_Init_Error = 42506501
        AU7x6108_InitComplete_Error = 42506502
        AU7x6108_PreTest_Error = 42506503
        AU7x6108_Test_Error = 42506504
        AU7x6108_TestComplete_Error = 42506505
        AU7x6108_isDocumentSaved_Error = 42506506
    End Enum

#End Region


#Region "Variables"

    ''' <summary>
    ''' Shared between PreInit, which fills it through SaveRegistryValues and SaveParamUser, and
    ''' TestComplete, which passes it back to RestoreParamUser and RestoreRegistryValues. Both
    ''' phases must run on the same instance for the restore to see the saved values.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used by Init to create the exercise folder and its items, by InitComplete to apply the view,
    ''' and by PreTest and TestComplete to find the folder again.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common

    Public Overrides ReadOnly Property Guid() As sys.Guid
        Get
        End Get
    End Property

#End Region


#Region "Proprietes"

    ''' <summary>
    ''' Shadows the base Paths with the Outlook component's Paths type, which gives this class
    ''' SourceFilePath and Workingfolder. CType throws InvalidCastException if the base holds a
    ''' Paths object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As soft.Component.Paths
        Get
            Return CType(MyBase.Paths, soft.Component.Paths)
        End Get
        Set(ByVal Value As soft.Component.Paths)
            MyBase.Paths = Value
        End Set
    End Property

#End Region


#Region "Evènements Classe Mère"

    ''' <summary>
    ''' Evènement de pré-initialisation de l'UA
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState

        ' Each check below returns its non-Ok ReadyState at once, which skips the later steps and
        ' MyBase.PreInit. The base result is returned only when every step passes.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            ' Initialisation des ressources de la classe courante (UA)
            Dim retVal As ReadyState = My.Component.PreInit.initAU(MyBase.Resources)
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retVal
            End If

            retVal = My.Component.PreInit.IsValidApplication()
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retVal
            End If

            retVal = My.Component.PreInit.IsDialogBoxClosed()
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retVal
            End If

            ' Registry values are saved before CommonTasks and the later steps change anything, so
            ' TestComplete can restore them.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            retVal = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retVal
            End If

            retVal = My.Component.PreInit.isCorrectAccount()
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retVal
            End If

            'Sauvegarde des options Outlook 
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens the inbox in a maximized explorer so that an explorer exists for later phases.
            ' PreTest checks for one with hasExplorer.
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            retVal = My.Component.PreInit.FinalTasks()
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return retVal
            End If

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch Ex As sys.Exception
            Const errNum As AU7x6108.enuExceptionNumber = AU7x6108.enuExceptionNumber.AU7x6108_PreInit_Error
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), Ex)
            ex2.ErrorNumber = errNum
            trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Evènement d'initialisation de l'UA
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim myJalralorExerciseDocumentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim files As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim mapiFiles As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            Dim retVal As ReadyState = My.Component.Init.CommonTasks()
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return retVal
            End If

            ' Chemin Fichier à copier
            files = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The file named by File_SourceName_1 is copied from SourceFilePath into Workingfolder
            ' as File_DestinationName_1. isDocumentSaved later looks for that same destination
            ' name in the same folder.
            files.SourceFolder = Paths.SourceFilePath
            files.DestinationFolder = Paths.Workingfolder

            mapiFiles = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                                                                                           My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            files.FileInfosList.Add(mapiFiles)

            ' La copie des fichiers nécessaires dans le repertoire de l'UA à partir du répertoire des ressources de la branche
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(files, False)

            ' The exercise folder is created under the inbox. PreTest and TestComplete find it
            ' again through getJalralorExerciseFolder with the same default folder.
            myJalralorExerciseDocumentFolder = jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            ' createJalralorItems receives Paths after the copy above, so the copied file is
            ' already in Workingfolder when the items are built.
            jalralorManager.createJalralorItems(myJalralorExerciseDocumentFolder, Paths)

            ' The exercise folder is displayed here, so the active explorer's current folder
            ' becomes the target of the view applied in InitComplete.
            common.displayFolder(myJalralorExerciseDocumentFolder)

            My.Component.Init.FinalTasks()

        Catch e As WindowsApplicationException
            ' Ecriture des traces
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As sys.Exception
            Const errNum As AU7x6108.enuExceptionNumber = AU7x6108.enuExceptionNumber.AU7x6108_Init_Error
            Dim retEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            retEx.ErrorNumber = errNum
            trace.TraceError("Error : " & retEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw retEx
        Finally
            files = Nothing
            mapiFiles = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Evènement de finalisation de l'initialisation de l'UA
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            Dim retVal As ReadyState = My.Component.InitComplete.CommonTasks()
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return retVal
            End If

            ' The view is applied to whatever folder the active explorer currently shows, not to a
            ' folder looked up by name. It therefore depends on Init having displayed the exercise
            ' folder and on the user not having moved to another folder.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, Tools.JalralorFolderManager.viewType.messageView, Tools.JalralorFolderManager.sort.byReceivedDate, True)
            ' Workingfolder is passed to emptyTheFolder after Init has used it. The presence check
            ' in Test therefore looks at that folder's contents as they are at test time.
            common.emptyTheFolder(Paths.Workingfolder)

            retVal = My.Component.InitComplete.FinalTasks()
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return retVal
            End If

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch Ex As sys.Exception
            Const errNum As AU7x6108.enuExceptionNumber = AU7x6108.enuExceptionNumber.AU7x6108_InitComplete_Error
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Ex)
            ex2.ErrorNumber = errNum
            trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Evènement de pré-test de l'UA
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState

        Dim myJalralorExerciseDocumentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            Dim retVal As ReadyState = My.Component.PreTest.CommonTasks()
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retVal
            End If

            retVal = My.Component.PreTest.hasExplorer()
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retVal
            End If

            ' The application is activated before the folder checks run.
            My.Component.ApplicationManager.Activate(False)

            ' Recuperation du dossier de mail de JALRALOR
            myJalralorExerciseDocumentFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            retVal = My.Component.PreTest.FolderExists(myJalralorExerciseDocumentFolder)
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retVal
            End If

            ' Three checks run in order: the folder exists, it holds the expected number of items,
            ' and it contains the item identified by the "mail-2" key. The first failure is
            ' returned as is.
            retVal = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(myJalralorExerciseDocumentFolder)
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retVal
            End If

            retVal = My.Component.PreTest.hasCorrectItemInFolder("mail-2", myJalralorExerciseDocumentFolder, True)
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retVal
            End If

            retVal = My.Component.PreTest.FinalTasks()
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retVal
            End If


        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch Ex As sys.Exception
            Const errNum As AU7x6108.enuExceptionNumber = AU7x6108.enuExceptionNumber.AU7x6108_PreTest_Error
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), Ex)
            ex2.ErrorNumber = errNum
            trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Evènement de test de l'UA
    ''' </summary>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Initialisation du résultat du test (pas de score)
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' The score has only two values. If the file is missing, Score is 0 with the
            ' Html_Response_A message. The phase still returns Ok, because the test ran and the
            ' user simply did not meet the goal. If the file is found, Score is 100 with
            ' HtmlWellDone.
            If isDocumentSaved() = False Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch Ex As sys.Exception
            Const errNum As AU7x6108.enuExceptionNumber = AU7x6108.enuExceptionNumber.AU7x6108_Test_Error
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), Ex)
            ex2.ErrorNumber = errNum
            trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ex2
        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Evènement de post-test de l'UA
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' If CommonTasks fails with any state other than ShowDialogAndWaitForManualAction, the
            ' registry values are restored before returning. With that state, the registry is not
            ' restored on this return.
            Dim retVal As ReadyState = My.Component.TestComplete.CommonTasks()
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If retVal.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return retVal
            End If

            ' Remise à Zéro de toutes les modifications (paramètres + registres + ...) (1/3)
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' The file name comes from a double lookup. The resource under
            ' "mail-2_property_fileattachment" gives another key, and the value of that key is the
            ' attachment name. Every ".docx" in that name is removed, so a value such as
            ' "Report.docx" is passed as "Report".
            retVal = My.Component.TestComplete.CloseFile(My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue("mail-2_property_fileattachment")).Replace(".docx", ""))
            ' If the file cannot be closed, the method returns before deleting the view and before
            ' restoring the registry.
            If retVal.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return retVal
            End If

            ' The exercise folder is found again from the inbox, just as in PreTest, rather than
            ' kept from Init, because each phase works from its own lookup.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))

            ' Remise à Zéro de toutes les modifications (paramètres + registres + ...) (2/3)
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            ' Remise à Zéro de toutes les modifications (paramètres + registres + ...) (3/3)
            My.Component.TestComplete.FinalTasks(Paths)

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch Ex As sys.Exception
            Const errNum As AU7x6108.enuExceptionNumber = AU7x6108.enuExceptionNumber.AU7x6108_TestComplete_Error
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), Ex)
            ex2.ErrorNumber = errNum
            trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function


    ''' <summary>
    ''' Permet de verifier que le document est bien présent, preuve de l'enregistrement du document fait par l'utilisateur
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function isDocumentSaved() As Boolean

        ' Presence of the file is the only evidence checked. Its content and save time are not
        ' examined.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "isDocumentSaved")
        Try

            ' The path is Workingfolder combined with File_DestinationName_1, the same name Init
            ' used as the copy's destination. File.Exists returns False, rather than throwing,
            ' when the file is missing or the path is invalid, so those cases score 0 in Test.
            If Not File.Exists(path.Combine(Paths.Workingfolder, My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))) Then
                Return False
            End If

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "isDocumentSaved")
            Throw
        Catch Ex As sys.Exception
            Const errNum As enuExceptionNumber = enuExceptionNumber.AU7x6108_isDocumentSaved_Error
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase isDocumentSaved de la classe : " & Me.GetType.ToString(), Ex)
            ex2.ErrorNumber = errNum
            trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "isDocumentSaved")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "isDocumentSaved")
        Return True

    End Function


#End Region

End Class
