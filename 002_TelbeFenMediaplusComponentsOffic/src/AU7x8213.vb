' Runs one Outlook exercise through the lifecycle phases its base model defines. PreInit checks
' the environment and saves the user's settings. Init copies the exercise file and builds the
' exercise folder and its items under the Inbox. InitComplete sets the folder view, PreTest checks
' that the user is in the right folder with the expected items, Test scores the result, and
' TestComplete puts the saved settings back. Each phase except Test stops at the first helper
' whose ReadyState is not Ok and returns that state. The userParameters field carries the saved
' settings from PreInit to TestComplete, so both phases must run on the same instance.
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Friend Class AU7x8213
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit, then read back by
    ''' RestoreParamUser and RestoreRegistryValues in TestComplete. Replacing this object between
    ''' those phases would lose what was saved.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates, finds and reads the exercise folder and its tagged items. The folder itself is not
    ''' kept in a field: each phase looks it up again under the Inbox.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New Tools.DialogBox
    ''' <summary>
    ''' One error number per phase. It is set on the wrapping exception in that phase's generic
    ''' catch, so a logged failure shows which phase raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32
        AU7x8213_PreInit_Error = 74541881
        AU7x8213_Init_Error = 74541882
        AU7x8213_InitComplete_Error = 74541883
        AU7x8213_PreTest_Error = 74541884
        AU7x8213_Test_Error = 74541885
        AU7x8213_TestComplete_Error = 74541886
    End Enum

#Region "Instance Variables"

#End Region
#Region "Constructors"

#End Region

#Region "Shared Methods"

#End Region
    Public Overrides ReadOnly Property Guid() As Guid

        Get

        End Get
    End Property
