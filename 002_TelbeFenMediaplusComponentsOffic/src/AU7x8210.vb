' Runs one Outlook exercise as a sequence of phase overrides: PreInit checks the environment,
' saves registry values and user parameters, and opens a maximized explorer on the Inbox; Init
' copies a source file into the working folder and builds the JALRALOR exercise folder and items
' from it; InitComplete applies the JALRALOR view and empties the working folder. PreTest checks
' the explorer, folder, item count and the "mail-4" item; Test scores that item; TestComplete
' restores what PreInit saved and removes the view. Each phase returns the first non-Ok ReadyState
' a helper reports, otherwise the base result. State is carried between phases only through the
' fields and the Outlook folder itself.
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools


Friend Class AU7x8210
    Inherits AssignedUnitModel
#Region "Variables"
    ' exception
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One error number per phase, consecutive from PreInit to TestComplete, so a logged number
        ''' identifies the phase whose unexpected exception was wrapped.
        ''' </summary>
        AU7x8210_PreInit_Error = 74541857
        AU7x8210_Init_Error = 74541858
        AU7x8210_InitComplete_Error = 74541859
        AU7x8210_PreTest_Error = 74541860
        AU7x8210_Test_Error = 74541861
        AU7x8210_TestComplete_Error = 74541862
    End Enum

    'Type variables globales
    Dim userParams As New UserParameters 'parametres utilisateurs
    ''' <summary>
    ''' Creates, finds, views and deletes views on the exercise folder under the Inbox; every phase
    ''' from Init to TestComplete locates that folder through it.
    ''' </summary>
    Dim jalralorManager As New JalralorFolderManager 'manipulateur des dossiers
    Dim commonFunctions As New Tools.Common 'fonctions principales
    Dim dialogs As New DialogBox ' boites de dialogue

#End Region

#Region "Methods"

#Region "Applicatif"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
#End Region

