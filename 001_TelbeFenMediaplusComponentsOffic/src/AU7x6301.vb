#Region "Imports"

Option Explicit On
Option Infer Off

#End Region

''' <summary>
''' Runs the exercise in the phases PreInit, Init, PreTest and TestComplete. State passes
''' between phases through fields, such as userParameters saved in PreInit and restored in
''' TestComplete, so all phases must run on the same instance.
''' </summary>
Friend Class AU7x6301
    Inherits AssignedUnitModel

#Region "Members"

#Region "Attributes"

    'userParameters est un objet de la classe UserParameters permettant de stocker les valeurs modifiées durant l'execution de l'AU
    Dim userParameters As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.UserParameters

    Dim jalralorManager As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.JalralorFolderManager

    'initiation de la variable common  qui contient l'ensemble des methodes les plus utilisées
    Dim common As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.Common

    'initiation de la variable dialogBox  qui contient l'ensemble des methodes liées aux boîtes de dialogue
    Dim dialogBox As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.DialogBox

    'date du moment ou l'au lance une publication
    Dim dateToFind As Date

    'date d'initiation de la test case 
    Dim dateInit As Date

    'on stocke le rendez-vous courant  
    Dim currentAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing

    'on crée une liste dans laquelle on va stocker les rendez-vous créés
    Dim listAppointment As List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)

    'déterminer la liste de rendez-vous ouverts 
    Dim openedAppointments As List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)

#End Region

#End Region

#Region "Properties"


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Permet d'accéder aux propriètes des chemins
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' MyBase.Paths must hold a Component.Paths, or this CType throws
            ' InvalidCastException. Because the property is Shadows, a call through a
            ' base-class reference reaches the base property, not this one.
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "Methods"

#Region "Process"

    ''' <summary>
    ''' Phase de pré-initialisations
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Traces de debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ready As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'initialisation de l'AU
            ready = My.Component.PreInit.InitAU(Me.Resources)
            ' Each step returns its ReadyState at once unless it is OK. Every later step can
            ' therefore rely on all earlier ones having passed.
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return ready

            '### test si l'application Outlook existe
            'vérifier si l'application  Outlook existe et récupérer les chemins 
            ready = My.Component.PreInit.IsValidApplication()
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return ready

            'verifier si une boîte de dialogue est ouverte
            ready = My.Component.PreInit.IsDialogBoxClosed()
            ' Registry values are saved just below, only once the application and dialog
            ' checks pass. A return before this point has nothing saved.
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return ready

            '## Sauvegarder l'état inital de l'utilisateur 
            'Sauvegarder Les valeurs modifiées durant l'execution de l'AU
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Tâches communes à passer au niveau de la phase de preinit
            'ENTRANT :  L'app et ses chemins 
            ready = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return ready

            'verifier que le compte utilisé est le bon
            'ENTRANT : application qui doit être active 
            ready = My.Component.PreInit.isCorrectAccount()
            ' The user parameters saved below, after this check, are the ones RestoreParamUser
            ' puts back in TestComplete.
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return ready

            '## Préparations 
            'sauvegarder les parametres de l'utilisateur modifiés et enregistrer les dans la classe userParameters
            My.Component.PreInit.SaveParamUser(userParameters)

            'afficher le dossier calendrier
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' Appointments created after this moment count as new.
            dateInit = Date.Now

            'Taches Finales qui vont etre passées au niveau du preInit
            ready = My.Component.PreInit.FinalTasks()
            ' When FinalTasks is not OK, the trace is closed and its state returned. The base
            ' PreInit decides the result only when every step returned OK.
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                'Fin de la Trace 
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fin de la Trace 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException passes up unchanged with its own ErrorNumber. Any
            ' other exception is wrapped below with this phase's number from
            ' enuExceptionNumber.
            Throw
        Catch ex As Exception
            Dim AppEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            AppEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU7x6301_PreInit_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            'fin de traces 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw AppEx
        End Try

        'Fin de la Trace 
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

#Region "Class Commenting"
    '''<summary>
    '''EVOL : METHODES
    'Nom de la méthode : PreInit
    '''ANALYSE FONCTION
    '''- Description de la méthode : 
    ''' - Sauvergarde initiale des paramètres du registre
    ''' - test sur l'existence et la validité de l'application Outlook
    ''' - afficher le dossier Calendrier
    ''' - sauvegarde  des valeurs modifiées par l'utilisateur 
    '''- Données requises en entrée :  
    '''- Données obtenues en sortie :  
    '''- Fonctionnalités métier exploitant cette méthode : 
    '''--------------------------------------------------------------------------------<SUMMARY>
    '''</param>
    '''<returns type="Client.Plugin.Base.AssignedUnit.ReadyState">
    ''' </returns>
    '''</history>
#End Region
#End Region

#Region "Init"
    ''' <summary>
    ''' Phase d'initialisation 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'initiatlisation des variables 
        Dim objOutlookApp As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        'Traces de debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim listFile As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folderS As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim listFolder1 As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            'ENTRANT :  L'app et ses chemins 
            Dim ready As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'tâches communes 
            ready = My.Component.Init.CommonTasks()
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                'Fin de la Trace 
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return ready
            End If

            '## Chemins 
            folderS = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            'racine processus -> dossier source
            folderS.SourceFolder = Paths.SourceFilePath
            'dossier source -> destination 
            folderS.DestinationFolder = Paths.Workingfolder

            'afficher le chemin du dossier sélectionnée 
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            '## Traitements fonctionnels
            My.Component.Init.FinalTasks()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fin de la Trace 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim AppEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            AppEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU7x6301_Init_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            'Fin de la Trace 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppEx
        Finally
            'libération de la mémoire 
            folderS = Nothing
            listFile = Nothing
            listFolder1 = Nothing
        End Try

        'Fin de la Trace 
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

#Region "Class Commenting"
    '''<summary>
    '''EVOL : METHODES
    'Nom de la méthode : Init
    '''ANALYSE FONCTION
    '''- Description de la méthode : 
    ''' - chemin du dossier sur lequel l'utilisateur est positionné
    ''' - display folder
    '''- Données requises en entrée :  
    '''- Données obtenues en sortie :  
    '''- Fonctionnalités métier exploitant cette méthode : 
    '''--------------------------------------------------------------------------------<SUMMARY>
    '''</param>
    '''<returns type="Client.Plugin.Base.AssignedUnit.ReadyState">
    ''' </returns>
    '''</history>
#End Region

#End Region

#Region "PreTest"
    ''' <summary>
    ''' Phase de pré-test
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'initiatlisation des variables 
        Dim objOutlookApp As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        'Traces de debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim ready As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'tâches communes du pretest
            ready = My.Component.PreTest.CommonTasks()
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return ready

            '##avoir un explorer 
            ready = My.Component.PreTest.hasExplorer()
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return ready
            My.Component.ApplicationManager.Activate(False)

            ' vérifier l'existence de l'explorer actif 
            ready = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem)
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return ready

            'vérifier que la vue courante est bien la vue active 
            ready = My.Component.PreTest.isCurrentViewActive("JALRALOR", Microsoft.Office.Interop.Outlook.OlViewType.olCalendarView, My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            ' Fails unless the current folder's view is a calendar view named JALRALOR.
            ' TestComplete later removes that view from the default calendar folder.
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return ready

            '#Taches finales 
            ready = My.Component.PreTest.FinalTasks()
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                'Fin de la Trace 
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fin de la Trace 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim AppEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            AppEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU7x6301_PreTest_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            'Fin de la Trace 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw AppEx
        End Try

        'Fin de la Trace 
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function
#Region "Class Commenting"
    '''<summary>
    '''EVOL : METHODES
    'Nom de la méthode : PreTest
    '''ANALYSE FONCTION
    '''- Description de la méthode : 
    ''' - mettre le focus sur l'application
    ''' - vérifier l'existence de l'explorer outlook 
    ''' - vérifier si la vue courante est bien la vue calendrier JALRALOR
    ''' - FinalTasks : Récupérer tous les chemins qu'on va avoir besoin , les stocker dans la structure Path et les retourner . 
    '''- Données requises en entrée :  
    '''- Données obtenues en sortie :  
    '''- Fonctionnalités métier exploitant cette méthode : 
    '''--------------------------------------------------------------------------------<SUMMARY>
    '''</param>
    '''<returns type="Client.Plugin.Base.AssignedUnit.ReadyState">
    ''' </returns>
    '''</history>
#End Region

#End Region

#Region "Test"


#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Phase du testcomplete 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'déclaration des variables 
        Dim objOutlookApp As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        'Traces de debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'déclaration des variables 
            Dim ready As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'tâches communes 
            ready = My.Component.TestComplete.CommonTasks()
            ' For any state other than OK or Warning, the registry values saved in PreInit are
            ' restored before returning. A Warning returns with them left as they are. User
            ' parameters are not restored on either path.
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    'restorer les elements modifiés par l'utilisateur 
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            '# restorer les elements modifiés par l'utilisateur
            'Restorer les parametres par defaut 
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'objet  outlook
            objOutlookApp = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar)

            ' The list is built once before the loop. Each calendar item is checked against
            ' this snapshot, not against the folder as it changes during the deletions.
            listAppointment = GetListOfNewAppointment()

            Dim Cpt As Integer = 0

            Dim calendarItems As Microsoft.Office.Interop.Outlook.Items = objOutlookApp.Items
            For i As Integer = calendarItems.Count To 1 Step -1
                Dim item As Object = calendarItems.Item(i)
                Cpt += 1
                'on a deux liste, une ancienne et nouvelle et on compare entre le precendendete
                currentAppointment = item

                ' equalItem takes no second argument and compares against the
                ' currentAppointment field, so that field must be set to the item under test,
                ' as on the line above, before each Exists call.
                If listAppointment.Exists(AddressOf equalItem) Then
                    ' The open window is closed with olDiscard before deletion, so edits not
                    ' yet saved in it are dropped rather than written back.
                    If common.isInspectorOpened(currentAppointment.GetInspector) Then
                        currentAppointment.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    End If
                    ' Cpt counts every calendar item visited, not only the ones deleted, so
                    ' the name passed here differs for each item. The third item visited gives
                    ' "JALRALORDelAppointment3".
                    jalralorManager.deleteCompleteItem(currentAppointment, "JALRALORDelAppointment" + Cpt.ToString)
                End If
            Next

            'suppression d'inspecteurs ouvert 
            listAppointment = GetListOfNewAppointment()

            ' The list is rebuilt after the deletions, so appointments already deleted are no
            ' longer in it. This pass closes, with olDiscard, the windows still showing an
            ' appointment that counts as new.
            For inspectorIndex As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                Dim inspector As Object = My.Component.ApplicationManager.Application.Inspectors(inspectorIndex)
                'on verifie si le rendez vous fait partie de la nouvelle liste
                If TypeOf (inspector.CurrentItem) Is Microsoft.Office.Interop.Outlook.AppointmentItem Then
                    currentAppointment = inspector.CurrentItem
                    If listAppointment.Exists(AddressOf equalItem) Then
                        inspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            'supprimer la vue 
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar))

            '# restorer les elements modifiés par l'utilisateur
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fin de la Trace 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            AppEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU7x6301_TestComplete_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            'Fin de la Trace 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw AppEx
        End Try

        'Fin de la Trace 
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#Region "Class Commenting"
    '''<summary>
    '''EVOL : METHODES
    'Nom de la méthode : TestComplete
    '''ANALYSE FONCTION
    '''- Description de la méthode : 
    ''' - restorer les valeurs modifiées par l'utilisateur 
    ''' - supprimer les rendez-vous créés et la vue JALRALOR
    '''- Données requises en entrée :  
    '''- Données obtenues en sortie :  
    '''- Fonctionnalités métier exploitant cette méthode : 
    '''--------------------------------------------------------------------------------<SUMMARY>
    '''</param>
    '''<returns type="Client.Plugin.Base.AssignedUnit.ReadyState">
    ''' </returns>
    '''</history>
#End Region

#End Region
#End Region

#Region "MyCode"

    ''' <summary>
    ''' retourner la liste des rendez-vous ouverts 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetListOfNewAppointment() As List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)

        ' Items already in the list by CreationTime are skipped. An appointment that is open
        ' in an inspector and also present in the calendar is therefore listed once.
        Dim listAppointments As New List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)
        Dim currentInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim appointment As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing
        Dim calendarFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        ' openedAppointments is replaced on every call. It only ever holds what the latest
        ' inspector pass found.
        openedAppointments = New List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "GetListOfNewAppointment")

        Try

            '### verifier les rendez-vous ouverts ( on a pas interet a verifier toute la fenetre vers la droite ) 
            For Each currentInspector In My.Component.ApplicationManager.Application.Inspectors
                'on verifie si on a affaire a un rendez-vous 
                If TypeOf (currentInspector.CurrentItem) Is Microsoft.Office.Interop.Outlook.AppointmentItem Then
                    If common.isInspectorOpened(currentInspector) Then ' on teste si l'inspecteur est ouvert 
                        ' An open appointment counts as new only if it was created after
                        ' dateInit and carries no user properties. The calendar pass below
                        ' applies the date test alone.
                        appointment = currentInspector.CurrentItem
                        'verifier la date 
                        'on verifie si le rendez vous est poste du test case
                        If appointment.CreationTime > dateInit And appointment.UserProperties.Count = 0 Then
                            'on l'ajoute a la liste 
                            listAppointments.Add(currentInspector.CurrentItem)
                            ' This receives the same items as listAppointments during the
                            ' inspector pass, so it holds only appointments shown in open
                            ' windows.
                            openedAppointments.Add(currentInspector.CurrentItem)
                        End If
                    End If
                End If
            Next

            'on verifie chaque element se trouvant dans le calendrier 
            calendarFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar)

            ' The loop variable is typed AppointmentItem, so an item of another kind in the
            ' calendar raises an exception. That exception is wrapped below as
            ' GetListOfNewAppointment_Error.
            For Each appointment In calendarFolder.Items
                ' Needed by equalItem for the Exists test below. After this method returns,
                ' the field is left pointing at the last calendar item visited.
                currentAppointment = appointment

                'on ajoute si on a pas deja un element qui verifie la condition 
                If Not (listAppointments.Exists(AddressOf equalItem)) Then
                    'verifier la date ( il faut que la date soit superieure a la date minimale 
                    If appointment.CreationTime > dateInit Then
                        'on ajoute l'objet a la liste 
                        listAppointments.Add(appointment)
                    End If

                End If
            Next

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fin de la Trace 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetListOfNewAppointment")
            Throw
        Catch ex As Exception
            Dim AppEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            AppEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction GetListOfNewAppointment de la classe : " & Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU7x6301_GetListOfNewAppointment_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            'fin de traces
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetListOfNewAppointment")
            Throw AppEx
        Finally
            'libération de la mémoire 
            calendarFolder = Nothing
            appointment = Nothing
            currentInspector = Nothing
        End Try

        'fin de traces
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetListOfNewAppointment")

        Return listAppointments

    End Function
#Region "Class Commenting"
    '''<summary>
    '''EVOL : METHODES
    'Nom de la méthode : GetListOfNewAppointment
    '''ANALYSE FONCTION
    '''- Description de la méthode : 
    ''' - On verifie chaque element se trouvant dans chaque inspecteur qui est ouvert 
    ''' - On verifie chaque element se trouvant dans le calendrier 
    '''- Données requises en entrée :  
    '''- Données obtenues en sortie :  
    '''- Fonctionnalités métier exploitant cette méthode : 
    '''--------------------------------------------------------------------------------<SUMMARY>
    '''</param>
    '''<returns type="List(Of AppointmentItem)">
    ''' </returns>
    '''</history>
#End Region

    'retourner si l'item fait partie de la liste ou bien non 
    Private Function equalItem(ByVal item As Microsoft.Office.Interop.Outlook.AppointmentItem) _
         As Boolean

        ' Items match on CreationTime alone, not on identity. For example, two different
        ' appointments both created at 10:15:00 count as the same item, so one that is not in
        ' the list can still be treated as present.
        If item.CreationTime = currentAppointment.CreationTime Then
            Return True
        End If

        Return False

    End Function
    'sauvegarder le rendez-vous 
    Private Sub saveAppointment(ByVal appointmentItem As Microsoft.Office.Interop.Outlook.AppointmentItem)
        appointmentItem.Save()
    End Sub
    'vérifier si on a trouvé le rendez-vous
    Private Function findAppointment(ByVal item As Microsoft.Office.Interop.Outlook.AppointmentItem) As Boolean

        'debut trace 
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "findAppointment")

        'verifier si on a trouver un appointment ou non 
        If item.Subject Is Nothing Then
            ' This early return must stay separate from the combined test below. And evaluates
            ' every operand, so Subject.ToLower would otherwise run on Nothing.
            Return False
        End If

        ' Subject is compared without regard to case. Start is compared through the current
        ' culture's short date and short time patterns, so under a pattern such as HH:mm a
        ' start of 14:30:45 matches 14:30:00.
        If ((item.BusyStatus = Microsoft.Office.Interop.Outlook.OlBusyStatus.olOutOfOffice) And (item.ReminderSet = False) And _
            (item.Subject.ToLower = My.Component.Resources.AuResources.GetStringValue("subject_appointment").ToLower) And _
            (item.Start.ToShortDateString = dateToFind.ToShortDateString) And (item.Start.ToShortTimeString = dateToFind.ToShortTimeString)) Then
            'fin de traces
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "findAppointment")
            Return True
        End If

        'fin de traces
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "findAppointment")
        Return False
    End Function

#End Region

#Region "Enums"

    ''' <summary>
    ''' Each value is set as ErrorNumber on the exception that wraps an unexpected error in the
    ''' matching method. The values are consecutive, starting from 42506432.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6301_PreInit_Error = 42506432
        AU7x6301_Init_Error = 42506433
        AU7x6301_InitComplete_Error = 42506434
        AU7x6301_PreTest_Error = 42506435
        AU7x6301_Test_Error = 42506436
        AU7x6301_TestComplete_Error = 42506437
        AU7x6301_GetListOfNewAppointment_Error = 42506438
    End Enum

#End Region

End Class
