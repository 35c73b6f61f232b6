''' <summary>
''' Exercise check run by the host in phase order: PreInit, Init, InitComplete, PreTest, Test,
''' TestComplete. PreInit saves the user's registry values and parameters, and TestComplete
''' restores them from the same userParams instance.
''' </summary>
Class AU7x8201
    Inherits AssignedUnitModel

    'Définition des éléments disdoney éléments de configuration ou de modification de la base de registre
    Private userParams As New AssignedUnits.Tools.UserParameters

    'Construction des Objet
    Private jalralorManager As New AssignedUnits.Tools.JalralorFolderManager
    Private commonTools As New AssignedUnits.Tools.Common
    Private dialogBoxTools As New AssignedUnits.Tools.DialogBox

#Region "Définition des exceptions"
    ''' <summary>
    ''' One error number per phase. Exceptions of any other type are wrapped in a
    ''' WindowsApplicationException carrying the number of the phase they occurred in.
    ''' WindowsApplicationExceptions are rethrown unchanged and keep their own number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8201_PreInit_Error = 74541799
        AU7x8201_Init_Error = 74541800
        AU7x8201_InitComplete_Error = 74541801
        AU7x8201_PreTest_Error = 74541802
        AU7x8201_Test_Error = 74541803
        AU7x8201_TestComplete_Error = 74541804
    End Enum
#End Region

#Region " AssignedUnit Base Class Members "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    'Cast et redéfinition des propriétés pour forcer l'intellisense à prendre les bonnes propriétés
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' Exposes the base Paths as Component.Paths. If the base holds a different Paths
            ' type, the CType cast raises an InvalidCastException.
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Pre Init"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Début de la fonction
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim tmpState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Initialisation de la part
            tmpState = My.Component.PreInit.initAU(Resources)
            ' Each check stops PreInit at its first non-Ready state and returns that state to
            ' the host unchanged.
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            'Vérifie s'il s'agit d'une bonne application, pas utile sur une PA cependant
            tmpState = My.Component.PreInit.IsValidApplication()
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            'Vérifie s'il n'y pas de boites de dialogue actives
            tmpState = My.Component.PreInit.IsDialogBoxClosed()
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            'Sauvegarde des valeurs modifiées de la base de registre
            My.Component.PreInit.SaveRegistryValues(userParams)

            'Executer les tâches commune à toutes les UAs
            tmpState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            'Vérification que c'est le bon compte qui est paramétré, bloquant si ce n'est pas le cas
            tmpState = My.Component.PreInit.isCorrectAccount
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            'Sauvegarde des paramètres de l'utilisateur
            My.Component.PreInit.SaveParamUser(userParams)

            ' Shows the Inbox maximized so the explorer window exists before FinalTasks runs.
            commonTools.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            'Fermeture de l'écran de création du compte
            tmpState = My.Component.PreInit.FinalTasks()
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin du traçage de la fonction
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'Propagation vers la classe client
            Throw
        Catch ex As Exception
            ' Wraps the unexpected exception with the PreInit number and keeps the original as
            ' the inner exception.
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8201_PreInit_Error
            Trace.TraceError("Error : " & appEx.ToString)

            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'Propagation vers la classe client
            Throw appEx
        End Try

        'Fin du traçage de la fonction
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Si cette UA n'est pas un prérequis pour d'autres elle doit quand même retourner un statut
        'Cette commande sera chargée d'indiquer que l'ensemble des traitement s'est correctement déroullé
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Début de la fonction
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim myMapiFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim fileInfoList As Client.Plugin.Base.Component.FileInfos
        Try
            'Executer les tâches spécifique à toutes les UAs
            Dim tmpState As Client.Plugin.Base.AssignedUnit.ReadyState
            tmpState = My.Component.Init.CommonTasks()
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin du traçage de la fonction
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return tmpState
            End If

            ' Copy files for AU 1.1
            Dim copyInfos As New Client.Plugin.Base.Component.FolderInfos
            ' Copies the exercise source file into the working folder. InitComplete later
            ' empties that folder, so the copy is only available during Init.
            copyInfos.SourceFolder = Me.Paths.SourceFilePath
            copyInfos.DestinationFolder = Me.Paths.Workingfolder
            fileInfoList = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            copyInfos.FileInfosList.Add(fileInfoList)
            Client.Plugin.Base.Component.FileSystem.FileCopy(copyInfos, False)

            ' The exercise folder is created under the Inbox. PreTest, Test and TestComplete
            ' look it up again under the same parent, so that parent must stay the same in
            ' every phase.
            myMapiFolder = jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            ' Fills the new folder with the sample messages. PreTest later checks their number
            ' and that mail-5 is present.
            jalralorManager.createJalralorItems(myMapiFolder, Paths)

            'Affiche le dossier
            commonTools.displayFolder(myMapiFolder)

            'Executer les tâches de fin spécifique à toutes les UAs
            My.Component.Init.FinalTasks()
        Catch ex As Common.Exceptions.WindowsApplicationException
            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'Propagation vers la classe client
            Throw
        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8201_Init_Error
            Trace.TraceError("Error : " & appEx.ToString)
            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            'Propagation vers la classe client
            Throw appEx
        Finally
            ' Runs on every exit path, including the early return and both rethrows.
            fileInfoList = Nothing
        End Try

        'Fin du traçage de la fonction
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'Si cette UA n'est pas un prérequis pour d'autres elle doit quand même retourner un statut
        'Cette commande sera chargée d'indiquer que l'ensemble des traitement s'est correctement déroullé
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Début de la fonction
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Executer les tâches commune à toutes les UAs
            Dim tmpState As Client.Plugin.Base.AssignedUnit.ReadyState
            tmpState = My.Component.InitComplete.CommonTasks()
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin du traçage de la fonction
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpState
            End If

            ' Applies the JALRALOR message view, sorted by received date, to the current
            ' folder. This is the folder displayed at the end of Init. TestComplete deletes
            ' this view from the exercise folder.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder, AssignedUnits.Tools.JalralorFolderManager.viewType.messageView, AssignedUnits.Tools.JalralorFolderManager.sort.byReceivedDate, True)
            ' The working folder is emptied only after the items have been created from it.
            commonTools.emptyTheFolder(Paths.Workingfolder)

            'Annule une eventuelle recherche dans la boite mail ; prévue pour S4x93001
            My.Component.ApplicationManager.Application.ActiveExplorer.ClearSearch()

            'Executer les tâches de fin spécifique à toutes les UAs
            'Par défaut le boolean est à true, pour l'activer, mettre la propriété à true
            tmpState = My.Component.InitComplete.FinalTasks(True)
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin du traçage de la fonction
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'Propagation vers la classe client
            Throw
        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8201_InitComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)

            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'Propagation vers la classe client
            Throw appEx
        End Try

        'Fin du traçage de la fonction
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Si cette UA est un prérequis d'une autre UA, il sera nécessaire de retourner un statut
        'Cette commande sera chargée d'indiquer que l'ensemble des traitement s'est correctement déroullé
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Début du traçage de la fonction
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim myMapiFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try
            Dim tmpState As Client.Plugin.Base.AssignedUnit.ReadyState
            tmpState = My.Component.PreTest.CommonTasks()
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            ' An explorer must exist before Activate and before Test reads ActiveExplorer.
            tmpState = My.Component.PreTest.hasExplorer()
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            My.Component.ApplicationManager.Activate(False)

            myMapiFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            ' The exercise folder must still exist, hold the expected number of items and
            ' contain mail-5. Otherwise the attempt is not graded.
            tmpState = My.Component.PreTest.FolderExists(myMapiFolder)
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            tmpState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(myMapiFolder)
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            ' Requires the item "mail-5" to be present in the exercise folder before grading.
            tmpState = My.Component.PreTest.hasCorrectItemInFolder("mail-5", myMapiFolder, True)
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            tmpState = My.Component.PreTest.FinalTasks()
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin du traçage de la fonction
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Propagation vers la classe client
            Throw
        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8201_PreTest_Error
            Trace.TraceError("Error : " & appEx.ToString)

            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Propagation vers la classe client
            Throw appEx
        End Try

        'Fin du traçage de la fonction
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'Si cette UA est un prérequis d'une autre UA, il sera nécessaire de retourner un statut
        'Cette commande sera chargée d'indiquer que l'ensemble des traitement s'est correctement déroullé
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        'Début du traçage de la fonction
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        'Initialisation du résultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            'Scanner les processus lancés sur la machine
            Dim outlookDialog As IntPtr = dialogBoxTools.getHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer.Caption, False, 0, False, "")

            ' The checks run in a fixed order: search text, then search scope, then current
            ' folder. Only the first failure is reported, so each message always describes a
            ' single fault. A failed attempt still returns Ready with score 0, because grading
            ' finished normally. The score is only ever 0 or 100.
            If hasSearchText(outlookDialog, My.Component.Resources.AuResources.GetStringValue("var_searchcriteria")) = False Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reads the pressed state of the ribbon toggle that limits the search to the
            ' current folder. Any other scope scores 0.
            If My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.GetPressedMso("SearchDownscopeToFolder") = False Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Folder paths are compared case-insensitively. The exercise folder is looked up
            ' again under the Inbox. If it cannot be found, reading FolderPath on Nothing
            ' raises an exception, which is reported as AU7x8201_Test_Error.
            If Not My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder Is Nothing AndAlso _
                My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.FolderPath.ToLower() <> jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox).FolderPath.ToLower Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A missing current folder fails with the same message as a wrong folder. The
            ' condition above deliberately skips this case so that FolderPath is never read on
            ' Nothing.
            If My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Propagation vers la classe client
            Throw
        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8201_Test_Error
            Trace.TraceError("Error : " & appEx.ToString)

            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Propagation vers la classe client
            Throw appEx
        End Try
        'Fin du traçage de la fonction
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Début du traçage de la fonction
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Executer les tâches commune à toutes les UAs
            Dim tmpState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Restauration de la base de registre : Exceptionnel si échec lors de cette phase
            tmpState = My.Component.TestComplete.CommonTasks()
            ' When CommonTasks does not return Ready, the registry is restored for every state
            ' except ReadyWithWarning. In both cases the method returns at once, so the search
            ' reset, parameter restore and view deletion below do not run.
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    'Restauration de la base de registre
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If

                Return tmpState
            End If


            ' ActiveExplorer can only be used while at least one explorer window is open, so
            ' the search is cleared only in that case.
            If My.Component.ApplicationManager.Application.Explorers.Count > 0 Then
                'Annule une eventuelle recherche dans la boite mail
                My.Component.ApplicationManager.Application.ActiveExplorer.ClearSearch()
            End If
            'Restauration des valeurs du dossier associé au compte
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Removes the view that InitComplete applied to the exercise folder.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))

            'Restauration de la base de registre
            My.Component.TestComplete.RestoreRegistryValues(userParams)

            'Executer les tâches de fin spécifique à toutes les UAs
            tmpState = My.Component.TestComplete.FinalTasks(Paths)
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState
        Catch ex As Common.Exceptions.WindowsApplicationException
            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Propagation vers la classe client
            Throw
        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8201_TestComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)

            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Propagation vers la classe client
            Throw appEx
        End Try

        'Fin du traçage de la fonction
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'Si cette UA n'a pas d'activité particulière
        'Cette commande sera chargée d'indiquer que l'ensemble des traitement s'est correctement déroullé
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Functions"

    ''' <summary>
    ''' Walks the search pane's window tree one level at a time: folderbar/AfxWndW, then
    ''' NUIDocumentWindow/NetUINativeHWNDHost, then NetUIHWND, then NetUICtrlNotifySink. If any
    ''' level is missing, the result is False. Test treats that the same as a wrong search text,
    ''' so a changed window layout scores 0.
    ''' </summary>
    Private Function hasSearchText(ByVal parentHandle As IntPtr, ByVal searchText As String) As Boolean
        'Début de la fonction
        AssignedUnits.Tools.TraceHelp.DebutTrace("DialogBox", "hasSearchText")

        Try
            Dim searchPane As IntPtr = dialogBoxTools.findHwndWindowEx(parentHandle, "folderbar", "AfxWndW")
            If searchPane = IntPtr.Zero Then Return False

            Dim nuiDocumentWindow As IntPtr = dialogBoxTools.findHwndWindowEx(searchPane, "NUIDocumentWindow", "NetUINativeHWNDHost")
            If nuiDocumentWindow = IntPtr.Zero Then Return False

            Dim nuiHWND As IntPtr = dialogBoxTools.findHwndWindowEx(nuiDocumentWindow, "", "NetUIHWND")
            If nuiHWND = IntPtr.Zero Then Return False

            Dim netUICtrlNotifySink As IntPtr = dialogBoxTools.findHwndWindowEx(nuiHWND, "", "NetUICtrlNotifySink")
            If netUICtrlNotifySink = IntPtr.Zero Then Return False

            ' The search box is expected as the first child of the notify-sink window. If
            ' there are no children, the result is False.
            Dim collSearch As List(Of IntPtr) = dialogBoxTools.GetChildWindows(netUICtrlNotifySink, False)
            If collSearch.Count = 0 Then Return False

            ' Only the first child window is examined. It must be a RICHEDIT60W control, and
            ' its text must equal searchText ignoring case. For example, "Budget" matches
            ' "budget". Both conditions are evaluated because And does not short-circuit.
            If dialogBoxTools.GetText(collSearch(0)).ToLower = searchText.ToLower And dialogBoxTools.getWindowClassName(collSearch(0)) = "RICHEDIT60W" Then Return True

            Return False

        Catch ex As Common.Exceptions.WindowsApplicationException
            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace("DialogBox", "hasSearchText")
            'Propagation vers la classe client
            Throw
        Catch ex As Exception
            ' Unexpected errors are wrapped without an ErrorNumber, unlike the phase methods.
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.getSearchElements pour la recherche des éléments dans le volet de recherche par API", ex)
            Trace.TraceError("Error : " & appEx.ToString)

            'Fin du traçage de la fonction
            AssignedUnits.Tools.TraceHelp.FinTrace("DialogBox", "hasSearchText")
            'Propagation vers la classe client
            Throw appEx
        End Try
    End Function


#End Region

End Class
