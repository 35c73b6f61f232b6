' Runs an Outlook calendar exercise through the lifecycle phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, then scores whether the learner built a calendar group named
' jalralor that holds the right two contact calendars. Each phase calls the matching My.Component
' helpers in a fixed order and returns at once when a helper's ReadyState is not Ok. Any other
' exception is wrapped in a WindowsApplicationException tagged with that phase's number. Shared
' state links the phases: userParameters is saved in PreInit and restored in TestComplete. The
' group calendar menu flag on the nested ResourceManager is set in PreInit and PreTest, then read
' by HtmlQuery and Test. InitComplete and TestComplete both remove the jalralor group through
' deleteJALRALORCalendarGroup.
Imports Office = Microsoft.Office.Core
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component

Imports Microsoft.Office.Interop.Outlook


Partial Friend Class AU7x6407
    Inherits AssignedUnitModel

#Region " Classes privées "
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and handed back to
    ''' RestoreParamUser and RestoreRegistryValues in TestComplete, so the same instance must live
    ''' across all phases; replacing it between them would lose the saved values.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates the exercise contact folder and its items in Init, and supplies the resolved contact
    ''' names that hasCorrectContacts compares calendar names against.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Used to bring up the calendar explorer in PreInit and the current folder in Init.
    ''' </summary>
    Private common As New Tools.Common
#End Region

#Region " Resource "
    ''' <summary>
    ''' Adds a menu-state flag to the base resource manager so the question text can change.
    ''' SetResource puts an instance in pioResources, and PreInit, PreTest and Test DirectCast it
    ''' back to this type, so any other type there makes those casts fail.
    ''' </summary>
    Public Class ResourceManager
        Inherits AssignedUnit.ResourceManager

#Region " Champs "
        ''' <summary>
        ''' Starts True, so the normal query is shown until PreInit or PreTest has read the real
        ''' state of the group calendar menu.
        ''' </summary>
        Private _isGroupCalendarEnabled As Boolean = True
#End Region

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub
        ''' <summary>
        ''' Picks one of two resource keys: with the flag False it returns the
        ''' "Html_Query_GroupCalendarNotEnabled" text, otherwise "Html_Query".
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                If Not (Me.isGroupCalendarEnabled) Then
                    Return Me.GetStringValue("Html_Query_GroupCalendarNotEnabled")
                End If
                Return Me.GetStringValue("Html_Query")

            End Get
        End Property

        ''' <summary>
        ''' Written by PreInit and PreTest from the enabled state of the "MenuGroupCalendars"
        ''' command; read by HtmlQuery and by the first check in Test.
        ''' </summary>
        Public Property isGroupCalendarEnabled() As Boolean
            Get
                Return _isGroupCalendarEnabled
            End Get
            Set(ByVal value As Boolean)
                _isGroupCalendarEnabled = value
            End Set
        End Property

    End Class
#End Region

