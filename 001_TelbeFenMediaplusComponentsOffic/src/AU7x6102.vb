' Runs an Outlook exercise in which the reading pane is hidden and the result is scored by whether
' the pane is visible again. Each phase method runs a chain of My.Component checks and returns the
' first ReadyState that is not Ok; if every check passes, it falls through to the base class
' result. InitComplete records in the shared userParameters object whether the preview pane was
' visible, then hides it. Test gives 100 when the pane is visible and 0 when it is not, and
' TestComplete with restoreReadingPane puts back the recorded pane state, user parameters and
' registry values. Each phase method and restoreReadingPane rethrows WindowsApplicationException
' unchanged and wraps any other exception in one carrying that method's own enuExceptionNumber.
Imports TelbeFen.Common.Exceptions
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

'-------------------------------------------------------------------------
' File name  	: AU7x6102.vb
' Description 	: 
' Created     	: 2016 
' Revision    	: 
'-------------------------------------------------------------------------
Friend Class AU7x6102
    Inherits AssignedUnitModel

#Region "ENUM. & OVERLOADS"

    ''' <summary>
    ''' Error codes set on wrapped exceptions so a failure can be traced to the phase that raised
    ''' it; only the first member has an explicit value.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU7x6102_PreInit_Error = 42506463
        ''' <summary>
        ''' Visual Basic numbers each following member one above the previous, so this is 42506464
        ''' and the last member, restoreReadingPane_Error, is 42506469; inserting a member shifts
        ''' every code after it.
        ''' </summary>
        AU7x6102_Init_Error
        AU7x6102_InitComplete_Error
        AU7x6102_PreTest_Error
        AU7x6102_Test_Error
        AU7x6102_TestComplete_Error
        AU7x6102_restoreReadingPane_Error

    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        '************************************************************************
        ' Routine  : Guid
        ' Retour   : System.Guid
        ' But      : AssignedUnit Guid
        '************************************************************************
        ' Revision : 
        '************************************************************************
        Get

            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member by name only: both accessors go straight to MyBase.Paths, so
    ''' code that reaches the base property through a base-typed reference still reads and writes
    ''' the same value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        '*****************************************************************************
        'Routine    : Property Paths
        'Retour     : Mise à jour des chemins de données
        'But        : Mise à jour des chemins de données
        '*****************************************************************************
        'Revision   : 
        '*****************************************************************************
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set

    End Property

    ''' <summary>
    ''' State shared across phases: PreInit fills it through the save calls, InitComplete stores the
    ''' reading pane flag, and TestComplete and restoreReadingPane read it back, so it must be this
    ''' one instance for the whole run.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    Dim jalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Helper used to show Inbox explorers and folders, to find which default folder is current,
    ''' and to restore the user's default folder.
    ''' </summary>
    Dim common As New Tools.Common()

#End Region

#Region "METHODES"