#Region "Properties"
    ''' <summary>
    ''' Reads and writes go straight to the base property, so this class and the base share one
    ''' Paths value. Init and InitComplete take their source and working folders from it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths

        Get
            Return MyBase.Paths
        End Get

        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region
#Region "Public Methods"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'chargement des ressources spécifiques de l'AU
            Dim res As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Each check returns its own state as soon as it is not Ok. So the registry save below
            ' runs only after the resource, application and dialog checks have all passed.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            'Vérifie que l'application est bien Outlook 
            res = My.Component.PreInit.IsValidApplication()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            'Vérifie si boite de dialogue ouverte ou non
            res = My.Component.PreInit.IsDialogBoxClosed()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            'sauvegarde de la configuration avant l'exécution de l'AU
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' This runs after the registry save. A non-Ok return here or later in PreInit
            ' therefore leaves the saved values in userParameters without restoring them.
            res = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            'on teste si les comptes sont OK
            res = My.Component.PreInit.isCorrectAccount()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            'on sauvegarde les paramètres de l'utilisateur.
            My.Component.PreInit.SaveParamUser(userParameters)

            'affiche la fenêtre explorer de la boîte de réception
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            'tâches d'initialisation à la fin
            res = My.Component.PreInit.FinalTasks()
            ' FinalTasks is the last check. Its non-Ok state is returned just like the earlier
            ' ones, but after the trace end is written.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If

        Catch exp As Common.Exceptions.WindowsApplicationException
            ' An exception that is already of the application's own type is rethrown with Throw.
            ' This keeps its original error number and stack trace.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exp As Exception
            ' Any other exception is wrapped with the class name in the message and the original
            ' kept as the inner exception. It is then logged through Trace and thrown with this
            ' phase's number. The later phases follow the same pattern.
            Dim e As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            e.ErrorNumber = enuExceptionNumber.AU7x8213_PreInit_Error
            Diagnostics.Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok. The final ready state then comes from the
        ' base class.
        Return MyBase.PreInit
    End Function
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside Try so that the Finally block can clear it.
        Dim fi As Plugin.Base.Component.FileInfos = Nothing
        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try

            ' Nothing is copied or created unless CommonTasks returns Ok.
            Dim res As AssignedUnit.ReadyState = My.Component.Init.CommonTasks
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return res
            End If

            'deux noms de fichiers identiques dans les dossiers source(buffer) et destination(working folder)
            Dim fil As New Plugin.Base.Component.FolderInfos

            ' The copy goes from the base's source path to its working folder. The source and
            ' destination file names come from the resource strings File_SourceName_1 and
            ' File_DestinationName_1.
            fil.SourceFolder = Paths.SourceFilePath
            fil.DestinationFolder = Paths.Workingfolder

            fi = New Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fil.FileInfosList.Add(fi)

            Plugin.Base.Component.FileSystem.FileCopy(fil, False)

            'creation du repertoire JALRALOR
            jalralorFolder = jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            'initialise mes Mails JALRALOR + RDV + Tâche
            jalralorManager.createJalralorItems(jalralorFolder, Paths)

            'affiche la boite de réception
            common.displayFolder(jalralorFolder)

            'réalise les tâches de l'initialisation
            My.Component.Init.FinalTasks()

        Catch exp As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim e As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            e.ErrorNumber = enuExceptionNumber.AU7x8213_Init_Error
            Diagnostics.Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' Runs on success, on early return and on exception alike.
            fi = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Runs once Init has built the exercise folder. The view is applied to whichever folder the
    ''' active explorer currently shows.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'vérifie si l'utilisateur à corrigé l'AU
            Dim res As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If

            'applique une vue de type mail sur le dossier JALRALOR
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, Tools.JalralorFolderManager.viewType.messageView, Tools.JalralorFolderManager.sort.byReceivedDate, True)

            'vide le dossier " working file "
            common.emptyTheFolder(Paths.Workingfolder)

            ' By this point the working folder that Init copied into has been emptied. So the
            ' copied file is needed only up to this phase.
            res = My.Component.InitComplete.FinalTasks(True)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If

        Catch exp As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim e As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            e.ErrorNumber = enuExceptionNumber.AU7x8213_InitComplete_Error
            Diagnostics.Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The folder reference is filled only after the explorer checks pass.
        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try
            Dim res As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            'vérifie si un explorateur est ouvert
            res = My.Component.PreTest.hasExplorer()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            ' Activate is called between the two explorer checks. This way hasCorrectExplorer
            ' reads ActiveExplorer after activation and requires it to show mail items.
            My.Component.ApplicationManager.Activate(False)

            'vérifie si un explorateur correct est actif
            res = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            'récupère le dossier JALRALOR
            jalralorFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            ' The folder checks run in order: existence first, then whether it is the active
            ' folder, then its item count. Each later check uses the same reference.
            res = My.Component.PreTest.FolderExists(jalralorFolder)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            res = My.Component.PreTest.isFolderActive(jalralorFolder)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            res = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorFolder)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            ' The item tagged mail-4 checked here is the one Test scores. Passing this check means
            ' Test can find it.
            res = My.Component.PreTest.hasCorrectItemInFolder("mail-4", jalralorFolder, True)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            res = My.Component.PreTest.FinalTasks()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
        Catch exp As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim e As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            e.ErrorNumber = enuExceptionNumber.AU7x8213_PreTest_Error
            Diagnostics.Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function
    ''' <summary>
    ''' The result is returned through the ByRef parameter. The returned ReadyState is Ok on both
    ''' scoring paths.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The caller's result is replaced with a new object before anything can fail.
        result = New Plugin.Interfaces.AssignedUnit.Result

        Try
            Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            ' If no item carries the tag, CType yields Nothing and reading NoAging throws. A
            ' tagged item that is not a MailItem throws on the cast instead. Both cases end in the
            ' generic catch with the Test number.
            If CType(jalralorManager.getObjectTaggedFromFolder("mail-4", jalralorFolder), Microsoft.Office.Interop.Outlook.MailItem).NoAging = False Then
                ' If NoAging is False, the score is 0 and the message comes from the resource
                ' Html_Response_SRF. For example, a mail the user never changed scores 0, while
                ' one with NoAging set scores 100 with the well-done message.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If
        Catch exp As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exp As Exception
            Dim e As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            e.ErrorNumber = enuExceptionNumber.AU7x8213_Test_Error
            Diagnostics.Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e

        Finally

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Reached only on the score-100 path, since the score-0 path returns earlier.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' When CommonTasks is not Ok, the user parameters and the view are left untouched.
            Dim res As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Any non-Ok state other than ShowDialogAndWaitForManualAction still restores the
                ' registry before returning. In the manual-action state the registry is left as it
                ' is.
                If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return res
            End If

            'restaure les paramètres de l'utilisateur.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'suppression de la vue JALRALOR
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))

            'restaure la configuration avant l'exécution de l'AU
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            ' FinalTasks runs after every restore. So a non-Ok result here is returned with the
            ' user's parameters and registry values already put back.
            res = My.Component.TestComplete.FinalTasks(Paths)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

        Catch exp As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim e As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            e.ErrorNumber = enuExceptionNumber.AU7x8213_TestComplete_Error
            Diagnostics.Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when CommonTasks and FinalTasks both returned Ok.
        Return MyBase.TestComplete
    End Function
#End Region
#Region "Public Events"

#End Region

End Class