#Region " Numéro des exceptions "

    ''' <summary>
    ''' Each value is put in ErrorNumber by the catch block of the method named in its suffix, so a
    ''' logged number points back to the method that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6407_PreInit_Error = 42506733
        AU7x6407_Init_Error = 42506734
        AU7x6407_InitComplete_Error = 42506735
        AU7x6407_PreTest_Error = 42506736
        AU7x6407_Test_Error = 42506737
        AU7x6407_TestComplete_Error = 42506738
        AU7x6407_getJalralorCalendarGroup_Error = 43506620
        AU7x6407_hasCorrectContacts_Error = 43506621
        AU7x6407_deleteJALRALORCalendarGroup_Error = 43506622
    End Enum
#End Region

#Region " Déclaration du GUID"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region " Déclaration du Paths"
    ''' <summary>
    ''' Re-exposes the base Paths under the Outlook component type; both accessors forward to
    ''' MyBase, so both views read and write the same value.
    ''' </summary>
    Protected Shadows Property Paths() As Outlook.Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region " Pré-initialisation de la classe AssignedUnit "
    ''' <summary>
    ''' Cette méthode permet de faire les différentes tâches de pré-initialisation comme :
    ''' - Lancement d'outlook
    ''' - Sauvegarde des valeurs de la base de registre modifiées par l'unité assignée
    ''' - Fermeture boite de dialogue ...
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        '*******************************************************************************
        'Ecriture de la trace de début de la fonction
        '*******************************************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim sTache As Client.Plugin.Base.AssignedUnit.ReadyState

            '****************************************************************************
            'Chargement des ressources localisées
            '****************************************************************************
            sTache = My.Component.PreInit.initAU(Me.Resources)
            ' Each step below returns its ReadyState straight away when it is not Ok, so the
            ' registry save, the account check and the parameter save run only after all earlier
            ' steps have passed.
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return sTache
            End If

            '****************************************************************************
            'Test si l'Application est adéquat
            '****************************************************************************
            sTache = My.Component.PreInit.IsValidApplication()
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return sTache
            End If

            '****************************************************************************
            'Fermeture de la Boite de dialogue
            '****************************************************************************
            sTache = My.Component.PreInit.IsDialogBoxClosed()
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return sTache
            End If

            '****************************************************************************
            'Sauvegarde des paramétres utilisateur
            '****************************************************************************
            My.Component.PreInit.SaveRegistryValues(userParameters)

            '****************************************************************************
            'Réalisation des tâches communes
            '****************************************************************************
            sTache = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            ' CommonTasks gets the Outlook process name and Paths. Registry values were saved just
            ' before it, which gives TestComplete something to restore even if a later step stops
            ' the phase.
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return sTache
            End If

            '****************************************************************************
            'Test si le compte est ok
            '****************************************************************************
            sTache = My.Component.PreInit.isCorrectAccount()
            ' User parameters are saved only after the account check passes; a failed account
            ' returns before SaveParamUser runs.
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return sTache
            End If

            '****************************************************************************
            'Sauvegarde du paramétrage utilisateur                
            '****************************************************************************
            My.Component.PreInit.SaveParamUser(userParameters)

            '****************************************************************************
            'Affichage du calendrier
            '****************************************************************************
            common.displayExplorer(OlDefaultFolders.olFolderCalendar, OlWindowState.olMaximized)

            '****************************************************************************
            'Teste si le menu affichage de plusieurs calendriers est activé
            '****************************************************************************
            DirectCast(Me.pioResources, ResourceManager).isGroupCalendarEnabled = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetEnabledMso("MenuGroupCalendars")

            '****************************************************************************
            'Réalisation des tâches finales
            '****************************************************************************
            sTache = My.Component.PreInit.FinalTasks()
            ' FinalTasks runs after the calendar explorer is maximized and the group calendar menu
            ' state is stored in the resource manager. HtmlQuery reads that flag, so the question
            ' shown matches the menu state found here.
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return sTache
            End If

        Catch ex As Exceptions.WindowsApplicationException
            ' Exceptions already of the project's own type are rethrown unchanged, keeping their
            ' ErrorNumber; only the end trace is written.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as its inner exception, tagged with
            ' the PreInit number, logged with Trace.TraceError and thrown.
            Dim myEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x6407_PreInit_Error
            Trace.TraceError("Error : " & [myEx].ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step returned Ok; the final ReadyState then comes from the base
        ' class PreInit.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Initialisation de la classe AssignedUnit"
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Declared before the Try so the folder calls below share it. It receives the exercise
        ' contact folder created under the default contacts folder.
        Dim folder As MAPIFolder = Nothing
        Dim myInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        '*******************************************************************************
        'Ecriture de la trace de début de la fonction
        '*******************************************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Dim sTache As Client.Plugin.Base.AssignedUnit.ReadyState

            '****************************************************************************
            'Réalisation des tâches communes
            '****************************************************************************
            sTache = My.Component.Init.CommonTasks()
            ' On a non-Ok result the exercise folder and its contacts are not created.
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return sTache
            End If

            myInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            '*******************************************************************************
            'Stockage dans le paths, les dossiers sources et des fichiers de travail
            '*******************************************************************************
            myInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The same Paths is passed to createJalralorItems, which fills the new folder.
            ' ShowAsOutlookAB then lists that folder in the Outlook address book before the
            ' current folder is displayed.
            myInfos.DestinationFolder = Me.Paths.Workingfolder

            '****************************************************************************
            'Création du dossier dans dossier personnel outlook
            '****************************************************************************
            folder = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            '****************************************************************************
            'Création des contacts jalralor
            '*****************************************************************************
            jalralorManager.createJalralorItems(folder, Paths)

            '****************************************************************************
            'Affichage de la liste des contacts JALRALOR
            '*****************************************************************************
            folder.ShowAsOutlookAB = True

            '*****************************************************************************
            'Affichage du dossier contact
            '*****************************************************************************
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            '****************************************************************************
            'Réalisation des tâches finales
            '****************************************************************************
            My.Component.Init.FinalTasks()

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            ' Same wrapping as PreInit, tagged with the Init number.
            myEx.ErrorNumber = enuExceptionNumber.AU7x6407_Init_Error
            Trace.TraceError("Error : " & [myEx].ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myEx
        Finally
            ' The Finally block runs on every exit path, including the rethrows above.
            myInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' When all steps succeeded, the base class Init gives the final ReadyState.
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        '*******************************************************************************
        'Ecriture de la trace de début de la fonction
        '*******************************************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim sTache As Client.Plugin.Base.AssignedUnit.ReadyState

            '****************************************************************************
            'Réalisation des tâches communes
            '****************************************************************************
            sTache = My.Component.InitComplete.CommonTasks()
            ' deleteJALRALORCalendarGroup runs only when CommonTasks is Ok. It removes any
            ' existing group named jalralor before the test, because Test looks that group up by
            ' name.
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return sTache
            End If

            '*****************************************************************************
            'Supprimer le groupe e-calendriers JALRALOR
            '*****************************************************************************
            deleteJALRALORCalendarGroup()

            '****************************************************************************
            'Réalisation des tâches finales
            '****************************************************************************
            sTache = My.Component.InitComplete.FinalTasks()
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return sTache
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            ' The message text is the same as in Init; the error number tells the two phases
            ' apart.
            myEx.ErrorNumber = enuExceptionNumber.AU7x6407_InitComplete_Error
            Trace.TraceError("Error : " & [myEx].ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw [myEx]
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' The base class InitComplete supplies the result once both task sets are Ok.
        Return MyBase.InitComplete
    End Function
#End Region

#Region " PreTest"
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        '*******************************************************************************
        'Ecriture de la trace de début de la fonction
        '*******************************************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim sTache As Client.Plugin.Base.AssignedUnit.ReadyState

            '****************************************************************************
            'Réalisation des tâches communes
            '****************************************************************************
            sTache = My.Component.PreTest.CommonTasks()
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return sTache
            End If

            '*****************************************************************************
            'Teste si outlook est visible
            '*****************************************************************************
            sTache = My.Component.PreTest.hasExplorer()
            ' hasExplorer must pass before ActiveExplorer is used below for hasCorrectExplorer and
            ' for reading the menu state.
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return sTache
            End If

            '*****************************************************************************
            'Active la fenêtre outlook
            '*****************************************************************************
            My.Component.ApplicationManager.Activate(False)

            '*****************************************************************************
            'Teste si le dossier actif est un dossier calendrier
            '*****************************************************************************
            sTache = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem)
            ' hasCorrectExplorer checks the active explorer against appointment items, that is,
            ' whether a calendar folder is showing. Only then is the group calendar menu state
            ' read again.
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return sTache
            End If

            '****************************************************************************
            'Teste si le menu affichage de plusieurs calendriers est activé
            '****************************************************************************
            DirectCast(Me.pioResources, ResourceManager).isGroupCalendarEnabled = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetEnabledMso("MenuGroupCalendars")

            '****************************************************************************
            'Réalisation des tâches finales
            '****************************************************************************
            sTache = My.Component.PreTest.FinalTasks()
            ' The menu flag was refreshed just before FinalTasks, so Test judges the menu state as
            ' it was right before testing rather than as it was in PreInit.
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return sTache
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            ' Wrapped with the PreTest number; exceptions already of the project type pass through
            ' unchanged above.
            myEx.ErrorNumber = enuExceptionNumber.AU7x6407_PreTest_Error
            Trace.TraceError("Error : " & [myEx].ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw [myEx]
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All checks Ok, so the base class PreTest decides the returned state.
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
    ''' <summary>
    '''     Cette méthode contient l'action à réaliser lors du clique
    '''     sur le bouton de validation
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        '*******************************************************************************
        'Ecriture de la trace de début de la fonction
        '*******************************************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced on every call, so callers always get a fresh Result whatever they
        ' passed in by reference.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            '****************************************************************************
            'Test si le menu affichage group calendrier est activé
            '****************************************************************************
            If Not (DirectCast(Me.pioResources, ResourceManager).isGroupCalendarEnabled) Then
                ' First check: the menu was disabled when last read in PreInit or PreTest, so the
                ' score is 0. The message comes from this unit's own pioResources, while the later
                ' messages come from the component's AuResources.
                result.Score = 0
                result.Message = Me.pioResources.GetStringValue("Html_Response_A_GroupCalendarNotEnabled")
                ' A failed check still returns an Ok ReadyState: the outcome of the exercise
                ' travels in result.Score and result.Message, not in the state.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '****************************************************************************
            'teste si le calendrier JALRALOR est ajouté
            '****************************************************************************
            Dim jalralorCalendarGroup As NavigationGroup = getJalralorCalendarGroup()
            ' Nothing means no group named jalralor, in any letter case, exists in the calendar
            ' module of the navigation pane.
            If jalralorCalendarGroup Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '*****************************************************************************
            'Teste si le groupe JALRALOR contient les JALRALOR calendriers appropriés
            '*****************************************************************************
            If Not (hasCorrectContacts(jalralorCalendarGroup)) Then
                ' The group exists but fails hasCorrectContacts, either because it has the wrong
                ' number of folders or because a name does not match.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            '****************************************************************************
            'Tâche finispour le test
            '*****************************************************************************
            result.Score = 100
            ' Score 100 only when all three checks pass. Example: a group named "JALRALOR" holding
            ' exactly the calendars of contact-9 and contact-15 scores 100, while adding a third
            ' calendar drops the score to 0.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x6407_Test_Error
            Trace.TraceError("Error : " & [myEx].ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw [myEx]
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' The success path also returns Ok. An error during the checks is thrown as an exception
        ' rather than turned into a score.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete "
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        '*******************************************************************************
        'Ecriture de la trace de début de la fonction
        '*******************************************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim sTache As Client.Plugin.Base.AssignedUnit.ReadyState

            '****************************************************************************
            'Réalisation des tâches communes
            '****************************************************************************
            sTache = My.Component.TestComplete.CommonTasks()
            ' When CommonTasks is not Ok, registry values are restored at once, except when the
            ' state is ShowDialogAndWaitForManualAction. In that case nothing is restored here and
            ' the state is just returned.
            If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If sTache.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                ' On the Ok path below, the order is: user parameters restored, jalralor group
                ' removed, registry values restored, and FinalTasks run last with Paths.
                Return sTache
            End If

            '****************************************************************************
            'Restaure le paramétrage utilisateur en fin de session de test
            '****************************************************************************
            My.Component.TestComplete.RestoreParamUser(userParameters)

            '*****************************************************************************
            'Supprimer le groupe e-calendriers JALRALOR
            '*****************************************************************************
            deleteJALRALORCalendarGroup()

            '****************************************************************************
            'Restaure les cles en fin de session de test
            '****************************************************************************
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            '*****************************************************************************
            'Exécute les tâches finales
            '*****************************************************************************
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            ' Wrapped with the TestComplete number; this is the last phase, so the restore steps
            ' after a failing one are skipped.
            myEx.ErrorNumber = enuExceptionNumber.AU7x6407_TestComplete_Error
            Trace.TraceError("Error : " & [myEx].ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base class TestComplete gives the final state after all restore steps.
        Return MyBase.TestComplete
    End Function
#End Region

#Region "hasCorrectContacts "
    ''' <summary>
    ''' Returns True only when the group holds exactly two navigation folders and their display
    ''' names match, ignoring case, the names jalralorManager resolves for "contact-9" and
    ''' "contact-15". Otherwise it returns False, and any unexpected error is thrown.
    ''' </summary>
    Private Function hasCorrectContacts(ByVal calendarGroup As NavigationGroup) As Boolean
        ' Each flag is set by whichever folder matches that contact; both must end up True.
        Dim hasContact9 As Boolean = False
        Dim hasContact15 As Boolean = False
        '*******************************************************************************
        'Ecriture de la trace de début de la fonction
        '*******************************************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "hasCorrectContacts")


        ' The folder count is checked before any names are compared. Extra calendars in the group
        ' therefore fail the check even when both expected ones are present.
        Try
            '*****************************************************************************
            'si le group contient 2 dossiers alors le control suivant pourra être effectué
            '*****************************************************************************
            If calendarGroup.NavigationFolders.Count <> 2 Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectContacts")
                Return False
            End If

            '*****************************************************************************
            'Control des dossiers calendriers
            '*****************************************************************************
            For Each folder As NavigationFolder In calendarGroup.NavigationFolders
                ' The resolved name is looked up again for each folder, and both comparisons run
                ' on every folder. Comparing in lower case makes "Contact Nine" and "contact nine"
                ' equal, for example.
                If (folder.DisplayName.ToLower = jalralorManager.getUserContactResolveName("contact-9").ToLower) Then
                    hasContact9 = True
                End If
                If (folder.DisplayName.ToLower = jalralorManager.getUserContactResolveName("contact-15").ToLower) Then
                    hasContact15 = True
                End If
            Next

            ' Both flags are needed. Example: folders for contact-9 and some other contact leave
            ' hasContact15 False, so the result is False.
            If Not [hasContact9] Or Not [hasContact15] Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectContacts")
                Return False
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectContacts")
            Return True

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectContacts")
            Throw
        Catch ex As Exception
            Dim myEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            ' Tagged with this helper's own number, so Test's catch passes the exception through
            ' unchanged with that number kept.
            myEx.ErrorNumber = enuExceptionNumber.AU7x6407_hasCorrectContacts_Error
            Trace.TraceError("Error : " & [myEx].ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectContacts")
            Throw [myEx]
        End Try

    End Function

    ''' <summary>
    ''' The exercise calendar group (named JALRALOR) among the groups of the calendar module of the
    ''' navigation pane, Nothing when the learner has not created it.
    ''' </summary>
    Private Function getJalralorCalendarGroup() As NavigationGroup
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "getJalralorCalendarGroup")
        Try
            ' Looks only in the calendar module of the active explorer's navigation pane, so an
            ' active explorer must exist when this is called.
            Dim calendarModule As NavigationModule = My.Component.ApplicationManager.Application.ActiveExplorer.NavigationPane.Modules.GetNavigationModule(OlNavigationModuleType.olModuleCalendar)
            For Each group As NavigationGroup In calendarModule.NavigationGroups
                ' The name is compared in lower case against "jalralor", so "JALRALOR" and
                ' "Jalralor" also match; the first matching group is returned.
                If group.Name.ToLower = "jalralor" Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getJalralorCalendarGroup")
                    Return group
                End If
            Next
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getJalralorCalendarGroup")
            Throw
        Catch ex As Exception
            Dim myEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la recherche du groupe de calendriers de la classe : " + Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x6407_getJalralorCalendarGroup_Error
            Trace.TraceError("Error : " & [myEx].ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getJalralorCalendarGroup")
            Throw [myEx]
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getJalralorCalendarGroup")
        ' Reached when no group matches, including when the module has no groups at all.
        Return Nothing
    End Function

    ''' <summary>
    ''' Empties the jalralor calendar group, then deletes it; called by InitComplete and
    ''' TestComplete. Does nothing when the group is not there.
    ''' </summary>
    Private Sub deleteJALRALORCalendarGroup()
        '*******************************************************************************
        'Ecriture de la trace de début de la fonction
        '*******************************************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "deleteJALRALORCalendarGroup")

        Try

            Dim calendarGroup As NavigationGroup = getJalralorCalendarGroup()

            'si le groupe jalralor a été ajouté
            If calendarGroup IsNot Nothing Then
                ' Runs from Count down to 1 because removing an item shifts the later items of
                ' this 1-based collection. With two folders, index 2 is removed first, then index
                ' 1, so no later index goes past the end.
                For index As Integer = calendarGroup.NavigationFolders.Count To 1 Step -1
                    removeFolder(calendarGroup, calendarGroup.NavigationFolders.Item(index))
                Next

                ' The group is deleted only after its folders. Both removeFolder and deleteGroup
                ' ignore their own failures, so this method finishes even if a removal does not
                ' take effect.
                deleteGroup(calendarGroup)

            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "deleteJALRALORCalendarGroup")
            Throw
        Catch ex As Exception
            Dim myEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x6407_deleteJALRALORCalendarGroup_Error
            Trace.TraceError("Error : " & [myEx].ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "deleteJALRALORCalendarGroup")
            Throw [myEx]
        End Try

        '*******************************************************************************
        'Ecriture de la trace de fin de la fonction
        '*******************************************************************************
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "deleteJALRALORCalendarGroup")
    End Sub

    ''' <summary>
    ''' Removes one folder from the group. Any exception is caught and ignored, so the loop in
    ''' deleteJALRALORCalendarGroup goes on with the next folder.
    ''' </summary>
    Public Sub removeFolder(ByVal group As NavigationGroup, ByVal folder As NavigationFolder)
        Try
            group.NavigationFolders.Remove(folder)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub deleteGroup(ByVal group As NavigationGroup)
        Try
            ' Deletes the group through the NavigationGroups collection it belongs to, reached by
            ' casting Parent. Any exception, including a failed cast, is caught and ignored.
            DirectCast(group.Parent, NavigationGroups).Delete(group)
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Installs this file's ResourceManager, keyed by the runtime class name, into pioResources.
    ''' The DirectCasts in PreInit, PreTest and Test depend on this type being there.
    ''' </summary>
    Public Overrides Sub SetResource(resourceAssembly As System.Reflection.Assembly)
        Me.pioResources = New ResourceManager(Me.GetType().Name, resourceAssembly)
    End Sub

End Class