#Region "INITIALISATION / AFFECTATION"

    ''' <summary>
    ''' Every check below returns its ReadyState at once when it is not Ok, so later steps such as
    ''' saving parameters or showing the Inbox never run after an earlier refusal.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        '*****************************************************************************
        'Routine    : PreInit
        'Retour     : ReadyState
        'But        : Prise de chemin - Vérification de l'application - Sauvegarde des paramètres - Affichage de la boîte de réception
        '*****************************************************************************
        'Revision   : 10/09/2013 : optimisation code
        '*****************************************************************************
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Prise de chemin
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' initAU takes the unit's Resources and must come first, since the checks after it
            ' rely on the component it sets up.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            'Vérifie Application Outlook
            readyState = My.Component.PreInit.IsValidApplication()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            ' Returns when a dialog box is still open, before any registry or user values are
            ' saved.
            readyState = My.Component.PreInit.IsDialogBoxClosed()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            'Save Registry Values
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Fermeture tache
            readyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            ' CommonTasks gets the process name from resources and the current Paths, so Paths
            ' must already be set when PreInit runs.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            'Vérification du bon compte outlook.
            readyState = My.Component.PreInit.isCorrectAccount()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            'Sauvegarde des paramétres utilisateurs.
            My.Component.PreInit.SaveParamUser(userParameters)

            'Affichage du dossier reception.
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)

            'Validation des tâches propre à l'unité applicative.
            readyState = My.Component.PreInit.FinalTasks()
            ' Unlike the early returns above, this one closes the trace before returning.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original exception and its stack, so errors already
            ' classified elsewhere keep their own ErrorNumber.
            Throw
        Catch ex As Exception

            Dim exPre As WindowsApplicationException
            Dim exceptionNumber As enuExceptionNumber = enuExceptionNumber.AU7x6102_PreInit_Error

            ' Any other failure is wrapped with the original as inner exception, logged through
            ' Trace and rethrown with this phase's code, 42506463.
            exPre = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            exPre.ErrorNumber = exceptionNumber
            Trace.TraceError("Error : " & exPre.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exPre
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' With all checks Ok, the final ReadyState comes from the base class rather than from this
        ' method.
        Return MyBase.PreInit

    End Function


    ''' <summary>
    ''' Declares the locals outside the Try so the Finally block can clear them on every exit path.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        '*****************************************************************************
        'Routine    : Init
        'Retour     : ReadyState
        'But        : Affectation des variables membres de la classe - Affichage de la boîte de réception
        '*****************************************************************************
        'Revision   :
        '*****************************************************************************

        Dim objFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim filesInfos As Client.Plugin.Base.Component.FileInfos
        Dim foldersInfos, otherFoldersInfos As Client.Plugin.Base.Component.FolderInfos

        Try

            ' Contrôles et lancement de l'application
            Dim readyState = My.Component.Init.CommonTasks()
            ' A refused CommonTasks ends Init before any folder is displayed.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If


            'Affectation des Paths
            foldersInfos = New Client.Plugin.Base.Component.FolderInfos
            ' Source and destination folders both come from Paths, which PreInit's steps relied on
            ' as well.
            foldersInfos.SourceFolder = Paths.SourceFilePath
            foldersInfos.DestinationFolder = Paths.Workingfolder

            'Affichage sur le dossier Reception.
            common.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox))

            ' Validation des tâches propre à l'unité applicative.
            My.Component.Init.FinalTasks()


        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            Dim exPre As WindowsApplicationException
            Dim exceptionNumber As enuExceptionNumber = enuExceptionNumber.AU7x6102_Init_Error

            ' Wrapped with code 42506464, the Init member of enuExceptionNumber.
            exPre = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exPre.ErrorNumber = exceptionNumber
            Trace.TraceError("Error : " & exPre.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exPre

        Finally

            foldersInfos = Nothing
            filesInfos = Nothing
            otherFoldersInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function


    ''' <summary>
    ''' Must run after Init: it reads the active explorer that the earlier phases opened on the
    ''' Inbox.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        '*****************************************************************************
        'Routine    : InitComplete
        'Retour     : ReadyState
        'But        : Sauvegarde puis masquage du volet de lecture
        '*****************************************************************************
        'Revision   :   
        '*****************************************************************************
        Dim objCmdControls As Microsoft.Office.Core.CommandBarControls = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Controles et lancement de l'application
            Dim readyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

            'save reading pane
            userParameters.readingPane = My.Component.ApplicationManager.Application.ActiveExplorer.IsPaneVisible(OutlookInterop.OlPane.olPreview)

            'Hide reading pane
            If userParameters.readingPane Then
                My.Component.ApplicationManager.Application.ActiveExplorer.ShowPane(OutlookInterop.OlPane.olPreview, False)
            End If

            ' A non-Ok FinalTasks result is returned to the caller instead of the base
            ' InitComplete state.
            readyState = My.Component.InitComplete.FinalTasks()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim exPre As WindowsApplicationException
            Dim exceptionNumber As enuExceptionNumber = enuExceptionNumber.AU7x6102_InitComplete_Error

            ' Uses the same message text as Init, but ErrorNumber 42506465 tells the two phases
            ' apart.
            exPre = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exPre.ErrorNumber = exceptionNumber
            Trace.TraceError("Error : " & exPre.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exPre

        Finally

            objCmdControls = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region

#Region "TEST / FIN TEST"

    ''' <summary>
    ''' Checks run in an order that matters: hasExplorer confirms an explorer exists before
    ''' ActiveExplorer is used below.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        '*****************************************************************************
        'Routine    : PreTest
        'Retour     : ReadyState
        'But        : Pré test de l'unité applicative 
        '*****************************************************************************
        'Revision   : 29/10/2007 : Déplacement du test de connectivité vers le PreInit                                                                                                     
        '*****************************************************************************
        'Outlook
        Dim objFolder As OutlookInterop.MAPIFolder = Nothing
        Dim myNewItem As OutlookInterop.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Controles et lancement de l'application
            Dim result = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If
            result = My.Component.PreTest.hasExplorer()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If


            ' Activate is called only after an explorer is known to exist and before the active
            ' explorer is inspected.
            My.Component.ApplicationManager.Activate(False)

            'Vérifie que l'explorateur actif affiche des éléments de courrier.
            result = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), OutlookInterop.OlItemType.olMailItem)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Also requires the Inbox itself to be the active folder, not merely some mail folder.
            result = My.Component.PreTest.isFolderActive(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox))
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If


            ' Validation des tâches propre à l'unité applicative.
            result = My.Component.PreTest.FinalTasks
            ' Only this early return closes the trace; the earlier checks return without calling
            ' FinTrace.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If


        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim exPre As WindowsApplicationException
            Dim exceptionNumber As enuExceptionNumber = enuExceptionNumber.AU7x6102_PreTest_Error

            exPre = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            exPre.ErrorNumber = exceptionNumber
            Trace.TraceError("Error : " & exPre.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exPre
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Scoring depends only on the preview pane of the active explorer at the moment Test runs.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        '*****************************************************************************
        'Routine    : Test
        'Retour     : ReadyState
        'But        : Test de l'exercice
        '*****************************************************************************
        'Revision   :      
        '*****************************************************************************
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The ByRef result is replaced before the Try, so the caller always receives a new Result
        ' object, even when an exception is thrown afterwards.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' Example: the pane was hidden in InitComplete and the learner did not show it again,
            ' so IsPaneVisible is False, Score is 0 and the Html_Response_A message is returned
            ' with an Ok state.
            If (Not My.Component.ApplicationManager.Application.ActiveExplorer.IsPaneVisible(OutlookInterop.OlPane.olPreview)) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the pane is visible: full score with the well-done message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim exPre As WindowsApplicationException
            Dim exceptionNumber As enuExceptionNumber = enuExceptionNumber.AU7x6102_Test_Error

            ' Wrapped with code 42506467, the Test member of the enumeration.
            exPre = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            exPre.ErrorNumber = exceptionNumber
            Trace.TraceError("Error : " & exPre.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exPre

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Puts the user's environment back; the order here is parameters, then reading pane, then
    ''' registry values, then final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        '*****************************************************************************
        'Routine    : TestComplete
        'Retour     : ReadyState
        'But        : Restaurer les paramètres utilisateur et le volet de lecture
        '*****************************************************************************
        'Revision   :
        '*****************************************************************************
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Vérifie s'il est possible de fermer gracieusement l'application.
            readyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On any refusal other than ShowDialogAndWaitForManualAction, registry values are
                ' still restored before returning; when manual action is awaited they are left as
                ' they are and the state is returned alone.
                If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return readyState

            End If

            ' Restauration des paramètres utilisateur.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'replace reading pane
            If My.Component.ApplicationManager.Application.Explorers.Count > 0 Then
                restoreReadingPane()
            End If

            ' Restauration des paramètres du Menu Email / Agenda. 
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            ' Validation des tâches propre à l'unité applicative.
            My.Component.TestComplete.FinalTasks(Paths)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim exPre As WindowsApplicationException
            Dim exceptionNumber As enuExceptionNumber = enuExceptionNumber.AU7x6102_TestComplete_Error

            ' Wrapped with code 42506468, the TestComplete member of the enumeration.
            exPre = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            exPre.ErrorNumber = exceptionNumber
            Trace.TraceError("Error : " & exPre.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exPre

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function
#End Region

#Region "RESTORE READING PANE"

    ''' <summary>
    ''' Restores the preview pane state saved in InitComplete on an explorer showing the Inbox,
    ''' opening a temporary one when the active explorer is elsewhere.
    ''' </summary>
    Public Sub restoreReadingPane()
        '*****************************************************************************
        'Routine    : sub restoreReadingPane()
        'Retour     : 
        'But        : Restaurer l'état du volet de lecture de l'utilisateur
        '*****************************************************************************
        'Revision   :             
        '*****************************************************************************
        Dim isDefaultFolder As Boolean = False
        ' Holds either the active explorer or a newly added one; only a newly added one is closed
        ' at the end.
        Dim objExplorer As OutlookInterop.Explorer = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "restoreReadingPane")

        Try

            'if the current active folder is not Inbox, add an explorer to display Inbox.
            If common.getCurrentDefaultFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder) <> OutlookInterop.OlDefaultFolders.olFolderInbox Then
                objExplorer = My.Component.ApplicationManager.Application.Explorers.Add(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), OutlookInterop.OlFolderDisplayMode.olFolderDisplayNormal)
                ' Despite its name, this flag records that a new explorer was created here and so
                ' must be closed below.
                isDefaultFolder = True
            Else
                ' Already on the Inbox, so the pane is set on the explorer the user is looking at.
                objExplorer = My.Component.ApplicationManager.Application.ActiveExplorer()
            End If

            'if current is not default value, restore readingpane
            If userParameters.readingPane <> objExplorer.IsPaneVisible(OutlookInterop.OlPane.olPreview) Then
                ' ShowPane is called only when the Inbox explorer's pane differs from the
                ' saved state, so a pane already in the saved state is left alone.
                objExplorer.ShowPane(OutlookInterop.OlPane.olPreview, userParameters.readingPane)
            End If

            'if explorer has been created, then reset active folder to default value
            If isDefaultFolder Then
                ' Restauration du dossier par defaut de l'utilisateur
                common.restoreDefaultFolder(userParameters)
                ' restoreDefaultFolder runs before the temporary explorer is closed, then the
                ' added explorer is closed so only the user's own windows remain. Example: saved
                ' readingPane True, user left the pane hidden, so ShowPane(True) ran above and
                ' this block then removes the extra window.
                objExplorer.Close()
            End If


        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "restoreReadingPane")
            Throw
        Catch ex As Exception


            Dim exPre As WindowsApplicationException
            Dim exceptionNumber As enuExceptionNumber = enuExceptionNumber.AU7x6102_restoreReadingPane_Error

            ' Wrapped with code 42506469, the last member of enuExceptionNumber, and rethrown to
            ' TestComplete, which passes it on unchanged.
            exPre = New WindowsApplicationException("Une erreur est survenue durant la procédure restoreReadingPane de la classe : " & Me.GetType.ToString(), ex)
            exPre.ErrorNumber = exceptionNumber
            Trace.TraceError("Error : " & exPre.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "restoreReadingPane")
            Throw exPre

        Finally

            ' Clears the reference on every path, including after a failed Explorers.Add, where it
            ' is still Nothing.
            objExplorer = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "restoreReadingPane")

    End Sub

#End Region

#End Region

End Class
