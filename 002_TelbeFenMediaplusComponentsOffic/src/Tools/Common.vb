' Wraps the running Outlook application, reached through
' My.Component.ApplicationManager.Application, with helpers that classify folders and accounts,
' look up items, folders and views by id or name, and bring an explorer window back to a saved
' folder, view and calendar date. restoreDefaultFolder drives most of the private helpers: it
' resolves the saved folder with getFolderFromId, compares default folder types with
' getCurrentDefaultFolder and applies a named view through getView. displayExplorer ends by
' calling disableBackstageMode, which presses a ribbon button through the accessibility interface.
' Late-bound reflection calls read Items, UserProperties, Views and message classes from untyped
' COM objects, and the id, view and property lookups turn failures into Nothing or an empty string
' instead of throwing. emptyTheFolder works on the local disk, deleting files and subdirectories
' and closing any Windows Explorer window open on a directory before removing it.
Imports Microsoft.Office.Interop
Imports TelbeFen.Common
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Tools

    ''' <summary>
    ''' Helpers around the Outlook session, its windows and the local file system. dialogBox,
    ''' jalralorManager and registry are Shared, so every instance of Common uses the same three
    ''' objects.
    ''' </summary>
    Class Common

#Region " Constantes "

#End Region

#Region " Variables globales "

        ''' <summary>
        ''' Declares the user32 SendMessageTimeout entry point with lParam marshalled as a string
        ''' and the result pointer passed as a raw IntPtr.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="SendMessageTimeout", SetLastError:=True)> _
        Private Shared Function SendMessageTimeout(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As String, ByVal fuFlags As UInteger, ByVal uTimeout As UInteger, ByVal lpdwResult As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' Used by isInspectorOpened to find an inspector's top-level window handle by caption and
        ''' window class and to test its visibility.
        ''' </summary>
        Private Shared dialogBox As New DialogBox
        ''' <summary>
        ''' Used by getObjectTaggedFromInspector to decide whether an open inspector carries the
        ''' requested tag.
        ''' </summary>
        Private Shared jalralorManager As New JalralorFolderManager
        ''' <summary>
        ''' Read by getCurrentAccountType: when its automaticProfil flag is set, account detection
        ''' is skipped and Exchange is assumed.
        ''' </summary>
        Private Shared registry As New Registry

#End Region

#Region " Enumerations "

        ''' <summary>
        ''' Result of getCurrentAccountType; None is the zero value returned when no account owns
        ''' the default store.
        ''' </summary>
        Public Enum enuAccountType
            None = 0
            Exchange = 1
            EAS = 2
            OtherAccount = 3
        End Enum

        ''' <summary>
        ''' Result of getAccountConnectionMode; cached-offline and account-less sessions both map to
        ''' OffLine.
        ''' </summary>
        Public Enum enuConnectionType
            OffLine = 0
            OnLine = 1
        End Enum

        Public Enum enuStateReadingPane
            Right = 1
            Bottom = 2
            Inactive = 3
        End Enum

#End Region

#Region " Propriétés "

        ''' <summary>
        ''' Order matters: getCurrentDefaultFolder returns the first entry whose folder path is
        ''' contained in the tested folder's path, so an earlier entry wins over a later one when
        ''' both match.
        ''' </summary>
        Public defaultFolder() As Microsoft.Office.Interop.Outlook.OlDefaultFolders = { _
            Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, _
            Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems, _
            Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, _
            Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderNotes, _
            Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks, _
            Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, _
            Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail}

        ''' <summary>
        ''' Item types that getFolderType recognises; a folder whose DefaultItemType is not listed
        ''' falls through to the enum's zero value.
        ''' </summary>
        Private navigationFolder() As Microsoft.Office.Interop.Outlook.OlItemType = {Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem, _
            Microsoft.Office.Interop.Outlook.OlItemType.olContactItem, _
            Microsoft.Office.Interop.Outlook.OlItemType.olDistributionListItem, _
            Microsoft.Office.Interop.Outlook.OlItemType.olJournalItem, _
            Microsoft.Office.Interop.Outlook.OlItemType.olMailItem, _
            Microsoft.Office.Interop.Outlook.OlItemType.olNoteItem, _
            Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem}

#End Region

#Region " Méthodes "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Méthode qui recupere le type de dossier active s'il est standard
        '''  dans le modele objet Outlook
        ''' </summary>
        ''' <param name="folder">objet outlook.MAPIFolder</param>
        ''' <returns>Objet Outlook.OlDefaultFolders</returns>
        ''' -----------------------------------------------------------------------------
        Public Function getCurrentDefaultFolder(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Microsoft.Office.Interop.Outlook.OlDefaultFolders

            TraceHelp.DebutTrace("Common", "getCurrentDefaultFolderType")

            Try
                Dim ofolder As Microsoft.Office.Interop.Outlook.OlDefaultFolders

                ' Each candidate default folder is fetched fresh from the MAPI namespace on every
                ' iteration, so the comparison always uses the current session's paths.
                For Each ofolder In defaultFolder
                    ' A substring test on lower-cased paths, so a subfolder also matches: a folder
                    ' path such as \\Mailbox\Inbox\Projects contains \\Mailbox\Inbox and is
                    ' reported as olFolderInbox.
                    If folder.FolderPath.ToLower.Contains(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(ofolder).FolderPath.ToLower) Then
                        Return ofolder
                    End If
                Next

            Catch ex As Exceptions.WindowsApplicationException

                TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
                Throw

            Catch ex As Exception

                Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getCurrentDefaultFolderType pour la récupération du type du dossier actif", ex)
                Trace.TraceError("Error : " & newEx.ToString)

                TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
                Throw newEx

            End Try

            ' Reached when no default folder path matched; the function then returns the zero
            ' value of OlDefaultFolders, which restoreDefaultFolder treats as "no saved type".
            TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet de connaitre le type du compte associé au magasin par défaut
        ''' </summary>
        ''' <returns>
        '''     Le type de compte (enuAccountType).
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Public Function getCurrentAccountType() As enuAccountType

            ' With an automatic profile the session accounts are never inspected and the result is
            ' fixed to Exchange.
            If registry.automaticProfil = False Then

                ' The first account whose delivery store is the session's default store decides
                ' the type; if the loop finds none the function ends and returns the zero value,
                ' enuAccountType.None.
                For Each account As Microsoft.Office.Interop.Outlook.Account In My.Component.ApplicationManager.Application.Session.Accounts()

                    ' Accounts without a delivery store cannot own the default store, so they are
                    ' skipped.
                    If Not account.DeliveryStore Is Nothing Then
                        ' Store identity is compared by StoreID string equality rather than by
                        ' object reference, since separate COM wrappers for the same store are not
                        ' guaranteed to be the same object.
                        If account.DeliveryStore.StoreID = My.Component.ApplicationManager.Application.Session.DefaultStore.StoreID Then
                            Select Case account.AccountType
                                Case Microsoft.Office.Interop.Outlook.OlAccountType.olExchange
                                    Return enuAccountType.Exchange
                                Case Microsoft.Office.Interop.Outlook.OlAccountType.olEas
                                    Return enuAccountType.EAS
                                Case Else
                                    ' Any account type other than Exchange and EAS, for example
                                    ' POP or IMAP, is reported as OtherAccount.
                                    Return enuAccountType.OtherAccount
                            End Select
                        End If
                    Else
                        Continue For
                    End If

                Next account

            Else

                ' Fixed result for automatic profiles, returned without touching the Outlook
                ' session accounts.
                Return enuAccountType.Exchange

            End If

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet de savoir si un profil est connecté
        ''' </summary>
        ''' <returns>
        '''     True : YES.
        '''     False: NO.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Public Function isProfilConnected() As Boolean

            ' Reading DefaultStore can throw while no profile is loaded; the empty catch leaves
            ' oStore as Nothing so that case reads as "not connected".
            Dim oStore As Microsoft.Office.Interop.Outlook.Store = Nothing
            Try
                oStore = My.Component.ApplicationManager.Application.Session.DefaultStore
            Catch ex As Exception

            End Try

            ' Both a default store and a profile name are required for True; either missing gives
            ' False.
            If oStore Is Nothing OrElse My.Component.ApplicationManager.Application.Session.CurrentProfileName Is Nothing Then
                Return False
            Else
                Return True
            End If

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet de connaitre le mode de connexion du compte Outlook
        ''' </summary>
        ''' <returns>
        '''     Le type de connexion(enuConnectionType) : 
        '''         0 -> offline
        '''         1 -> online
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Public Function getAccountConnectionMode() As enuConnectionType

            ' VB Or does not short-circuit, so all three session properties are read on every
            ' call; offline mode, cached offline mode or zero configured accounts each yield
            ' OffLine, anything else OnLine.
            If My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = Microsoft.Office.Interop.Outlook.OlExchangeConnectionMode.olOffline _
                Or My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = Microsoft.Office.Interop.Outlook.OlExchangeConnectionMode.olCachedOffline _
                Or My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then
                Return enuConnectionType.OffLine
            Else
                Return enuConnectionType.OnLine
            End If

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Méthode qui recupere le type d'éléments du dossier s'il est standard
        '''  dans le modele objet Outlook
        ''' </summary>
        ''' <param name="folder">objet outlook.MAPIFolder</param>
        ''' <returns>Objet Outlook.OlItemType</returns>
        ''' -----------------------------------------------------------------------------
        Public Function getFolderType(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Microsoft.Office.Interop.Outlook.OlItemType

            TraceHelp.DebutTrace("Common", "getCurrentDefaultFolderType")

            Try
                Dim ofolder As Microsoft.Office.Interop.Outlook.OlDefaultFolders

                ' The loop variable is compared with DefaultItemType as a number; for a contacts
                ' folder DefaultItemType is olContactItem, which is in the list and is returned
                ' unchanged.
                For Each ofolder In navigationFolder
                    If folder.DefaultItemType = ofolder Then
                        Return ofolder
                    End If
                Next

            Catch ex As Exceptions.WindowsApplicationException

                TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
                Throw

            Catch ex As Exception

                Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getCurrentDefaultFolderType pour la récupération du type du dossier actif", ex)
                Trace.TraceError("Error : " & newEx.ToString)

                TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
                Throw newEx

            End Try

            ' Reached when the folder's item type is not in navigationFolder; the function returns
            ' the zero value of OlItemType.
            TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet de savoir si un objet possede une propriete items
        ''' </summary>
        ''' <param name="item">
        '''     item de type object.
        ''' </param>
        ''' <returns>
        '''     Une collection(Items Outlook) de l'objet
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Public Function getItems(ByVal item As Object) As Microsoft.Office.Interop.Outlook.Items

            Try
                ' Items is resolved by name through late binding, so any COM object exposing an
                ' Items member works, such as a folder.
                Return CType(item.GetType().InvokeMember("Items", BindingFlags.InvokeMethod, Nothing, item, Nothing), Microsoft.Office.Interop.Outlook.Items)

            Catch ex As Exception

                ' Objects without an Items member, or a Nothing argument, make the reflection call
                ' throw, and the caller gets Nothing instead of an exception.
                Return Nothing

            End Try

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet de retrouver un item avec son identifiant et a partir du StoreId
        ''' </summary>
        ''' <param name="entryId">
        '''     identifiant d'un item de type string.
        ''' </param>
        ''' <param name="storeId">
        '''     identifiant du store en cours de type string
        ''' </param>
        ''' <returns>
        '''     L'élément correspondant, ou Nothing
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Public Function getItemFromId(ByVal entryId As String, ByVal storeId As String) As Object

            Dim elem As Object = Nothing

            TraceHelp.DebutTrace("Common", "getItemFromId")

            Try
                ' The store id narrows the lookup to one store; an unknown or stale id throws
                ' inside Outlook and is turned into Nothing below.
                elem = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(entryId, storeId)
            Catch ex As Exception

                TraceHelp.FinTrace("Common", "getItemFromId")
                ' Unlike the wrapped methods, lookup failures here are neither logged nor
                ' rethrown; callers must test for Nothing.
                Return Nothing

            End Try

            TraceHelp.FinTrace("Common", "getItemFromId")
            Return elem

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Méthode qui permet de remettre à la visibilité des fenetres , le 
        '''     dossier actif si le type de dossier créé est standard
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Sub restoreDefaultFolder(ByVal userParameters As UserParameters)

            Dim activeFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim explorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
            Dim oView As Microsoft.Office.Interop.Outlook.View = Nothing
            Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim calendarView As Microsoft.Office.Interop.Outlook.CalendarView = Nothing

            TraceHelp.DebutTrace("Common", "restoreDefaultFolder")

            Try

                ' getFolderFromId returns Nothing when the saved ids no longer resolve, which
                ' selects the fallback branch below.
                activeFolder = Me.getFolderFromId(userParameters.activeFolderEntryId, userParameters.activeFolderStoreId)

                If Not activeFolder Is Nothing Then

                    ' With no explorer open a new one is created on the saved folder; otherwise
                    ' the active explorer is switched to it in place.
                    If My.Component.ApplicationManager.Application.Explorers.Count = 0 Then
                        explorer = My.Component.ApplicationManager.Application.Explorers.Add(activeFolder, Microsoft.Office.Interop.Outlook.OlFolderDisplayMode.olFolderDisplayNormal)
                    Else
                        explorer = My.Component.ApplicationManager.Application.ActiveExplorer
                        explorer.CurrentFolder = activeFolder
                    End If

                Else

                    If My.Component.ApplicationManager.Application.Explorers.Count = 0 Then
                        ' Without a usable saved folder, a new explorer opens on the Inbox.
                        folder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
                        explorer = My.Component.ApplicationManager.Application.Explorers.Add(folder, Microsoft.Office.Interop.Outlook.OlFolderDisplayMode.olFolderDisplayNormal)
                    Else
                        ' If an explorer already exists and the saved folder is gone, the active
                        ' explorer keeps whatever folder it currently shows.
                        explorer = My.Component.ApplicationManager.Application.ActiveExplorer
                    End If

                End If

                ' Display then Activate brings the window on screen and to the foreground before
                ' its state is changed.
                explorer.Display()
                explorer.Activate()
                ' A non-zero saved explorer count means a previous window state was recorded and
                ' is restored; otherwise the window is maximized.
                If userParameters.countExplorers <> 0 Then
                    explorer.WindowState = userParameters.explorerWindowState
                Else
                    explorer.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized
                End If

                If Not explorer.CurrentFolder Is Nothing Then

                    ' A saved type of zero means no default folder was recorded; otherwise the
                    ' explorer is moved to that default folder only when the current folder is not
                    ' already classified as it, which also covers its subfolders.
                    If userParameters.currentDefaultFolderType <> Me.getCurrentDefaultFolder(explorer.CurrentFolder) AndAlso userParameters.currentDefaultFolderType <> 0 Then
                        explorer.CurrentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(userParameters.currentDefaultFolderType)
                    End If

                    ' getView returns Nothing when the saved view name does not exist in this
                    ' folder, in which case the folder's current view is left alone.
                    oView = Me.getView(explorer.CurrentFolder, userParameters.currentViewName)
                    If Not oView Is Nothing Then
                        oView.Apply()
                    End If

                    ' The calendar steps read the active explorer's current view, and run only for
                    ' a saved date with a view that is a CalendarView.
                    If Not userParameters.currentViewCalendarDate Is Nothing AndAlso TypeOf (My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView) Is Microsoft.Office.Interop.Outlook.CalendarView Then

                        calendarView = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView

                        calendarView.GoToDate(userParameters.currentViewCalendarDate)
                        ' A saved mode of -1 means no mode was recorded, so only the date is
                        ' changed and the current day/week/month mode is kept.
                        If userParameters.currentViewCalendarMode <> -1 Then
                            calendarView.CalendarViewMode = userParameters.currentViewCalendarMode
                            calendarView.Apply()
                        End If

                    End If
                End If

            Catch ex As Exception

                ' Every failure is only logged; the restore is best-effort and never throws to the
                ' caller.
                Trace.TraceError("Error : " & ex.ToString)
                TraceHelp.FinTrace("Common", "restoreDefaultFolder")

            Finally

                ' Releasing the references in Finally lets the COM wrappers be collected on every
                ' exit path, including after an exception.
                folder = Nothing
                activeFolder = Nothing
                explorer = Nothing
                oView = Nothing

            End Try
            TraceHelp.FinTrace("Common", "restoreDefaultFolder")
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet d'afficher l'explorateur pour un dossier de type olTypefolder
        ''' </summary>
        ''' <param name="olTypefolder">
        '''     Type du dossier par défaut à afficher
        ''' </param>
        ''' <param name="estate">
        '''     Etat de la fenêtre de l'explorateur
        ''' </param>
        ''' -----------------------------------------------------------------------------
        Public Sub displayExplorer(ByVal olTypefolder As Microsoft.Office.Interop.Outlook.OlDefaultFolders, ByVal estate As Microsoft.Office.Interop.Outlook.OlWindowState)

            Dim explorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
            Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            TraceHelp.DebutTrace("Common", "displayExplorer")

            Try

                ' Resolving the default folder first means an invalid folder type fails before any
                ' explorer is created or changed.
                folder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(olTypefolder)

                ' A new explorer is opened on the folder when none exists; otherwise the active
                ' explorer navigates to it with SelectFolder.
                If My.Component.ApplicationManager.Application.Explorers.Count = 0 Then
                    explorer = My.Component.ApplicationManager.Application.Explorers.Add(folder, Microsoft.Office.Interop.Outlook.OlFolderDisplayMode.olFolderDisplayNormal)
                Else
                    explorer = My.Component.ApplicationManager.Application.ActiveExplorer
                    ' SelectFolder changes the folder shown in the existing window instead of
                    ' opening a second one.
                    explorer.SelectFolder(folder)
                End If

                explorer.Display()
                explorer.Activate()
                ' The window is set to normal before the requested state, so it always passes
                ' through the normal state before estate is applied.
                explorer.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olNormalWindow
                explorer.WindowState = estate

                ' Runs after the explorer is displayed because disableBackstageMode finds the
                ' active explorer's window by its caption.
                disableBackstageMode()

            Catch ex As Exceptions.WindowsApplicationException

                TraceHelp.FinTrace("Common", "displayExplorer")
                Throw

            Catch ex As Exception

                Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.displayExplorer pour afficher l'explorateur au départ du point", ex)
                Trace.TraceError("Error : " & newEx.ToString)

                TraceHelp.FinTrace("Common", "displayExplorer")
                Throw newEx

            Finally

                folder = Nothing
                explorer = Nothing

            End Try

            TraceHelp.FinTrace("Common", "displayExplorer")

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet d'afficher un dossier dans l'explorateur
        ''' </summary>
        ''' <param name="folder">
        '''     folder outlook
        ''' </param>
        ''' -----------------------------------------------------------------------------
        Public Sub displayFolder(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder)

            TraceHelp.DebutTrace("Common", "displayFolder")

            Try

                ' With no explorer open the call does nothing; no window is created to show the
                ' folder.
                If My.Component.ApplicationManager.Application.Explorers.Count > 0 Then
                    My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(folder)
                End If

            Catch ex As Exceptions.WindowsApplicationException

                TraceHelp.FinTrace("Common", "displayFolder")
                Throw

            Catch ex As Exception

                Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.displayFolder pour l'affichage d'un dossier dans l'explorateur actif", ex)
                Trace.TraceError("Error : " & newEx.ToString)

                TraceHelp.FinTrace("Common", "displayFolder")
                Throw newEx

            End Try

            TraceHelp.FinTrace("Common", "displayFolder")

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Methode qui recupere l'objet Outlook correspondant a la fenetre ouverte
        '''     Si cet objet possede une balise jalralor.
        ''' </summary>
        ''' <param name="TagName">Nom de la balise portée par l'objet</param>
        ''' <param name="eType">Type de l'objet Outlook</param>
        ''' <returns>Object</returns>
        ''' -----------------------------------------------------------------------------
        Public Function getObjectTaggedFromInspector(ByVal TagName As String, ByVal eType As Microsoft.Office.Interop.Outlook.OlItemType) As Object
            Dim testObject As Object = Nothing

            TraceHelp.DebutTrace("Common", "getObjectTaggedFromInspector")

            Try

                ' A throwaway item of the requested type is created only so its message class can
                ' serve as the pattern for the inspector comparison.
                testObject = My.Component.ApplicationManager.Application.CreateItem(eType)

                For Each inspector As Microsoft.Office.Interop.Outlook.Inspector In My.Component.ApplicationManager.Application.Inspectors

                    ' Contains allows derived classes: a custom form class such as IPM.Note.Custom
                    ' matches the IPM.Note pattern of a mail item.
                    If Me.getClassProperty(inspector.CurrentItem).Contains(Me.getClassProperty(testObject)) Then
                        ' The first inspector whose item class matches and that carries the tag
                        ' wins; its current item is returned.
                        If jalralorManager.isInspectorTagged(inspector, TagName) Then
                            Return inspector.CurrentItem
                        End If
                    End If

                Next inspector

            Catch ex As Exceptions.WindowsApplicationException

                TraceHelp.FinTrace("Common", "getObjectTaggedFromInspector")
                Throw

            Catch ex As Exception

                Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getObjectTagFromInspector pour l'obtention d'un objet à partir de sa fenêtre ouverte", ex)
                Trace.TraceError("Error : " & newEx.ToString)

                TraceHelp.FinTrace("Common", "getObjectTaggedFromInspector")
                Throw newEx

            Finally

                ' The temporary item is only dereferenced, never saved, on every exit path.
                testObject = Nothing

            End Try

            ' Renvoyer une valeur vide si aucune balise trouvée
            TraceHelp.FinTrace("Common", "getObjectTaggedFromInspector")
            ' Reached when no open inspector has a matching class and the tag.
            Return Nothing

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet de renvoyer une vue d'un dossier à partir de son nom
        ''' </summary>
        ''' <param name="folder">
        '''     folder: dossier en cours.
        ''' </param>
        ''' <param name="viewName">
        '''     viewName: Nom de la vue applique a ce folder.
        ''' </param>
        ''' <returns>
        '''     view: vue du dossier.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Private Function getView(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder, ByVal viewName As String) As Microsoft.Office.Interop.Outlook.View

            Dim view As Object = Nothing

            TraceHelp.DebutTrace("Common", "getView")

            Try
                ' Views is read as an indexed property with viewName as its argument, so the
                ' folder's Views collection is indexed by name and yields that single view.
                view = folder.GetType().InvokeMember("Views", BindingFlags.GetProperty, Nothing, folder, New Object() {viewName})
            Catch ex As Exception

                TraceHelp.FinTrace("Common", "getView")
                ' A missing view name makes the indexed lookup throw, which is reported to the
                ' caller as Nothing.
                Return Nothing

            End Try

            TraceHelp.FinTrace("Common", "getView")

            Return view

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet de récupérer les UserProperties d'un objet item
        ''' </summary>
        ''' <param name="item">
        '''     type item de type object.
        ''' </param>
        ''' <returns>
        '''     Les UserProperties de l'élément, ou Nothing
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Public Function getUserProperties(ByVal item As Object) As Microsoft.Office.Interop.Outlook.UserProperties

            Dim userProperties As Microsoft.Office.Interop.Outlook.UserProperties = Nothing

            TraceHelp.DebutTrace("Common", "getUserProperties")

            Try
                ' Late binding lets any Outlook item type with a UserProperties member be passed
                ' as a plain Object.
                userProperties = item.GetType().InvokeMember("userProperties", BindingFlags.GetProperty, Nothing, item, Nothing)
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "getUserProperties")
                ' Items without UserProperties, or a Nothing argument, give Nothing instead of an
                ' exception.
                Return Nothing
            End Try

            TraceHelp.FinTrace("Common", "getUserProperties")

            Return userProperties

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Méthode qui permet de vider complètement un répertoire appartenant au
        '''     profil sauvegarde. Cette méthode videra le répertoire et tous ces sous éléménts
        ''' </summary>
        ''' <param name="pathDirectory">
        '''     pathDirectory : Chemin du dossier à vider.
        ''' </param>
        ''' -----------------------------------------------------------------------------
        Public Sub emptyTheFolder(ByVal pathDirectory As String)

            Dim fichier As String                                          ' Variable fichier de type String
            Dim dossier As String                                        ' Variable dossier de type String
            Dim Files() As String                                          ' Variable Files de type String
            Dim Dirs() As String                                            ' Variable Dirs de type String
            Dim f As FileInfo
            Dim d As DirectoryInfo

            TraceHelp.DebutTrace("Common", "emptyTheFolder")

            ' A missing directory is not an error; the call then only writes its trace entries.
            If Directory.Exists(pathDirectory) Then                        ' Si le dossier existe 
                ' Only the files directly in this directory are deleted here; deeper files are
                ' handled by the recursive call below.
                Files = Directory.GetFiles(pathDirectory, "*.*", SearchOption.TopDirectoryOnly)              ' Alors ObtenirLesFichiers
                For Each fichier In Files                                  ' Si fichier
                    ' Each file is deleted in its own Try, so a locked or read-only file is
                    ' skipped and the rest are still removed.
                    Try
                        f = New System.IO.FileInfo(fichier)      ' New fichier = FichierInfo
                        If f.Exists Then                                      ' Si le fichier existe 
                            f.Delete()                                   ' Alors supprimer le fichier
                        End If
                    Catch Ex As Exception
                    End Try
                Next
                ' Subdirectories are listed after the files are gone; the directory passed in is
                ' emptied but never deleted itself.
                Dirs = Directory.GetDirectories(pathDirectory)              ' Alors ObtenirLesRépertoires
                If Dirs.Length > 0 Then                                    ' si le répertoire
                    For Each dossier In Dirs                               ' Si Dossier
                        ' The recursion empties the whole subtree first, so the subdirectory can
                        ' be deleted afterwards.
                        emptyTheFolder(dossier)                               ' Alors vider le repertoire
                        Try
                            d = New DirectoryInfo(dossier)     ' DossierInfo = new dossier
                            ' Only directories with no files left are removed; a subdirectory
                            ' whose file could not be deleted is kept.
                            If d.Exists AndAlso d.GetFiles.Length = 0 Then                            ' Si le répertoire existe
                                ' Shell windows are enumerated so that a Windows Explorer window
                                ' showing this directory can be closed before the directory is
                                ' removed.
                                Dim sw As New SHDocVw.ShellWindows()
                                Dim win As SHDocVw.InternetExplorer

                                For Each win In sw
                                    ' Matches only windows whose host executable is explorer and
                                    ' whose location, normalised to an absolute URI in lower case,
                                    ' equals the directory's file URI.
                                    If System.IO.Path.GetFileNameWithoutExtension(win.FullName).ToLower() = "explorer" AndAlso Not String.IsNullOrEmpty(win.LocationURL) AndAlso New Uri(win.LocationURL).AbsoluteUri.ToLower = New Uri(d.FullName).AbsoluteUri.ToLower Then
                                        ' Only the first matching window is closed before the loop
                                        ' stops.
                                        win.Quit()
                                        Exit For
                                    End If
                                Next
                                ' DirectoryInfo.Delete without the recursive flag succeeds only
                                ' for an empty directory; any failure is swallowed and the next
                                ' subdirectory is processed.
                                d.Delete()                                           ' Alors supprimer le répertoire
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If

            TraceHelp.FinTrace("Common", "emptyTheFolder")

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet de vérifier si une fenetre associée à un élément outlook
        '''     est ouverte
        ''' </summary>
        ''' <param name="inspector">
        '''     inspector : objet de type inspector
        ''' </param>
        ''' <returns>
        '''     True : YES.
        '''     False: NO.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Public Function isInspectorOpened(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Boolean

            TraceHelp.DebutTrace("Common", "isInspectorOpened")

            Try
                If Not inspector Is Nothing Then

                    ' The window is looked up by the inspector caption under the rctrl_renwnd32
                    ' class first.
                    Dim hwnd As IntPtr = dialogBox.findHwndWindow(inspector.Caption, "rctrl_renwnd32")
                    If hwnd.ToInt32 = 0 Then
                        ' A zero handle means no window of the first class was found, so the
                        ' rctrl_notewnd32 class is tried next with the same caption.
                        hwnd = dialogBox.findHwndWindow(inspector.Caption, "rctrl_notewnd32")
                    End If

                    ' A window must both exist and be visible for the inspector to count as open.
                    If hwnd <> IntPtr.Zero AndAlso dialogBox.IsWindowVisibleHwnd(hwnd) Then

                        Return True

                    Else

                        Return False

                    End If

                End If

                ' A Nothing inspector is reported as not opened.
                Return False

            Catch ex As Exceptions.WindowsApplicationException

                TraceHelp.FinTrace("Common", "isInspectorOpened")
                Throw

            Catch ex As Exception

                Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorOpened pour la vérification de l'ouverture d'un inspector à partir de sa fenêtre", ex)
                Trace.TraceError("Error : " & newEx.ToString)

                TraceHelp.FinTrace("Common", "isInspectorOpened")
                Throw newEx

            End Try

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Methode qui permet de recuperer la classe de l'objet outlook
        ''' </summary>
        ''' <param name="item"></param>
        ''' <returns>String</returns>
        ''' -----------------------------------------------------------------------------
        Public Function getClassProperty(ByVal item As Object) As String

            Dim MsgClass As String = ""

            TraceHelp.DebutTrace("Common", "getClassProperty")

            Try
                ' Folders expose DefaultMessageClass rather than MessageClass, so the property
                ' read depends on the object's type.
                If TypeOf (item) Is Microsoft.Office.Interop.Outlook.MAPIFolder Then
                    MsgClass = item.GetType().InvokeMember("DefaultMessageClass", BindingFlags.GetProperty, Nothing, item, Nothing).ToString
                Else
                    MsgClass = item.GetType().InvokeMember("MessageClass", BindingFlags.GetProperty, Nothing, item, Nothing).ToString
                End If
            Catch ex As Exception
                ' Any failure, including a Nothing item whose GetType call throws, returns the
                ' empty string the variable started with.
                TraceHelp.FinTrace("Common", "getClassProperty")
                Return MsgClass
            End Try

            TraceHelp.FinTrace("Common", "getClassProperty")
            Return MsgClass

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     permet de récuperer dans un répertoire parent un sous répertoire par son nom
        ''' </summary>
        ''' <param name="rootFolder">
        '''     type MAPIFolder : répertoire parent
        ''' </param>
        ''' <param name="nameFolder">
        '''     type string : nom du sous repertoire
        ''' </param>
        ''' <returns>
        '''     type MAPIFolder : sous repertoire
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Public Function getFolderByName(ByVal rootFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, ByVal nameFolder As String) As Microsoft.Office.Interop.Outlook.MAPIFolder

            Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            TraceHelp.DebutTrace("Common", "getFolderByName")

            ' Only the direct children of rootFolder are searched, not deeper levels, and the
            ' first child with an equal name is returned.
            For Each folder In rootFolder.Folders
                If (folder.Name = nameFolder) Then
                    TraceHelp.FinTrace("Common", "getFolderByName")
                    Return folder
                End If
            Next

            TraceHelp.FinTrace("Common", "getFolderByName")
            ' Nothing signals that no direct child has the requested name.
            Return Nothing

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet de retrouver un folder avec son identifiant et a partir du StoreId
        ''' </summary>
        ''' <param name="entryId">objet string.</param>
        ''' <param name="storeId">objet string.</param>
        ''' <returns>Objet MAPIFolder .</returns>
        ''' -----------------------------------------------------------------------------
        Private Function getFolderFromId(ByVal entryId As String, ByVal storeId As String) As Microsoft.Office.Interop.Outlook.MAPIFolder

            Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            TraceHelp.DebutTrace("Common", "getFolderFromId")

            Try
                ' A stale or unknown entry id makes GetFolderFromID throw, which becomes Nothing
                ' and sends restoreDefaultFolder to its fallback folder.
                folder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(entryId, storeId)
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "getFolderFromId")
                Return Nothing
            End Try

            TraceHelp.FinTrace("Common", "getFolderFromId")

            Return folder

        End Function


        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Permet de combiner une URL
        ''' </summary>
        ''' <param name="sBaseUrl">
        '''		Une base d'URL.
        ''' </param>
        ''' <param name="sPaths">
        '''		Des élements de chemin à ajouter ainsi que le nom de fichier.
        ''' </param>
        ''' <returns>
        '''     Une chaîne contenant l'URL combinée
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Public Function CombineUrl(ByVal sBaseUrl As String, ByVal ParamArray sPaths() As String) As String
            ' Trailing slashes and backslashes are trimmed from the base so exactly one separator
            ' is inserted before the first segment.
            Dim sResult As String = sBaseUrl
            Dim pathSeparator As Char = "/"c

            TraceHelp.DebutTrace(Me.GetType.ToString, "CombineUrl")

            sResult = sResult.TrimEnd("/"c).TrimEnd("\"c)

            ' The Uri is built from the untrimmed base and must be absolute; a relative base makes
            ' the constructor throw before any joining is done.
            Dim oUri As New Uri(sBaseUrl)

            ' A file URI switches the separator to a backslash, so a base of C:\data\ with segment
            ' sub and file a.txt yields C:\data\sub\a.txt.
            If oUri.Scheme = Uri.UriSchemeFile Then
                pathSeparator = "\"c
            End If

            For Each sPath As String In sPaths
                sResult = String.Format("{0}{2}{1}", sResult, sPath.TrimStart(pathSeparator), pathSeparator)
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "CombineUrl")

            Return sResult
        End Function
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Cherche dans le PaneOutlook en mode CurrentSession
        '''     et desactive le Mode Backstage
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Private Sub disableBackstageMode()

            'Récupération de l'élément sur le ruban qui permet de choisir la page (compte pro ou perso)
            Dim tmpUtilsDialog As New DialogBox
            Dim tmpUIMgr As New UIManager
            ' The explorer window is found by caption and class, then descended through
            ' FullpageUIHost to the NetUIHWND child that hosts the full-page UI.
            Dim hWndExplorer As IntPtr = tmpUtilsDialog.findHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer.Caption, "rctrl_renwnd32")
            Dim hWndFullPaneUIHost As IntPtr = tmpUtilsDialog.findHwndWindowEx(hWndExplorer, String.Empty, "FullpageUIHost")
            Dim hWndNetUIHWND As IntPtr = tmpUtilsDialog.findHwndWindowEx(hWndFullPaneUIHost, String.Empty, "NetUIHWND")
            ' A zero handle means the full-page UI is not present, so there is nothing to close.
            If Not (hWndNetUIHWND = IntPtr.Zero) Then
                ' The client area's accessible object is the root searched for the named items
                ' below.
                Dim objectNetUIHWND As Accessibility.IAccessible = tmpUIMgr.getAccessibleObjectFromWindow(hWndNetUIHWND, UIManager.OBJID.CLIENT)
                If Not (objectNetUIHWND Is Nothing) Then
                    ' The button is looked for and pressed only when the item named by the
                    ' Var_BackstageMode resource is found under that root.
                    If Not (tmpUIMgr.FindAccessibleItem(My.Component.Resources.AuResources.GetStringValue("Var_BackstageMode"), objectNetUIHWND) Is Nothing) Then
                        '' Recuperation du bouton

                        Dim accessibleBackStageBtn As Accessibility.IAccessible = tmpUIMgr.FindAccessibleItem(My.Component.Resources.AuResources.GetStringValue("Var_BackstageButton"), objectNetUIHWND)

                        '' Si le bouton existe
                        If Not (accessibleBackStageBtn Is Nothing) Then
                            '' Déclenche l'action par défaut du bouton
                            Try
                                ' The button's default action is triggered through accessibility;
                                ' a failure here is ignored so displayExplorer still completes.
                                accessibleBackStageBtn.accDoDefaultAction(0)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            End If
        End Sub


#End Region

    End Class

End Namespace