#Region "XP3"

    ''' <summary>
    ''' Shadows the base Paths with the Outlook-specific type; the getter casts whatever the base
    ''' holds, so a base value of another Paths type makes CType throw an InvalidCastException,
    ''' which each phase wraps with its own error number.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(MyBase.Paths, V2016.Outlook.Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Methodes publiques"
    ''' <summary>
    ''' Environment checks run in a fixed order and stop at the first non-Ok result, so a failing
    ''' check prevents registry values and user parameters from being saved.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim result As ReadyState
            'initialisation de l'unité 
            result = My.Component.PreInit.initAU(Resources)
            ' IsValidApplication and IsDialogBoxClosed run only after initAU succeeded, since they
            ' depend on the resources it loaded.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result
            'je teste si etat ok
            result = My.Component.PreInit.IsValidApplication()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result
            result = My.Component.PreInit.IsDialogBoxClosed
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result
            'sauvegarde cle de registre
            My.Component.PreInit.SaveRegistryValues(userParams)
            'je verifie que le programme est lancé par le compte administrateur
            result = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            ' CommonTasks receives the application process name from the resources and the
            ' shadowed Paths, which therefore must already be set on the base.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If
            'je verifie que le programme est lancé par le compte utilisateur
            result = My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If
            ' User parameters are saved only after both account checks pass, so TestComplete
            ' restores values captured under the checked account.
            My.Component.PreInit.SaveParamUser(userParams)

            'lancement de l'explorer sur boite de réception 
            commonFunctions.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            ' Test Final
            result = My.Component.PreInit.FinalTasks()
            ' Only this failure path ends the trace before returning; an Ok result falls through
            ' to the base PreInit result.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return result
            End If
        Catch winAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any exception not already a WindowsApplicationException is wrapped with the PreInit
            ' number and logged, keeping the inner exception for diagnosis.
            Dim newWinAppExcept As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", MyBase.GetType.ToString), ex)
            newWinAppExcept.ErrorNumber = enuExceptionNumber.AU7x8210_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", newWinAppExcept.ToString))
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw newWinAppExcept
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")

        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise file, then builds the folder and items from it; the copy must precede
    ''' createJalralorItems, which receives Paths and so can read the working folder.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        ' Declared outside Try so Finally can release it on every path.
        Dim fileInfo As FileInfos
        Dim MAPIFolder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")
        Try
            'taches communes d'initialisation
            Dim result As ReadyState = My.Component.Init.CommonTasks
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
                Return result
            End If

            ' chargement des donnees
            Dim folderInfos As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.Workingfolder}
            ' Source and destination file names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1; this single pair is the only entry in FileInfosList.
            fileInfo = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfo)
            Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            ' The folder is created under the Inbox, the same default folder PreInit opened in the
            ' explorer and later phases search.
            MAPIFolder = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            jalralorManager.createJalralorItems(MAPIFolder, Paths)
            ' Displaying the new folder makes it the explorer's current folder, which InitComplete
            ' reads.
            commonFunctions.displayFolder(MAPIFolder)

            ' Final
            My.Component.Init.FinalTasks()
        Catch winAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim newWinAppExcept As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", MyBase.GetType.ToString), ex)
            newWinAppExcept.ErrorNumber = enuExceptionNumber.AU7x8210_Init_Error
            Trace.TraceError(String.Concat("Error : ", newWinAppExcept.ToString))
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw newWinAppExcept
        Finally
            fileInfo = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")

        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Relies on Init having left the exercise folder active in the explorer and the copied files
    ''' in the working folder.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")
        Try
            ' taches communes d'initialisation complete
            Dim result As ReadyState = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
                Return result
            End If

            ' The view is applied to ActiveExplorer.CurrentFolder, not to a folder looked up by
            ' name, so it lands on whichever folder the explorer shows when this runs.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)

            ' The working folder is emptied once the items exist in Outlook; Init recreates its
            ' content on the next run through FileCopy.
            commonFunctions.emptyTheFolder(Paths.Workingfolder)

            ' Test Final            
            result = My.Component.InitComplete.FinalTasks(True)
            ' FinalTasks is called with True here; a non-Ok result is returned as is instead of
            ' the base InitComplete result.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch winAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim newWinAppExcept As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", MyBase.GetType.ToString), ex)
            newWinAppExcept.ErrorNumber = enuExceptionNumber.AU7x8210_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", newWinAppExcept.ToString))
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw newWinAppExcept
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Checks run from the application down to the single item, each returning early, so later
    ''' checks can assume the explorer, folder and item count were already validated.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim outilFolder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")
        Try
            Dim result As ReadyState
            result = My.Component.PreTest.CommonTasks
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            'test de la presence de l'explorer
            result = My.Component.PreTest.hasExplorer
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            ' recuperation et activation de l'explorer
            My.Component.ApplicationManager.Activate(False)

            ' je verifie que l'explorer correct est affiché 
            result = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, OlItemType.olMailItem)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            ' recuperation des dossiers 
            outilFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            result = My.Component.PreTest.FolderExists(outilFolder)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result
            'test si dossier actif 
            result = My.Component.PreTest.isFolderActive(outilFolder)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result
            ' test si dossier nombre d'items 
            result = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(outilFolder)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            ' je recupére le mail modifié
            result = My.Component.PreTest.hasCorrectItemInFolder("mail-4", outilFolder, True)
            ' The "mail-4" tag checked here is the same one Test retrieves, so Test can assume the
            ' tagged item exists.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result


            ' Test Final 
            result = My.Component.PreTest.FinalTasks
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return result
            End If
        Catch winAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim newWinAppExcept As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", MyBase.GetType.ToString), ex)
            newWinAppExcept.ErrorNumber = enuExceptionNumber.AU7x8210_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", newWinAppExcept.ToString))
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw newWinAppExcept
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' A failed check is reported through result.Score and result.Message while the phase still
    ''' returns Ok; only exceptions signal a failure of the phase itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        ' Today has a zero time part, so this is midnight of the day after the run; an item whose
        ' task start or due date is tomorrow at 09:00 does not match and scores 0.
        Dim dtDefaultDate As DateTime = Today.AddDays(1)
        Dim item As MailItem = Nothing
        Dim MAPIFolder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")
        ' The result is replaced at entry, so the caller never sees a score left from an earlier
        ' call.
        result = New Interfaces.AssignedUnit.Result
        Try
            '  verification du mail 
            MAPIFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            ' CType throws if the tagged object is not a MailItem; that exception is wrapped with
            ' the Test error number. The flag check runs first and returns its own message.
            item = CType(jalralorManager.getObjectTaggedFromFolder("mail-4", MAPIFolder), MailItem)
            'test si le message est marqué 
            If item.FlagStatus <> OlFlagStatus.olFlagMarked Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Or evaluates both sides and fails when either date differs, so start and due dates
            ' must both equal dtDefaultDate.
            If item.TaskStartDate <> dtDefaultDate Or item.TaskDueDate <> dtDefaultDate Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when the item is flagged and both dates match.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch winAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim newWinAppExcept As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", MyBase.GetType.ToString), ex)
            newWinAppExcept.ErrorNumber = enuExceptionNumber.AU7x8210_Test_Error
            Trace.TraceError(String.Concat("Error : ", newWinAppExcept.ToString))
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw newWinAppExcept
        Finally
            item = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes PreInit and InitComplete: user parameters, the JALRALOR view and registry values are
    ''' restored only when CommonTasks returns Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")
        Try
            Dim result As ReadyState = My.Component.TestComplete.CommonTasks
            'on restaure les mes parametres utilisateurs
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks asks to show a dialog and wait for manual action, registry
                ' values are left untouched; any other non-Ok state restores them before
                ' returning.
                If result.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If
                Return result
            End If

            'on restaure les parametres utilisateurs 
            My.Component.TestComplete.RestoreParamUser(userParams)
            'suppression de la vue JALRALOR 
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox))
            'on restaure les cles de registre
            My.Component.TestComplete.RestoreRegistryValues(userParams)
            ' Test Final
            result = My.Component.TestComplete.FinalTasks(Paths)
            ' FinalTasks receives the shadowed Paths, so the cast in the Paths getter runs here
            ' too.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

        Catch winAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim newWinAppExcept As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", MyBase.GetType.ToString), ex)
            newWinAppExcept.ErrorNumber = enuExceptionNumber.AU7x8210_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", newWinAppExcept.ToString))
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw newWinAppExcept
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function


#End Region

#End Region
End Class
