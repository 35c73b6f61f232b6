Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports Microsoft.VisualBasic.Devices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.text.RegularExpressions
Imports TelbeFen.Common.tracehelp
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Imports Accessibility

Namespace Tools

    ''' <summary>
    ''' Helper for restoring the explorer, reading folder, account and connection types, finding
    ''' tagged inspectors, and saving and clearing the MRU registry values.
    ''' </summary>
    Friend Class Common

#Region "Enumerations"

        Public Enum enuConnectionType
            OffLine = 0
            OnLine = 1
        End Enum

        Public Enum enuStateReadingPane
            Right = 1
            Bottom = 2
            Inactive = 3
        End Enum

        Public Enum enuAccountType
            None = 0
            Exchange = 1
            EAS = 2
            OtherAccount = 3
        End Enum

#End Region

#Region "Attributes"

        Public defaultFolder() As Microsoft.Office.Interop.Outlook.OlDefaultFolders = {OlDefaultFolders.olFolderContacts, OlDefaultFolders.olFolderDeletedItems, OlDefaultFolders.olFolderInbox, OlDefaultFolders.olFolderNotes, OlDefaultFolders.olFolderTasks, OlDefaultFolders.olFolderCalendar, OlDefaultFolders.olFolderSentMail}
        Private navigationFolder() As Microsoft.Office.Interop.Outlook.OlItemType = {OlItemType.olAppointmentItem, OlItemType.olContactItem, OlItemType.olDistributionListItem, OlItemType.olJournalItem, OlItemType.olMailItem, OlItemType.olNoteItem, OlItemType.olTaskItem}
        Private Shared dialogBox As New DialogBox
        Private Shared jalralorManager As New JalralorFolderManager
        ''' <summary>
        ''' Each member's number, written in hexadecimal by getNameMruKey, is the name of a binary
        ''' value under the key returned by getMruRegKey. deleteMruValues walks every member, so a
        ''' member added here is also deleted there.
        ''' </summary>
        Public Enum eMruType

            businessCardMRU = 270468139
            contactMRU = 270468166
            fileOpenMRU = 270467984
            insertMRU = 270467932
            moveFolderMRU = 270467870
            newMailMRU = 270467934
            searchMRU = 270468165
        End Enum
        <DllImport("user32.dll", EntryPoint:="SendMessageTimeout", SetLastError:=True)>
        Private Shared Function SendMessageTimeout(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As String, ByVal fuFlags As UInteger, ByVal uTimeout As UInteger, ByVal lpdwResult As IntPtr) As IntPtr
        End Function

#End Region

#Region "Methods"

        ''' <summary>
        ''' Permet de récupérer le type de dossier par défaut courant ( Mail, Contact, Calendar, Tasks,Notes,Deleted item ect...selon un dossier passé en paramètre.
        ''' </summary>
        ''' <param name="folder">Dossier</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getCurrentDefaultFolder(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Microsoft.Office.Interop.Outlook.OlDefaultFolders
            Dim folderType As Microsoft.Office.Interop.Outlook.OlDefaultFolders

            TraceHelp.DebutTrace("Common", "getCurrentDefaultFolderType")
            Try
                ' The first entry whose default folder path is found inside this folder's path
                ' wins, compared without regard to case. A subfolder such as
                ' "\\Mailbox\Inbox\Project" contains the Inbox path, so it is reported as
                ' olFolderInbox. Changing the order of defaultFolder changes which type matches
                ' first.
                For Each folderType In defaultFolder
                    If folder.FolderPath.ToLower.Contains(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(folderType).FolderPath.ToLower) Then
                        Return folderType
                    End If
                Next
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
                Throw
            Catch ex As Exception
                Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getCurrentDefaultFolderType pour la récupération du type du dossier actif", ex)
                System.Diagnostics.Trace.TraceError("Error : " + myException.ToString)
                TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
                Throw myException
            End Try

            ' When nothing matches, the function ends without a Return and yields 0.
            ' restoreDefaultFolder reads 0 as "no folder type saved".
            TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
        End Function

        ''' <summary>
        ''' Permet de recuperer le type de compte courant ( exchange,pop ect... )
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getCurrentAccountType() As enuAccountType
            ' Accounts are checked in session order. An account without a delivery store is
            ' skipped. If no account matches the default store, the function yields 0, which is
            ' None.
            For Each myAccount As Account In My.Component.ApplicationManager.Application.Session.Accounts
                If myAccount.DeliveryStore IsNot Nothing Then
                    If myAccount.DeliveryStore.StoreID = My.Component.ApplicationManager.Application.Session.DefaultStore.StoreID Then
                        Select Case myAccount.AccountType
                            Case OlAccountType.olExchange
                                Return enuAccountType.Exchange
                            Case OlAccountType.olEas
                                Return enuAccountType.EAS
                            Case Else
                                Return enuAccountType.OtherAccount
                        End Select

                    End If
                Else
                    Continue For
                End If
            Next
        End Function

        Public Function getCurrentProfileName()
            Dim RegKey As RegistryKey = Nothing
            Dim KeyName As String = "Software\Microsoft\Office\15.0\Outlook"

            TraceHelp.DebutTrace(Me.GetType.ToString, "getCurrentProfileName")
            RegKey = Registry.CurrentUser.OpenSubKey(KeyName, False)
            ' Returns Nothing when the Office 15.0 key or its DefaultProfile value is missing.
            If Not RegKey Is Nothing Then
                If RegKey.GetValue("DefaultProfile") IsNot Nothing Then

                    Dim ProfileName As String = RegKey.GetValue("DefaultProfile").ToString
                    RegKey.Close()
                    Return ProfileName
                Else
                    RegKey.Close()
                    Return Nothing

                End If

            Else
                Return Nothing
            End If

        End Function


        ''' <summary>
        ''' Permet de vérifier si le profile est connecté.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function isProfilConnected() As Boolean
            Dim defaultStore As Microsoft.Office.Interop.Outlook.Store = Nothing
            Try
                defaultStore = My.Component.ApplicationManager.Application.Session.DefaultStore
            Catch ex As Exception
                'le défautStore n'est pas renvoyé en cas de profil OffLine. Donc, en cas de Profil OffLine, il faut renvoyer false
                '   car le fichier .ost n'a pas été modifié donc pas de RCMD possible
            End Try
            ' A session without a default store or a profile name counts as not connected.
            If defaultStore Is Nothing OrElse My.Component.ApplicationManager.Application.Session.CurrentProfileName Is Nothing Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Permet de connaitre le mode de conncetion du client (offline / online ).
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getAccountConnectionMode() As enuConnectionType

            ' Or evaluates all three operands, so the account count is read even when the mode
            ' already means offline.
            If (My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = Microsoft.Office.Interop.Outlook.OlExchangeConnectionMode.olOffline Or My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = Microsoft.Office.Interop.Outlook.OlExchangeConnectionMode.olCachedOffline Or My.Component.ApplicationManager.Application.Session.Accounts.Count = 0) Then '22307 - Ajout condition aucun compte configuré (Outlook Web App)
                Return enuConnectionType.OffLine
            Else
                Return enuConnectionType.OnLine
            End If
        End Function

        ''' <summary>
        '''  Permet de recuperer le type de dossier courant : calendrier, contact, notes, journals e.t.c.
        ''' </summary>
        ''' <param name="folder">Dossier</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getFolderType(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As OlItemType
            Dim oType As OlDefaultFolders

            TraceHelp.DebutTrace("Common", "getCurrentDefaultFolderType")
            Try
                ' The first matching item type is returned. A folder whose item type is not in the
                ' list yields 0, the same value as olMailItem.
                For Each oType In navigationFolder
                    If folder.DefaultItemType = oType Then
                        Return oType
                    End If
                Next
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
                Throw
            Catch ex As Exception
                Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getCurrentDefaultFolderType pour la récupération du type du dossier actif", ex)
                System.Diagnostics.Trace.TraceError("Error : " + myException.ToString)
                TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
                Throw myException
            End Try

            TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
        End Function

        ''' <summary>
        ''' Permet de recuperer les élements d'un dossier.
        ''' </summary>
        ''' <param name="item">Item ( dossier,mail,contact,calendar)</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getItems(ByVal item As Object) As Microsoft.Office.Interop.Outlook.Items
            Try
                ' Any failure, including an object without Items, returns Nothing.
                Return item.GetType.InvokeMember("Items", System.Reflection.BindingFlags.InvokeMethod, Nothing, item, {})
            Catch ex As Exception
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' Permet d'obtenir un item à partir de son Id de l'entryId et du storeId.
        ''' </summary>
        ''' <param name="entryId">Id de l'item</param>
        ''' <param name="storeId">Id du store</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getItemFromId(ByVal entryId As String, ByVal storeId As String) As Object
            Dim Item As Object = Nothing

            TraceHelp.DebutTrace("Common", "getItemFromId")
            Try
                ' An invalid or stale id returns Nothing instead of throwing.
                Item = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(entryId, storeId)
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "getItemFromId")
                Return Nothing

            End Try

            TraceHelp.FinTrace("Common", "getItemFromId")

            Return Item
        End Function


        ''' <summary>
        ''' Permet de remettre en etat par defaut l'explorateur.
        ''' </summary>
        ''' <param name="userParameters">Objet associé au compte courant.</param>
        ''' <remarks></remarks>
        Public Sub restoreDefaultFolder(ByVal userParameters As UserParameters)
            Dim explorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
            Dim view As Microsoft.Office.Interop.Outlook.View = Nothing
            Dim defaultFolderIfNoFolderAvailable As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim calendarView As Microsoft.Office.Interop.Outlook.CalendarView = Nothing
            Dim lastFodler As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            TraceHelp.DebutTrace("Common", "restoreDefaultFolder")
            Try
                '( 20/11/2014 ) : Cas de 2 explorer(dont 1 minimisé), RCMD fermée
                lastFodler = getFolderFromId(userParameters.activeFolderEntryId, userParameters.activeFolderStoreId)
                If lastFodler IsNot Nothing Then
                    ' With no explorer open, a new one is created on the saved folder. Otherwise
                    ' the active explorer is switched to it.
                    If My.Component.ApplicationManager.Application.Explorers.Count = 0 Then
                        explorer = My.Component.ApplicationManager.Application.Explorers.Add(lastFodler, OlFolderDisplayMode.olFolderDisplayNormal)
                    Else
                        explorer = My.Component.ApplicationManager.Application.ActiveExplorer
                        explorer.CurrentFolder = lastFodler
                    End If
                Else
                    ' If the saved folder can no longer be resolved, a new explorer opens on the
                    ' Inbox. An existing explorer keeps its current folder.
                    If My.Component.ApplicationManager.Application.Explorers.Count = 0 Then
                        defaultFolderIfNoFolderAvailable = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
                        explorer = My.Component.ApplicationManager.Application.Explorers.Add(defaultFolderIfNoFolderAvailable, OlFolderDisplayMode.olFolderDisplayNormal)
                    Else
                        explorer = My.Component.ApplicationManager.Application.ActiveExplorer
                    End If
                End If

                ' Display and Activate come before WindowState so that the state is applied to a
                ' visible window.
                explorer.Display()
                explorer.Activate()
                If userParameters.countExplorers <> 0 Then 'Cas de clic rapide sur icone RCMD : si pas de fin, ne restaure pas l'état du dossier à la bonne WindowsState
                    explorer.WindowState = userParameters.explorerWindowState
                    '( 20/11/2014 ) : Cas de 2 explorer(dont 1 minimisé), RCMD fermée
                Else
                    ' A count of 0 means no window state was saved, so the window is maximized.
                    explorer.WindowState = OlWindowState.olMaximized
                End If
                If explorer.CurrentFolder IsNot Nothing Then
                    ' The value 0 means no default folder type was saved.
                    If userParameters.currentDefaultFolderType <> getCurrentDefaultFolder(explorer.CurrentFolder) AndAlso userParameters.currentDefaultFolderType <> 0 Then
                        explorer.CurrentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(userParameters.currentDefaultFolderType)
                    End If

                    view = getView(explorer.CurrentFolder, userParameters.currentViewName)
                    If view IsNot Nothing Then
                        view.Apply()
                    End If

                    If userParameters.currentViewCalendarDate IsNot Nothing AndAlso TypeOf (My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView) Is CalendarView Then
                        calendarView = CType(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, CalendarView)
                        calendarView.GoToDate(CDate(userParameters.currentViewCalendarDate))
                        ' The value -1 means no calendar mode was saved, so only the date is
                        ' restored.
                        If userParameters.currentViewCalendarMode <> -1 Then
                            calendarView.CalendarViewMode = userParameters.currentViewCalendarMode
                            calendarView.Apply()
                        End If
                    End If


                End If

            Catch ex As Exception
                System.Diagnostics.Trace.TraceError("Error : " + ex.ToString)
                TraceHelp.FinTrace("Common", "restoreDefaultFolder")
            Finally
                defaultFolderIfNoFolderAvailable = Nothing
                lastFodler = Nothing
                explorer = Nothing
                view = Nothing
            End Try
            TraceHelp.FinTrace("Common", "restoreDefaultFolder")

        End Sub

        ''' <summary>
        ''' Permet d'afficher l'explorateur au stade initial ( résolution d'une valeur de regedit ).
        ''' </summary>
        ''' <param name="olTypefolder">Type du dossier</param>
        ''' <param name="estate">Etat de la fenetre ( Maximized, minimized ,Normal)</param>
        ''' <remarks></remarks>
        Public Sub displayExplorer(ByVal olTypefolder As Microsoft.Office.Interop.Outlook.OlDefaultFolders, ByVal estate As Microsoft.Office.Interop.Outlook.OlWindowState)
            Dim exp As Microsoft.Office.Interop.Outlook.Explorer = Nothing
            Dim oMAPIFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            TraceHelp.DebutTrace("Common", "displayExplorer")
            Try
                oMAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(olTypefolder)
                If My.Component.ApplicationManager.Application.Explorers.Count = 0 Then
                    exp = My.Component.ApplicationManager.Application.Explorers.Add(oMAPIFolder, OlFolderDisplayMode.olFolderDisplayNormal)

                Else
                    exp = My.Component.ApplicationManager.Application.ActiveExplorer
                    exp.SelectFolder(oMAPIFolder)
                End If

                exp.Display()
                exp.Activate()
                '' Passer en fenetre Normale avant d'appliquer l'état demandé pour assurer le bon état de la fenetre
                '' car Outlook est bugué ( Stade de l'explorateur ouvert au demarage d'Outlook )
                exp.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olNormalWindow
                exp.WindowState = estate
                ' Runs only after Display and Activate, because it looks up the window by the
                ' active explorer's caption.
                disableBackstageMode()
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("Common", "displayExplorer")
                Throw
            Catch ex As Exception
                Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.displayExplorer pour afficher l'explorateur au départ du point", ex)
                System.Diagnostics.Trace.TraceError("Error : " + myException.ToString)
                TraceHelp.FinTrace("Common", "displayExplorer")
                Throw myException
            Finally
                oMAPIFolder = Nothing
                exp = Nothing
            End Try

            TraceHelp.FinTrace("Common", "displayExplorer")
        End Sub


        ''' <summary>
        ''' Permet d'afficher un dossier dans l'explorateur actif.
        ''' </summary>
        ''' <param name="folder">Dossier</param>
        ''' <remarks></remarks>
        Public Sub displayFolder(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder)
            TraceHelp.DebutTrace("Common", "displayFolder")
            Try
                ' With no explorer open, nothing is shown and no error is raised.
                If My.Component.ApplicationManager.Application.Explorers.Count > 0 Then
                    My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(folder)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("Common", "displayFolder")
                Throw
            Catch ex As Exception
                Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.displayFolder pour l'affichage d'un dossier dans l'explorateur actif", ex)
                System.Diagnostics.Trace.TraceError("Error : " + myException.ToString)
                TraceHelp.FinTrace("Common", "displayFolder")
                Throw myException
            End Try

            TraceHelp.FinTrace("Common", "displayFolder")
        End Sub
        ''' <summary>
        ''' Permet de recuperer un objet à partir d'un inspector ouvert.
        ''' </summary>
        ''' <param name="TagName">Nom du tag qui va servir à identifer si la fenetre est ouverte.</param>
        ''' <param name="eType">Type de l'Item : Mail,Contact,Calendar etc.. </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getObjectTaggedFromInspector(ByVal TagName As String, ByVal eType As Microsoft.Office.Interop.Outlook.OlItemType) As Object
            Dim currentItem As Object = Nothing

            TraceHelp.DebutTrace("Common", "getObjectTaggedFromInspector")
            Try
                currentItem = My.Component.ApplicationManager.Application.CreateItem(eType)

                For Each MyInspector As Inspector In My.Component.ApplicationManager.Application.Inspectors
                    ' A throwaway item of the requested type is created only to read its message
                    ' class. Contains lets derived classes match, so "IPM.Note.Custom" matches
                    ' "IPM.Note". The first tagged inspector found is returned.
                    If getClassProperty(MyInspector.CurrentItem).Contains(getClassProperty(currentItem)) Then
                        If jalralorManager.isInspectorTagged(MyInspector, TagName) Then
                            Return MyInspector.CurrentItem
                        End If
                    End If
                Next
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("Common", "getObjectTaggedFromInspector")
                Throw
            Catch ex As Exception
                Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getObjectTagFromInspector pour l'obtention d'un objet à partir de sa fenêtre ouverte", ex)
                System.Diagnostics.Trace.TraceError("Error : " + myException.ToString)
                TraceHelp.FinTrace("Common", "getObjectTaggedFromInspector")
                Throw myException
            Finally
                ' The created item is never saved or displayed; only the reference is released
                ' here.
                currentItem = Nothing
            End Try

            TraceHelp.FinTrace("Common", "getObjectTaggedFromInspector")
            Return Nothing
        End Function

        ''' <summary>
        ''' Permet de recuperer un objet view à partir d'un dossier et d'un nom.
        ''' </summary>
        ''' <param name="folder">Dossier</param>
        ''' <param name="viewName">nom de la view</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function getView(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder, ByVal viewName As String) As Microsoft.Office.Interop.Outlook.View
            Dim view As Object = Nothing
            TraceHelp.DebutTrace("Common", "getView")
            Try
                ' Views is indexed by name. An unknown name or any other failure gives Nothing,
                ' and restoreDefaultFolder then skips Apply.
                view = folder.GetType().InvokeMember("Views", System.Reflection.BindingFlags.GetProperty, Nothing, folder, New Object() {viewName})
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "getView")
                Return Nothing

            End Try
            TraceHelp.FinTrace("Common", "getView")
            Return view
        End Function
        ''' <summary>
        ''' Permet de recuperer les propriétés perso d'un item (Userproperties).
        ''' </summary>
        ''' <param name="item">Item ( dossier,mail,contact,calendar)</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getUserProperties(ByVal item As Object) As UserProperties
            Dim userProperties As UserProperties = Nothing
            TraceHelp.DebutTrace("Common", "getUserProperties")
            Try
                ' Any failure, including an object without UserProperties, returns Nothing.
                userProperties = item.GetType.InvokeMember("userProperties", Reflection.BindingFlags.GetProperty, Nothing, item, {})
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "getUserProperties")
                Return Nothing
            End Try
            TraceHelp.FinTrace("Common", "getUserProperties")
            Return userProperties
        End Function

        ''' <summary>
        ''' Permet de vider un dossier et ses sous dossier de ses fichiers.
        ''' </summary>
        ''' <param name="pathDirectory"></param>
        ''' <remarks></remarks>
        Public Sub emptyTheFolder(ByVal pathDirectory As String)
            Dim filesInfo() As String
            Dim directories() As String

            TraceHelp.DebutTrace("Common", "emptyTheFolder")
            ' Only the contents are removed; pathDirectory itself is never deleted. A missing path
            ' does nothing.
            If System.IO.Directory.Exists(pathDirectory) Then
                filesInfo = System.IO.Directory.GetFiles(pathDirectory, "*.*", System.IO.SearchOption.TopDirectoryOnly)
                ' Each file is deleted on its own, and failures are ignored so that one locked
                ' file does not stop the rest.
                For Each file As String In filesInfo
                    Try
                        Dim fileInfo As New System.IO.FileInfo(file)
                        If fileInfo.Exists Then
                            fileInfo.Delete()
                        End If
                    Catch ex As Exception

                    End Try
                Next file

                directories = System.IO.Directory.GetDirectories(pathDirectory)
                If directories.Length > 0 Then

                    For Each folders As String In directories

                        ' Subfolders are emptied first, so a folder is only deleted when none of
                        ' its own files remain.
                        emptyTheFolder(folders)
                        Try
                            Dim dirInfo As New System.IO.DirectoryInfo(folders)
                            If dirInfo.Exists = True Then
                                If dirInfo.GetFiles.Length = 0 Then

                                    '' Libérer le verrou sur le répertoire
                                    '' Forcer la fermeture de toutes les explorer ouverte au sein une instance unique d'Internet Explorer
                                    Dim eShell = New SHDocVw.ShellWindows
                                    Dim eappliShell As SHDocVw.InternetExplorer

                                    ' A shell window showing this exact folder can keep it in use.
                                    ' Paths are compared as lower-cased file URIs, and the first
                                    ' matching window is closed.
                                    For Each eappliShell In eShell
                                        Dim eStrAppliExplorerName As String = IO.Path.GetFileNameWithoutExtension(eappliShell.FullName).ToLower


                                        If eStrAppliExplorerName = "explorer" AndAlso Not String.IsNullOrEmpty(eappliShell.LocationURL) Then
                                            ' Tester si le chemin de l'application en cours est conforme au chemin de l'explorateur ouvert
                                            If New Uri(eappliShell.LocationURL).AbsoluteUri.ToLower = New Uri(dirInfo.FullName).AbsoluteUri.ToLower Then
                                                eappliShell.Quit()
                                                Exit For
                                            End If
                                        End If
                                    Next


                                    ' DirectoryInfo.Delete without arguments fails if anything is
                                    ' left inside. That error is ignored along with the others,
                                    ' and the folder stays.
                                    dirInfo.Delete()


                                End If
                            End If
                        Catch ex As Exception

                        End Try

                    Next folders
                End If
            End If
            TraceHelp.FinTrace("Common", "emptyTheFolder")
        End Sub

        ''' <summary>
        ''' Permet de valider que l'inspector est ouvert
        ''' </summary>
        ''' <param name="inspector">Inspector à valider</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function isInspectorOpened(ByVal inspector As Inspector) As Boolean


            TraceHelp.DebutTrace("Common", "isInspectorOpened")
            Try
                If inspector IsNot Nothing Then
                    ' Récupérer le handler associé à un maitre détail
                    'Le nom de la classe nommè rctrl_renwnd32 évolue partiellement et les deux derniers chiffres peuvent prendre n'importe quelles valeurs (p. ex. rctrl_renwnd3264) pour Outlook 2013. Hormis ceci, le comportement est identique à Outlook 2007 et Outlook 2010.
                    Dim hwnd As IntPtr = dialogBox.findHwndWindow(inspector.Caption, "rctrl_renwnd32")

                    ' valider l'ouverture de la fenetre maitre détail
                    If hwnd <> IntPtr.Zero Then
                        If dialogBox.IsWindowVisibleHwnd(hwnd) Then
                            Return True
                        Else
                            Return False
                        End If

                    Else
                        Return False
                    End If
                Else
                    Return False
                End If


            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("Common", "isInspectorOpened")
                Throw
            Catch ex As Exception
                Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorOpened pour la vérification de l'ouverture d'un inspector à partir de sa fenêtre", ex)
                System.Diagnostics.Trace.TraceError("Error : " + myException.ToString)
                TraceHelp.FinTrace("Common", "isInspectorOpened")
                Throw myException
            End Try
            TraceHelp.FinTrace("Common", "isInspectorOpened")


        End Function

        ''' <summary>
        ''' Retourne le messageClass s'il y en a un
        ''' </summary>
        ''' <param name="item">Element dont on veut récupérer le messageClass</param>
        ''' <returns>Le messageClass ou une chaine vide</returns>
        ''' <remarks>developpement plugin outlook 2003 et 2007</remarks>
        Public Function getClassProperty(ByVal item As Object) As String
            Dim messageClass As String = ""
            TraceHelp.DebutTrace("Common", "getClassProperty")
            Try
                ' A folder has no MessageClass, so its DefaultMessageClass is read instead.
                If TypeOf (item) Is MAPIFolder Then
                    messageClass = item.GetType().InvokeMember("DefaultMessageClass", System.Reflection.BindingFlags.GetProperty, Nothing, item, {}).ToString
                Else
                    messageClass = item.GetType().InvokeMember("MessageClass", System.Reflection.BindingFlags.GetProperty, Nothing, item, {}).ToString
                End If
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "getClassProperty")
                ' On any failure the empty string is returned instead of throwing.
                Return messageClass
            End Try
            TraceHelp.FinTrace("Common", "getClassProperty")
            Return messageClass
        End Function

        ''' <summary>
        ''' Permet de recuperer un dossier enfant à partir du parent.
        ''' </summary>
        ''' <param name="rootFolder">Dossier parent</param>
        ''' <param name="nameFolder">Nom du dossier enfant</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getFolderByName(ByVal rootFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, ByVal nameFolder As String) As Microsoft.Office.Interop.Outlook.MAPIFolder

            Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            TraceHelp.DebutTrace("Common", "getFolderByName")
            ' Only direct children are searched. The name must match exactly, including case, and
            ' the first match is returned.
            For Each folder In rootFolder.Folders
                If folder.Name = nameFolder Then
                    TraceHelp.FinTrace("Common", "getFolderByName")
                    Return folder
                End If
            Next

            TraceHelp.FinTrace("Common", "getFolderByName")
            Return Nothing

        End Function

        ''' <summary>
        ''' Permet d'obtenir un MAPIFolder à partir de son Id de l'entryId et du storeId.
        ''' </summary>
        ''' <param name="entryId">Id du folder</param>
        ''' <param name="storeId">Id du store</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function getFolderFromId(ByVal entryId As String, ByVal storeId As String) As Microsoft.Office.Interop.Outlook.MAPIFolder
            Dim oMAPIFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            TraceHelp.DebutTrace("Common", "getFolderFromId")
            Try
                oMAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(entryId, storeId)
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "getFolderFromId")
                Return Nothing

            End Try

            TraceHelp.FinTrace("Common", "getFolderFromId")
            Return oMAPIFolder
        End Function

        ''' <summary>
        ''' Permet de recuperer la cles Regedit lié au most recently use.
        ''' </summary> 
        ''' <returns>RegistryKey</returns>
        ''' <remarks></remarks>
        Public Function getMruRegKey() As RegistryKey

            Dim KeyName As String = "Software\Microsoft\Office\15.0\Outlook"
            Dim KeyNameOS As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"
            Dim KeyValue As String = "DefaultProfile"
            Dim DataSubKeyMRA As String = "0a0d020000000000c000000000000046"
            Dim CurrentProfile As String = ""
            Dim MyRegKey As RegistryKey = Nothing
            Dim ParentKey As RegistryKey = Nothing

            TraceHelp.DebutTrace(Me.GetType.ToString, "getMruRegKey")

            ' Windows versions 6.1 and later, including 10.x, read the profile from the Office
            ' 15.0 key, where Office 2013 keeps it. Older versions read it from the Windows
            ' Messaging Subsystem key.
            If (Environment.OSVersion.Version.Major = 6 And Environment.OSVersion.Version.Minor > 0) Or Environment.OSVersion.Version.Major > 6 Then
                MyRegKey = Registry.CurrentUser.OpenSubKey(KeyName, False)
            Else
                MyRegKey = Registry.CurrentUser.OpenSubKey(KeyNameOS, False)
            End If
            If Not (MyRegKey Is Nothing) Then
                If MyRegKey.GetValue(KeyValue) IsNot Nothing Then

                    CurrentProfile = MyRegKey.GetValue(KeyValue).ToString
                    ParentKey = MyRegKey
                    If (Environment.OSVersion.Version.Major = 6 And Environment.OSVersion.Version.Minor > 0) Or Environment.OSVersion.Version.Major > 6 Then


                        ' Under the Office key the profiles sit in a "Profiles" subkey. Under the
                        ' Windows Messaging Subsystem key the profile name is a direct child.
                        MyRegKey = ParentKey.OpenSubKey("Profiles\" & CurrentProfile, True)
                    Else
                        MyRegKey = ParentKey.OpenSubKey(CurrentProfile, True)
                    End If
                    ParentKey.Close()

                    If Not (MyRegKey Is Nothing) Then

                        ' The MRU data lives in this fixed subkey of the profile. It is opened
                        ' writable, so the caller can set and delete values and must close it.
                        ' restoreMruValues closes it.
                        ParentKey = MyRegKey
                        MyRegKey = ParentKey.OpenSubKey(DataSubKeyMRA, True)
                        ParentKey.Close()
                        If (Not (MyRegKey Is Nothing)) Then

                            Return MyRegKey
                        End If
                    End If
                Else
                    MyRegKey.Close()
                End If
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "getMruRegKey")
            ' Nothing is returned as soon as any key or the DefaultProfile value along the path is
            ' missing.
            Return Nothing
        End Function
        ''' <summary>
        ''' Permet de Restituer les valeur prise par les cles regedit avant appel du plug-in d'outlook
        ''' </summary>
        ''' <param name="regkey"></param>
        ''' <param name="userParameters"></param>
        ''' <remarks></remarks>
        Public Sub restoreMruValues(ByRef regkey As RegistryKey, ByVal userParameters As UserParameters)
            TraceHelp.DebutTrace(Me.GetType.ToString, "restoreMruValues")
            If regkey IsNot Nothing Then
                ' Only lists that were saved are written back. A Nothing list leaves whatever
                ' value is currently in the registry.
                If userParameters.businessCardMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.businessCardMRU), userParameters.businessCardMRU, RegistryValueKind.Binary)
                End If
                If userParameters.contactMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.contactMRU), userParameters.contactMRU, RegistryValueKind.Binary)
                End If
                If userParameters.fileOpenMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.fileOpenMRU), userParameters.fileOpenMRU, RegistryValueKind.Binary)
                End If
                If userParameters.insertMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.insertMRU), userParameters.insertMRU, RegistryValueKind.Binary)
                End If
                If userParameters.moveFolderMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.moveFolderMRU), userParameters.moveFolderMRU, RegistryValueKind.Binary)
                End If
                If userParameters.newMailMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.newMailMRU), userParameters.newMailMRU, RegistryValueKind.Binary)
                End If
                If userParameters.searchMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.searchMRU), userParameters.searchMRU, RegistryValueKind.Binary)
                End If
                ' The key is closed here, so the caller cannot use the same RegistryKey
                ' afterwards.
                regkey.Close()
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "restoreMruValues")
        End Sub
        ''' <summary>
        ''' Hex gives upper-case digits with no prefix and no padding. For example, a value of 255
        ''' would give the name "FF".
        ''' </summary>
        Public Function getNameMruKey(ByVal etype As eMruType) As String
            Return Hex(CInt(etype)).ToString
        End Function
        ''' <summary>
        ''' permet de supprimer  les valeur prise par les cles regedit lors de l'appel d'outlook
        ''' </summary>
        ''' <param name="regkey"></param>
        ''' <remarks></remarks>
        Public Sub deleteMruValues(ByRef regkey As RegistryKey)
            TraceHelp.DebutTrace(Me.GetType.ToString, "deleteMruValues")

            If regkey IsNot Nothing Then
                For Each Etype As eMruType In [Enum].GetValues(GetType(eMruType))


                    deleteMruValues(regkey, Etype)

                Next


            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "deleteMruValues")

        End Sub
        ''' <summary>
        ''' supprimer une valeur donnee
        ''' </summary>
        ''' <param name="regkey"></param>
        ''' <remarks></remarks>
        Public Sub deleteMruValues(ByRef regkey As RegistryKey, ByVal e As eMruType)
            TraceHelp.DebutTrace(Me.GetType.ToString, "deleteMruValues")
            If regkey IsNot Nothing Then
                ' DeleteValue throws when the value does not exist, so each name is checked first.
                ' This overload does not close the key.
                If regkey.GetValue(getNameMruKey(e)) IsNot Nothing Then
                    regkey.DeleteValue(getNameMruKey(e))
                End If
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "deleteMruValues")
        End Sub

        ''' <summary>
        ''' Permet de combiner des URL ensemble
        ''' </summary>
        ''' <param name="sBaseUrl">URL de base, et qui sert éventuellement à déterminer le séparateur de dossiers</param>
        ''' <param name="sPaths">Parties à combiner</param>
        ''' <returns>L'URL au format "pretty", sans slash de trop, et avec le bon séparateur</returns>
        ''' <remarks></remarks>
        Public Function CombineUrl(ByVal sBaseUrl As String, ByVal ParamArray sPaths() As String) As String

            Dim currentUrl As String = sBaseUrl
            Dim pathSeparator As Char = "/"c

            TraceHelp.DebutTrace(Me.GetType.ToString, "CombineUrl")

            ' Trailing "/" is trimmed first, then trailing "\". For example, "C:\temp\" becomes
            ' "C:\temp".
            currentUrl = currentUrl.TrimEnd("/"c).TrimEnd("\"c)
            '// Tenter de déterminer le format de fichier à partir de l'URL de base
            Dim oUrl As New Uri(sBaseUrl)
            If oUrl.Scheme = Uri.UriSchemeFile Then
                pathSeparator = "\"c
            End If
            For Each eachPath As String In sPaths
                currentUrl = String.Format("{0}{2}{1}", currentUrl, eachPath.TrimStart(pathSeparator), pathSeparator)
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "CombineUrl")
            Return currentUrl
        End Function

        Private Sub disableBackstageMode()

            Dim po_DialogBox As DialogBox = New DialogBox()
            Dim po_ObjectUI As UIManager = New UIManager()

            Dim phWnd As IntPtr = po_DialogBox.findHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer().Caption, "rctrl_renwnd32")

            ' The window chain goes explorer window, then FullpageUIHost, then NetUIHWND. The
            ' backstage content is only reached through this last window.
            Dim phWndUpper As IntPtr = po_DialogBox.findHwndWindowEx(phWnd, String.Empty, "FullpageUIHost")

            Dim phWndDesk As IntPtr = po_DialogBox.findHwndWindowEx(phWndUpper, String.Empty, "NetUIHWND")

            If phWndDesk <> IntPtr.Zero Then
                Dim oAccDesk As IAccessible = po_ObjectUI.getAccessibleObjectFromWindow(phWndDesk, UIManager.OBJID.CLIENT)
                ' Both names are read from resources, so they must match the accessible names
                ' shown in the installed Office language. The button is pressed only when the
                ' backstage element is found, which means it is open.
                If oAccDesk IsNot Nothing AndAlso po_ObjectUI.FindAccessibleItem(My.Component.Resources.AuResources.GetStringValue("Var_BackstageMode"), oAccDesk) IsNot Nothing Then
                    Dim oButt As IAccessible = po_ObjectUI.FindAccessibleItem(My.Component.Resources.AuResources.GetStringValue("Var_BackstageButton"), oAccDesk)
                    If oButt IsNot Nothing Then

                        Try
                            ' A failed default action is ignored, and the explorer stays as it is.
                            oButt.accDoDefaultAction(0)

                        Catch ex As Exception

                        End Try

                    End If
                End If
            End If

        End Sub

#End Region

    End Class

End Namespace
